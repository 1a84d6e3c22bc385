/*
 * Lists the settlement parties of one fee document that still have status-P lines without a
 * voucher, from the table chosen by options 11, 12 and 13. FeeDocEntry comes from the KeyValue
 * given at opening. The list is rebuilt on opening and whenever one of these options is pressed.
 */
using SAPbouiCOM;
using SAPBoAddon;
using B1AddonBase = SAPBoAddon.B1AddonBase;
using B1Assistant = SAPBoAddon.B1Assistant;

namespace BoAddonBiz_FreightForwarder
{
    /// <summary>
    /// 账单清单：装载、事件
    /// </summary>
    public partial class B1Form_CreateVoucherList
    {
        /// <summary>
        /// 打开时的费用单号（KeyValue），列出其未生成凭证的结算单位
        /// </summary>
        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
            // TryParse sets FeeDocEntry to 0 for a non-numeric KeyValue; with no InitPar it keeps
            // its current value.
            if (InitPar != null) int.TryParse(InitPar.KeyValue, out FeeDocEntry);
            ShowSettleParties();
        }

        private void B1Form_CreateVoucherList_frm_ItemEvent(B1AddonBase.B1ItemEvent pVal, ref bool BubbleEvent)
        {
            if (pVal.BeforeAction) return;
            if (pVal.EventType == BoEventTypes.et_ITEM_PRESSED && (pVal.ItemUID == "11" || pVal.ItemUID == "12" || pVal.ItemUID == "13")) ShowSettleParties();  //空运、海运、陆运
            if (pVal.EventType == BoEventTypes.et_DOUBLE_CLICK && pVal.ItemUID == "CloseGrid") ShowOpenFeeItems();     //结算单位的费用
            if (pVal.EventType == BoEventTypes.et_ITEM_PRESSED && pVal.ItemUID == "1") LoadVoucher(pVal.ItemUID);      //生成账单
        }

        /// <summary>
        /// 费用单中尚有未生成凭证费用的结算单位
        /// </summary>
        private void ShowSettleParties()
        {
            string table = B1Assistant.Item.GetValue(CurrentForm, "11").ToString() == "Y" ? "[@PELVIVIO_FF_CCTV]" : B1Assistant.Item.GetValue(CurrentForm, "12").ToString() == "Y" ? "[@PELVIVIO_FF_CCT1]" : "[@PELVIVIO_FF_CCT2]";
            // DISTINCT gives one row per card code, however many open lines it has.
            CurrentForm.DataSources.DataTables.Item("CloseCustoms").ExecuteQuery(string.Format("SELECT DISTINCT U_CardCode FROM {0} WHERE DocEntry = {1} AND ISNULL(U_VoucherEntry, N'N') = N'N' AND U_Status = N'P'", table, FeeDocEntry));
            CurrentForm.PaneLevel = 1;
        }
    }
}
