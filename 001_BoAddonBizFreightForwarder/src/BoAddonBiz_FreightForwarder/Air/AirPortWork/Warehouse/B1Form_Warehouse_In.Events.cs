/*
 * Drives the warehouse-in form, whose header is @PELVIVIO_FF_OSTG and whose cargo lines are
 * @PELVIVIO_FF_STG1. Initialization fills the transport-type combo. It also loads every OITM item
 * with a price of 0.0 into DT_Fee for the fee matrix, and in add mode it prepares a new document.
 * Buttons step through or list the cargo lines, bill the airport cash fees, or prepare the next
 * document after a successful Add. After a successful add or update, UpdateBO runs. CashBill turns
 * the fee rows into Charges, creates a sales order and then a delivery from it, and prints that
 * delivery.
 */
using System;
using System.Linq;
using SAPbouiCOM;
using SAPBoAddon;
using B1AddonBase = SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder.Air.AirPortWork.Warehouse
{
    /// <summary>
    /// 入库(北京仓储)：窗体事件
    /// </summary>
    public partial class B1Form_Warehouse_In
    {
        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
            //运输方式：空运或不分运输方式
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("TransType"), "Code", "Name", "@PELVIVIO_FF_OMOT", "Code", null, "U_Type='Air' or U_Type IS NULL", true, true, true);
            //机场现结费用：物料清单，填写单价的行开单
            CurrentForm.DataSources.DataTables.Item("DT_Fee").ExecuteQuery("SELECT ItemCode, ItemName, CodeBars, 0.0 AS Price FROM OITM ORDER BY ItemCode");
            ((Matrix)CurrentForm.Items.Item("mtx_fee").Specific).LoadFromDataSource();
            // Only add mode needs a serial number, date and operator; loaded documents keep
            // theirs.
            if (CurrentForm.Mode == BoFormMode.fm_ADD_MODE) NewDocument();
        }

        /// <summary>
        /// 新单：流水号、文件日期与制单人
        /// </summary>
        private void NewDocument()
        {
            GetSerialNumberByProc(CurrentForm);
            CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_OSTG").SetValue("U_DocDate", 0, DateTime.Now.ToString("yyyyMMdd"));
            // The operator is stored as the text form of the logged-in user's numeric signature.
            CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_OSTG").SetValue("U_Operator", 0, SBOCompany.UserSignature.ToString());
        }

        private void B1Form_Warehouse_In_frm_ChooseFormListEvent(B1AddonBase.B1ChooseFormList pVal, ref bool BubbleEvent)
        {
            // Only the customer chooser on item "13" is handled, after the choice; an empty
            // selection leaves the header unchanged, and only the first chosen row is copied.
            if (pVal.BeforeAction || pVal.ItemUID != "13") return;
            SAPbouiCOM.DataTable selected = pVal.SelectedObjects;
            if (selected == null || selected.Rows.Count == 0) return;
            //客户名称
            DBDataSource OSTG = CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_OSTG");
            OSTG.SetValue("U_CardCode", 0, selected.GetValue("CardCode", 0).ToString().Trim());
            OSTG.SetValue("U_CardName", 0, selected.GetValue("CardName", 0).ToString().Trim());
        }

        private void B1Form_Warehouse_In_frm_ItemEvent(B1AddonBase.B1ItemEvent pVal, ref bool BubbleEvent)
        {
            // Only completed button presses reach the switch; before-action presses and all other
            // event types return at once.
            if (pVal.BeforeAction || pVal.EventType != BoEventTypes.et_ITEM_PRESSED) return;
            switch (pVal.ItemUID)
            {
                case "Previous":
                case "Next":
                case "Survey":
                    //货物行：上一条、下一条、清单
                    try
                    {
                        // Previous and Next return the new cargo-line offset, which is kept in
                        // CargoCurrentOffset; Survey leaves the offset as it was. Any exception
                        // becomes a status-bar warning instead of leaving the event.
                        if (pVal.ItemUID == "Survey") Utils.Survey(SBOApp, SBOCompany, CurrentForm.UniqueID, "@PELVIVIO_FF_STG1");
                        else CargoCurrentOffset = pVal.ItemUID == "Previous" ? Utils.Previous(SBOApp, CurrentForm.UniqueID, "@PELVIVIO_FF_STG1") : Utils.Next(SBOApp, CurrentForm.UniqueID, "@PELVIVIO_FF_STG1");
                    }
                    catch (Exception ex)
                    {
                        SBOApp.StatusBar.SetText(ex.Message, BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Warning);
                    }
                    break;
                case "btnBill":
                    CashBill();
                    break;
                // The form can stay in add mode after a successful Add, and only then are a fresh
                // serial number, date and operator set for the next document.
                case "1":
                    //添加成功后窗体仍为新增模式：下一张单据
                    if (pVal.ActionSuccess && CurrentForm.Mode == BoFormMode.fm_ADD_MODE) NewDocument();
                    break;
            }
        }

        private void B1Form_Warehouse_In_frm_FormDataEvent(B1AddonBase.B1BusinessObjectInfo BusinessObjectInfo, ref bool BubbleEvent)
        {
            //保存后把到港时间写回业务单
            if (!BusinessObjectInfo.BeforeAction && BusinessObjectInfo.ActionSuccess
                && (BusinessObjectInfo.EventType == BoEventTypes.et_FORM_DATA_ADD || BusinessObjectInfo.EventType == BoEventTypes.et_FORM_DATA_UPDATE))
            {
                UpdateBO();
            }
        }

        /// <summary>
        /// 机场现结：填写单价的费用生成销售订单与交货单，并打印现结账单
        /// </summary>
        private void CashBill()
        {
            // The header supplies the customer and the source business order for every charge.
            DBDataSource OSTG = CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_OSTG");
            ((Matrix)CurrentForm.Items.Item("mtx_fee").Specific).FlushToDataSource();
            SAPbouiCOM.DataTable fee = CurrentForm.DataSources.DataTables.Item("DT_Fee");
            try
            {
                Charges charges = new Charges();
                charges.CardCode = OSTG.GetValue("U_CardCode", 0).Trim();
                charges.CardName = OSTG.GetValue("U_CardName", 0).Trim();
                charges.BaseEntry = OSTG.GetValue("U_BaseEntry", 0).Trim();
                charges.BaseSerialNum = OSTG.GetValue("U_BaseSerial", 0).Trim();
                // The matrix was flushed just before, so DT_Fee holds the prices as shown on
                // screen. Every row becomes a charge, including rows whose price was left at the
                // loaded 0.0, and the bar code is carried as the charge's short name.
                for (int i = 0; i < fee.Rows.Count; i++)
                {
                    Charge line = charges.New();
                    line.ItemCode = Convert.ToString(fee.GetValue("ItemCode", i));
                    line.ItemName = Convert.ToString(fee.GetValue("ItemName", i));
                    line.ShortName = Convert.ToString(fee.GetValue("CodeBars", i));
                    line.Price = Convert.ToDouble(fee.GetValue("Price", i));
                }
                int salesOrder = CreateSalesOrder(charges);
                // The delivery is built from the new sales order and is given the number of
                // charges with a positive price; for example, three priced rows out of fifty items
                // pass 3.
                int delivery = CreateDelivery(salesOrder, charges.CardCode, charges.Count(line => line.Price > 0));
                SBOApp.StatusBar.SetText("机场现结：销售订单 " + salesOrder + "，交货单 " + delivery, BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Success);
                // Printing runs only after both documents were created. An exception in any step
                // stops the steps after it, and its message is shown as a status-bar error.
                PrintDelivery(delivery);
            }
            catch (Exception ex)
            {
                SBOApp.StatusBar.SetText(ex.Message, BoMessageTime.bmt_Medium, BoStatusBarMessageType.smt_Error);
            }
        }
    }
}
