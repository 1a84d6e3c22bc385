using SAPbouiCOM;
using B1AddonBase = SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder.Sea
{
    public partial class B1Form_Declaration_Sea
    {
        /// <summary>
        /// As on the other steps of the job: the partner lists offer suppliers only.
        /// </summary>
        void B1Form_Declaration_frm_ChooseFormListEvent(B1AddonBase.B1ChooseFormList pVal, ref bool BubbleEvent)
        {
            Utils.PartnerTypeOnly(CurrentForm, pVal, "S");
        }
    }
}
