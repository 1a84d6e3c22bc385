using SAPbouiCOM;
using SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder.AddonPrint
{
    partial class B1Form_SelectPrintTemplate
    {
        /// <summary>
        /// Clicking a template chooses it (Print shows for a server template only); Print sends it
        /// to the print service; "1" prints it with the client's print settings.
        /// </summary>
        private void B1Form_SelectPrintTemplate_frm_ItemEvent(B1ItemEvent pVal, ref bool BubbleEvent)
        {
            if (!pVal.BeforeAction && pVal.EventType == BoEventTypes.et_CLICK && pVal.ItemUID == "Grid" && pVal.Row >= 0)
            {
                SelectedRow(pVal.Row);
            }
            if (!pVal.BeforeAction && pVal.EventType == BoEventTypes.et_ITEM_PRESSED && pVal.ItemUID == "Print")
            {
                Printing();
            }
            if (pVal.BeforeAction && pVal.EventType == BoEventTypes.et_ITEM_PRESSED && pVal.ItemUID == "1")
            {
                Grid dg = CurrentForm.Items.Item("Grid").Specific;
                if (dg.Rows.SelectedRows.Count > 0) SelectGridRow();
            }
        }
    }
}
