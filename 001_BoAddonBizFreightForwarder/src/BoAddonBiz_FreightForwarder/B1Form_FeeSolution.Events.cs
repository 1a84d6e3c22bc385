using SAPbouiCOM;
using SAPBoAddon;
using SAPBoAddon.B1AddonBase;
using B1Assistant = SAPBoAddon.B1Assistant;

namespace BoAddonBiz_FreightForwarder
{
    partial class B1Form_FeeSolution
    {
        /// <summary>
        /// A scheme form opened in add mode starts as a new scheme: today's date and one fee line.
        /// </summary>
        void B1Form_FeeScenario_frm_ItemEvent(B1ItemEvent pVal, ref bool BubbleEvent)
        {
            if (!pVal.BeforeAction && pVal.EventType == BoEventTypes.et_FORM_LOAD && CurrentForm.Mode == BoFormMode.fm_ADD_MODE)
            {
                FormEditModeChange(frmItemEditMode.fe_AddMode);
            }
        }

        /// <summary>
        /// The fee item chosen in a fee line gives the line its item code and name.
        /// </summary>
        void B1Form_FeeScenario_frm_ChooseFormListEvent(B1ChooseFormList pVal, ref bool BubbleEvent)
        {
            if (pVal.BeforeAction || pVal.SelectedObjects == null) return;
            if (pVal.ItemUID == "mtx_1")
            {
                Matrix m1 = CurrentForm.Items.Item("mtx_1").Specific;
                DBDataSource fee = CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_FEE1");
                m1.FlushToDataSource();
                fee.SetValue("U_ItemCode", pVal.Row - 1, pVal.SelectedObjects.GetValue("ItemCode", 0).ToString());
                fee.SetValue("U_ItemName", pVal.Row - 1, pVal.SelectedObjects.GetValue("ItemName", 0).ToString());
                m1.LoadFromDataSource();
            }
        }

        /// <summary>
        /// Removes the selected fee line and the condition lines that belong to it.
        /// </summary>
        private void DeleteRow()
        {
            if (CurrentForm.Mode == BoFormMode.fm_FIND_MODE) return;
            Matrix m1 = CurrentForm.Items.Item("mtx_1").Specific;
            Matrix m2 = CurrentForm.Items.Item("mtx_2").Specific;
            int r = m1.GetNextSelectedRow();
            if (r <= 0)
            {
                SBOApp.MessageBox("请选择要删除的费用项。");
                return;
            }
            dynamic cell = m1.GetCellSpecific("col_f", r);
            string feeItemID = cell.Value;
            for (int i = m2.RowCount; i >= 1; i--)
            {
                cell = m2.GetCellSpecific("col_lineid", i);
                if (cell.Value == feeItemID)
                    B1Assistant.Matrix.DeleteRowAndDbdsLine(CurrentForm, "@PELVIVIO_FF_FEE2", "Lineid", "mtx_2", "col_f", i);
            }
            B1Assistant.Matrix.DeleteRowAndDbdsLine(CurrentForm, "@PELVIVIO_FF_FEE1", "LineId", "mtx_1", "col_f", r);
        }
    }
}
