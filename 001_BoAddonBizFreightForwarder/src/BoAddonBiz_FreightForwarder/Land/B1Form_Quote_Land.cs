/*
 * Defines the land-transport version of the quote form on top of the shared quote base class. It
 * gives the base land-specific user table names and land target object names, and sets the form
 * type and layout file used to build the form. The constructor hooks item and choose-from-list
 * events; the choose handler limits partner choice to customers.
 */
using SAPbouiCOM;
using SAPBoAddon;
using SAPBoAddon.B1AddonBase;
using System;
using BoAddonBiz_FreightForwarder.BusinessBase;


namespace BoAddonBiz_FreightForwarder.Land
{
    [ControlB1Form(IsNew = true, FormType = "PELVIVIO_LN_Quote")]
    public partial class B1Form_Quote_Land : B1Form_Quote_Base
    {
        #region Define B1Form_Quote_Land Object
        /// <summary>
        /// Each override gives the base class the land user table name in place of its own; the
        /// leading @ is SAP Business One's prefix for user-defined tables.
        /// </summary>
        protected override string PELVIVIO_OQOT { get { return "@PELVIVIO_LN_OQOT"; } }
        protected override string PELVIVIO_QOT1 { get { return "@PELVIVIO_LN_QOT1"; } }
        protected override string PELVIVIO_QOT2 { get { return "@PELVIVIO_LN_QOT2"; } }
        protected override string PELVIVIO_QOT3 { get { return "@PELVIVIO_LN_QOT3"; } }
        protected override string PELVIVIO_QOT4 { get { return "@PELVIVIO_LN_QOT4"; } }
        protected override string PELVIVIO_QOT5 { get { return "@PELVIVIO_LN_QOT5"; } }
        protected override string PELVIVIO_QOT6 { get { return "@PELVIVIO_LN_QOT6"; } }
        protected override string PELVIVIO_QOT7 { get { return "@PELVIVIO_LN_QOT7"; } }
        /// <summary>
        /// Names of the land delegate and sales order objects, returned to the base through these
        /// overrides.
        /// </summary>
        protected override string Target_Delegate_Object { get { return "PELVIVIO_LN_Delegate"; } }
        protected override string Target_SalesOrder_Object { get { return "PELVIVIO_LN_SalesOrder"; } }
        #endregion

        public B1Form_Quote_Land()
        {
            // Handlers are attached in the constructor, so they are in place before the form
            // raises any event.
            frm_ItemEvent += new IB1FormEvents.B1ItemEventEventHandler(B1Form_Quote_Land_frm_ItemEvent);
            frm_ChooseFormListEvent += new IB1FormEvents.B1ChooseFormListEventEventHandler(B1Form_Quote_Land_frm_ChooseFormListEvent);
        }

        void B1Form_Quote_Land_frm_ItemEvent(B1ItemEvent pVal, ref bool BubbleEvent)
        {
        }

        void B1Form_Quote_Land_frm_ChooseFormListEvent(B1ChooseFormList pVal, ref bool BubbleEvent)
        {
            // Before the list opens: a quote's partner list offers customers only.
            Utils.PartnerTypeOnly(CurrentForm, pVal, "C");
        }

        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            FormSetting.FormType = "PELVIVIO_LN_Quote";
            FormSetting.FormFileName = "PELVIVIO_LN_Quote" + "Form.srf";
            // Form type and layout file are set before the base call so the base setting sees the
            // land values; the file name resolves to "PELVIVIO_LN_QuoteForm.srf".
            base.FormInfoSetting(FormSetting);
        }
    }
}
