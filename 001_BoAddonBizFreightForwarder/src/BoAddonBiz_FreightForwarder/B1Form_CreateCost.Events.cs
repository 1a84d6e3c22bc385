/*
 * Drives the fee-entry form. Receivable lines live in DT_Rece shown in mtx_0, and payable lines
 * live in DT_Pay shown in mtx_1. Edits made through SetLineValue or FlushData are also passed to
 * ItemChanged with the row's DocEntry and LineNum. CellChanged recomputes a line's amounts and
 * then all three totals. Saving in update mode hands B1Order to CreateOrder, and on success the
 * form is reloaded and the totals are recomputed, as after every data load. The totals are static
 * and read only the form's data tables and items.
 */
using System;
using System.Globalization;
using System.Linq;
using SAPbouiCOM;
using BoAddonBiz_FreightForwarder.Cost.Bo;

namespace BoAddonBiz_FreightForwarder
{
    /// <summary>
    /// 费用录入窗口：事件、费用行与合计
    /// </summary>
    public partial class B1Form_CreateCost
    {
        #region 事件
        void B1Form_CreateCost_frm_ItemEvent(SAPBoAddon.B1AddonBase.B1ItemEvent pVal, ref bool BubbleEvent)
        {
            // The save button is the only before-action case. Setting BubbleEvent to false when
            // SaveOrders fails stops the form's own save; every other event is handled after
            // action.
            if (pVal.BeforeAction)
            {
                // 保存：费用行写入销售订单/采购订单
                if (pVal.EventType == BoEventTypes.et_ITEM_PRESSED && pVal.ItemUID == "1" && CurrentForm.Mode == BoFormMode.fm_UPDATE_MODE)
                    BubbleEvent = SaveOrders();
                return;
            }
            switch (pVal.EventType)
            {
                case BoEventTypes.et_ITEM_PRESSED:
                    switch (pVal.ItemUID)
                    {
                        case "67": NewFeeLine(OrderType.SalesOrder); break;     //新增应收
                        case "43": NewFeeLine(OrderType.Purchase); break;       //新增应付
                        case "68": CheckFromDataTable(pVal.FormUID, "mtx_0"); break;
                        case "44": CheckFromDataTable(pVal.FormUID, "mtx_1"); break;
                        // Send, approve and cancel-approval buttons come in D/C pairs that share
                        // one handler, which gets the item UID to tell them apart.
                        case "DSend":
                        case "CSend": SendMessage(pVal.ItemUID); break;
                        case "DApp":
                        case "CApp": ApprovedFee(pVal.ItemUID); break;
                        case "DAppC":
                        case "CAppC": ApprovedFee_Cancel(pVal.ItemUID); break;
                        case "57": ShowForm("PELVIVIO_FF_CreateCostList", CurrentForm.UniqueID); break;   //费用清单
                    }
                    break;
                case BoEventTypes.et_VALIDATE:
                    if (pVal.ItemChanged && (pVal.ItemUID == "mtx_0" || pVal.ItemUID == "mtx_1"))
                        CellChanged(pVal.ItemUID, pVal.ColUID, pVal.Row);
                    break;
                // Combo cells in either matrix are treated like edited cells. The three currency
                // combos next to the totals redisplay only their own total, passing null so
                // ShowTotal reads the newly chosen currency.
                case BoEventTypes.et_COMBO_SELECT:
                    if (pVal.ItemUID == "mtx_0" || pVal.ItemUID == "mtx_1")
                        CellChanged(pVal.ItemUID, pVal.ColUID, pVal.Row);
                    else if (pVal.ItemUID == "lr3") SumRMB(CurrentForm, null);
                    else if (pVal.ItemUID == "dlr3") DebitSumRMB(CurrentForm, null);
                    else if (pVal.ItemUID == "clr3") CreditSumRMB(CurrentForm, null);
                    break;
            }
        }

