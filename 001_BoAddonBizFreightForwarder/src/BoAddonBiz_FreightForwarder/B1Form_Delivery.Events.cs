/*
 * Holds two delivery-form handlers. Choosing in combo 1000006 runs SelectCargo after the action,
 * and every choose-from-list event is passed to Utils.PartnerTypeOnly with type S.
 */
using SAPbouiCOM;
using B1AddonBase = SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder
{
    /// <summary>
    /// 送货：窗体事件
    /// </summary>
    public partial class B1Form_Delivery
    {
        /// <summary>
        /// 选另一条货物明细时带出该行货物
        /// </summary>
        void B1Form_Delivery_frm_ItemEvent(B1AddonBase.B1ItemEvent pVal, ref bool BubbleEvent)
        {
            if (!pVal.BeforeAction && pVal.EventType == BoEventTypes.et_COMBO_SELECT && pVal.ItemUID == "1000006")
            {
                SelectCargo();
            }
        }

        /// <summary>
        /// 送货的业务伙伴只选供应商
        /// </summary>
        void B1Form_Delivery_frm_ChooseFormListEvent(B1AddonBase.B1ChooseFormList pVal, ref bool BubbleEvent)
        {
            // No phase filter is applied here: both before and after events reach PartnerTypeOnly.
            Utils.PartnerTypeOnly(CurrentForm, pVal, "S");
        }
    }
}
