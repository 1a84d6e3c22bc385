using SAPbouiCOM;
using B1AddonBase = SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder.Other
{
    public partial class B1Form_Delivery_Other
    {
        /// <summary>
        /// Choosing another cargo line of the job (combo "1000006") copies that line in.
        /// </summary>
        void B1Form_Delivery_frm_ItemEvent(B1AddonBase.B1ItemEvent pVal, ref bool BubbleEvent)
        {
            if (!pVal.BeforeAction && pVal.EventType == BoEventTypes.et_COMBO_SELECT && pVal.ItemUID == "1000006")
            {
                SelectCargo();
            }
        }

        /// <summary>
        /// As on the other steps of the job: the partner lists offer suppliers only.
        /// </summary>
        void B1Form_Delivery_frm_ChooseFormListEvent(B1AddonBase.B1ChooseFormList pVal, ref bool BubbleEvent)
        {
            Utils.PartnerTypeOnly(CurrentForm, pVal, "S");
        }
    }
}
