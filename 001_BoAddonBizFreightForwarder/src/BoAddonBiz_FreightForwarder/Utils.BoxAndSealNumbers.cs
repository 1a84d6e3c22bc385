/*
 * Builds the remark texts on a booking form from its own data sources and from linked PCK
 * documents. SetBoxAndCargoQuantityDescription totals cargo pieces and container counts, then
 * writes the "SAY ... ONLY" sentences and a container summary into the BNO3 and BNO4 sources.
 * SetBoxAndSealNumber collects "box\seal" lines into U_BoxCode. Both read linked PCK documents
 * from the open form when it is still available, and from the database otherwise. Both reuse the
 * class-level oRst recordset, so each query replaces the previous result.
 */
using SAPbobsCOM;
using SAPbouiCOM;
using System;
using System.Collections.Generic;
using System.Linq;

namespace BoAddonBiz_FreightForwarder
{
    partial class Utils
    {
        /// <summary>
        /// 设置Remarks数量描述
        /// </summary>
        /// <param name="SBOApp">SBOApp</param>
        /// <param name="BNOFromUID">BNO单据的FormUID</param>
        /// <param name="translate">翻译器</param>
        /// <param name="containerType">集装箱类型</param>
        public static void SetBoxAndCargoQuantityDescription(Application SBOApp, string BNOFromUID, Translate translate, string containerType = null)
        {
            // 获取BNO单据的UI
            Form oForm = SBOApp.Forms.Item(BNOFromUID);
            // Every row of this source, up to Size, is summed for the cargo total. Its current
            // Offset row is used later for the U_IsDBL check.
            DBDataSource BNOMatrixDBDS = oForm.DataSources.DBDataSources.Item("@PELVIVIO_SE_OBNO");
            string BoxDescTemp = string.Empty;
            string CargoDescTemp = string.Empty;

            // 箱子数量
            double boxTotalQuantity = 0;
            // 货物件数
            double cargoTotalQuantity = 0;
            string pckDescTemp = string.Empty;

            // LCL FCL 等
            string packageType = string.IsNullOrEmpty(containerType) ? oForm.DataSources.DBDataSources.Item("@PELVIVIO_SE_OBNO").GetValue("U_ContainerType", 0).ToString().Trim() : containerType;

            // 遍历 BNO 表 统计货物总数
            for (int i = 0; i < BNOMatrixDBDS.Size; i++)
            {
                double temp = 0;
                // A blank or non-numeric quantity fails TryParse, leaves temp at 0 and adds
                // nothing.
                double.TryParse(BNOMatrixDBDS.GetValue("U_Quantity", i), out temp);
                cargoTotalQuantity += temp;
            }

            // LCL 遍历 关联拼箱单 式访问 匹配UI 否则查数据库
            if (packageType == "2" || packageType == "LCL")
            {
                // OPCK_UID holds the UID of a form whose "Grid" lists the linked PCK documents,
                // one row each with DocEntry and FormUID. If it is blank, the container total
                // stays 0.
                string PCKFormUID = oForm.DataSources.UserDataSources.Item("OPCK_UID").Value.Trim();
                if (!string.IsNullOrWhiteSpace(PCKFormUID))
                {
                    Form pckForm = SBOApp.Forms.Item(PCKFormUID);
                    Grid oGrid = pckForm.Items.Item("Grid").Specific;
                    DataTable dt = oGrid.DataTable;

                    // 遍历整张表
                    for (int y = 0; y < dt.Rows.Count; y++)
                    {
                        // 获取拼箱的DocEntry
                        string pck = dt.GetValue("DocEntry", y).ToString().Trim();
                        // 获取 拼箱 Form UID 即UI FormUID 存在就是UI形式 不存在就是数据库形式
                        string pckFormUID = dt.GetValue("FormUID", y).ToString().Trim();

                        // 根据UID读取UI
                        if (!string.IsNullOrEmpty(pckFormUID) && GetForm(SBOApp, pckFormUID) != null)
                        {
                            // An open PCK form is read through its data source, so on-screen
                            // values that have not been saved yet are counted.
                            Form pckFormTemp = SBOApp.Forms.Item(pckFormUID);
                            DBDataSource pckMatrix1DBDS = pckFormTemp.DataSources.DBDataSources.Item("@PELVIVIO_SE_PCK1");
                            // 遍历集装箱
                            for (int i = 0; i < pckMatrix1DBDS.Size; i++)
                            {
                                double temp = 0;
                                double.TryParse(pckMatrix1DBDS.GetValue("U_Quantity", i), out temp);
                                boxTotalQuantity += temp;
                            }
                        }
                        else
                        {
                            // 查询数据库对应 关联拼箱单的数量数据
                            int pckDocEntry;
                            // A DocEntry that does not parse becomes 0. Formatting it as an int
                            // keeps the SQL text numeric.
                            int.TryParse(pck, out pckDocEntry);
                            string sqlPCK = string.Format(@"select SUM(U_Quantity) as [SumQuantity] from [@PELVIVIO_SE_PCK1] where DocEntry = {0}", pckDocEntry);
                            oRst.DoQuery(sqlPCK);
                            if (oRst.RecordCount == 1)
                            {
                                double temp = 0;
                                double.TryParse(oRst.Fields.Item("SumQuantity").Value, out temp);
                                boxTotalQuantity += temp;
                            }
                        }
                    }
                }
                // The LCL label is set even when no PCK form is linked or no containers were
                // counted.
                pckDescTemp = "LCL";
            }
            // FCL 遍历当前单据的集装箱明细表 统计集装箱类型
            else if (packageType == "1" || packageType == "FCL")
            {
                DBDataSource bnoMatrix6DBDS = oForm.DataSources.DBDataSources.Item("@PELVIVIO_SE_BNO6");
                var dicTemp = new Dictionary<string, int>();
                var pckDescTempList = new List<string>();
                // Counts the rows per trimmed U_BoxType. For example, rows 20GP, 20GP and 40HQ
                // give the entries 20GP×2 and 40HQ×1, joined by a space. boxTotalQuantity is not
                // touched here, so the container sentence stays empty for FCL.
                for (int y2 = 0; y2 < bnoMatrix6DBDS.Size; y2++)
                {
                    int tempI;
                    if (dicTemp.TryGetValue(bnoMatrix6DBDS.GetValue("U_BoxType", y2).Trim(), out tempI))
                    {
                        tempI++;
                        dicTemp[bnoMatrix6DBDS.GetValue("U_BoxType", y2).Trim()] = tempI;
                    }
                    else
                    {
                        dicTemp.Add(bnoMatrix6DBDS.GetValue("U_BoxType", y2).Trim(), 1);
                    }
                }
                foreach (var dic in dicTemp)
                {
                    pckDescTempList.Add(string.Format("{0}×{1}", dic.Key, dic.Value));
                }
                pckDescTemp = string.Join(" ", pckDescTempList);
            }
            else if (packageType == "3" || packageType == "BULK")
            {
                // For BULK, and for any unrecognised type, the container summary is empty and the
                // total is zero.
                boxTotalQuantity = 0d;
                pckDescTemp = "";
            }

            // 容器数量
            BoxDescTemp = boxTotalQuantity > 0 ? string.Format("SAY {0} CONTAINER(S) ONLY", translate(boxTotalQuantity)) : "";

            // 货物件数描述
            if (cargoTotalQuantity > 0)
            {
                // 获取数量单位
                string QuantityUnit = oForm.DataSources.DBDataSources.Item("@PELVIVIO_SE_BNO1").GetValue("U_QuantityUnit", 0).ToString().Trim();
                // The unit code comes from row 0 of BNO1, with single quotes doubled for the SQL
                // literal. If the lookup does not return exactly one row, the cargo sentence stays
                // empty.
                oRst.DoQuery(string.Format("select Name from [@PELVIVIO_FF_OPRI] where Code = '{0}'", QuantityUnit.Replace("'", "''")));
                if (oRst.RecordCount == 1)
                {
                    QuantityUnit = oRst.Fields.Item("Name").Value;
                    // The plural "(S)" is appended unless the total is exactly 1. For example, a
                    // total of 3 with the name CARTON gives CARTON(S).
                    QuantityUnit = (cargoTotalQuantity == 1 ? QuantityUnit : string.Format("{0}(S)", QuantityUnit));
                    // The figure in brackets is a truncating cast, so a total of 2.5 shows as (2).
                    // The words come from the translate delegate.
                    CargoDescTemp = string.Format("SAY {0}({1}) {2} ONLY", translate(cargoTotalQuantity), (int)cargoTotalQuantity, QuantityUnit);
                }
            }
            else
            {
                // A zero or negative cargo total clears any previous sentence.
                CargoDescTemp = "";
            }

            // 设置值
            if (BNOMatrixDBDS.GetValue("U_IsDBL", BNOMatrixDBDS.Offset).Trim() == "Y")
            {
                // BNO3 gets the container summary only when U_IsDBL is "Y" on the current OBNO
                // row. BNO4 always receives all three values. Every write goes to row 0.
                oForm.DataSources.DBDataSources.Item("@PELVIVIO_SE_BNO3").SetValue("U_BoxQty", 0, pckDescTemp);
                oForm.DataSources.DBDataSources.Item("@PELVIVIO_SE_BNO3").SetValue("U_BoxQtyTotalDesc", 0, BoxDescTemp);
            }
            oForm.DataSources.DBDataSources.Item("@PELVIVIO_SE_BNO3").SetValue("U_CargoQtyTotalDesc", 0, CargoDescTemp);
            oForm.DataSources.DBDataSources.Item("@PELVIVIO_SE_BNO4").SetValue("U_BoxQty", 0, pckDescTemp);
            oForm.DataSources.DBDataSources.Item("@PELVIVIO_SE_BNO4").SetValue("U_BoxQtyTotalDesc", 0, BoxDescTemp);
            oForm.DataSources.DBDataSources.Item("@PELVIVIO_SE_BNO4").SetValue("U_CargoQtyTotalDesc", 0, CargoDescTemp);
        }

