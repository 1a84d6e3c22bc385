/*
 * Sets up the import clearance/inspection step of a job. Header combos and the goods-line combos
 * are filled from lookup tables, and the goods matrix mtx_0 gets its add-line and save rules. A
 * form opened from a job has its lag-declaration date (item 71) computed from the job's ATA. A new
 * document also takes the job's bill numbers, header values and all its cargo lines, with totals
 * and product names taken from differently named job fields. The matrix is then reloaded to show
 * the copied lines.
 */
using System;
using System.Collections.Generic;
using SAPbouiCOM;
using SAPBoAddon;
using BoAddonBiz_FreightForwarder.BusinessBase;

namespace BoAddonBiz_FreightForwarder.Other
{
    /// <summary>
    /// 其他业务进口报关/报检
    /// </summary>
    [ControlB1Form(IsNew = true, FormType = "PELVIVIO_OR_Clearance")]
    public partial class B1Form_CustomsClearance_Other : B1Form_BaseOperationSon
    {
        public override string FatherField { get { return "U_IsClearance"; } }
        public override string FatherUDS { get { return "OCTC_UID"; } }
        public override string ThisTableName { get { return "@PELVIVIO_OR_OCTC"; } }
        /// <summary>
        /// Same table as MatrixSetting.TableName below and the line data source that InitializeForm
        /// clears and refills.
        /// </summary>
        public override string ThisSubTableName { get { return "@PELVIVIO_OR_CTC1"; } }
        public override string ThisSubTableName2 { get { return null; } }
        public override string ThisObjectCode { get { return "PELVIVIO_OR_Clearance"; } }

        public B1Form_CustomsClearance_Other()
        {
            frm_ChooseFormListEvent += B1Form_CustomsClearance_frm_ChooseFormListEvent;
            frm_ItemEvent += B1Form_CustomsClearance_frm_ItemEvent;
        }

        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            FormSetting.FormType = "PELVIVIO_OR_Clearance";
            FormSetting.FormFileName = "PELVIVIO_OR_CustomsClearanceForm.srf";
            FormSetting.AutoGetObjectNextNumber = true;

