/*
 * Opens the approval progress for a system message. After a link press in matrix "6" on the column
 * titled 单据编码, the cell's value is searched for in a newly loaded approval-step form.
 */
using SAPbouiCOM;
using SAPBoAddon;
using B1AddonBase = SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder.Approval
{
    /// <summary>
    /// 系统消息窗体：审批请求消息的“单据编码”链接打开审批进度，由审批人回复
    /// </summary>
    partial class B1Form_Approval
    {
        private void B1Form_Approval_frm_ItemEvent(B1AddonBase.B1ItemEvent pVal, ref bool BubbleEvent)
        {
            // Row must be positive because matrix rows count from 1; presses on other items or on
            // other event types are ignored.
            if (pVal.BeforeAction || pVal.EventType != BoEventTypes.et_MATRIX_LINK_PRESSED || pVal.ItemUID != "6" || pVal.Row <= 0) return;
            Matrix matrix = CurrentForm.Items.Item("6").Specific;
            Column column = matrix.Columns.Item(pVal.ColUID);
            if (column.Title.Trim() != "单据编码") return;
            string docEntry = ((EditText)column.Cells.Item(pVal.Row).Specific).Value.Trim();
            //按审批单号打开审批进度
            Form oForm = SAPBoAddon.B1Assistant.Form.LoadToSBOApplciation(System.Windows.Forms.Application.StartupPath + @"\Form\PELVIVIO_ApprovalStepForm.srf", "", true, -1);
            oForm.Mode = BoFormMode.fm_FIND_MODE;
            ((EditText)oForm.Items.Item("3").Specific).Value = docEntry;
            // The form is put in find mode and its field "3" is filled before button "1" is
            // clicked, so the click runs the search for that document.
            oForm.Items.Item("1").Click(BoCellClickType.ct_Regular);
        }
    }
}