        void B1Form_CreateCost_frm_ChooseFormListEvent(SAPBoAddon.B1AddonBase.B1ChooseFormList pVal, ref bool BubbleEvent)
        {
            // Only the first selected row (index 0) is used, and the values go through
            // SetLineValue, so the data table, the matrix and the order line are all updated.
            if (pVal.BeforeAction || pVal.SelectedObjects == null || (pVal.ItemUID != "mtx_0" && pVal.ItemUID != "mtx_1")) return;
            SAPbouiCOM.DataTable selected = pVal.SelectedObjects;
            if (pVal.ColUID == "col_Card")      //业务伙伴
            {
                SetLineValue(pVal.ItemUID, pVal.Row, "CardCode", selected.GetValue("CardCode", 0));
                SetLineValue(pVal.ItemUID, pVal.Row, "CardName", selected.GetValue("CardName", 0));
            }
            else if (pVal.ColUID == "col_1")    //费用代码
            {
                SetLineValue(pVal.ItemUID, pVal.Row, "ItemCode", selected.GetValue("ItemCode", 0));
                SetLineValue(pVal.ItemUID, pVal.Row, "ItemName", selected.GetValue("ItemName", 0));
                SetLineValue(pVal.ItemUID, pVal.Row, "CodeBars", selected.GetValue("CodeBars", 0));
            }
            // Switching from OK to update mode is what lets button 1 reach SaveOrders, which runs
            // only in update mode.
            if (CurrentForm.Mode == BoFormMode.fm_OK_MODE) CurrentForm.Mode = BoFormMode.fm_UPDATE_MODE;
        }

        void B1Form_CreateCost_frm_FormDataEvent(SAPBoAddon.B1AddonBase.B1BusinessObjectInfo BusinessObjectInfo, ref bool BubbleEvent)
        {
            // 重新装载时刷新费用行与合计
            if (!BusinessObjectInfo.BeforeAction && BusinessObjectInfo.ActionSuccess && BusinessObjectInfo.EventType == BoEventTypes.et_FORM_DATA_LOAD)
            {
                // The totals sum the AmountRMB column of the data tables, so they are recomputed
                // after the data is loaded.
                LoadFormData();
                SumRMB(CurrentForm, null);
                DebitSumRMB(CurrentForm, null);
                CreditSumRMB(CurrentForm, null);
            }
        }
        #endregion

        #region 保存
        /// <summary>
        /// 新增、修改的费用行生成或更新销售订单（应收）与采购订单（应付），成功后重新装载
        /// </summary>
        private bool SaveOrders()
        {
            // Flushing both matrices copies unsaved cell edits into their data sources before the
            // orders are built.
            CurrentForm.Items.Item("mtx_0").Specific.FlushToDataSource();
            CurrentForm.Items.Item("mtx_1").Specific.FlushToDataSource();
            CreateOrder order = new CreateOrder();
            order.SBOCompany = SBOCompany;
            order.ors = SBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset);
            order.OrderLines = B1Order;
            // An exception from HanldeOrder is shown on the status bar and returns false, which
            // cancels the save and keeps the user's edits. The reload below runs only after
            // success.
            try
            {
                order.HanldeOrder();
            }
            catch (Exception ex)
            {
                SBOApp.StatusBar.SetText(ex.Message, BoMessageTime.bmt_Medium, BoStatusBarMessageType.smt_Error);
                return false;
            }
            LoadFormData();
            SumRMB(CurrentForm, null);
            DebitSumRMB(CurrentForm, null);
            CreditSumRMB(CurrentForm, null);
            SBOApp.StatusBar.SetText("费用已保存.", BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Success);
            return true;
        }
        #endregion

