/*
 * Handles the voucher entry form. Settlement-party lines live in @PELVIVIO_FF_CCV1 shown in mtx_0,
 * and fee lines live in @PELVIVIO_FF_CCV2 shown in mtx_1. Edits follow one pattern: flush the
 * matrix to its data source, change values there, then reload the matrix. AddToParentForm fills
 * both tables from the party selected in the voucher list form, and currency or line changes end
 * in ChangeCurrency.
 */
using SAPbouiCOM;
using SAPbobsCOM;
using B1AddonBase = SAPBoAddon.B1AddonBase;
using B1Assistant = SAPBoAddon.B1Assistant;

namespace BoAddonBiz_FreightForwarder
{
    /// <summary>
    /// 账单录入：事件与从账单清单带入
    /// </summary>
    public partial class B1Form_CreateVoucher
    {
        private void B1Form_CreateVoucher_frm_ItemEvent(B1AddonBase.B1ItemEvent pVal, ref bool BubbleEvent)
        {
            // Everything below runs after the action.
            if (pVal.BeforeAction) return;
            switch (pVal.EventType)
            {
                case BoEventTypes.et_ITEM_PRESSED:
                    if (pVal.ItemUID == "49") IsApprove(pVal.FormUID);                              //批准
                    if (pVal.ItemUID == "64" || pVal.ItemUID == "65") AuditReceivePayLine(pVal.ItemUID);  //审核结算单位/费用行
                    // DataAdd runs only when the add succeeded and the form is still in add mode.
                    if (pVal.ItemUID == "1" && pVal.ActionSuccess && CurrentForm.Mode == BoFormMode.fm_ADD_MODE) DataAdd(pVal.FormUID);
                    break;
                case BoEventTypes.et_COMBO_SELECT:
                    if (pVal.ItemUID == "67") ChangeCurrency();                                   //单据币种
                    if (pVal.ItemUID == "mtx_1" && pVal.ColUID == "col_8") LineCurrency(pVal.Row);  //行币种
                    break;
                case BoEventTypes.et_VALIDATE:
                    // A changed col_m or col_r cell reruns ChangeCurrency with false.
                    if (pVal.ItemUID == "mtx_1" && pVal.ItemChanged && (pVal.ColUID == "col_m" || pVal.ColUID == "col_r")) ChangeCurrency(false);
                    break;
            }
        }

        private void B1Form_CreateVoucher_frm_ChooseFormListEvent(B1AddonBase.B1ChooseFormList pVal, ref bool BubbleEvent)
        {
            if (pVal.BeforeAction || pVal.SelectedObjects == null) return;
            // mtx_0 is bound to CCV1; any other matrix uses CCV2.
            string table = pVal.ItemUID == "mtx_0" ? "@PELVIVIO_FF_CCV1" : "@PELVIVIO_FF_CCV2";
            Matrix m = CurrentForm.Items.Item(pVal.ItemUID).Specific;
            DBDataSource db = CurrentForm.DataSources.DBDataSources.Item(table);
            // Flushing first keeps the user's other unsaved cells, because LoadFromDataSource
            // below redraws the whole matrix from the data source.
            m.FlushToDataSource();
            // Row - 1 turns the 1-based matrix row into the data source's 0-based index.
            if (pVal.ItemUID == "mtx_0") db.SetValue("U_CardName", pVal.Row - 1, pVal.SelectedObjects.GetValue("CardName", 0).ToString());   //结算单位
            else db.SetValue("U_CostCode", pVal.Row - 1, pVal.SelectedObjects.GetValue("ItemCode", 0).ToString());                          //费用
            m.LoadFromDataSource();
            if (CurrentForm.Mode == BoFormMode.fm_OK_MODE) CurrentForm.Mode = BoFormMode.fm_UPDATE_MODE;
        }