        /// <summary>
        /// 设置 Remarks 页签 Box No. Seal No.
        /// </summary>
        /// <param name="SBOApp"></param>
        /// <param name="BNOFromUID"></param>
        public static void SetBoxAndSealNumber(Application SBOApp, string BNOFromUID)
        {
            // Gathers one "box\seal" line per container from every PCK document listed in the
            // grid, then writes the joined text to both remark sources.
            Form oForm = SBOApp.Forms.Item(BNOFromUID);
            var sb = new List<string>();
            string PCKFormUID = oForm.DataSources.UserDataSources.Item("OPCK_UID").Value.Trim();
            if (!string.IsNullOrWhiteSpace(PCKFormUID))
            {
                Form oFormtemp = SBOApp.Forms.Item(PCKFormUID);
                Grid oGrid = oFormtemp.Items.Item("Grid").Specific;
                DataTable dt = oGrid.DataTable;
                for (int i = 0; i < dt.Rows.Count; i++)
                {
                    string DocEntry = dt.GetValue("DocEntry", i).ToString().Trim();
                    string formUID = dt.GetValue("FormUID", i).ToString().Trim();

                    // As in the count method, an empty FormUID or a form that is no longer open
                    // picks the database path.
                    if (string.IsNullOrEmpty(formUID) || GetForm(SBOApp, formUID) == null)
                    {
                        int pckDocEntry;
                        int.TryParse(DocEntry, out pckDocEntry);
                        // The database path keeps every PCK1 row, including rows with a blank box
                        // number. The open-form path below skips those rows.
                        string sqlPCK6 = string.Format(@"select U_BoxNumber,U_SealNumber from [@PELVIVIO_SE_PCK1] where DocEntry = {0}", pckDocEntry);
                        oRst.DoQuery(sqlPCK6);
                        for (int iRecord = 0; iRecord < oRst.RecordCount; iRecord++)
                        {
                            sb.Add(string.Format(@"{0}\{1}", oRst.Fields.Item("U_BoxNumber").Value.ToString().Trim(), oRst.Fields.Item("U_SealNumber").Value.ToString().Trim()));
                            // Without MoveNext the loop would read the first record RecordCount
                            // times.
                            oRst.MoveNext();
                        }
                    }
                    else
                    {
                        Form formPCK = SBOApp.Forms.Item(formUID);
                        DBDataSource m = formPCK.DataSources.DBDataSources.Item("@PELVIVIO_SE_PCK1");
                        for (int y = 0; y < m.Size; y++)
                        {
                            // Rows whose box number is blank, such as an empty trailing matrix
                            // line, are left out.
                            if (!string.IsNullOrWhiteSpace(m.GetValue("U_BoxNumber", y).ToString().Trim()))
                                sb.Add(string.Format(@"{0}\{1}", m.GetValue("U_BoxNumber", y).ToString().Trim(), m.GetValue("U_SealNumber", y).ToString().Trim()));
                        }
                    }
                }
            }
            // Lines are joined with CRLF. With no linked grid, or no containers, U_BoxCode is
            // overwritten with an empty string.
            oForm.DataSources.DBDataSources.Item("@PELVIVIO_SE_BNO3").SetValue("U_BoxCode", 0, string.Join("\r\n", sb));
            oForm.DataSources.DBDataSources.Item("@PELVIVIO_SE_BNO4").SetValue("U_BoxCode", 0, string.Join("\r\n", sb));
            // Switching an OK-mode form to update mode marks the written values as a pending
            // change, so they are kept when the form is saved. Add and update modes are left as
            // they are.
            if (oForm.Mode != BoFormMode.fm_ADD_MODE && oForm.Mode != BoFormMode.fm_UPDATE_MODE)
                oForm.Mode = BoFormMode.fm_UPDATE_MODE;
        }
    }
}
