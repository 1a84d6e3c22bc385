/*
 * Adds right-click actions to the opening-balance form. The menus are added on right-click for
 * records in OK or update mode and removed in the before-action of the form close. Modify opens
 * the lines of a settled document for editing.
 */
using SAPbouiCOM;
using SAPBoAddon;
using B1AddonBase = SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder.Cost.OpenInvoice
{
    /// <summary>
    /// 代收付账款期初开帐：右键菜单（修改行、修改单据、结算）
    /// </summary>
    abstract partial class B1Form_OpenInvoice
    {
        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
        }

        /// <summary>
        /// The removal runs in the before-action of the close, while the form still exists.
        /// </summary>
        private void B1Form_OpenInvoice_frm_ItemEvent(B1AddonBase.B1ItemEvent pVal, ref bool BubbleEvent)
        {
            // 窗体关闭时右键菜单随之删除
            if (pVal.BeforeAction && pVal.EventType == BoEventTypes.et_FORM_CLOSE) RemoveRightClickMenus();
        }

        private void B1Form_OpenInvoice_frm_RightClickEvent(B1AddonBase.B1ContextMenuInfo eventInfo, ref bool BubbleEvent)
        {
            // 已保存的单据才提供右键操作
            if (eventInfo.BeforeAction && (CurrentForm.Mode == BoFormMode.fm_OK_MODE || CurrentForm.Mode == BoFormMode.fm_UPDATE_MODE))
                AddRightClickMenus();
        }

        /// <summary>
        /// 修改行：已结算（未取消）的单据不必重开，只开放明细行修改
        /// </summary>
        private void Modify()
        {
            DBDataSource DSMaster = CurrentForm.DataSources.DBDataSources.Item(MasterTable);
            // Only a record with Status C and Canceled N qualifies. Any other combination,
            // including blank fields, gets the message.
            if (DSMaster.GetValue("Status", DSMaster.Offset).Trim() == "C" && DSMaster.GetValue("Canceled", DSMaster.Offset).Trim() == "N")
            {
                // Enabling the matrix does not change the form mode, so update mode is set
                // explicitly to let "1" save the edited lines.
                CurrentForm.Items.Item("mtx_0").Enabled = true;
                if (CurrentForm.Mode != BoFormMode.fm_UPDATE_MODE)
                {
                    CurrentForm.Mode = BoFormMode.fm_UPDATE_MODE;
                }
            }
            else
            {
                SBOApp.MessageBox("此单据不能进行此操作", 1, "Ok", "", "");
            }
        }
    }
}
