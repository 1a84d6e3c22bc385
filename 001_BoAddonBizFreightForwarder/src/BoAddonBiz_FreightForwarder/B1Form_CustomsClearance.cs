/*
 * Sets up the customs clearance form, a child of a base operation form. It names the form's header
 * and line tables and object code, configures the line matrix, and fills the combo boxes when the
 * form opens. When another form opens it, the code follows that form's ParentUID to the shipment
 * form. In add mode it copies the bill numbers, header values and cargo lines from there. It also
 * sets the package description and presets field "71" to 14 days after the shipment's U_ATA date.
 */
using System;
using System.Collections.Generic;
using System.Data;
using SAPbouiCOM;
using SAPbobsCOM;
using SAPBoAddon;
using BoAddonBiz_FreightForwarder.BusinessBase;
using BoAddonBiz_FreightForwarder.Cost.Bo;

namespace BoAddonBiz_FreightForwarder
{
    [ControlB1Form(IsNew = true, FormType = "PELVIVIO_FF_Clearance")]
    public partial class B1Form_CustomsClearance : B1Form_BaseOperationSon
    {
        public override string FatherField
        {
            get
            {
                return "U_IsClearance"; // 關聯父表領取的欄位
            }
        }

        public override string FatherUDS
        {
            get
            {
                return "OCTC_UID"; // 關聯父表從父表複製來的欄位
            }

        }
        public override string ThisTableName // Form Single Table Name
        {
            get { return "@PELVIVIO_FF_OCTC" ; }
        }
        public override string ThisSubTableName // Form Matrix Table Name
        {
            get { return "@PELVIVIO_FF_CTC1"; }
        }
        public override string ThisSubTableName2 // Form Matrix Table Name
        {
            get { return null; }
        }
        public override string ThisObjectCode
        {
            get { return "PELVIVIO_FF_Clearance"; }
        }

        /// <summary>
        /// Holds the UID that the opening form's ParentUID points to, which is the shipment form.
        /// It is set in InitializeForm only when a parent form is given, and stays empty otherwise.
        /// </summary>
        private string FormUID_OBNO = string.Empty;

        public B1Form_CustomsClearance()
        {
            // Both handlers are attached when the object is built, so they are in place before the
            // form raises any event.
            frm_ChooseFormListEvent += new IB1FormEvents.B1ChooseFormListEventEventHandler(B1Form_CustomsClearance_frm_ChooseFormListEvent);

            frm_ItemEvent += new IB1FormEvents.B1ItemEventEventHandler(B1Form_CustomsClearance_frm_ItemEvent);
        }

        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            // The form type, form file, numbering and matrix options are all filled in before
            // base.FormInfoSetting runs, so the base call receives the complete settings.
            FormSetting.FormType = "PELVIVIO_FF_Clearance";
            FormSetting.FormFileName = "PELVIVIO_FF_CustomsClearanceForm.srf";
            FormSetting.AutoGetObjectNextNumber = true;
            FormSetting.MatrixSetting.MtxUID = "mtx_0";
            FormSetting.MatrixSetting.AutoAddNewLine = true;
            FormSetting.MatrixSetting.MenuAddNewLine = false;
            FormSetting.MatrixSetting.NotAllowNoLineSave = false;
            FormSetting.MatrixSetting.AutoLineKeyCol = "col_12";
            FormSetting.MatrixSetting.AddLineAfterButtonPressed = true;
            FormSetting.MatrixSetting.BeforeSaveDeleteNoValueLine = true;
            FormSetting.MatrixSetting.BeforeSaveFixDbDataSourceData = false;
            FormSetting.MatrixSetting.TableKeyField = "LineId";
            FormSetting.MatrixSetting.TableVisOrder = "VisOrder";
            FormSetting.MatrixSetting.PrimaryLineCol = "col_f";
            FormSetting.MatrixSetting.TableName = "@PELVIVIO_FF_CTC1";

