/*
 * Handles the approval-step form: before button "1" acts, SaveBeforeCheck may cancel it through
 * BubbleEvent; after a successful data event, an added record sends its request through Request
 * and an updated record calls Reply.
 */
using SAPbouiCOM;
using SAPBoAddon;
using B1AddonBase = SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder.Approval
{
    /// <summary>
    /// 审批进度：新增后发送审批请求，审批人更新后回复（批准/拒绝）
    /// </summary>
    partial class B1Form_ApprovalStep
    {
        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
            //下拉值由发起审批时按当前单据加入
        }

        private void B1Form_ApprovalStep_frm_ItemEvent(B1AddonBase.B1ItemEvent pVal, ref bool BubbleEvent)
        {
            if (pVal.BeforeAction && pVal.EventType == BoEventTypes.et_ITEM_PRESSED && pVal.ItemUID == "1") SaveBeforeCheck(pVal.FormUID, ref BubbleEvent);
        }

        private void B1Form_ApprovalMessage_frm_FormDataEvent(B1AddonBase.B1BusinessObjectInfo BusinessObjectInfo, ref bool BubbleEvent)
        {
            // Before-action and failed data events return here, so no request or reply is sent for
            // a record that was not stored.
            if (BusinessObjectInfo.BeforeAction || !BusinessObjectInfo.ActionSuccess) return;
            if (BusinessObjectInfo.EventType == BoEventTypes.et_FORM_DATA_ADD) Request(BusinessObjectInfo.FormUID);
            else if (BusinessObjectInfo.EventType == BoEventTypes.et_FORM_DATA_UPDATE) Reply();
        }
    }
}
