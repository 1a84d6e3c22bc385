using System.Threading;
using SAPbouiCOM;
using SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder.ObjectFind
{
    partial class B1Form_ObjectFind
    {
        /// <summary>
        /// Ticking "find" or "display" on a field changes the search; "1" saves the choice for the
        /// user (on its own thread, which Save ends) and builds the search-condition form from it.
        /// </summary>
        void B1Form_ObjectFind_frm_ItemEvent(B1ItemEvent pVal, ref bool BubbleEvent)
        {
            if (pVal.BeforeAction) return;
            if (pVal.EventType == BoEventTypes.et_ITEM_PRESSED && pVal.ItemUID == "Grid" && pVal.Row >= 0 && (pVal.ColUID == "IsFind" || pVal.ColUID == "IsDisplay"))
            {
                UIChanged(pVal.ItemUID, pVal.ColUID, pVal.Row);
            }
            if (pVal.EventType == BoEventTypes.et_ITEM_PRESSED && pVal.ItemUID == "1")
            {
                thread = new Thread(Save);
                thread.Start();
                thread.Join();
                CurrentForm.Close();
                CreateFindForm(oFind.Lines.Tables, oFind.Lines.Wherefields);
                B1Form_ConditionForm.Find = oFind;
            }
        }
    }
}
