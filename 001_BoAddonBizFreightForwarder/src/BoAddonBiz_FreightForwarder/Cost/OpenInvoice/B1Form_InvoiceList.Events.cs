/*
 * Serves the statement list opened from an invoice. A changed search field "6" reruns the list.
 * Button "1" copies the selected statements into the parent invoice, whose UniqueID is kept in the
 * list's ParentUID user data source, and then closes the list.
 */
using System;
using System.Globalization;
using SAPbouiCOM;
using B1AddonBase = SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder.Cost.OpenInvoice
{
    /// <summary>
    /// 对账单清单：查找，选中的对账单带回发票
    /// </summary>
    public partial class B1Form_InvoiceList
    {
        private void B1Form_InvoiceList_frm_ItemEvent(B1AddonBase.B1ItemEvent pVal, ref bool BubbleEvent)
        {
            if (pVal.BeforeAction) return;
            if (pVal.EventType == BoEventTypes.et_VALIDATE && pVal.ItemUID == "6" && pVal.ItemChanged) ListFind(pVal.FormUID);
            if (pVal.EventType == BoEventTypes.et_ITEM_PRESSED && pVal.ItemUID == "1") AddToInvoice(pVal.FormUID);
        }

        /// <summary>
        /// 选中的对账单（方向、单号）加入发票的对账单行，其余额累加到对账单金额
        /// </summary>
        private void AddToInvoice(string FormUID)
        {
            SAPbouiCOM.Form frmList = SBOApp.Forms.Item(FormUID);
            SAPbouiCOM.Grid grid = frmList.Items.Item("Grid").Specific;
            // With nothing selected, a message is shown and the list stays open.
            if (grid.Rows.SelectedRows.Count == 0)
            {
                SBOApp.MessageBox("请选择对账单");
                return;
            }
            SAPbouiCOM.Form frmParent = SBOApp.Forms.Item(frmList.DataSources.UserDataSources.Item("ParentUID").Value);
            DBDataSource statements = frmParent.DataSources.DBDataSources.Item("@PELVIVIO_INV2");
            UserDataSource amount = frmParent.DataSources.UserDataSources.Item("Amount");
            // The total starts from the invoice's current Amount, so statements added in several
            // rounds accumulate. An empty value counts as 0.
            decimal sum = Convert.ToDecimal(string.IsNullOrEmpty(amount.Value) ? "0" : amount.Value, CultureInfo.InvariantCulture);
            for (int i = 0; i < grid.Rows.SelectedRows.Count; i++)
            {
                // Selected rows are read in row order and mapped to data-table indexes through
                // GetDataTableRowIndex, rather than using the grid row numbers directly.
                int row = grid.GetDataTableRowIndex(grid.Rows.SelectedRows.Item(i, BoOrderType.ot_RowOrder));
                // 空表的第一行直接使用
                if (statements.Size > 1 || statements.Size == 1 && statements.GetValue("U_BaseEntry", 0).Trim() != "")
                    statements.InsertRecord(statements.Size);
                int line = statements.Size - 1;
                statements.SetValue("U_Direction", line, Convert.ToString(grid.DataTable.GetValue("Direction", row)) == "应收" ? "I" : "O");
                statements.SetValue("U_BaseEntry", line, Convert.ToString(grid.DataTable.GetValue("DocEntry", row)));
                sum += Convert.ToDecimal(grid.DataTable.GetValue("Amount", row));
            }
            amount.Value = sum.ToString(CultureInfo.InvariantCulture);
            // Only OK mode is switched to update mode, so the added statement lines can be saved.
            if (frmParent.Mode == BoFormMode.fm_OK_MODE) frmParent.Mode = BoFormMode.fm_UPDATE_MODE;
            frmList.Close();
        }
    }
}
