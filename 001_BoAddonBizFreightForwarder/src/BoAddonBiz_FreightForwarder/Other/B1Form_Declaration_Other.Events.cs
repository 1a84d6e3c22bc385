using SAPbouiCOM;
using B1AddonBase = SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder.Other
{
    public partial class B1Form_Declaration_Other
    {
        /// <summary>
        /// A changed quantity or price of a goods line recomputes its total.
        /// </summary>
        void B1Form_Declaration_frm_ItemEvent(B1AddonBase.B1ItemEvent pVal, ref bool BubbleEvent)
        {
            if (pVal.BeforeAction || pVal.ItemUID != "mtx_0" || pVal.Row <= 0 || !pVal.ItemChanged) return;
            if (pVal.ColUID == "col_14" || pVal.ColUID == "col_15")
            {
                Utils.CalcLineTotal(CurrentForm, "mtx_0", "@PELVIVIO_OR_ATC1", pVal.Row);
            }
        }

        /// <summary>
        /// As on the other steps of the job: the partner lists offer suppliers only.
        /// </summary>
        void B1Form_Declaration_frm_ChooseFormListEvent(B1AddonBase.B1ChooseFormList pVal, ref bool BubbleEvent)
        {
            Utils.PartnerTypeOnly(CurrentForm, pVal, "S");
        }
    }
}
