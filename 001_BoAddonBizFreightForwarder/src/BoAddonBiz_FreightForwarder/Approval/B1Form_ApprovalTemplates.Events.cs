/*
 * Handles the approval-template form. Before button "1" acts, SaveBeforeCheck may cancel the save.
 * Choosing a value in col_1 of mtx_1 fills that row's department through GetDepartment. Choosing a
 * stage in matrix mtx_3 writes the chosen U_AppCode into that row of @PELVIVIO_WTM2 and marks the
 * form as changed.
 */
using SAPbouiCOM;
using SAPBoAddon;
using B1AddonBase = SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder.Approval
{
    /// <summary>
    /// 审批模板：保存前检查与编号，发起人带出部门，选择审批阶段
    /// </summary>
    internal partial class B1Form_ApprovalTemplates
    {
        private void B1Form_ApprovalTemplates_frm_ItemEvent(B1AddonBase.B1ItemEvent pVal, ref bool BubbleEvent)
        {
            if (pVal.BeforeAction)
            {
                if (pVal.EventType == BoEventTypes.et_ITEM_PRESSED && pVal.ItemUID == "1") SaveBeforeCheck(pVal.FormUID, ref BubbleEvent);
                return;
            }
            if (pVal.EventType == BoEventTypes.et_COMBO_SELECT && pVal.ItemUID == "mtx_1" && pVal.ColUID == "col_1" && pVal.Row > 0) GetDepartment(pVal.Row);
        }

        private void B1Form_ApprovalTemplates_frm_ChooseFormListEvent(B1AddonBase.B1ChooseFormList pVal, ref bool BubbleEvent)
        {
            // Only a completed choice on matrix mtx_3 with a selection is handled; only the first
            // chosen row is used.
            if (pVal.BeforeAction || pVal.SelectedObjects == null || pVal.ItemUID != "mtx_3") return;
            Matrix m = CurrentForm.Items.Item("mtx_3").Specific;
            DBDataSource db = CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_WTM2");
            // Flushing first keeps values typed in other rows, because LoadFromDataSource redraws
            // the whole matrix from the data source. pVal.Row counts from 1, so matrix row 3
            // writes data-source offset 2.
            m.FlushToDataSource();
            //阶段按名称引用
            db.SetValue("U_WstCode", pVal.Row - 1, pVal.SelectedObjects.GetValue("U_AppCode", 0).ToString());
            db.SetValue("U_WstName", pVal.Row - 1, pVal.SelectedObjects.GetValue("U_AppCode", 0).ToString());
            m.LoadFromDataSource();
            // A form in OK mode is moved to update mode so that the new stage can be saved with
            // Update.
            if (CurrentForm.Mode == BoFormMode.fm_OK_MODE) CurrentForm.Mode = BoFormMode.fm_UPDATE_MODE;
        }
    }
}
