/*
 * Minimal form shell for the object-find condition form. It sets its form type and .srf file,
 * accepts every save, and leaves mode changes and initialization empty.
 */
using System.Windows.Forms;
using SAPbouiCOM;
using SAPbobsCOM;
namespace BoAddonBiz_FreightForwarder.ObjectFind
{
    partial class B1Form_ConditionForm:SAPBoAddon.B1Form
    {
        /// <summary>
        /// Static, so one ObjectFind value is shared by all instances of this form.
        /// </summary>
        public static ObjectFind Find { get; set; }
        public B1Form_ConditionForm()
            : base()
        {
            this.frm_ItemEvent += new SAPBoAddon.IB1FormEvents.B1ItemEventEventHandler(B1Form_ConditionForm_frm_ItemEvent);
            this.frm_AddonEvent += B1Form_ConditionForm_frm_AddonEvent;
        }

        protected override bool BeforeSaveCheckFormData()
        {
            return true;
        }

        protected override void FormEditModeChange(SAPBoAddon.frmItemEditMode frmEditMode)
        {
        }

        /// <summary>
        /// Writes to base.FormSetting instead of the passed setting and does not call the base
        /// method.
        /// </summary>
        protected override void FormInfoSetting(SAPBoAddon.B1FormSetting FormSetting)
        {
            base.FormSetting.FormType = "PELVIVIO_ObjectFind";
            base.FormSetting.FormFileName = "PELVIVIO_ConditionForm.srf";
        }

        protected override void InitializeForm(SAPBoAddon.B1FormInitializePar InitPar)
        {
        }
    }
}