        /// <summary>
        /// 行币种带出汇率，重算本币金额与合计
        /// </summary>
        private void LineCurrency(int Row)
        {
            Matrix mtxAccount = CurrentForm.Items.Item("mtx_1").Specific;
            DBDataSource dbAccount = CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_CCV2");
            mtxAccount.FlushToDataSource();
            // The rate for the row's currency is stored in U_Rate as invariant-culture text, for
            // example 7.25 and not 7,25.
            dbAccount.SetValue("U_Rate", Row - 1, Utils.GetRateByCurrency(dbAccount.GetValue("U_Currency", Row - 1).Trim()).ToString(System.Globalization.CultureInfo.InvariantCulture));
            mtxAccount.LoadFromDataSource();
            ChangeCurrency(false);
        }

        /// <summary>
        /// 从账单清单带入：选中的结算单位及其未生成凭证的费用行（filter：清单上选中的行）
        /// </summary>
        private void AddToParentForm(string FatherFormUID, int FeeDocEntry, string filter)
        {
            SAPbouiCOM.Form oParent = SBOApp.Forms.Item(FatherFormUID);
            Grid grdTarget = oParent.Items.Item("CloseGrid").Specific;
            // Nothing is loaded unless CloseGrid has a selected row. Only the first selected row's
            // U_CardCode is used.
            if (grdTarget.Rows.SelectedRows.Count == 0) return;
            string CardCode = oParent.DataSources.DataTables.Item("CloseCustoms").GetValue("U_CardCode", grdTarget.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder)).ToString();
            // The checked option picks the fee table: 11 means CCTV, otherwise 12 means CCT1,
            // otherwise CCT2.
            string table = B1Assistant.Item.GetValue(oParent, "11").ToString() == "Y" ? "[@PELVIVIO_FF_CCTV]" : B1Assistant.Item.GetValue(oParent, "12").ToString() == "Y" ? "[@PELVIVIO_FF_CCT1]" : "[@PELVIVIO_FF_CCT2]";
            Recordset rs = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            // Reads only this fee document's lines for the card code that have status P and no
            // voucher. The caller's filter is appended as raw SQL, so it must be empty or begin
            // with a connective such as AND.
            rs.DoQuery(string.Format("SELECT T1.CardName, T0.U_CostCode, T0.U_CostMoney FROM {0} T0 LEFT JOIN OCRD T1 ON T0.U_CardCode = T1.CardCode WHERE T0.U_CardCode = N'{1}' AND ISNULL(T0.U_VoucherEntry, N'N') = N'N' AND T0.DocEntry = {2} AND T0.U_Status = N'P' {3}",
                table, CardCode.Replace("'", "''"), FeeDocEntry, filter));
            DBDataSource dbCost = CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_CCV1");
            DBDataSource dbAccount = CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_CCV2");
            // Both data sources are cleared, so lines already on the form are replaced, not added
            // to.
            dbCost.Clear();
            dbAccount.Clear();
            dbCost.InsertRecord(0);
            dbCost.SetValue("LineId", 0, "1");
            // With no matching lines, the party line shows the card code in place of a name.
            dbCost.SetValue("U_CardName", 0, rs.RecordCount > 0 ? rs.Fields.Item("CardName").Value.ToString() : CardCode);
            // Each fee line starts in RMB at rate 1 with LineId i + 1. MoveNext keeps the record
            // set in step with i.
            for (int i = 0; i < rs.RecordCount; i++)
            {
                dbAccount.InsertRecord(i);
                dbAccount.SetValue("LineId", i, (i + 1).ToString());
                dbAccount.SetValue("U_CostCode", i, rs.Fields.Item("U_CostCode").Value.ToString());
                dbAccount.SetValue("U_CostMoney", i, rs.Fields.Item("U_CostMoney").Value.ToString());
                dbAccount.SetValue("U_Currency", i, "RMB");
                dbAccount.SetValue("U_Rate", i, "1");
                rs.MoveNext();
            }
            ((Matrix)CurrentForm.Items.Item("mtx_0").Specific).LoadFromDataSource();
            ((Matrix)CurrentForm.Items.Item("mtx_1").Specific).LoadFromDataSource();
            ChangeCurrency();
        }
    }
}
