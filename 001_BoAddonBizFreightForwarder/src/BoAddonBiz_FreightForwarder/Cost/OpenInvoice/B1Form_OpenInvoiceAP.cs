/*
 * Points the open-invoice form base at tables @PELVIVIO_OOIP and @PELVIVIO_OIP1, sets its own form
 * type and .srf file, and leaves the remaining settings to the base class.
 */
using SAPBoAddon;
using SAPbouiCOM;

namespace BoAddonBiz_FreightForwarder.Cost.OpenInvoice
{
    class B1Form_OpenInvoiceAP : B1Form_OpenInvoice
    {
        protected override string MasterTable { get { return "@PELVIVIO_OOIP"; } }

        protected override string SubTable { get { return "@PELVIVIO_OIP1"; } }
        
        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            FormSetting.FormType = "PELVIVIO_OpenInvoiceAP";
            FormSetting.FormFileName = "PELVIVIO_OpenInvoiceAPForm.srf";
            base.FormInfoSetting(FormSetting);
        }
    }
}
