/*
 * Runs the Business One form for a port record, bound to the @PELVIVIO_FF_PORT table and loaded
 * from the PELVIVIO_FF_PortForm.srf screen file. The base B1Form drives it through the overrides,
 * which set up the form and check data before a save. The constructor hooks the choose-from-list
 * and form-data events. Picking a country copies its code and names into the port record.
 */
using System;
using SAPbouiCOM;
using SAPbobsCOM;
using SAPBoAddon;
using SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder
{
    partial class B1Form_Port : B1Form
    {

        public B1Form_Port()
        {
            // The handlers are attached in the constructor so they are in place before any event
            // reaches this form.
            this.frm_ChooseFormListEvent += new IB1FormEvents.B1ChooseFormListEventEventHandler(B1Form_Port_frm_ChooseFormListEvent);

            this.frm_FormDataEvent += new IB1FormEvents.B1FormDataEventEventHandler(B1Form_Port_frm_FormDataEvent);
        }

        protected override bool BeforeSaveCheckFormData()
        {
            // Returning false cancels the save, and message "29" is shown instead.
            if (IsPortCodeNull() == true)
            {
                ShowMessageInformation("29");
                return false;
            }
            return true;
        }

        protected override void FormEditModeChange(frmItemEditMode frmEditMode)
        {
        }

        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {

            FormSetting.FormType = "PELVIVIO_FF_Port";
            FormSetting.FormFileName = "PELVIVIO_FF_Port" + "Form.srf";
            // Item "26" stays enabled in find mode, so it can be used to search for ports.
            FormSetting.FormModeSetting.itmFindModeEnable = new string[] { "26" };

        }

        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
        }

        void B1Form_Port_frm_ChooseFormListEvent(B1ChooseFormList pVal, ref bool BubbleEvent)
        {
            DBDataSource oDataSource = null;

            // Only the after-action pass is handled, once the user has made a choice in the list.
            if (pVal.BeforeAction == true)
            {
                return;
            }
            switch (pVal.ChooseFromListUID)
            {
                case "CFL_OCRY":
                    oDataSource = (CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_PORT"));
                    // Values go to the data source's current Offset, the record on screen, and
                    // only the first selected row (index 0) is used.
                    oDataSource.SetValue("U_CountryCode", oDataSource.Offset, pVal.SelectedObjects.GetValue("Code", 0).ToString());
                    oDataSource.SetValue("U_CountryNameC", oDataSource.Offset, pVal.SelectedObjects.GetValue("Name", 0).ToString());
                    oDataSource.SetValue("U_CountryNameE", oDataSource.Offset, pVal.SelectedObjects.GetValue("U_ForeignName", 0).ToString());
                    break;
            }
        }

        private void SetCode()
        {
            SAPbobsCOM.Recordset oRecordset =
                (SAPbobsCOM.Recordset)SBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset);
            // MAX(DocEntry) is read, not MAX(Code); ISNULL gives 0 on an empty table, so the first
            // code is 1 and each code is the DocEntry the new port gets.
            oRecordset.DoQuery("select ISNULL(MAX(DocEntry),0) as NextCode FROM [@PELVIVIO_FF_PORT]");
            var NextCode = 1;
            if (oRecordset.RecordCount > 0)
            {
                // For example, a highest DocEntry of 41 gives code 42.
                NextCode = Convert.ToInt32(oRecordset.Fields.Item("NextCode").Value) + 1;
            }
            CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_PORT").SetValue("Code", 0, NextCode.ToString());
        }
    }
}