        #region 费用行
        /// <summary>
        /// 新增一行费用：本业务单的类型、单号、流水号，应收行带出业务单的客户，币种 RMB
        /// </summary>
        private void NewFeeLine(OrderType ordertype)
        {
            // Sales means receivable mtx_0 with DT_Rece; any other type means payable mtx_1 with
            // DT_Pay.
            string MatrixUID = ordertype == OrderType.SalesOrder ? "mtx_0" : "mtx_1";
            SAPbouiCOM.DataTable dt_Use = CurrentForm.DataSources.DataTables.Item(MatrixUID == "mtx_0" ? "DT_Rece" : "DT_Pay");
            SAPbouiCOM.Matrix matrix = CurrentForm.Items.Item(MatrixUID).Specific;
            SAPbouiCOM.UserDataSources uds = CurrentForm.DataSources.UserDataSources;

            // The new OrderLine is filled from the BoType, BoEntry and BoSerial user data sources.
            // int.Parse throws if BoEntry is blank or not a number.
            OrderLine line = AddLine_MatrixBindDataTable(CurrentForm, ordertype, dt_Use.UniqueID, MatrixUID);
            line.BoType = uds.Item("BoType").ValueEx;
            line.BoEntry = int.Parse(uds.Item("BoEntry").ValueEx);
            line.BoSerialNum = uds.Item("BoSerial").ValueEx;
            // Only receivable lines take the document's business partner.
            if (ordertype == OrderType.SalesOrder)
            {
                line.CardCode = uds.Item("CardCode").ValueEx;
                line.CardName = uds.Item("CardName").ValueEx;
            }
            line.Currency = "RMB";
            line.Rate = "1";
            line.Quantity = 1;
            line.IsCheck = "N";
            line.Enterman = Utils.GetCurrentUser().Operator;
            line.EnterDate = DateTime.Now.ToString("yyyy-MM-dd HH:mm");
            // Copies these defaults onto the data table row at Rows.Offset by reflection on the
            // OrderLine properties of the same names; a null property is written as an empty
            // string.
            foreach (string field in new string[] { "CardCode", "CardName", "Currency", "Rate", "Quantity", "IsCheck" })
                dt_Use.SetValue(field, dt_Use.Rows.Offset, typeof(OrderLine).GetProperty(field).GetValue(line, null) ?? "");
            // SetLineData shows the data table row at the current offset in the last matrix row.
            matrix.SetLineData(matrix.RowCount);
            if (CurrentForm.Mode == BoFormMode.fm_OK_MODE) CurrentForm.Mode = BoFormMode.fm_UPDATE_MODE;
        }

        /// <summary>
        /// 单元格改变：写回费用行；币种带出汇率，单位带出数量（件数、体积、箱型的箱数），重算金额与合计
        /// </summary>
        private void CellChanged(string MatrixUID, string ColUID, int Row)
        {
            // Matrix rows are 1-based and data table rows are 0-based, hence Row - 1 throughout.
            OrderType ordertype = MatrixUID == "mtx_0" ? OrderType.SalesOrder : OrderType.Purchase;
            SAPbouiCOM.DataTable dt_Use = CurrentForm.DataSources.DataTables.Item(MatrixUID == "mtx_0" ? "DT_Rece" : "DT_Pay");
            // FlushData runs first so that the reads below see the value just typed.
            FlushData(MatrixUID, ColUID, Row, ordertype);
            // The currency's rate is looked up for the date GetBopATDDate gives for this document.
            // It is written through SetLineValue so the order line gets it too.
            if (ColUID == "col_19")
            {
                string BoEntry = CurrentForm.DataSources.UserDataSources.Item("BoEntry").ValueEx;
                string BoType = CurrentForm.DataSources.UserDataSources.Item("BoType").ValueEx;
                decimal rate = Utils.GetRateByCurrency(dt_Use.GetValue("Currency", Row - 1).ToString(), Utils.GetBopATDDate(BoEntry, BoType));
                SetLineValue(MatrixUID, Row, "Rate", rate.ToString(CultureInfo.InvariantCulture));
            }
            // A unit that is a key of Dic_BoxTypeQty replaces the quantity with its mapped value;
            // other units leave the quantity unchanged.
            if (ColUID == "col_Unit" && Dic_BoxTypeQty != null && Dic_BoxTypeQty.ContainsKey(dt_Use.GetValue("UnitMeasure", Row - 1).ToString()))
                SetLineValue(MatrixUID, Row, "Quantity", Dic_BoxTypeQty[dt_Use.GetValue("UnitMeasure", Row - 1).ToString()]);
            // CostMoney = quantity × price, and AmountRMB = CostMoney × rate. For example,
            // quantity 2, price 150 and rate 7 give CostMoney 300 and AmountRMB 2100.
            if (new string[] { "col_Qty", "col_Price", "col_Rate", "col_19", "col_Unit" }.Contains(ColUID))
            {
                double money = Number(dt_Use.GetValue("Quantity", Row - 1)) * Number(dt_Use.GetValue("Price", Row - 1));
                dt_Use.SetValue("CostMoney", Row - 1, money);
                dt_Use.SetValue("AmountRMB", Row - 1, money * Number(dt_Use.GetValue("Rate", Row - 1)));
                // The offset must point at this row before SetLineData, or the matrix row would
                // show another row's values.
                dt_Use.Rows.Offset = Row - 1;
                ((SAPbouiCOM.Matrix)CurrentForm.Items.Item(MatrixUID).Specific).SetLineData(Row);
                SumRMB(CurrentForm, null);
                DebitSumRMB(CurrentForm, null);
                CreditSumRMB(CurrentForm, null);
            }
        }

