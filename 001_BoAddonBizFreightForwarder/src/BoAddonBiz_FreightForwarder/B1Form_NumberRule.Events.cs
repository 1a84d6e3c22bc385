using SAPbouiCOM;
using SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder
{
    public partial class B1Form_NumberRule
    {
        /// <summary>
        /// The lines shown are the rule of the code in the user data source "Code" (put there by the
        /// document-number settings). Before "1" saves them, that rule is read into the header, so
        /// the client updates that rule with these lines; a code not saved yet is refused.
        /// </summary>
        private void B1Form_NumberRule_frm_ItemEvent(B1ItemEvent pVal, ref bool BubbleEvent)
        {
            if (pVal.BeforeAction && pVal.EventType == BoEventTypes.et_ITEM_PRESSED && pVal.ItemUID == "1" && CurrentForm.Mode == BoFormMode.fm_UPDATE_MODE)
            {
                DBDataSource head = CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_ONNM");
                Conditions conditions = new Conditions();
                Condition condition = conditions.Add();
                condition.Alias = "Code";
                condition.Operation = BoConditionOperation.co_EQUAL;
                condition.CondVal = CurrentForm.DataSources.UserDataSources.Item("Code").Value.Trim();
                head.Query(conditions);
                if (head.Size == 0)
                {
                    SBOApp.StatusBar.SetText("请先保存订单编号设置，再设置其编号规则。", BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Error);
                    BubbleEvent = false;
                }
            }
        }
    }
}
