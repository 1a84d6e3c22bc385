/*
 * Covers two rules for the import customs form: a goods line total is recomputed when col_14 or
 * col_15 changes, and business partner choices are limited to type S.
 */
using SAPbouiCOM;
using B1AddonBase = SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder
{
    /// <summary>
    /// 进口报关：窗体事件
    /// </summary>
    public partial class B1Form_CustomsClearance
    {
        /// <summary>
        /// 商品行的数量、单价改变后重算总价
        /// </summary>
        void B1Form_CustomsClearance_frm_ItemEvent(B1AddonBase.B1ItemEvent pVal, ref bool BubbleEvent)
        {
            // Row > 0 keeps the recalculation to data rows, and only changed cells after the
            // action trigger it.
            if (!pVal.BeforeAction && pVal.ItemUID == "mtx_0" && (pVal.ColUID == "col_14" || pVal.ColUID == "col_15") && pVal.ItemChanged && pVal.Row > 0)
            {
                Utils.CalcLineTotal(CurrentForm, "mtx_0", ThisSubTableName, pVal.Row);
            }
        }

        /// <summary>
        /// 报关的业务伙伴（报关行）只选供应商
        /// </summary>
        void B1Form_CustomsClearance_frm_ChooseFormListEvent(B1AddonBase.B1ChooseFormList pVal, ref bool BubbleEvent)
        {
            // No phase filter is applied here: both before and after events reach PartnerTypeOnly.
            Utils.PartnerTypeOnly(CurrentForm, pVal, "S");
        }
    }
}
