/*
 * Sets up the entry form for import customs clearance, a child order whose header is stored in
 * @PELVIVIO_LN_OCTC and whose lines are in @PELVIVIO_LN_CTC1. FormInfoSetting gives the base class
 * the screen file and matrix layout. InitializeForm then fills the combo boxes and runs the base
 * initialization. When the form is opened from a parent form, it walks from that parent to the
 * shipment form that holds @PELVIVIO_LN_OBNO. In add mode it copies header values and cargo lines
 * from that shipment, and whenever the shipment has a U_ATA date it writes that date plus 14 days
 * into item 71.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using SAPBoAddon;
using BoAddonBiz_FreightForwarder.BusinessBase;

namespace BoAddonBiz_FreightForwarder.Land
{
    /// <summary>
    ///  錄入陸運或空運進口清關時的表單
    /// </summary>
    [ControlB1Form(IsNew = true, FormType = "PELVIVIO_LN_Clearance")]
    public partial class B1Form_CustomsClearance_Land : B1Form_BaseOperationSon
    {
        /// <summary>
        /// 訂單在父訂單中的欄位字段
        /// </summary>
        public override string FatherField { get { return "U_IsClearance"; } }

        /// <summary>
        /// 該訂單關聯父訂單的字段
        /// </summary>
        public override string FatherUDS { get { return "OCTC_UID"; } }

        /// <summary>
        /// 該訂單中的主表名稱
        /// </summary>
        public override string ThisTableName { get { return "@PELVIVIO_LN_OCTC"; } }

        /// <summary>
        /// 訂單中的子表名稱
        /// </summary>
        public override string ThisSubTableName { get { return "@PELVIVIO_LN_CTC1"; } }

        /// <summary>
        /// 訂單中的第二級子表名稱
        /// </summary>
        public override string ThisSubTableName2 { get { return null; } }

        /// <summary>
        /// 該訂單的編碼編號
        /// </summary>
        public override string ThisObjectCode { get { return "PELVIVIO_LN_Clearance"; } }

        /// <summary>
        /// UID of the shipment form reached through the parent's ParentUID; it stays empty when the
        /// form is opened without a parent.
        /// </summary>
        string FormUID_OBNO = string.Empty;

        /// <summary>
        /// Wires the list-choice and item event handlers once per instance, so each opened form
        /// reacts to its own events.
        /// </summary>
        public B1Form_CustomsClearance_Land()
        {

            frm_ChooseFormListEvent += B1Form_CustomsClearance_frm_ChooseFormListEvent;
            frm_ItemEvent += B1Form_CustomsClearance_frm_ItemEvent;
        }
        /// <summary>
        /// 此部分為基本信息的設定，實現ISAP_B1Form中的FormInfoSetting方法。
        /// 新建表單與更新所有表單將執行這部分的內容。
        /// </summary>
        /// <param name="FormSetting"></param>
        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            // Must match the FormType in the ControlB1Form attribute above, or the base class
            // cannot tie this setting to the form.
            FormSetting.FormType = "PELVIVIO_LN_Clearance"; //與B1FormBase中的屬性FormType相同
            FormSetting.FormFileName = "PELVIVIO_LN_CustomsClearanceForm.srf"; //這部分表示表單文件的名稱
            FormSetting.AutoGetObjectNextNumber = true;  // 表示單號為自動生成。

            //當前表單中是否有格子，所有的含有子表的表單都需添加如下的格子信息。
            FormSetting.MatrixSetting.MtxUID = "mtx_0";
            // With AutoAddNewLine true and MenuAddNewLine false, lines are added automatically
            // rather than from the menu.
            FormSetting.MatrixSetting.AutoAddNewLine = true;
            FormSetting.MatrixSetting.MenuAddNewLine = false;
            FormSetting.MatrixSetting.NotAllowNoLineSave = false; //無行時進行保存
            FormSetting.MatrixSetting.AutoLineKeyCol = "col_12"; //這兩項表示行號Code的字段和該行的VisOrder字段。
            FormSetting.MatrixSetting.AddLineAfterButtonPressed = true; //表示在點擊最後一行的時候，在下面自動創建一個新行
            FormSetting.MatrixSetting.BeforeSaveDeleteNoValueLine = true; //保存前刪除沒有值的行
            FormSetting.MatrixSetting.BeforeSaveFixDbDataSourceData = false; //保存前固定數據結構
            //這是格子對應的子表信息對象。
            FormSetting.MatrixSetting.TableKeyField = "LineId"; //表示子表中最小粒度字段對應的字段名稱
            // Together with TableKeyField this tells the base class how rows in @PELVIVIO_LN_CTC1
            // are identified and ordered.
            FormSetting.MatrixSetting.TableVisOrder = "VisOrder"; //表示子表中記錄行號的字段名稱
            FormSetting.MatrixSetting.PrimaryLineCol = "col_f"; //這是格子上對應子表TableKeyField的對應列
            FormSetting.MatrixSetting.TableName = "@PELVIVIO_LN_CTC1"; //子表的名稱

            // Registers the matrix configuration; all MatrixSetting properties must be assigned
            // before this call.
            FormSetting.MatrixSetting.Add();
            //如下的這句話，需要放到設置的方法的最後一行。
            base.FormInfoSetting(FormSetting);
        }

        /// <summary>
        /// 初始化表單，但此時表單打開速度
        /// </summary>
        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
            // Loads the header combo boxes before base.InitializeForm runs, so their valid values
            // already exist when data is bound.
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("57"), "DocCurrCod", "CurrName", "OCRN", "DocCurrCod");
            //運輸條款
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("75"), "Code", "Name", "@PELVIVIO_FF_OTRM", "Code");
            //進出口貿易方式
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("77"), "Code", "Name", "@PELVIVIO_FF_BAMD", "Code");
            //集裝箱包裝方式
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("69"), "Code", "Name", "@PELVIVIO_FF_PAMD", "Code");
            //規費類型
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("879"), "Code", "Name", "@PELVIVIO_FF_QTRT", "Code");
            //稅款支付方式
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("885"), "Code", "Name", "@PELVIVIO_FF_OSTM", "Code");
            //完稅價格
            ((SAPbouiCOM.Matrix)CurrentForm.Items.Item("mtx_0").Specific).AutoResizeColumns();

            // Matrix column combos are filled after the header combos and after the columns are
            // resized.
            Utils.InitialMatrixComboBox(SBOCompany, CurrentForm.Items.Item("mtx_0").Specific, "col_20", "Code", "Name", "@PELVIVIO_FF_OSUC");
            Utils.InitialMatrixComboBox(SBOCompany, CurrentForm.Items.Item("mtx_0").Specific, "col_16", "Code", "Name", "@PELVIVIO_FF_OPRI");


            base.InitializeForm(InitPar);
            // Row adding and the date calculation come after base initialization, so they work on
            // the form's loaded data sources.
            Matrix_AutoAddLine();
            CalculationLagDeclarationDate(InitPar);
            if (!string.IsNullOrEmpty(InitPar.FatherFormUID))
            {
                // FatherFormUID can hold several UIDs separated by ';' and only the first is the
                // direct parent; that parent's ParentUID in turn names the shipment form holding
                // @PELVIVIO_LN_OBNO.
                SAPbouiCOM.Form FatherForm = SBOApp.Forms.Item(InitPar.FatherFormUID.Split(';')[0]);
                // Stored so the form keeps the shipment form's UID after initialization.
                FormUID_OBNO = FatherForm.DataSources.UserDataSources.Item("ParentUID").Value;
                SAPbouiCOM.Form SonForm = SBOApp.Forms.Item(FatherForm.DataSources.UserDataSources.Item("ParentUID").Value);


                SAPbouiCOM.DBDataSource sds = SonForm.DataSources.DBDataSources.Item("@PELVIVIO_LN_OBNO");
                SAPbouiCOM.DBDataSource threeds = CurrentForm.DataSources.DBDataSources.Item(ThisTableName);

                // Copying only in add mode keeps an existing clearance from being overwritten by
                // the shipment's current values each time it is opened.
                if (CurrentForm.Mode == SAPbouiCOM.BoFormMode.fm_ADD_MODE)
                {
                    CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_LN_OCTC").SetValue("U_MainBill", 0, SonForm.DataSources.DBDataSources.Item("@PELVIVIO_LN_OBNO").GetValue("U_MBLNumber", 0));
                    CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_LN_OCTC").SetValue("U_SplitBill", 0, SonForm.DataSources.DBDataSources.Item("@PELVIVIO_LN_OBNO").GetValue("U_SBLNumber", 0));
                    // Pairs fields whose names differ between the shipment and clearance headers,
                    // such as U_TotalAmount with U_CargoValue, for Utils.CopyDBDS.
                    Dictionary<string, string> MapFields = new Dictionary<string, string>();
                    MapFields.Add("U_TotalAmount", "U_CargoValue");
                    MapFields.Add("U_TotalNumber", "U_Quantity");
                    MapFields.Add("U_TotalWeight", "U_GrossWeight");
                    MapFields.Add("U_TotalNetWeight", "U_BillingWeight");

                    // Fields listed here are left out of the copy, so the clearance keeps its own
                    // base reference, status, references and remarks.
                    List<string> IgnoreFields = new List<string>();
                    IgnoreFields.Add("U_BaseEntry");
                    IgnoreFields.Add("U_BaseSerial");
                    IgnoreFields.Add("U_Status");

                    IgnoreFields.Add("U_ref1");
                    IgnoreFields.Add("U_ref2");
                    IgnoreFields.Add("U_Remarks");
                    Utils.CopyDBDS(sds, threeds, null, IgnoreFields, MapFields, true);

                    SAPbouiCOM.DBDataSource fromSubds = SonForm.DataSources.DBDataSources.Item("@PELVIVIO_LN_BNO1");
                    SAPbouiCOM.DBDataSource toSubds = CurrentForm.DataSources.DBDataSources.Item(ThisSubTableName);
                    {
                        Dictionary<string, string> MapSubFields = new Dictionary<string, string>();
                        MapSubFields.Add("U_ProductName", "U_CargoName");
                        MapSubFields.Add("U_ProducEName", "U_CargoEName");
                        // Clearing first leaves the matrix with only the rows copied from the
                        // shipment's @PELVIVIO_LN_BNO1, not an empty auto-added line plus copies.
                        toSubds.Clear();
                        Utils.CopyDBDS(fromSubds, toSubds, null, null, MapSubFields);
                    }

                    // The contract number is taken from the source line at the current Offset of
                    // @PELVIVIO_LN_BNO1, trimmed, and written to the header row at threeds.Offset.
                    threeds.SetValue("U_ContractNo", threeds.Offset, fromSubds.GetValue("U_ConNumber", fromSubds.Offset).Trim());
                    ((SAPbouiCOM.Matrix)CurrentForm.Items.Item("mtx_0").Specific).LoadFromDataSource();
                }

                // Unlike the copy above, the package description is set in any mode whenever the
                // shipment form's PackType has a value.
                if (!string.IsNullOrEmpty(SonForm.DataSources.UserDataSources.Item("PackType").ValueEx))
                {
                    threeds.SetValue("U_PackageDescription", threeds.Offset, SonForm.DataSources.UserDataSources.Item("PackType").ValueEx);
                }


            }

        }

        /// <summary>
        /// Follows the same parent-to-shipment path as InitializeForm and leaves item 71 unchanged
        /// when there is no parent or U_ATA is blank.
        /// </summary>
        private void CalculationLagDeclarationDate(B1FormInitializePar InitPar)
        {
            if (string.IsNullOrEmpty(InitPar.FatherFormUID))
            {
                return;
            }

            // Only the first UID before ';' is used; that form's ParentUID names the shipment
            // form.
            string FatherUID = SBOAddonBase.Forms.Item(InitPar.FatherFormUID.Split(';')[0]).UniqueID.ToString().Trim();
            FatherUID = SBOAddonBase.Forms.Item(FatherUID).DataSources.UserDataSources.Item("ParentUID").Value.ToString().Trim();
            SAPbouiCOM.DBDataSource dsOBNO = SBOAddonBase.Forms.Item(FatherUID).DataSources.DBDataSources.Item("@PELVIVIO_LN_OBNO");


            string atadate = dsOBNO.GetValue("U_ATA", dsOBNO.Offset).Trim();
            if (!string.IsNullOrEmpty(atadate))
            {
                // Expects U_ATA in yyyyMMdd form: characters 0–3 are the year, 4–5 the month, and
                // the rest the day.
                string year = atadate.Substring(0, 4);
                string month = atadate.Substring(4, 2);
                string day = atadate.Substring(6);

                DateTime s1 = Convert.ToDateTime(year + "-" + month + "-" + day);
                // AddDays rolls over month and year ends; day 25 of a 30-day month becomes day 9
                // of the next month.
                DateTime s2 = s1.AddDays(14);

                // Written back in the same yyyyMMdd form that the date item uses.
                CurrentForm.Items.Item("71").Specific.Value = s2.ToString("yyyyMMdd");
            }

        }
    }
}
