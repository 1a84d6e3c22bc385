/*
 * Sets up the export declaration/inspection step of a job in the same way as the import clearance.
 * It fills the currency, terms and other header combos and the goods-line combos, and gives matrix
 * mtx_0 its add-line and save rules. A new document opened from a job gets the job's bill numbers
 * and header values, with renamed totals, and the job's cargo lines with renamed product names. No
 * lag date is computed here. An existing document, or one opened without a parent, only gets its
 * combos and the automatic blank line.
 */
using System.Collections.Generic;
using SAPbouiCOM;
using SAPBoAddon;

namespace BoAddonBiz_FreightForwarder.Other
{
    /// <summary>
    /// 其他业务出口报关/报检
    /// </summary>
    [BusinessBase.ControlB1Form(IsNew = true, FormType = "PELVIVIO_OR_ApplyCustoms")]
    public partial class B1Form_Declaration_Other : B1Form_BaseOperationSon
    {
        public override string FatherField { get { return "U_IsCustoms"; } }
        public override string FatherUDS { get { return "OATC_UID"; } }
        public override string ThisTableName { get { return "@PELVIVIO_OR_OATC"; } }
        /// <summary>
        /// Line data source named again in MatrixSetting.TableName and cleared before the cargo
        /// lines are copied into it.
        /// </summary>
        public override string ThisSubTableName { get { return "@PELVIVIO_OR_ATC1"; } }
        public override string ThisSubTableName2 { get { return null; } }
        public override string ThisObjectCode { get { return "PELVIVIO_OR_ApplyCustoms"; } }

        public B1Form_Declaration_Other()
        {
            frm_ChooseFormListEvent += new IB1FormEvents.B1ChooseFormListEventEventHandler(B1Form_Declaration_frm_ChooseFormListEvent);
            frm_ItemEvent += new IB1FormEvents.B1ItemEventEventHandler(B1Form_Declaration_frm_ItemEvent);
        }

        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            FormSetting.FormType = "PELVIVIO_OR_ApplyCustoms";
            FormSetting.FormFileName = "PELVIVIO_OR_ApplyCustomsForm.srf";
            FormSetting.AutoGetObjectNextNumber = true;

            // 商品明细：自动加行，存档前删除空白行
            FormSetting.MatrixSetting.MtxUID = "mtx_0";
            // Blank lines are added automatically rather than from the menu, and a document may be
            // saved with no lines.
            FormSetting.MatrixSetting.AutoAddNewLine = true;
            FormSetting.MatrixSetting.MenuAddNewLine = false;
            FormSetting.MatrixSetting.NotAllowNoLineSave = false;
            FormSetting.MatrixSetting.AutoLineKeyCol = "col_12";
            FormSetting.MatrixSetting.AddLineAfterButtonPressed = true;
            // Lines with no values are deleted before saving, so an empty automatic line is not
            // stored.
            FormSetting.MatrixSetting.BeforeSaveDeleteNoValueLine = true;
            FormSetting.MatrixSetting.BeforeSaveFixDbDataSourceData = false;
            FormSetting.MatrixSetting.TableKeyField = "LineId";
            FormSetting.MatrixSetting.TableVisOrder = "VisOrder";
            FormSetting.MatrixSetting.PrimaryLineCol = "col_f";
            FormSetting.MatrixSetting.TableName = "@PELVIVIO_OR_ATC1";
            // Add is called only after all matrix properties are set, and before
            // base.FormInfoSetting.
            FormSetting.MatrixSetting.Add();
            base.FormInfoSetting(FormSetting);
        }

        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
            // Currency codes and names come from OCRN, and the other header combos from their
            // lookup tables.
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("57"), "DocCurrCod", "CurrName", "OCRN", "DocCurrCod", null, null, true, true, true);
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("75"), "Code", "Name", "@PELVIVIO_FF_OTRM", "Code", null, null, true, true, true);
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("77"), "Code", "Name", "@PELVIVIO_FF_BAMD", "Code", null, null, true, true, true);
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("69"), "Code", "Name", "@PELVIVIO_FF_PAMD", "Code", null, null, true, true, true);
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("879"), "Code", "Name", "@PELVIVIO_FF_QTRT", "Code", null, null, true, true, true);
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("885"), "Code", "Name", "@PELVIVIO_FF_OSTM", "Code", null, null, true, true, true);
            Utils.InitialMatrixComboBox(SBOCompany, CurrentForm.Items.Item("mtx_0").Specific, "col_20", "Code", "Name", "@PELVIVIO_FF_OSUC");
            Utils.InitialMatrixComboBox(SBOCompany, CurrentForm.Items.Item("mtx_0").Specific, "col_16", "Code", "Name", "@PELVIVIO_FF_OPRI");
            (CurrentForm.Items.Item("mtx_0").Specific as Matrix).AutoResizeColumns();

            base.InitializeForm(InitPar);
            // Called only after base.InitializeForm has run.
            Matrix_AutoAddLine();

            // 新单：表头及商品明细取自业务单
            if (string.IsNullOrEmpty(InitPar.FatherFormUID) || CurrentForm.Mode != BoFormMode.fm_ADD_MODE) return;
            DBDataSource DBOBNO = BNOForm.DataSources.DBDataSources.Item("@PELVIVIO_OR_OBNO");
            DBDataSource DSThis = CurrentForm.DataSources.DBDataSources.Item(ThisTableName);
            // Main and split bill numbers are set directly from the job header row 0.
            DSThis.SetValue("U_MainBill", 0, DBOBNO.GetValue("U_MBLNumber", 0));
            DSThis.SetValue("U_SplitBill", 0, DBOBNO.GetValue("U_SBLNumber", 0));

            // Despite its name, this dictionary pairs the declaration totals with differently
            // named job fields: cargo value, quantity, gross weight and billing weight.
            Dictionary<string, string> p_FixedValue = new Dictionary<string, string>();
            p_FixedValue.Add("U_TotalAmount", "U_CargoValue");
            p_FixedValue.Add("U_TotalNumber", "U_Quantity");
            p_FixedValue.Add("U_TotalWeight", "U_GrossWeight");
            p_FixedValue.Add("U_TotalNetWeight", "U_BillingWeight");
            // These fields are passed as ones the header copy skips, so the job's base keys,
            // status, references and remarks stay out.
            List<string> ItemsExceptCol = new List<string> { "U_BaseEntry", "U_BaseSerial", "U_Status", "U_ref1", "U_ref2", "U_Remarks" };
            Utils.CopyDBDS(DBOBNO, DSThis, null, ItemsExceptCol, p_FixedValue, true);

            DBDataSource DBOldChild = BNOForm.DataSources.DBDataSources.Item("@PELVIVIO_OR_BNO1");
            DBDataSource DBChild = CurrentForm.DataSources.DBDataSources.Item(ThisSubTableName);
            Dictionary<string, string> p_FixedValue1 = new Dictionary<string, string>();
            p_FixedValue1.Add("U_ProductName", "U_CargoName");
            p_FixedValue1.Add("U_ProducEName", "U_CargoEName");
            // Clearing first leaves only the job's cargo lines in the goods table.
            DBChild.Clear();
            Utils.CopyDBDS(DBOldChild, DBChild, null, null, p_FixedValue1, false);
            // The contract number comes from the job cargo line at that data source's current
            // Offset.
            DSThis.SetValue("U_ContractNo", DSThis.Offset, DBOldChild.GetValue("U_ConNumber", DBOldChild.Offset).Trim());
            (CurrentForm.Items.Item("mtx_0").Specific as Matrix).LoadFromDataSource();
        }
    }
}