        /// <summary>
        /// 矩阵一行的单元格写回 DataTable，该列的值写回 B1Order 的费用行
        /// </summary>
        private void FlushData(string MatrixUID, string ColUID, int Row, OrderType ordertype)
        {
            string field;
            // Columns with no entry in Dic_ColField write nothing back.
            if (!Dic_ColField.TryGetValue(ColUID, out field)) return;
            SAPbouiCOM.DataTable dt_Use = CurrentForm.DataSources.DataTables.Item(MatrixUID == "mtx_0" ? "DT_Rece" : "DT_Pay");
            // GetLineData copies the matrix row into the data table at the current offset, so the
            // offset is set to Row - 1 first.
            dt_Use.Rows.Offset = Row - 1;
            ((SAPbouiCOM.Matrix)CurrentForm.Items.Item(MatrixUID).Specific).GetLineData(Row);
            ItemChanged(Convert.ToInt32(dt_Use.GetValue("DocEntry", Row - 1)), Convert.ToInt32(dt_Use.GetValue("LineNum", Row - 1)), dt_Use.GetValue(field, Row - 1), field, ordertype);
        }

        /// <summary>
        /// 一行的一个字段：写入 DataTable 与矩阵，并写回 B1Order 的费用行
        /// </summary>
        private void SetLineValue(string MatrixUID, int Row, string Field, object Value)
        {
            SAPbouiCOM.DataTable dt_Use = CurrentForm.DataSources.DataTables.Item(MatrixUID == "mtx_0" ? "DT_Rece" : "DT_Pay");
            // SetValue takes an explicit row, but SetLineData uses Rows.Offset, which is set just
            // before it.
            dt_Use.SetValue(Field, Row - 1, Value);
            dt_Use.Rows.Offset = Row - 1;
            ((SAPbouiCOM.Matrix)CurrentForm.Items.Item(MatrixUID).Specific).SetLineData(Row);
            ItemChanged(Convert.ToInt32(dt_Use.GetValue("DocEntry", Row - 1)), Convert.ToInt32(dt_Use.GetValue("LineNum", Row - 1)), Value, Field, MatrixUID == "mtx_0" ? OrderType.SalesOrder : OrderType.Purchase);
        }

