using SAPbouiCOM;
using B1AddonBase = SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder.Other
{
    public partial class B1Form_Storage_Other
    {
        /// <summary>
        /// The cargo lines are shown one at a time: "Previous" and "Next" move to the neighbouring line
        /// and the line counter follows.
        /// </summary>
        void B1Form_Storage_frm_ItemEvent(B1AddonBase.B1ItemEvent pVal, ref bool BubbleEvent)
        {
            if (pVal.BeforeAction || pVal.EventType != BoEventTypes.et_ITEM_PRESSED) return;
            if (pVal.ItemUID == "Previous" || pVal.ItemUID == "Next")
                CargoCurrentOffset = Utils.MoveLine(CurrentForm, pVal.ItemUID, ThisSubTableName, CargoCurrentOffset, "CargoLine", "CargoTal");
        }

        /// <summary>
        /// A loaded storage record starts at its first cargo line.
        /// </summary>
        void B1Form_Storage_frm_FormDataEvent(B1AddonBase.B1BusinessObjectInfo BusinessObjectInfo, ref bool BubbleEvent)
        {
            if (BusinessObjectInfo.BeforeAction || !BusinessObjectInfo.ActionSuccess || BusinessObjectInfo.EventType != BoEventTypes.et_FORM_DATA_LOAD) return;
            CargoCurrentOffset = 0;
            Utils.ShowDBDSNum(CurrentForm, ThisSubTableName, CargoCurrentOffset, "CargoLine", "CargoTal");
        }
    }
}
