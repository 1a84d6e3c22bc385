using SAPbouiCOM;
using B1AddonBase = SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder.Other
{
    public partial class B1Form_ArrivePort_Other
    {
        /// <summary>
        /// Saving the arrival writes its ATA back into the job it was opened from (the job is then
        /// to be updated), so the job and its later steps (clearance deadline) take the actual arrival.
        /// </summary>
        void B1Form_ArrivePort_frm_ItemEvent(B1AddonBase.B1ItemEvent pVal, ref bool BubbleEvent)
        {
            //转运：以本到港单为来源新建转运业务单
            if (!pVal.BeforeAction && pVal.EventType == BoEventTypes.et_ITEM_PRESSED && pVal.ItemUID == "x-GoOn")
                ShowForm(BNOForm.TypeEx, CurrentForm.UniqueID);
            if (!pVal.BeforeAction || !BubbleEvent || pVal.EventType != BoEventTypes.et_ITEM_PRESSED || pVal.ItemUID != "1") return;
            if (CurrentForm.Mode != BoFormMode.fm_ADD_MODE && CurrentForm.Mode != BoFormMode.fm_UPDATE_MODE) return;
            string ata = CurrentForm.DataSources.DBDataSources.Item(ThisTableName).GetValue("U_ATA", 0).Trim();
            DBDataSource job = BNOForm.DataSources.DBDataSources.Item("@PELVIVIO_OR_OBNO");
            if (job.GetValue("U_ATA", 0).Trim() == ata) return;
            job.SetValue("U_ATA", 0, ata);
            if (BNOForm.Mode == BoFormMode.fm_OK_MODE)
                BNOForm.Mode = BoFormMode.fm_UPDATE_MODE;
        }

        /// <summary>
        /// The receiver and notifier of the house bill: the chosen partner's name goes beside its code.
        /// </summary>
        void B1Form_ArrivePort_frm_ChooseFormListEvent(B1AddonBase.B1ChooseFormList pVal, ref bool BubbleEvent)
        {
            if (pVal.BeforeAction || !pVal.ActionSuccess) return;
            DataTable chosen = pVal.ChooseFormListEvent.SelectedObjects;
            if (chosen == null || chosen.Rows.Count == 0) return;
            string field = pVal.ChooseFromListUID == "CFL_Receiver" ? "U_SBLReceiver" : pVal.ChooseFromListUID == "CFL_Notifier" ? "U_SBLNotifier" : null;
            if (field == null) return;
            DBDataSource arrival = CurrentForm.DataSources.DBDataSources.Item(ThisTableName);
            arrival.SetValue(field + "Code", 0, chosen.GetValue("CardCode", 0).ToString());
            arrival.SetValue(field + "Name", 0, chosen.GetValue("CardName", 0).ToString());
        }

        /// <summary>
        /// 转运：业务单勾选转运时显示转运目标单据
        /// </summary>
        private void SetTransit()
        {
            bool transit = BNOForm.DataSources.DBDataSources.Item("@PELVIVIO_OR_OBNO").GetValue("U_IsOnwardTransit", 0).Trim() == "Y";
            CurrentForm.Items.Item("TargetSerial").Visible = transit;
            CurrentForm.Items.Item("TargetMBLNum").Visible = transit;
            CurrentForm.Items.Item("x-GoOn").Visible = transit;
        }
    }
}
