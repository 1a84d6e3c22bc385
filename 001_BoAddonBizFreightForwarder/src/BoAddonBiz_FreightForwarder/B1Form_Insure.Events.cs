/*
 * Limits the insurance form's business partner choose-from-list to type S through
 * Utils.PartnerTypeOnly, for before and after events alike.
 */
using SAPbouiCOM;
using B1AddonBase = SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder
{
    /// <summary>
    /// 运送保险：窗体事件
    /// </summary>
    public partial class B1Form_Insure
    {
        /// <summary>
        /// 投保的业务伙伴（保险公司）只选供应商
        /// </summary>
        void B1Form_Insure_frm_ChooseFormListEvent(B1AddonBase.B1ChooseFormList pVal, ref bool BubbleEvent)
        {
            Utils.PartnerTypeOnly(CurrentForm, pVal, "S");
        }
    }
}
