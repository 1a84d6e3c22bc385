/*
 * Handles the arrival form, which is linked to its business order through BNOForm. The transit
 * button opens a new business-order form with this form as its source. A changed notice date calls
 * NoticeDate, but only when the business-order form is known. The receiver chooser copies the code
 * and name into U_SBLReceiverCode and U_SBLReceiverName at the current offset. A successful add or
 * update calls UpdateMainOrderData. SetTransit shows the transit target items when the business
 * order's U_IsOnwardTransit is Y.
 */
using SAPbouiCOM;
using B1AddonBase = SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder
{
    /// <summary>
    /// 到港：窗体事件
    /// </summary>
    public partial class B1Form_ArrivePort
    {
        /// <summary>
        /// 通知日期改变后写回业务单
        /// </summary>
        void B1Form_ArrivePort_frm_ItemEvent(SAPBoAddon.B1AddonBase.B1ItemEvent pVal, ref bool BubbleEvent)
        {
            //转运：以本到港单为来源新建转运业务单
            if (!pVal.BeforeAction && pVal.EventType == BoEventTypes.et_ITEM_PRESSED && pVal.ItemUID == "x-GoOn")
                ShowForm(BNOForm.TypeEx, CurrentForm.UniqueID);
            // BNOForm must be set for the write-back, and ItemChanged limits the call to real
            // edits of NoticeDate.
            if (!pVal.BeforeAction && pVal.EventType == BoEventTypes.et_VALIDATE && pVal.ItemChanged && pVal.ItemUID == "NoticeDate" && BNOForm != null)
            {
                NoticeDate(pVal.ItemUID);
            }
        }

        /// <summary>
        /// 分提单收货人：带出名称
        /// </summary>
        void B1Form_ArrivePort_frm_ChooseFormListEvent(SAPBoAddon.B1AddonBase.B1ChooseFormList pVal, ref bool BubbleEvent)
        {
            if (pVal.BeforeAction || pVal.ItemUID != "Receiver") return;
            DataTable chosen = pVal.SelectedObjects;
            // A missing or empty selection leaves the receiver unchanged; only the first chosen
            // row is copied.
            if (chosen == null || chosen.Rows.Count == 0) return;
            DBDataSource arrival = CurrentForm.DataSources.DBDataSources.Item(ThisTableName);
            arrival.SetValue("U_SBLReceiverCode", arrival.Offset, chosen.GetValue("CardCode", 0).ToString());
            arrival.SetValue("U_SBLReceiverName", arrival.Offset, chosen.GetValue("CardName", 0).ToString());
        }

        /// <summary>
        /// 保存后把到港日期写回业务单
        /// </summary>
        void B1Form_ArrivePort_frm_FormDataEvent(SAPBoAddon.B1AddonBase.B1BusinessObjectInfo BusinessObjectInfo, ref bool BubbleEvent)
        {
            // Only a completed, successful save writes back to the business order.
            if (BusinessObjectInfo.BeforeAction || !BusinessObjectInfo.ActionSuccess) return;
            if (BusinessObjectInfo.EventType == BoEventTypes.et_FORM_DATA_ADD || BusinessObjectInfo.EventType == BoEventTypes.et_FORM_DATA_UPDATE)
            {
                UpdateMainOrderData();
            }
        }

        /// <summary>
        /// 转运：业务单勾选转运时显示转运目标单据
        /// </summary>
        private void SetTransit()
        {
            // The flag comes from row 0 of the business-order form's header, not from this form,
            // so BNOForm must be open. All three items always share the same visibility.
            bool transit = BNOForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_OBNO").GetValue("U_IsOnwardTransit", 0).Trim() == "Y";
            CurrentForm.Items.Item("TargetSerial").Visible = transit;
            CurrentForm.Items.Item("TargetMBLNum").Visible = transit;
            CurrentForm.Items.Item("x-GoOn").Visible = transit;
        }
    }
}