            // 商品明细：自动加行，存档前删除空白行
            FormSetting.MatrixSetting.MtxUID = "mtx_0";
            // Blank lines are added automatically rather than from the menu, and a document may be
            // saved with no lines at all.
            FormSetting.MatrixSetting.AutoAddNewLine = true;
            FormSetting.MatrixSetting.MenuAddNewLine = false;
            FormSetting.MatrixSetting.NotAllowNoLineSave = false;
            FormSetting.MatrixSetting.AutoLineKeyCol = "col_12";
            FormSetting.MatrixSetting.AddLineAfterButtonPressed = true;
            // Lines with no values are deleted before saving, so an automatically added empty line
            // is not stored.
            FormSetting.MatrixSetting.BeforeSaveDeleteNoValueLine = true;
            FormSetting.MatrixSetting.BeforeSaveFixDbDataSourceData = false;
            FormSetting.MatrixSetting.TableKeyField = "LineId";
            FormSetting.MatrixSetting.TableVisOrder = "VisOrder";
            FormSetting.MatrixSetting.PrimaryLineCol = "col_f";
            FormSetting.MatrixSetting.TableName = "@PELVIVIO_OR_CTC1";
            // Add is called only after every matrix property is set, and before
            // base.FormInfoSetting.
            FormSetting.MatrixSetting.Add();
            base.FormInfoSetting(FormSetting);
        }

        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("57"), "DocCurrCod", "CurrName", "OCRN", "DocCurrCod");
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("75"), "Code", "Name", "@PELVIVIO_FF_OTRM", "Code");
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("77"), "Code", "Name", "@PELVIVIO_FF_BAMD", "Code");
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("69"), "Code", "Name", "@PELVIVIO_FF_PAMD", "Code");
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("879"), "Code", "Name", "@PELVIVIO_FF_QTRT", "Code");
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("885"), "Code", "Name", "@PELVIVIO_FF_OSTM", "Code");
            ((Matrix)CurrentForm.Items.Item("mtx_0").Specific).AutoResizeColumns();
            // Both matrix combo columns take Code/Name pairs from their lookup tables.
            Utils.InitialMatrixComboBox(SBOCompany, CurrentForm.Items.Item("mtx_0").Specific, "col_20", "Code", "Name", "@PELVIVIO_FF_OSUC");
            Utils.InitialMatrixComboBox(SBOCompany, CurrentForm.Items.Item("mtx_0").Specific, "col_16", "Code", "Name", "@PELVIVIO_FF_OPRI");

            base.InitializeForm(InitPar);
            // Called only after base.InitializeForm has run.
            Matrix_AutoAddLine();
            // A form opened without a parent takes nothing from a job and gets no lag date.
            if (string.IsNullOrEmpty(InitPar.FatherFormUID)) return;
            DBDataSource sds = BNOForm.DataSources.DBDataSources.Item("@PELVIVIO_OR_OBNO");
            // Runs before the mode check, so an existing clearance also has item 71 recomputed
            // from the job's current ATA each time it opens.
            CalculationLagDeclarationDate(sds);

            // 新单：表头及商品明细取自业务单
            if (CurrentForm.Mode != BoFormMode.fm_ADD_MODE) return;
            DBDataSource threeds = CurrentForm.DataSources.DBDataSources.Item(ThisTableName);
            // Main and split bill numbers are set directly from the job header row 0.
            threeds.SetValue("U_MainBill", 0, sds.GetValue("U_MBLNumber", 0));
            threeds.SetValue("U_SplitBill", 0, sds.GetValue("U_SBLNumber", 0));
            // Pairs the clearance totals with job fields of other names: cargo value, quantity,
            // gross weight and billing weight.
            Dictionary<string, string> MapFields = new Dictionary<string, string>();
            MapFields.Add("U_TotalAmount", "U_CargoValue");
            MapFields.Add("U_TotalNumber", "U_Quantity");
            MapFields.Add("U_TotalWeight", "U_GrossWeight");
            MapFields.Add("U_TotalNetWeight", "U_BillingWeight");
            // These fields are passed to the copy as ones to leave out, so the job's base keys,
            // status, references and remarks do not reach the clearance.
            List<string> IgnoreFields = new List<string> { "U_BaseEntry", "U_BaseSerial", "U_Status", "U_ref1", "U_ref2", "U_Remarks" };
            Utils.CopyDBDS(sds, threeds, null, IgnoreFields, MapFields, true);

            DBDataSource fromSubds = BNOForm.DataSources.DBDataSources.Item("@PELVIVIO_OR_BNO1");
            DBDataSource toSubds = CurrentForm.DataSources.DBDataSources.Item(ThisSubTableName);
            Dictionary<string, string> MapSubFields = new Dictionary<string, string>();
            MapSubFields.Add("U_ProductName", "U_CargoName");
            MapSubFields.Add("U_ProducEName", "U_CargoEName");
            // Clear empties the line data source first, so the lines end up being only the job's
            // cargo lines.
            toSubds.Clear();
            Utils.CopyDBDS(fromSubds, toSubds, null, null, MapSubFields);
            // The contract number comes from the job cargo line at that data source's current
            // Offset.
            threeds.SetValue("U_ContractNo", threeds.Offset, fromSubds.GetValue("U_ConNumber", fromSubds.Offset).Trim());
            ((Matrix)CurrentForm.Items.Item("mtx_0").Specific).LoadFromDataSource();
        }

        /// <summary>
        /// 滞报日期：到港日期（yyyyMMdd）后十四天
        /// </summary>
        private void CalculationLagDeclarationDate(DBDataSource dsOBNO)
        {
            // The ATA is read as yyyyMMdd text. A blank value leaves item 71 unchanged.
            string atadate = dsOBNO.GetValue("U_ATA", dsOBNO.Offset).Trim();
            if (string.IsNullOrEmpty(atadate)) return;
            // Substring splits the text into yyyy-MM-dd for Convert.ToDateTime. Text shorter than
            // six characters makes Substring throw.
            DateTime s1 = Convert.ToDateTime(atadate.Substring(0, 4) + "-" + atadate.Substring(4, 2) + "-" + atadate.Substring(6));
            // Fourteen days are added with month rollover (day 25 of a 31-day month gives day 8 of
            // the next), and the result is written back as yyyyMMdd.
            CurrentForm.Items.Item("71").Specific.Value = s1.AddDays(14).ToString("yyyyMMdd");
        }
    }
}
