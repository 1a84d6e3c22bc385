/*
 * Drives the sea customs clearance form: it sets up the form and its line matrix, fills the
 * dropdowns, and reacts to edits in the matrix. FormInfoSetting sets the form type, layout file
 * and matrix behaviour before the base class uses them. InitializeForm fills the combo boxes, runs
 * the base setup and then starts automatic line adding. When the form is opened from a parent
 * form, it also sets a lag declaration date. In add mode it then copies header and line data from
 * the bill-of-lading form reached through the parent's ParentUID user data source.
 */
using SAPbobsCOM;
using SAPbouiCOM;
using SAPbouiCOM;
using SAPBoAddon;
using B1AddonBase = SAPBoAddon.B1AddonBase;
using BoAddonBiz_FreightForwarder.BusinessBase;
using System;
using System.Collections.Generic;
using System.Linq;
namespace BoAddonBiz_FreightForwarder.Sea
{
    public partial class B1Form_CustomsClearance_Sea
    {
        #region ininit事件

        /// <summary>
        /// Subscribed in the constructor but empty, so choose-from-list events pass through
        /// unchanged.
        /// </summary>
        private void B1Form_CustomsClearance_frm_ChooseFormListEvent(B1AddonBase.B1ChooseFormList pVal, ref bool BubbleEvent)
        {
        }

        private void B1Form_CustomsClearance_frm_ItemEvent(B1AddonBase.B1ItemEvent pVal, ref bool BubbleEvent)
        {
            // Only edits in the line matrix matter here, and only for the two columns whose values
            // feed the line total.
            if (pVal.ItemUID == "mtx_0")
            {
                if (pVal.ColUID == "col_14" || pVal.ColUID == "col_15")
                {
                    // ItemChanged skips events where the value did not change, and Row > 0 limits
                    // the recalculation to real matrix rows.
                    if (pVal.ItemChanged && pVal.Row > 0)
                    {
                        // Recomputes the total for this one row, using the line table that backs
                        // the matrix.
                        Utils.CalcLineTotal(CurrentForm,"mtx_0","@PELVIVIO_SE_CTC1",pVal.Row);
                    }

                }
            }
        }

        /// <summary>
        /// All settings are assigned before base.FormInfoSetting so that the base class sees the
        /// complete configuration.
        /// </summary>
        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            //设置一些参数
            FormSetting.FormType = "PELVIVIO_SE_Clearance"; //模块对象类型
            FormSetting.FormFileName = "PELVIVIO_SE_CustomsClearanceForm.srf";
            FormSetting.AutoGetObjectNextNumber = true;

            //mtx
            FormSetting.MatrixSetting.MtxUID = "mtx_0";
            FormSetting.MatrixSetting.AutoAddNewLine = true; //是否自动增行
            FormSetting.MatrixSetting.MenuAddNewLine = false; //是否右键菜单新增行
            // Because this is false, a document with no lines can still be saved.
            FormSetting.MatrixSetting.NotAllowNoLineSave = false;//没有行时则不允许保存
            FormSetting.MatrixSetting.AutoLineKeyCol = "col_12"; //增行ITEM列ID
            FormSetting.MatrixSetting.AddLineAfterButtonPressed = true;

            FormSetting.MatrixSetting.BeforeSaveDeleteNoValueLine = true; //保存时删除无值的行
            FormSetting.MatrixSetting.BeforeSaveFixDbDataSourceData = false; //保存时检查DBDATASORUCE
            FormSetting.MatrixSetting.TableKeyField = "LineId";//DBDATASOURCE中的KEY值
            FormSetting.MatrixSetting.TableVisOrder = "VisOrder";//DBDATASOURCE中的VisOrder
            // col_f decides whether a line counts as empty, which matters for the
            // delete-empty-lines-on-save setting above.
            FormSetting.MatrixSetting.PrimaryLineCol = "col_f"; //一行记录保存时认为空的默认列
            FormSetting.MatrixSetting.TableName = "@PELVIVIO_SE_CTC1";//设置对应的DBDATASOURCE UDT名称

            // Runs after every MatrixSetting property is assigned and before the base call.
            FormSetting.MatrixSetting.Add();
            base.FormInfoSetting(FormSetting);
        }