            FormSetting.MatrixSetting.Add();
            base.FormInfoSetting(FormSetting);
        }

        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
            // Each combo box is loaded from a table's code and name columns before
            // base.InitializeForm runs.
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("57"), "DocCurrCod", "CurrName", "OCRN", "DocCurrCod"); //貨幣
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("75"), "Code", "Name", "@PELVIVIO_FF_OTRM", "Code"); //貿易條款
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("77"), "Code", "Name", "@PELVIVIO_FF_BAMD", "Code"); //入關方式
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("69"), "Code", "Name", "@PELVIVIO_FF_PAMD", "Code"); //出關方式
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("879"), "Code", "Name", "@PELVIVIO_FF_QTRT", "Code"); //進項稅別
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("885"), "Code", "Name", "@PELVIVIO_FF_OSTM", "Code"); //銷項稅別
            Utils.InitialMatrixComboBox(SBOCompany, CurrentForm.Items.Item("mtx_0").Specific, "col_20", "Code", "Name", "@PELVIVIO_FF_OSUC"); //關單狀態
            Utils.InitialMatrixComboBox(SBOCompany, CurrentForm.Items.Item("mtx_0").Specific, "col_16", "Code", "Name", "@PELVIVIO_FF_OPRI", null, null, null); //關單優先權
            (CurrentForm.Items.Item("mtx_0").Specific as Matrix).AutoResizeColumns();

            base.InitializeForm(InitPar);
            Matrix_AutoAddLine();

            // This runs only when a parent form is given, before the values below are copied
            // from it.
            if (!string.IsNullOrEmpty(InitPar.FatherFormUID))
                CalculationLagDeclarationDate(InitPar);

            if (!string.IsNullOrEmpty(InitPar.FatherFormUID))
            {
                // FatherFormUID may hold several ';'-separated parts, and only the first names the
                // opening form. That form's ParentUID user data source in turn names the form that
                // holds the shipment header @PELVIVIO_FF_OBNO.
                Form FormSource = SBOApp.Forms.Item(InitPar.FatherFormUID.Split(';')[0]);
                FormUID_OBNO = FormSource.DataSources.UserDataSources.Item("ParentUID").Value;
                Form FatherForm = SBOApp.Forms.Item(FormSource.DataSources.UserDataSources.Item("ParentUID").Value);
                DBDataSource DataOBNO = FatherForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_OBNO");
                DBDataSource DataForm = CurrentForm.DataSources.DBDataSources.Item(ThisTableName);
                // Values are copied only in add mode, so an existing document that is reopened
                // keeps its stored values. The package description below is set in any mode.
                if (CurrentForm.Mode == BoFormMode.fm_ADD_MODE)
                {
                    CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_OCTC").SetValue("U_MainBill", 0, FatherForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_OBNO").GetValue("U_MBLNumber", 0));
                    CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_OCTC").SetValue("U_SplitBill", 0, FatherForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_OBNO").GetValue("U_SBLNumber", 0));
                    // Pairs of field names that differ between the shipment header and this
                    // header, passed to CopyDBDS so those values still carry over.
                    Dictionary<string, string> LOverrideValue = new Dictionary<string, string>()
                    {
                        {"U_TotalAmount", "U_CargoValue"},
                        {"U_TotalNumber", "U_Quantity"},
                        {"U_TotalWeight", "U_GrossWeight"},
                        {"U_TotalNetWeight","U_BillingWeight"}
                    };
                    List<string> UDSMapping = new List<string>()
                    {
                        "U_BaseEntry",
                        "U_BaseSerial",
                        "U_Status",
                        "U_ref1",
                        "U_ref2",
                        "U_Remarks"
                    };
                    Utils.CopyDBDS(DataOBNO, DataForm, null, UDSMapping, LOverrideValue, true);


                    DBDataSource dataOBNO = FatherForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_BNO1");
                    DBDataSource dataForm = CurrentForm.DataSources.DBDataSources.Item(ThisSubTableName);
                    Dictionary<string, string> LOverrideValue2 = new Dictionary<string, string>()
                    {
                        {"U_ProductName","U_CargoName"},
                        {"U_ProducEName","U_CargoEName"}
                    };
                    // All rows of the line data source, including any blank line added earlier,
                    // are removed before the shipment's lines are copied in.
                    dataForm.Clear();
                    Utils.CopyDBDS(dataOBNO, dataForm, null, null, LOverrideValue2);
                    
                    // The contract number is read from the shipment's line source at that source's
                    // current offset, not from its header. It is trimmed and written into this
                    // header at its current offset.
                    DataForm.SetValue("U_ContractNo", DataForm.Offset, dataOBNO.GetValue("U_ConNumber", dataOBNO.Offset).Trim()); 

                    (CurrentForm.Items.Item("mtx_0").Specific as Matrix).LoadFromDataSource();
                }
                // A shipment PackType overwrites the package description only when it is
                // non-empty; an empty one leaves the current value unchanged.
                if (!string.IsNullOrEmpty(FatherForm.DataSources.UserDataSources.Item("PackType").ValueEx))
                {
                    DataForm.SetValue("U_PackageDescription", DataForm.Offset, FatherForm.DataSources.UserDataSources.Item("PackType").ValueEx);
                }
            }


        }

        /// <summary>
        /// Presets edit field "71" to the shipment's U_ATA date plus 14 days. When U_ATA is empty,
        /// the field is left unchanged.
        /// </summary>
        private void CalculationLagDeclarationDate(B1FormInitializePar InitPar)
        {

            // Requires InitPar.FatherFormUID to be set, because it is split without a null check.
            // The first ';' segment names the source form, and that form's ParentUID names the
            // shipment form that holds @PELVIVIO_FF_OBNO.
            string str = SBOAddonBase.Forms.Item(InitPar.FatherFormUID.Split(';')[0]).UniqueID.ToString().Trim();
            str = SBOAddonBase.Forms.Item(str).DataSources.UserDataSources.Item("ParentUID").Value.ToString().Trim();

            DBDataSource oDBDataSource_OBNO = SBOAddonBase.Forms.Item(str).DataSources.DBDataSources.Item("@PELVIVIO_FF_OBNO");


            // U_ATA is read from the shipment header at its current offset and trimmed. An empty
            // value skips the whole calculation.
            string sATA = oDBDataSource_OBNO.GetValue("U_ATA", oDBDataSource_OBNO.Offset).Trim();

            if (!string.IsNullOrEmpty(sATA))
            {
                // The value is expected as yyyyMMdd: four year digits, two month digits, then the
                // day. It is rebuilt with dashes for Convert.ToDateTime. A non-empty value shorter
                // than six characters makes Substring throw.
                string tYear = sATA.Substring(0, 4);
                string tMonth = sATA.Substring(4, 2);
                string tDay = sATA.Substring(6);
                DateTime tDateTime = Convert.ToDateTime(tYear + "-" + tMonth + "-" + tDay);
                // AddDays rolls over month and year ends: for example, day 25 of a 31-day month
                // becomes day 8 of the next month.
                DateTime dt = tDateTime.AddDays(14);
                EditText oEdit = CurrentForm.Items.Item("71").Specific;
                // The result is written back in yyyyMMdd, the same form in which U_ATA was read.
                oEdit.Value = dt.ToString("yyyyMMdd");
            }

        }

    }
}
