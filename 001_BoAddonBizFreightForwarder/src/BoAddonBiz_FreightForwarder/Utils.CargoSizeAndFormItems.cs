/*
 * Helpers for SAP Business One add-on forms work against live forms, the company database and form
 * XML. The main routine parses a free-text cargo size string on one data source row to fill
 * volume, quantity and, where the table has a single-weight unit field, gross weight. Each unit
 * conversion in it is a separate lookup of U_Rate in the same user table. The other helpers fill a
 * user combo box, toggle a grid column sort, copy a picked address back to a form, send an
 * internal message, map field aliases to descriptions and list form item UIDs through XPath.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Security.Cryptography;
using System.Text.RegularExpressions;
using System.Xml;

namespace BoAddonBiz_FreightForwarder
{
    partial class Utils
    {
        /// <summary>
        /// 计算体积
        /// </summary>
        public static void CalculateVolumeAndQuantity(SAPbouiCOM.Application SBOApp, SAPbobsCOM.Company company, SAPbouiCOM.Form oForm, string DataTable, int Offset)
        {
            SAPbouiCOM.DBDataSource datasource = null;
            try
            {
                // Nothing is read or written while the form is in none mode.
                if (oForm.Mode == SAPbouiCOM.BoFormMode.fm_NONE_MODE)
                {
                    return;
                }
                // Every read and write below uses the caller's Offset row.
                datasource = oForm.DataSources.DBDataSources.Item(DataTable);
                // VL and SL stay 0 when a unit has no single matching rate row or the rate text
                // does not parse, and BcRate then stays 1 so the volume is stored unscaled.
                double VL = 0;
                double SL = 0;
                double BcRate = 1;
                string VolumeUnit = datasource.GetValue("U_VolumeUnit", Offset).Trim();
                string SizeUnit = datasource.GetValue("U_SizeUnit", Offset).Trim();
                SAPbobsCOM.Recordset rs = (SAPbobsCOM.Recordset)company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset);
                // Single quotes in the unit code are doubled before being placed in the SQL
                // literal.
                rs.DoQuery(string.Format("select U_Rate from [@PELVIVIO_FF_OPRI] where Code = '{0}'", VolumeUnit.Replace("'", "''")));
                if (rs.RecordCount == 1)
                {
                    double.TryParse(rs.Fields.Item("U_Rate").Value.ToString(), out VL);
                }
                rs.DoQuery(string.Format("select U_Rate from [@PELVIVIO_FF_OPRI] where Code = '{0}'", SizeUnit.Replace("'", "''")));
                if (rs.RecordCount == 1)
                {
                    double.TryParse(rs.Fields.Item("U_Rate").Value.ToString(), out SL);
                }

                if (VL != 0 && SL != 0)
                {
                    // For example, VL = 100 and SL = 1 give BcRate = 1,000,000, so a summed size
                    // product of 1,920,000 is stored as U_Volume 1.92.
                    BcRate = Math.Pow(VL / SL, 3);
                }

                // ASCII spaces and the full-width space are stripped before the text is passed to
                // Utils.ToDBC.
                string CargoSize = Utils.ToDBC(Regex.Replace(datasource.GetValue("U_CargoSize", Offset).Trim(), @"[ 　]", ""));
                double Volume = 0;
                double Quantity = 0;
                // An empty size string leaves the volume, gross weight and quantity fields
                // unchanged.
                if (CargoSize.Trim().Length > 0)
                {
                    // This branch treats entries as five parts (three sizes, a count and a
                    // per-piece weight), chosen only by whether GetFields reports the
                    // U_SingleWeightUnit field for this table.
                    if (GetFields(DataTable).ContainsKey("U_SingleWeightUnit"))
                    {
                        string strr = string.Empty;
                        string SingleWeight = string.Empty;
                        // Entries are split on whitespace, CR or semicolons, and parts on *, ×, x
                        // or X; only entries with exactly five parts are kept in this branch.
                        IEnumerable<string> strrs = Regex.Split(CargoSize, @"[\s\r;]+").Where(item => { return Regex.Split(item, @"[\*×xX]").Length == 5; });
                        List<string> rr = new List<string>();
                        List<string> Weight = new List<string>();

                        foreach (var item in strrs)
                        {
                            string[] items = Regex.Split(item, @"[\*×xX]");
                            // Each kept entry yields a four-part size*count string for the volume
                            // sum and a count*weight pair for the weight sum.
                            rr.Add(string.Format("{0}*{1}*{2}*{3}", items[0], items[1], items[2], items[3]));
                            Weight.Add(string.Format("{0}*{1}", items[3], items[4]));
                        }

                        strr = string.Join(";", rr.ToArray());
                        SingleWeight = string.Join(";", Weight.ToArray());

                        // With "10*20*30*2*5;5*5*5*3*4" the volume sum is 12000 + 375 = 12375.
                        // Aggregate has no seed, so if no entry qualifies it throws, as does
                        // double.Parse on a non-numeric part; either lands in the catch below.
                        Volume = Regex.Split(strr, @"[\s\r;]+").Where(item => { return Regex.Split(item, @"[\*×xX]").Length == 4; })
                        .Select(item => Regex.Split(item, @"[\*×xX]").Select(d => double.Parse(d)).Aggregate((i, j) => i * j))
                        .Aggregate((i, j) => i + j);


                        datasource.SetValue("U_Volume", Offset, (Volume / BcRate).ToString());
                        {
                            string GrossWeightUnit = datasource.GetValue("U_GrossWeightUnit", Offset).Trim();
                            rs.DoQuery(string.Format("select U_Rate from [@PELVIVIO_FF_OPRI] where Code = '{0}'", GrossWeightUnit.Replace("'", "''")));
                            // The gross weight rate defaults to 1 when no single matching row is
                            // found.
                            double GrossWeight4g = 1;
                            if (rs.RecordCount == 1)
                            {
                                double.TryParse(rs.Fields.Item("U_Rate").Value.ToString(), out GrossWeight4g);
                            }
                            {
                                string SingleWeightUnit = datasource.GetValue("U_SingleWeightUnit", Offset).Trim();
                                rs.DoQuery(string.Format("select U_Rate from [@PELVIVIO_FF_OPRI] where Code = '{0}'", SingleWeightUnit.Replace("'", "''")));
                                double SingleWeight4g = 1;
                                if (rs.RecordCount == 1)
                                {
                                    double.TryParse(rs.Fields.Item("U_Rate").Value.ToString(), out SingleWeight4g);
                                }
                                {
                                    // Gross weight is the sum of count × per-piece weight, scaled
                                    // by the single-weight rate over the gross-weight rate. For
                                    // example, 2*5 and 3*4 give 22, and rates 1000 and 1 give
                                    // 22000.
                                    double xx = Regex.Split(SingleWeight, @"[\s\r;]+").Where(item => { return Regex.Split(item, @"[\*×xX]").Length == 2; })
                                .Select(item => Regex.Split(item, @"[\*×xX]").Select(d => double.Parse(d)).Aggregate((i, j) => i * j))
                                .Aggregate((i, j) => i + j) * SingleWeight4g / GrossWeight4g;
                                    datasource.SetValue("U_GrossWeight", Offset, xx.ToString());
                                }
                            }
                        }
                    }
                    else
                    {

                        // Without the single-weight field, only entries with exactly four parts
                        // count toward the volume.
                        Volume = Regex.Split(CargoSize, @"[\s\r;]+").Where(item => { return Regex.Split(item, @"[\*×xX]").Length == 4; })
                        .Select(item => Regex.Split(item, @"[\*×xX]").Select(d => double.Parse(d)).Aggregate((i, j) => i * j))
                        .Aggregate((i, j) => i + j);


                        datasource.SetValue("U_Volume", Offset, (Volume / BcRate).ToString());
                    }


                    // Quantity sums the fourth part of every four- or five-part entry, so
                    // "10*20*30*2;5*5*5*3" gives 5.
                    Quantity = Regex.Split(CargoSize, @"[\s\r;]+").Where(item => { return Regex.Split(item, @"[\*×xX]").Length == 4 || Regex.Split(item, @"[\*×xX]").Length == 5; })
                        .Select(item => double.Parse(Regex.Split(item, @"[\*×xX]")[3])).Aggregate((i, j) => i + j);

                    datasource.SetValue("U_Quantity", Offset, Quantity.ToString());
                }
            }
            catch (Exception ex)
            {
                // Any failure is only shown in a message box. Fields already set on the row before
                // the failure keep their new values.
                SBOApp.MessageBox(string.Format("计算失败，原因：{0}", ex.Message));
            }

        }

        public static void LoadUser(SAPbouiCOM.Form form, SAPbobsCOM.Company company, string ItmeUID)
        {
            SAPbouiCOM.ComboBox cb = form.Items.Item(ItmeUID).Specific as SAPbouiCOM.ComboBox;
            // A combo box that already has values is left alone, so repeated calls do not add
            // duplicates.
            if (cb.ValidValues.Count > 0)
            {
                return;
            }
            SAPbobsCOM.Recordset rs = company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset);
            string sql = string.Format("select USERID,U_NAME,USER_CODE from OUSR Where Locked = 'N'");
            rs.DoQuery(sql);
            for (int i = 0; i < rs.RecordCount; i++)
            {
                string UserID = rs.Fields.Item("USERID").Value.ToString();
                string UserName = rs.Fields.Item("U_NAME").Value;
                // Users with an empty U_NAME are listed by USER_CODE instead, while USERID is
                // always the stored value.
                if (string.IsNullOrEmpty(UserName))
                {
                    UserName = rs.Fields.Item("USER_CODE").Value;
                }
                cb.ValidValues.Add(UserID, UserName);
                rs.MoveNext();
            }
        }

        public static void ReSort(SAPbouiCOM.Grid grid, string ColumnUID)
        {
            SAPbouiCOM.GridColumn EditTextColumn = grid.Columns.Item(ColumnUID);
            // A sortable column is sorted ascending and then made unsortable. Otherwise sorting is
            // switched on and the column is sorted descending, leaving it sortable, so successive
            // calls alternate between the two orders.
            if (grid.Columns.Item(ColumnUID).TitleObject.Sortable)
            {
                grid.Columns.Item(ColumnUID).TitleObject.Sortable = true;
                EditTextColumn.TitleObject.Sort(SAPbouiCOM.BoGridSortType.gst_Ascending);
                grid.Columns.Item(ColumnUID).TitleObject.Sortable = false;
            }
            else
            {
                grid.Columns.Item(ColumnUID).TitleObject.Sortable = true;
                EditTextColumn.TitleObject.Sort(SAPbouiCOM.BoGridSortType.gst_Descending);
            }
        }

        /// <summary>
        /// 地址解析
        /// </summary>
        static void B1FormList_B1ListFormEvent(SAPBoAddon.B1FormList.B1FormListEvents pVal, ref bool BubbleEvent)
        {
            // Only the after-event is handled. The list form is kept open, and the uppercased
            // U_Address of the first selected row is written into row 0 of the target data source
            // field.
            if (!pVal.BeforeEvent)
            {
                pVal.CloseForm = false;
                string Address = pVal.SelectedDataTable.GetValue("U_Address", 0).ToString().ToUpper();
                SAPBoAddon.B1Assistant.DBDataSource.SBOApp.Forms.Item(pVal.FormUID).DataSources.DBDataSources.Item(pVal.dbDataSource).SetValue(pVal.FillSelectedField, 0, Address);
            }
        }

        /// <summary>
        /// 发送内部系统信息
        /// </summary>
        public static void SendMessage(SAPbobsCOM.Company company, string Subject, string MessageText, string UserCode, string DocEntry, string SerialNum, string ObjName)
        {
            SAPbobsCOM.Messages msg = company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oMessages);
            // The subject is cut to its first 50 characters.
            msg.Subject = Subject.Length > 50 ? Subject.Substring(0, 50) : Subject;
            msg.MessageText = MessageText;
            msg.Priority = SAPbobsCOM.BoMsgPriorities.pr_High;
            // Exactly one recipient is added, and the message is delivered internally.
            msg.Recipients.Add();
            msg.Recipients.UserCode = UserCode;
            msg.Recipients.SendInternal = SAPbobsCOM.BoYesNoEnum.tYES;
            // All three data columns use DocEntry as their key value.
            msg.AddDataColumn("单据编码", DocEntry, SAPbobsCOM.BoObjectTypes.oMessages, DocEntry);
            msg.AddDataColumn("流水号", SerialNum, SAPbobsCOM.BoObjectTypes.oMessages, DocEntry);
            msg.AddDataColumn("单据类型", ObjName, SAPbobsCOM.BoObjectTypes.oMessages, DocEntry);
            // A nonzero return from Add is turned into an exception that carries the company's
            // last error text.
            if (msg.Add() != 0)
            {
                int errorCode;
                string vs;
                company.GetLastError(out errorCode, out vs);
                throw new Exception("发送系统信息错误：" + vs);
            }
        }

        /// <summary> 
        /// 获取列描述。 
        /// </summary> 
        /// <param name="tableName">要查询的表格</param> 
        /// <param name="aliasIDs">要查询的别名字段数组</param> 
        /// <returns>返回与之对应的描述信息</returns> 
        public static List<string> AlaisID2Descr(string tableName, IEnumerable<string> aliasIDs)
        {
            // Each alias is trimmed and replaced by its description when GetFields knows it,
            // otherwise kept as is. The output therefore has the same count and order as the
            // input, so ["U_A", " X "] could give ["Desc A", "X"].
            var fields = GetFields(tableName);

            var values = new List<string>();

            var ie = aliasIDs.GetEnumerator();

            while (ie.MoveNext())
            {
                if (fields.ContainsKey(ie.Current.ToString().Trim()))
                    values.Add(fields[ie.Current.ToString().Trim()]);
                else
                    values.Add(ie.Current.ToString().Trim());
            }

            return values;

        }


        /// <summary>
        /// 获取FormXml中的元素Listids
        /// </summary>
        /// <param name="Enable">可用</param>
        /// <param name="ExceptionItemUID">例外</param>
        /// <param name="ExceptionItemType">例外</param>
        public static string[] GetFormItems(XmlDocument oFormXml, bool Enable = true, string[] ExceptionItemUID = null, string[] ExceptionItemType = null)
        {

            string[] itType = null;
            if (ExceptionItemType == null)
            {
                // Without an explicit list, items of types 8, 99 and 116 are excluded.
                itType = new string[] { "8", "99", "116" };
            }
            else
            {
                itType = ExceptionItemType;
            }
            // Items with uid 1 or 2 are always excluded, whatever the exception lists say.
            string xPath = "//item[@uid!='1' and @uid!='2']";
            string tmpstr = string.Empty;
            foreach (var item in itType)
            {
                // Each excluded type adds one predicate, so the defaults with Enable true build
                // //item[@uid!='1' and
                // @uid!='2'][@type!='8'][@type!='99'][@type!='116'][@enabled='1'].
                tmpstr += "[@type!='" + item + "']";
            }
            xPath += tmpstr;
            // Items are matched by an explicit enabled value of 1 or 0. An item without an enabled
            // attribute matches neither setting.
            if (Enable)
            {
                xPath += "[@enabled='1']";
            }
            else
            {
                xPath += "[@enabled='0']";
            }


            XmlNodeList oNodelList = oFormXml.SelectNodes(xPath);
            ArrayList FinalFormItems = new ArrayList();
            foreach (XmlNode oNode in oNodelList)
            {
                // UIDs in ExceptionItemUID are dropped after the XPath match.
                if (ExceptionItemUID != null)
                {
                    if (!ExceptionItemUID.Contains(oNode.Attributes["uid"].Value))
                        FinalFormItems.Add(oNode.Attributes["uid"].Value);
                }
                else
                {
                    FinalFormItems.Add(oNode.Attributes["uid"].Value);
                }
            }
            // The collected UIDs are copied into a string array in the order the nodes were
            // selected.
            string[] StrReturn = new string[FinalFormItems.Count];
            for (int i = 0; i < FinalFormItems.Count; i++)
            {
                StrReturn[i] = FinalFormItems[i].ToString();
            }

            return StrReturn;
        }

    }


}