        /// <summary>
        /// 已审核或已关闭的费用行不可编辑
        /// </summary>
        private void SetFeeMatrixRowDisable(string MatrixUID)
        {
            SAPbouiCOM.Matrix matrix = CurrentForm.Items.Item(MatrixUID).Specific;
            SAPbouiCOM.DataTable dt_Use = CurrentForm.DataSources.DataTables.Item(MatrixUID == "mtx_0" ? "DT_Rece" : "DT_Pay");
            // Each row with IsCheck Y or LineStatus C has every column made read-only; other rows
            // keep their current editability.
            for (int row = 1; row <= matrix.RowCount; row++)
            {
                if (dt_Use.GetValue("IsCheck", row - 1).ToString() == "Y" || dt_Use.GetValue("LineStatus", row - 1).ToString() == "C")
                {
                    for (int col = 0; col < matrix.Columns.Count; col++)
                        matrix.CommonSetting.SetCellEditable(row, col, false);
                }
            }
        }
        #endregion

        #region 合计
        /// <summary>
        /// 账单合计（应收减应付），按 lr3 的币种
        /// </summary>
        public static void SumRMB(SAPbouiCOM.Form form, string Currency = null)
        {
            // Balance = receivable total minus payable total. For example, 5000 receivable and
            // 3200 payable give 1800 before conversion.
            ShowTotal(form, "lr2", "lr3", Currency, AmountRMB(form, "DT_Rece") - AmountRMB(form, "DT_Pay"));
        }

        /// <summary>
        /// 应收合计，按 dlr3 的币种
        /// </summary>
        public static void DebitSumRMB(SAPbouiCOM.Form form, string Currency = null)
        {
            ShowTotal(form, "dlr2", "dlr3", Currency, AmountRMB(form, "DT_Rece"));
        }

        /// <summary>
        /// 应付合计，按 clr3 的币种
        /// </summary>
        public static void CreditSumRMB(SAPbouiCOM.Form form, string Currency = null)
        {
            ShowTotal(form, "clr2", "clr3", Currency, AmountRMB(form, "DT_Pay"));
        }

        /// <summary>
        /// Sums AmountRMB over every row of the named table; an empty table gives 0.
        /// </summary>
        private static double AmountRMB(SAPbouiCOM.Form form, string Table)
        {
            SAPbouiCOM.DataTable dt_Use = form.DataSources.DataTables.Item(Table);
            double sum = 0;
            for (int i = 0; i < dt_Use.Rows.Count; i++)
                sum += Number(dt_Use.GetValue("AmountRMB", i));
            return sum;
        }

        /// <summary>
        /// 人民币金额按币种的汇率折算后显示；未选币种按人民币
        /// </summary>
        private static void ShowTotal(SAPbouiCOM.Form form, string ItemUID, string CurrencyUID, string Currency, double rmb)
        {
            // A null or empty Currency argument means the currency is read from the combo next to
            // the total.
            if (string.IsNullOrEmpty(Currency)) Currency = ((SAPbouiCOM.ComboBox)form.Items.Item(CurrencyUID).Specific).Value.Trim();
            // The RMB amount is divided by the rate, so 1800 at rate 7.2 shows 250.00. A blank
            // currency uses rate 1, and a rate of 0 shows the amount unconverted instead of
            // dividing by zero.
            decimal rate = string.IsNullOrEmpty(Currency) ? 1 : Utils.GetRateByCurrency(Currency);
            ((SAPbouiCOM.EditText)form.Items.Item(ItemUID).Specific).Value = (rate == 0 ? rmb : rmb / (double)rate).ToString("0.00", CultureInfo.InvariantCulture);
        }

        private static double Number(object Value)
        {
            string text = Convert.ToString(Value, CultureInfo.InvariantCulture);
            // Blank values count as 0. Other text is parsed with the invariant culture, so 12.5
            // reads the same under any regional setting; text that is not a number throws.
            return string.IsNullOrEmpty(text) ? 0 : Convert.ToDouble(text, CultureInfo.InvariantCulture);
        }
        #endregion
    }
}
