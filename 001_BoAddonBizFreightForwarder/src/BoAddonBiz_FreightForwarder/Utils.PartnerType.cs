/*
 * Filters a business partner choose-from list so it lists only partners whose CardType equals the
 * cardType passed in.
 */
using SAPbouiCOM;
using B1AddonBase = SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder
{
    partial class Utils
    {
        /// <summary>
        /// 选择业务伙伴之前：列表只列出该类型的业务伙伴（C 客户，S 供应商）
        /// </summary>
        /// <param name="form">窗体</param>
        /// <param name="pVal">选择列表事件</param>
        /// <param name="cardType">业务伙伴类型</param>
        public static void PartnerTypeOnly(Form form, B1AddonBase.B1ChooseFormList pVal, string cardType)
        {
            // Runs only in the before-action pass, so the condition is in place before the list is
            // shown.
            if (!pVal.BeforeAction) return;
            ChooseFromList cfl = form.ChooseFromLists.Item(pVal.ChooseFromListUID);
            // Lists of any other object type are left unchanged.
            if (cfl.ObjectType != "2") return;
            Conditions cons = new Conditions();
            Condition con = cons.Add();
            con.Alias = "CardType";
            con.CondVal = cardType;
            con.Operation = BoConditionOperation.co_EQUAL;
            cfl.SetConditions(cons);
        }
    }
}
