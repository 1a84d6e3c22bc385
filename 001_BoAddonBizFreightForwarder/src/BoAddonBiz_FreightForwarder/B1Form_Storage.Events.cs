/*
 * Drives the storage screen. CargoCurrentOffset is shared by the Previous/Next/Survey buttons and
 * by loading, which resets it to 0 and refreshes the CargoLine/CargoTal labels. Choosing a
 * deliverer copies the partner's code and name into the current line. A successful add or update
 * then calls UpdateBO.
 */
using SAPbouiCOM;
using B1AddonBase = SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder
{
    /// <summary>
    /// 仓储：窗体事件
    /// </summary>
    public partial class B1Form_Storage
    {
        /// <summary>
        /// 货物明细逐条显示：上一条、下一条、清单
        /// </summary>
        void B1Form_Storage_frm_ItemEvent(B1AddonBase.B1ItemEvent pVal, ref bool BubbleEvent)
        {
            // Only presses reach this code, and only after the action.
            if (pVal.BeforeAction || pVal.EventType != BoEventTypes.et_ITEM_PRESSED) return;
            // MoveLine gets the old offset and returns the new one, which is stored for the next
            // press.
            if (pVal.ItemUID == "Previous" || pVal.ItemUID == "Next" || pVal.ItemUID == "Survey")
                CargoCurrentOffset = Utils.MoveLine(CurrentForm, pVal.ItemUID, ThisSubTableName, CargoCurrentOffset, "CargoLine", "CargoTal");
        }

        /// <summary>
        /// 送货人：带出名称
        /// </summary>
        void B1Form_Storage_frm_ChooseFormListEvent(B1AddonBase.B1ChooseFormList pVal, ref bool BubbleEvent)
        {
            if (pVal.BeforeAction || pVal.ItemUID != "DelCode") return;
            DataTable chosen = pVal.SelectedObjects;
            // An empty choice leaves the line untouched. Otherwise only the first chosen row is
            // used.
            if (chosen == null || chosen.Rows.Count == 0) return;
            DBDataSource lines = CurrentForm.DataSources.DBDataSources.Item(ThisSubTableName);
            // Writes at the sub table's current Offset, the line being edited.
            lines.SetValue("U_DelCode", lines.Offset, chosen.GetValue("CardCode", 0).ToString());
            lines.SetValue("U_delName", lines.Offset, chosen.GetValue("CardName", 0).ToString());
        }

        /// <summary>
        /// 保存后把到港日期写回业务单；打开的单据从第一条货物显示
        /// </summary>
        void B1Form_Storage_frm_FormDataEvent(B1AddonBase.B1BusinessObjectInfo BusinessObjectInfo, ref bool BubbleEvent)
        {
            // Before-action events and failed actions are ignored, so UpdateBO only sees data that
            // was saved.
            if (BusinessObjectInfo.BeforeAction || !BusinessObjectInfo.ActionSuccess) return;
            switch (BusinessObjectInfo.EventType)
            {
                case BoEventTypes.et_FORM_DATA_ADD:
                case BoEventTypes.et_FORM_DATA_UPDATE:
                    UpdateBO();
                    break;
                case BoEventTypes.et_FORM_DATA_LOAD:
                    CargoCurrentOffset = 0;
                    Utils.ShowDBDSNum(CurrentForm, ThisSubTableName, CargoCurrentOffset, "CargoLine", "CargoTal");
                    break;
            }
        }
    }
}
