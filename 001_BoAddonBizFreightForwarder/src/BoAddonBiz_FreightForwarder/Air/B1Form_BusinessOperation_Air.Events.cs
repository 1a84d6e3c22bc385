/*
 * Handles events of the air business-order form. Clicking the onward-transit check box, and every
 * data load, calls SetTransit. SetTransit reads U_IsOnwardTransit from the header data source
 * named by PELVIVIO_OBNO and shows the transit items only when it is "Y". The transit button opens
 * a new form of the same type, with this form's UID as its source. After a successful add or
 * update, UpdateWarehouseData keeps the warehouse document in step, and errors are shown on the
 * status bar.
 */
using System;
using SAPbouiCOM;
using B1AddonBase = SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder.Air
{
    /// <summary>
    /// 空运业务单：窗体事件
    /// </summary>
    partial class B1Form_BusinessOperation_Air
    {
        void B1Form_BusinessOperation_Air_frm_ItemEvent(B1AddonBase.B1ItemEvent pVal, ref bool BubbleEvent)
        {
            //勾选转运：显示或隐藏预计承运、分单号、转运对象
            if (!pVal.BeforeAction && pVal.EventType == BoEventTypes.et_ITEM_PRESSED && pVal.ItemUID == "cb_GoOn")
            {
                SetTransit();
            }
            //转运：以本单为来源新建转运业务单
            if (!pVal.BeforeAction && pVal.EventType == BoEventTypes.et_ITEM_PRESSED && pVal.ItemUID == "x-GoOn")
            {
                ShowForm(CurrentForm.TypeEx, CurrentForm.UniqueID);
            }
        }

        void B1Form_BusinessOperation_Air_frm_FormDataEvent(B1AddonBase.B1BusinessObjectInfo BusinessObjectInfo, ref bool BubbleEvent)
        {
            // Every case below needs a completed, successful data event, so a failed save neither
            // touches warehouse data nor resets item visibility.
            if (BusinessObjectInfo.BeforeAction || !BusinessObjectInfo.ActionSuccess) return;
            switch (BusinessObjectInfo.EventType)
            {
                case BoEventTypes.et_FORM_DATA_ADD:
                case BoEventTypes.et_FORM_DATA_UPDATE:
                    //勾选仓储：生成、更新或删除仓储单
                    try
                    {
                        // An error here is only reported on the status bar; the business order
                        // itself has already been saved.
                        UpdateWarehouseData(ref BubbleEvent);
                    }
                    catch (Exception ex)
                    {
                        SBOApp.StatusBar.SetText(ex.Message, BoMessageTime.bmt_Medium, BoStatusBarMessageType.smt_Error);
                    }
                    break;
                case BoEventTypes.et_FORM_DATA_LOAD:
                    // Visibility is reapplied on each load because the transit flag differs from
                    // one record to the next.
                    SetTransit();
                    break;
            }
        }

        /// <summary>
        /// 转运：按转运标记显示转运相关项目
        /// </summary>
        private void SetTransit()
        {
            string transit = CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO).GetValue("U_IsOnwardTransit", 0).Trim();
            SetItemVisible(transit == "Y");
        }
    }
}
