/*
 * Handles the billing form's buttons. In update mode, saving builds or changes the draft before
 * the save goes ahead. The other buttons act after their click: they switch between fee and bill
 * view, search, merge search results into the shown rows, change the check marks, or react to a
 * grid cell change.
 */
using SAPbouiCOM;
using SAPBoAddon;

namespace BoAddonBiz_FreightForwarder.Cost.Bill_Draft
{
    /// <summary>
    /// 开票单：按钮、选项和网格勾选
    /// </summary>
    partial class B1Form_BillDraft
    {
        private void B1Form_BillDraft_frm_ItemEvent(SAPBoAddon.B1AddonBase.B1ItemEvent pVal, ref bool BubbleEvent)
        {
            if (pVal.EventType != BoEventTypes.et_ITEM_PRESSED) return;
            if (pVal.BeforeAction)
            {
                // 更新：按勾选的行生成或修改草稿
                if (pVal.ItemUID == "1" && CurrentForm.Mode == BoFormMode.fm_UPDATE_MODE) CreateDraft(ref BubbleEvent);
                return;
            }
            switch (pVal.ItemUID)
            {
                case "rdofee":
                case "rdobill":
                    IsBill(pVal.ItemUID);
                    break;
                case "Find":
                    Find();
                    break;
                case "AddBill":
                    // 在账单中添加单据：当前行保留，查询结果并入
                    AddBill = true;
                    Find();
                    break;
                case "ChooseAll":
                    ChooseOrder(true);
                    break;
                case "ChooseNo":
                    ChooseOrder(false);
                    break;
                case "ChooseAb":
                    ChooseAbOrder();
                    break;
                case "Grid":
                    // Clicks on a header (row below 0) or outside a column are ignored. A real
                    // cell change puts the form into update mode, so that "1" later triggers
                    // CreateDraft.
                    if (string.IsNullOrEmpty(pVal.ColUID) || pVal.Row < 0) break;
                    UIChanged(pVal.ItemUID, pVal.ColUID, pVal.Row);
                    if (CurrentForm.Mode != BoFormMode.fm_UPDATE_MODE)
                        CurrentForm.Mode = BoFormMode.fm_UPDATE_MODE;
                    break;
            }
        }
    }
}