        /// <summary>
        /// 页面初始化
        /// </summary>
        /// <param name="InitPar"></param>
        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
            // The currency dropdown is filled from OCRN, with DocCurrCod as the value and CurrName
            // as the description.
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("57"),"DocCurrCod", "CurrName", "OCRN", "DocCurrCod");

            // These dropdowns each take Code/Name pairs from a user table.
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("75"),"Code", "Name", "@PELVIVIO_FF_OTRM", "Code");
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("77"),"Code", "Name", "@PELVIVIO_FF_BAMD", "Code");
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("69"),"Code", "Name", "@PELVIVIO_FF_PAMD", "Code");
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("877"),"Code", "Name", "@PELVIVIO_FF_OSUC", "Code");
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("879"),"Code", "Name", "@PELVIVIO_FF_QTRT", "Code");

            // Item 877_1 uses the same source table as item 877, so both offer the same choices.
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("877_1"),"Code", "Name", "@PELVIVIO_FF_OSUC", "Code");
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("885"),"Code", "Name", "@PELVIVIO_FF_OSTM", "Code");
            // This fills the dropdown in matrix column col_16 rather than a form item, and the
            // last three options are left null.
            Utils.InitialMatrixComboBox(SBOCompany,(Matrix)(CurrentForm.Items.Item("mtx_0").Specific), "col_16", "Code", "Name", "@PELVIVIO_FF_OPRI", null, null, null);
            ((Matrix)(CurrentForm.Items.Item("mtx_0").Specific)).AutoResizeColumns();

            base.InitializeForm(InitPar);  //需要在最下方,表示表格设置都设置好之后再增行

            //载入增行事件
            Matrix_AutoAddLine();
            // Reads FatherFormUID straight away, so it runs only when the form was opened from
            // a parent.
            if (!string.IsNullOrEmpty(InitPar.FatherFormUID))
                CalculationLagDeclarationDate(InitPar);
            //如果是从单据新增,则设置预先选择额值
            if (!string.IsNullOrEmpty(InitPar.FatherFormUID))
            {

                // Copying happens only for a new document, so an existing clearance opened from a
                // parent keeps its stored values.
                if (CurrentForm.Mode == BoFormMode.fm_ADD_MODE)
                {
                    // Two hops: the first ';'-separated segment of FatherFormUID names a form, and
                    // that form's ParentUID user data source names the form holding the
                    // bill-of-lading tables.
                    var BookForm = SBOApp.Forms.Item(InitPar.FatherFormUID.Split(';')[0]);
                    var ParentForm = SBOApp.Forms.Item(BookForm.DataSources.UserDataSources.Item("ParentUID").Value);
                    //主单号,分单号赋值
                    CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_SE_OCTC").SetValue("U_MainBill",0, ParentForm.DataSources.DBDataSources.Item("@PELVIVIO_SE_OBNO").GetValue("U_MBLNumber", 0));
                    CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_SE_OCTC").SetValue("U_SplitBill",0, ParentForm.DataSources.DBDataSources.Item("@PELVIVIO_SE_OBNO").GetValue("U_SBLNumber", 0));
                    var obnoDBDataSource = ParentForm.DataSources.DBDataSources.Item("@PELVIVIO_SE_OBNO");
                    var octcDBDataSource = CurrentForm.DataSources.DBDataSources.Item(ThisTableName);

                    // These pairs link header fields whose names differ between the bill-of-lading
                    // header and the clearance header.
                    Dictionary<string, string> soheaderAliasDic = new Dictionary<string, string>();
                    soheaderAliasDic.Add("U_TotalAmount", "U_CargoValue");
                    soheaderAliasDic.Add("U_TotalNumber", "U_Quantity");
                    soheaderAliasDic.Add("U_TotalWeight", "U_GrossWeight");
                    soheaderAliasDic.Add("U_TotalNetWeight", "U_BillingWeight");
                    // U_BaseEntry and U_BaseSerial are kept out of the header copy.
                    var soheaderExcludeFields = new List<string>();
                    soheaderExcludeFields.Add("U_BaseEntry");
                    soheaderExcludeFields.Add("U_BaseSerial");
                    Utils.CopyDBDS(obnoDBDataSource, octcDBDataSource, null, soheaderExcludeFields, soheaderAliasDic, true);
                    // Set after the copy, so the ship name ends up in U_Voyage whatever the copy
                    // wrote there.
                    octcDBDataSource.SetValue("U_Voyage",0, obnoDBDataSource.GetValue("U_ShipsName", 0));

                    var btnoDBDataSource = ParentForm.DataSources.DBDataSources.Item("@PELVIVIO_SE_BNO1");
                    var octc1DBDataSource = CurrentForm.DataSources.DBDataSources.Item(ThisSubTableName);
                    Dictionary<string, string> sorowAliasDic = new Dictionary<string, string>();
                    sorowAliasDic.Add("U_ProductName", "U_CargoName");
                    sorowAliasDic.Add("U_ProducEName", "U_CargoEName");

                    // Clearing first means rows left over from the new form's default line do not
                    // mix with the copied lines.
                    octc1DBDataSource.Clear();
                    Utils.CopyDBDS(btnoDBDataSource, octc1DBDataSource, null, null,sorowAliasDic, false);

                    var oQuery = (Recordset)SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
                    int baseEntry;
                    // If U_BaseEntry is blank or not numeric, TryParse leaves 0, the query matches
                    // nothing, and the four fields below stay as copied.
                    int.TryParse(CurrentForm.DataSources.DBDataSources.Item(ThisTableName).GetValue("U_BaseEntry", 0).Trim(), out baseEntry);
                    // With the left joins there is one result row per bill line, and ISNULL turns
                    // missing values into empty strings.
                    var sqlStr =
                            $"select ISNULL(t1.U_ConNumber,'') as U_ConNumber,ISNULL(t1.U_Currency,'') as U_Currency,ISNULL(t2.U_TrandeMethod,'') as U_TrandeMethod, ISNULL(t2.U_Bargain,'') as U_Bargain  from [@PELVIVIO_SE_OBNO] t0 left join [@PELVIVIO_SE_BNO1] t1 on t1.DocEntry = t0.DocEntry left join [@PELVIVIO_SE_ODLG] t2 on t0.U_BaseEntry = t2.DocEntry where t0.DocEntry = {baseEntry}";
                    oQuery.DoQuery(sqlStr);
                    // Only the first result row is read, so with several bill lines the contract
                    // number comes from whichever row the database returns first.
                    if (oQuery.RecordCount > 0)
                    {
                        CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_Currency",0, oQuery.Fields.Item("U_Currency").Value.ToString());
                        CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_ContractNo",0, oQuery.Fields.Item("U_ConNumber").Value.ToString());
                        CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_TradeMethod",0, oQuery.Fields.Item("U_TrandeMethod").Value.ToString());
                        CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_BargainMethod",0, oQuery.Fields.Item("U_Bargain").Value.ToString());
                    }
                    ((Matrix)CurrentForm.Items.Item("mtx_0").Specific).LoadFromDataSource();
                }
            }
        }
        #endregion
        #region 计算滞报日期
        /// <summary>
        /// Reaches the bill-of-lading form through the same two hops as InitializeForm, reads U_ATA
        /// as yyyyMMdd, and writes the date 14 days later. AddDays handles month ends, so day 25 of
        /// a 31-day month becomes day 8 of the next month.
        /// </summary>
        private void CalculationLagDeclarationDate(B1FormInitializePar InitPar)
        {
            // UniqueID of the form found this way is the same first segment of FatherFormUID,
            // trimmed.
            var parentUID = SBOAddonBase.Forms.Item(InitPar.FatherFormUID.Split(';')[0]).UniqueID.ToString().Trim();
            var parentFormUID = SBOAddonBase.Forms.Item(parentUID).DataSources.UserDataSources.Item("ParentUID").Value.ToString().Trim();
            var parentForm = SBOAddonBase.Forms.Item(parentFormUID);
            var parentOBNO = parentForm.DataSources.DBDataSources.Item("@PELVIVIO_SE_OBNO");
            // Reads at the source's current Offset rather than row 0.
            var dataATA = parentOBNO.GetValue("U_ATA",parentOBNO.Offset).Trim();
            if (!string.IsNullOrEmpty(dataATA))
            {
                // Fixed positions assume at least eight characters in yyyyMMdd order.
                var year = dataATA.Substring(0,4);
                var month = dataATA.Substring(4,2);
                var day = dataATA.Substring(6);
                var date = Convert.ToDateTime(year+"-"+month+"-"+day);
                var dateResult = date.AddDays(14);
                // Writes straight to the form item, in the same yyyyMMdd form the ATA value was
                // read in.
                CurrentForm.Items.Item("71").Specific.Value = dateResult.ToString("yyyyMMdd"); //报关单滞报日期

            }

        }
        #endregion

    }
}
