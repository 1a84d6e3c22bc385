using SAPbouiCOM;
using SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder
{
    public partial class B1Form_SurveyForm
    {
        /// <summary>
        /// Clicking a record of the list makes it the current line of the document that opened it.
        /// </summary>
        private void B1Form_SurveyForm_frm_ItemEvent(B1ItemEvent pVal, ref bool BubbleEvent)
        {
            if (!pVal.BeforeAction && pVal.EventType == BoEventTypes.et_CLICK && pVal.ItemUID == "Grid" && pVal.Row >= 0)
            {
                SetParentSelectRow(CurrentForm, pVal.Row);
            }
        }
    }
}
