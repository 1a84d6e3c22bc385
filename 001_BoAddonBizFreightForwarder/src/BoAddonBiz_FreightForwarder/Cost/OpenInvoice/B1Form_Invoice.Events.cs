/*
 * Drives the invoice form. It keeps two display totals in user data sources: InvAmount for the
 * lines and Amount for the selected statements. Both are reset on initialization and in add mode,
 * and reloaded when a record loads. Matrix edits recompute InvAmount, and choose-from-list picks
 * fill the customer and cargo fields. For saved invoices, the right-click actions lead to
 * Canceled, which flags the invoice for reversal, and Invalid, which voids it and subtracts its
 * share from the linked drafts.
 */
using System;
using System.Globalization;
using SAPBoAddon;
using SAPbouiCOM;
using SAPbobsCOM;
using B1AddonBase = SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder.Cost.OpenInvoice
{
    /// <summary>
    /// 发票：客户、明细金额、对账单选择、红字发票与作废
    /// </summary>
    partial class B1Form_Invoice
    {
        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
            ResetAmounts();
        }

        protected override void FormEditModeChange(frmItemEditMode frmEditMode)
        {
            if (frmEditMode == frmItemEditMode.fe_AddMode) ResetAmounts();
        }

        /// <summary>
        /// 新单据的发票金额和对账单金额从0开始
        /// </summary>
        private void ResetAmounts()
        {
            CurrentForm.DataSources.UserDataSources.Item("InvAmount").Value = "0";
            CurrentForm.DataSources.UserDataSources.Item("Amount").Value = "0";
        }

        void B1Form_Invoice_frm_ItemEvent(B1AddonBase.B1ItemEvent pVal, ref bool BubbleEvent)
        {
            // Only after-action events are used, so the edited cell value is already in the matrix
            // when the sum is taken.
            if (pVal.BeforeAction) return;
            if (pVal.EventType == BoEventTypes.et_ITEM_PRESSED && pVal.ItemUID == "57") AddConfrimBill();     //选择对账单
            // ItemChanged limits the recomputation to validations where a cell value really
            // changed.
            if (pVal.EventType == BoEventTypes.et_VALIDATE && pVal.ItemUID == "mtx_0" && pVal.ItemChanged) SumInvoiceAmount();
        }

        /// <summary>
        /// 发票金额 = 明细行 数量 × 单价 之和
        /// </summary>
        private void SumInvoiceAmount()
        {
            Matrix mtx = CurrentForm.Items.Item("mtx_0").Specific;
            // FlushToDataSource copies the matrix cells into @PELVIVIO_INV1 first. Without it, the
            // sum would use the values from before the edit.
            mtx.FlushToDataSource();
            DBDataSource lines = CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_INV1");
            decimal sum = 0;
            for (int i = 0; i < lines.Size; i++)
            {
                decimal quantity, price;
                // A value that fails to parse stays 0, so a blank or invalid cell adds nothing.
                // For example, rows (2 × 15.5) and (blank × 10) give 31.
                decimal.TryParse(lines.GetValue("U_Quantity", i), NumberStyles.Any, CultureInfo.InvariantCulture, out quantity);
                decimal.TryParse(lines.GetValue("U_Price", i), NumberStyles.Any, CultureInfo.InvariantCulture, out price);
                sum += quantity * price;
            }
            // The invariant culture keeps a dot as the decimal separator whatever the client's
            // locale.
            CurrentForm.DataSources.UserDataSources.Item("InvAmount").Value = sum.ToString(CultureInfo.InvariantCulture);
        }

        void B1Form_Invoice_frm_ChooseFormListEvent(B1AddonBase.B1ChooseFormList pVal, ref bool BubbleEvent)
        {
            // Nothing is done when no selection came back. Only the first selected row (index 0)
            // is used.
            if (pVal.BeforeAction || pVal.SelectedObjects == null) return;
            DBDataSource head = CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_OINV");
            if (pVal.ItemUID == "42")      //客户
            {
                head.SetValue("U_CardCode", head.Offset, pVal.SelectedObjects.GetValue("CardCode", 0));
                head.SetValue("U_CardName", head.Offset, pVal.SelectedObjects.GetValue("CardName", 0));
            }
            if (pVal.ItemUID == "mtx_0" && pVal.ColUID == "col_0")     //货物
            {
                Matrix mtx = CurrentForm.Items.Item("mtx_0").Specific;
                // The matrix is flushed before writing, so other unsaved edits survive when
                // LoadFromDataSource redraws it.
                mtx.FlushToDataSource();
                DBDataSource lines = CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_INV1");
                // Matrix rows count from 1 and data source records from 0, hence Row - 1. For
                // example, a pick on matrix row 3 is written to record 2.
                lines.SetValue("U_CargoCode", pVal.Row - 1, pVal.SelectedObjects.GetValue("ItemCode", 0));
                lines.SetValue("U_CargoName", pVal.Row - 1, pVal.SelectedObjects.GetValue("ItemName", 0));
                mtx.LoadFromDataSource();
            }
        }

        void B1Form_Invoice_frm_RightClickEvent(B1AddonBase.B1ContextMenuInfo eventInfo, ref bool BubbleEvent)
        {
            // 已保存的发票才提供红字发票（已开票）或作废（未提交）
            if (eventInfo.BeforeAction && CurrentForm.Mode == BoFormMode.fm_OK_MODE) AddRightClickMenus();
        }

        void B1Form_Invoice_frm_FormDataEvent(B1AddonBase.B1BusinessObjectInfo BusinessObjectInfo, ref bool BubbleEvent)
        {
            // Only successful after-events are handled, so a failed add or load does nothing here.
            if (BusinessObjectInfo.BeforeAction || !BusinessObjectInfo.ActionSuccess) return;
            switch (BusinessObjectInfo.EventType)
            {
                case BoEventTypes.et_FORM_DATA_ADD:
                    UpdateInvoiceDraft();
                    break;
                case BoEventTypes.et_FORM_DATA_LOAD:
                    DBDataSource head = CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_OINV");
                    // InvAmount shows the stored U_Amount, not a fresh sum of the lines.
                    CurrentForm.DataSources.UserDataSources.Item("InvAmount").Value = head.GetValue("U_Amount", head.Offset).Trim();
                    // 对账单金额：所选对账单的合计
                    int docEntry;
                    // A DocEntry that does not parse as an integer leaves Amount as it was.
                    if (!int.TryParse(head.GetValue("DocEntry", head.Offset).Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, out docEntry)) break;
                    Recordset rs = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
                    rs.DoQuery(string.Format(CultureInfo.InvariantCulture, @"SELECT ISNULL(SUM(T2.DocTotal),0) Amount FROM [@PELVIVIO_INV2] T1
                            INNER JOIN ODRF T2 ON ((T1.U_Direction = 'I' And T2.ObjType = '13') Or (T1.U_Direction = 'O' And T2.ObjType = '18')) And T2.DocEntry = T1.U_BaseEntry
                        Where T1.DocEntry = {0}", docEntry));
                    CurrentForm.DataSources.UserDataSources.Item("Amount").Value = Convert.ToString(rs.Fields.Item("Amount").Value, CultureInfo.InvariantCulture);
                    break;
            }
        }

        /// <summary>
        /// 红字发票：已开票（C）的发票申请冲红，由金税取走后开出红字发票
        /// </summary>
        private void Canceled()
        {
            DBDataSource head = CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_OINV");
            // Any status other than C stops here with a message and changes nothing.
            if (head.GetValue("U_Status", head.Offset).Trim() != "C")
            {
                SBOApp.MessageBox("此发票不能开红字发票");
                return;
            }
            head.SetValue("U_Status", head.Offset, "Q");
            head.SetValue("Canceled", head.Offset, "Y");
            // Update mode makes "1" act as the update button, so the click saves the status Q and
            // Canceled Y just set in the data source.
            if (CurrentForm.Mode != BoFormMode.fm_UPDATE_MODE) CurrentForm.Mode = BoFormMode.fm_UPDATE_MODE;
            CurrentForm.Items.Item("1").Click(BoCellClickType.ct_Regular);
        }

        /// <summary>
        /// 作废：未提交（P）的发票作废，对账单上已加的开票金额减回
        /// </summary>
        private void Invalid()
        {
            DBDataSource head = CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_OINV");
            int docEntry;
            if (head.GetValue("U_Status", head.Offset).Trim() != "P" || !int.TryParse(head.GetValue("DocEntry", head.Offset).Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, out docEntry))
            {
                SBOApp.MessageBox("此发票不能作废");
                return;
            }
            // Returns unless the first button of the two-button box is chosen.
            if (SBOApp.MessageBox("是否要作废此发票？", 2, "是", "否", "") != 1) return;
            head.SetValue("U_Status", head.Offset, "D");
            if (CurrentForm.Mode != BoFormMode.fm_UPDATE_MODE) CurrentForm.Mode = BoFormMode.fm_UPDATE_MODE;
            CurrentForm.Items.Item("1").Click(BoCellClickType.ct_Regular);
            // OK mode after the click is taken as the sign that the save succeeded. Otherwise the
            // drafts are left untouched.
            if (CurrentForm.Mode != BoFormMode.fm_OK_MODE) return;
            Recordset rs = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            // For each statement line of this invoice, the matching draft's U_InvoiceAmount is
            // reduced by DraftShare, with a null counted as 0, and U_IsInvoice is set to N.
            rs.DoQuery(string.Format(CultureInfo.InvariantCulture, @"UPDATE T2 SET T2.U_InvoiceAmount = ISNULL(T2.U_InvoiceAmount,0) - " + DraftShare + @",T2.U_IsInvoice = 'N'
                        FROM [@PELVIVIO_OINV] T0
                            INNER JOIN [@PELVIVIO_INV2] T1 ON T0.DocEntry = T1.DocEntry
                            INNER JOIN ODRF T2 ON ((T1.U_Direction = 'I' And T2.ObjType = '13') Or (T1.U_Direction = 'O' And T2.ObjType = '18')) And T2.DocEntry = T1.U_BaseEntry
                        Where T0.DocEntry = {0}", docEntry));
        }
    }
}
