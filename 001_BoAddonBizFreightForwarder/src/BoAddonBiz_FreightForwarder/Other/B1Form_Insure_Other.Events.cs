using SAPbouiCOM;
using B1AddonBase = SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder.Other
{
    public partial class B1Form_Insure_Other
    {
        /// <summary>
        /// A changed premium % (item "52") or cargo value (item "49") recomputes the insured amount ("53").
        /// </summary>
        void B1Form_Insure_frm_ItemEvent(B1AddonBase.B1ItemEvent pVal, ref bool BubbleEvent)
        {
            if (pVal.BeforeAction || pVal.EventType != BoEventTypes.et_VALIDATE) return;
            if ((pVal.ItemUID == "52" || pVal.ItemUID == "49") && pVal.ItemChanged)
            {
                CalculationAmountInsured();
            }
        }

        /// <summary>
        /// As on the other steps of the job: the partner lists offer suppliers only.
        /// </summary>
        void B1Form_Insure_frm_ChooseFormListEvent(B1AddonBase.B1ChooseFormList pVal, ref bool BubbleEvent)
        {
            Utils.PartnerTypeOnly(CurrentForm, pVal, "S");
        }
    }
}
