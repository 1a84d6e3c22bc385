/*
 * Binds a B1Form subclass to form type "188" and leaves every lifecycle hook empty; save checks
 * always pass.
 */
using SAPbouiCOM;
using SAPbobsCOM;
using System.Windows.Forms;
using SAPBoAddon;

namespace BoAddonBiz_FreightForwarder
{
    public class B1Form_SysSendMessage: B1Form
    {
        public B1Form_SysSendMessage()
        {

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
            // No form file name is set, only the form type.
            FormSetting.FormType = "188";
        }

        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
            
        }
    }
}
