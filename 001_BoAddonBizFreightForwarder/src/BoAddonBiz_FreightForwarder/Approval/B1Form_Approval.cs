/*
 * Attaches the add-on to form type 198 and registers an item-event handler; saving is never
 * blocked and nothing extra is set up.
 */
using SAPBoAddon;
using SAPbobsCOM;
using SAPbouiCOM;


namespace BoAddonBiz_FreightForwarder.Approval
{
    partial class B1Form_Approval : B1Form
    {
        public B1Form_Approval()
        {
            frm_ItemEvent += new IB1FormEvents.B1ItemEventEventHandler(B1Form_Approval_frm_ItemEvent);
        }
        protected override bool BeforeSaveCheckFormData()
        {
            return true;
        }

        protected override void FormEditModeChange(frmItemEditMode frmEditMode)
        {
        }

        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            // Only the form type is set here, with no form file name.
            FormSetting.FormType = "198";
        }

        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
        }
    }
}
