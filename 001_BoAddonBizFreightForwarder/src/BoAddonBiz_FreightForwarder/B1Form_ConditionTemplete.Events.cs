using SAPbouiCOM;
using SAPBoAddon;
using SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder
{
    partial class B1Form_ConditionTemplete
    {
        /// <summary>
        /// A template form opened in add mode starts as a new template: today's date and one
        /// empty condition line.
        /// </summary>
        private void B1Form_ConditionTemplete_frm_ItemEvent(B1ItemEvent pVal, ref bool BubbleEvent)
        {
            if (!pVal.BeforeAction && pVal.EventType == BoEventTypes.et_FORM_LOAD && CurrentForm.Mode == BoFormMode.fm_ADD_MODE)
            {
                FormEditModeChange(frmItemEditMode.fe_AddMode);
            }
        }
    }
}
