/*
 * Handles the approval-stage form: before button "1" acts, SaveBeforeCheck may cancel the save
 * through BubbleEvent, and after a value is chosen in column col_1 of matrix mtx_0, GetDepartment
 * fills that row.
 */
using SAPbouiCOM;
using SAPBoAddon;
using B1AddonBase = SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder.Approval
{
    /// <summary>
    /// 审批阶段：保存前检查与编号，审批人带出部门
    /// </summary>
    partial class B1Form_ApprovalStages
    {
        private void B1Form_ApprovalStages_frm_ItemEvent(B1AddonBase.B1ItemEvent pVal, ref bool BubbleEvent)
        {
            if (pVal.BeforeAction)
            {
                if (pVal.EventType == BoEventTypes.et_ITEM_PRESSED && pVal.ItemUID == "1") SaveBeforeCheck(pVal.FormUID, ref BubbleEvent);
                return;
            }
            // Row must be positive, since matrix rows count from 1.
            if (pVal.EventType == BoEventTypes.et_COMBO_SELECT && pVal.ItemUID == "mtx_0" && pVal.ColUID == "col_1" && pVal.Row > 0) GetDepartment(pVal.Row);
        }
    }
}
