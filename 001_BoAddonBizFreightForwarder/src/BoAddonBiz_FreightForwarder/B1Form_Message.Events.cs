using SAPbouiCOM;
using SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder
{
    public partial class B1Form_Message
    {
        /// <summary>
        /// "Search" lists the employees whose job title holds the text of item 3; "1" sends the
        /// message to the employee chosen in the grid, and stays on the form when nothing was sent.
        /// </summary>
        private void B1Form_Message_frm_ItemEvent(B1ItemEvent pVal, ref bool BubbleEvent)
        {
            if (pVal.EventType != BoEventTypes.et_ITEM_PRESSED) return;
            if (!pVal.BeforeAction && pVal.ItemUID == "Search")
            {
                Search();
            }
            if (pVal.BeforeAction && pVal.ItemUID == "1")
            {
                BubbleEvent = Send();
            }
        }
    }
}
