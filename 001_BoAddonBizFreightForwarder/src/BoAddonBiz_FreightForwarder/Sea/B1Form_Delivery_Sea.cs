/*
 * Sets up a sea-freight delivery form over the @PELVIVIO_SE_ODLV table, with both sub table names
 * null and a link to its parent through U_IsDelivery and ODLV_UID. When a new delivery is opened
 * from a father form, initialization fills a cargo combo box from the @PELVIVIO_SE_BNO1 lines of
 * the father's own parent form and preselects the first cargo. SelectCargo then copies the chosen
 * cargo line's size, quantity, volume, weights, packing and type into the delivery header. Both
 * methods find the cargo form through two hops: first the father form, then the form named by the
 * father's ParentUID user data source.
 */
using System;
using System.Linq;
using System.Windows.Forms;
using System.Data;

using SAPbouiCOM;
using BoAddonBiz_FreightForwarder;
using BoAddonBiz_FreightForwarder.BusinessBase;
using SAPBoAddon;


namespace BoAddonBiz_FreightForwarder.Sea
{
    /// <summary>
    ///     配送
    /// </summary>
    [ControlB1Form(IsNew = true, FormType = "PELVIVIO_SE_Deliver")]
    public partial class B1Form_Delivery_Sea :B1Form_BaseOperationSon
    {
        public override string ThisSubTableName
        {
            get { return null; }
        }

        public override string ThisSubTableName2
        {
            get { return null; }
        }
        public override string FatherField
        {
            get
            {
                return "U_IsDelivery";
            }
        }
        public override string FatherUDS
        {
            get
            {
                return "ODLV_UID";
            }
        }
        public override string ThisTableName
        {
            get { return "@PELVIVIO_SE_ODLV"; }
        }
        public override string ThisObjectCode
        {
            get { return "PELVIVIO_SE_Deliver"; }
        }

        public B1Form_Delivery_Sea()
        {
            this.frm_ChooseFormListEvent += new IB1FormEvents.B1ChooseFormListEventEventHandler(B1Form_Delivery_frm_ChooseFormListEvent);
            this.frm_ItemEvent += new IB1FormEvents.B1ItemEventEventHandler(B1Form_Delivery_frm_ItemEvent);
        }

        /// <summary>
        /// Sets the form type and layout file, then lets the base class apply its own settings.
        /// </summary>
        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            FormSetting.FormType = "PELVIVIO_SE_Deliver";
            FormSetting.FormFileName = "PELVIVIO_SE_DeliverForm.srf";
            base.FormInfoSetting(FormSetting);
        }

        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
            // Fills combo 95 from @PELVIVIO_FF_OPRI rows whose U_Type is Number or Pack, using
            // Code as the value and Name as the description.
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("95"), "Code", "Name", "@PELVIVIO_FF_OPRI", "Code", null, "U_Type = N'Number' OR U_Type = N'Pack'", true, false, true);

            base.InitializeForm(InitPar);
            // Cargo prefill runs only for a new document opened from a father form.
            if (!string.IsNullOrEmpty(InitPar.FatherFormUID) && CurrentFormEx.Mode == BoFormMode.fm_ADD_MODE)
            {
                // Weight starts at "0", so it still has a value when the cargo form has no lines.
                CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_Weight",0,"0");

                // FatherFormUID can hold several ';'-separated parts, and only the first is used:
                // for example, "F_12;x" gives "F_12".
                SAPbouiCOM.Form FatherForm = SBOApp.Forms.Item(InitPar.FatherFormUID.Split(';')[0]);
                SAPbouiCOM.Form libForm = SBOApp.Forms.Item(FatherForm.DataSources.UserDataSources.Item("ParentUID").Value);
                SAPbouiCOM.ComboBox cmb = CurrentForm.Items.Item("1000006").Specific;

                // Each cargo line becomes one combo entry, with its LineId as the value and its
                // cargo name as the description.
                for (int i = 0; i < libForm.DataSources.DBDataSources.Item("@PELVIVIO_SE_BNO1").Size; i++)
                {
                    cmb.ValidValues.Add(libForm.DataSources.DBDataSources.Item("@PELVIVIO_SE_BNO1").GetValue("LineId", i).Trim(), libForm.DataSources.DBDataSources.Item("@PELVIVIO_SE_BNO1").GetValue("U_CargoName", i).Trim());
                }
                // With no cargo lines nothing is selected, and the cargo fields stay empty apart
                // from the zero weight.
                if (cmb.ValidValues.Count > 0)
                {
                    cmb.Select(0, BoSearchKey.psk_Index);
                    SelectCargo();
                }
            }
        }

        /// <summary>
        /// Here the father form is found through the current form's own ParentUID user data source,
        /// so that source must already be set when this runs.
        /// </summary>
        private void SelectCargo()
        {
            CurrentForm.Freeze(true);
            SAPbouiCOM.ComboBox cmb = CurrentForm.Items.Item("1000006").Specific;
            string lineID = cmb.Value.Trim();
            CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_BaseLine", 0, lineID);

            SAPbouiCOM.Form FatherForm = SBOApp.Forms.Item(CurrentForm.DataSources.UserDataSources.Item("ParentUID").Value);
            SAPbouiCOM.Form ODLVForm = SBOApp.Forms.Item(FatherForm.DataSources.UserDataSources.Item("ParentUID").Value);

            SAPbouiCOM.DBDataSource ds = ODLVForm.DataSources.DBDataSources.Item("@PELVIVIO_SE_BNO1");
            for (int i = 0; i < ds.Size; i++)
            {
                // LineId values are trimmed before comparing, and the first matching line wins
                // because of the break.
                if (ds.GetValue("LineId", i).Trim() == lineID)
                {
                    CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_CargoSize", 0, ds.GetValue("U_CargoSize", i));
                    CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_CargoQuantity", 0, ds.GetValue("U_Quantity", i));
                    CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_TotalVolumn", 0, ds.GetValue("U_Volume", i));
                    CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_EstimateGross", 0, ds.GetValue("U_GrossWeight", i));
                    CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_Weight", 0, ds.GetValue("U_BillingWeight", i));
                    CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_PackagedForm", 0, ds.GetValue("U_PackForm", i));
                    CurrentForm.DataSources.DBDataSources.Item(ThisTableName).SetValue("U_CargoType", 0, ds.GetValue("U_CargoType", i));

                    break;
                }
            }
            // If no line matches, only U_BaseLine has changed.
            CurrentForm.Freeze(false);
        }
    }
}
