/*
 * Shared event logic for the business-operation documents. InitializeForm fills the combos and,
 * when a father form is given, copies data from that source by the father's TypeEx. Item events
 * act only after the action. They route button presses, set the data source row on matrix clicks
 * and re-run charge and cargo sums on value changes. Data events check charges before a save.
 * After a successful save they update the source documents, register a typed-in air order number
 * and refresh the serial. The three line offsets (cargo, port, file) are shared with the MoveLine
 * buttons and reset after each successful data event.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using SAPbouiCOM;
using SAPBoAddon;
using B1Assistant = SAPBoAddon.B1Assistant;
using SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder.BusinessBase
{
    /// <summary>
    /// 业务操作单：窗体事件
    /// </summary>
    internal abstract partial class B1Form_BusinessOperation_Base
    {
        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
            // Runs before the early return, so forms opened without a father still get their
            // combos filled.
            Combobox_Initialize();
            // With no father form the document opens empty.
            if (InitPar == null || string.IsNullOrEmpty(InitPar.FatherFormUID)) return;
            // 从委托单清单、空运单号使用记录、到港单或转运的业务单打开时，新建本单并复制来源单据
            string fatherType = SBOApp.Forms.Item(InitPar.FatherFormUID).TypeEx;
            // Checked in this order, and only the first match copies. Suffix tests mean any father
            // type ending in "DelegateList" takes the first branch.
            if (fatherType.EndsWith("DelegateList"))
            {
                CreateNewFromDelegateList(InitPar.FatherFormUID);
            }
            else if (!string.IsNullOrEmpty(PELVIVIO_AirOrderUsed) && fatherType == PELVIVIO_AirOrderUsed)
            {
                // An empty PELVIVIO_AirOrderUsed skips this test, so an unset type never matches a
                // father.
                CopyFromAirOrderUsed(InitPar.FatherFormUID);
            }
            else if (fatherType.EndsWith("_ArrivePort"))
            {
                CopyFromArrivePort(InitPar.FatherFormUID);
            }
            else if (fatherType.EndsWith("_BusinessOpera"))
            {
                CopyFromOperaGoOnPort(InitPar.FatherFormUID);
            }
        }

        private void B1Form_BusinessOperation_Base_frm_ItemEvent(B1ItemEvent pVal, ref bool BubbleEvent)
        {
            // Before-action item events are ignored here entirely.
            if (pVal.BeforeAction) return;
            switch (pVal.EventType)
            {
                case BoEventTypes.et_ITEM_PRESSED:
                    ItemPressed(pVal, ref BubbleEvent);
                    break;
                case BoEventTypes.et_CLICK:
                    //点击表格行，数据源定位到该行
                    if (pVal.Row > 0 && CurrentForm.Items.Item(pVal.ItemUID).Type == BoFormItemTypes.it_MATRIX)
                    {
                        // Only matrices with a "col_LineId" column reposition their data source.
                        // Other matrices are ignored. Row must be above 0, so header clicks (row 0
                        // or -1) do nothing.
                        Matrix mtx = (Matrix)CurrentForm.Items.Item(pVal.ItemUID).Specific;
                        foreach (Column column in mtx.Columns)
                        {
                            if (column.UniqueID == "col_LineId")
                            {
                                // The table bound to col_LineId is the data source whose offset is
                                // moved to the clicked row.
                                SelectClickRowAndSetOffset(pVal.ItemUID, column.DataBind.TableName, pVal.Row);
                                break;
                            }
                        }
                    }
                    break;
                case BoEventTypes.et_VALIDATE:
                    // A validate recalculates only when the value really changed. A combo
                    // selection always recalculates.
                    if (pVal.ItemChanged) ValueChanged(pVal);
                    break;
                case BoEventTypes.et_COMBO_SELECT:
                    ValueChanged(pVal);
                    break;
            }
        }

        private void ItemPressed(B1ItemEvent pVal, ref bool BubbleEvent)
        {
            // The fixed buttons return first. Any other uid is then looked up in the
            // child-document table.
            switch (pVal.ItemUID)
            {
                case "btn_Fee":     //录入费用
                    ShowForm("PELVIVIO_FF_CreateCost", CurrentForm.UniqueID);
                    return;
                case "btn_Send":    //转发单据
                    Utils.SendDocument(CurrentForm);
                    return;
                case "CaPrevious":
                case "CargoNext":
                case "CarSurvey":
                    // Each of the three line groups keeps its own offset and its own line/total
                    // labels. MoveLine's returned offset replaces the stored one.
                    CargoCurrentOffset = Utils.MoveLine(CurrentForm, pVal.ItemUID, PELVIVIO_BNO1, CargoCurrentOffset, "CargoLine", "CargoTal");
                    return;
                case "PtPrevious":
                case "PortNext":
                case "PrtSurvey":
                    PortCurrentOffset = Utils.MoveLine(CurrentForm, pVal.ItemUID, PELVIVIO_BNO2, PortCurrentOffset, "TnsLine", "TnsTal");
                    return;
                case "FlPrevious":
                case "FileNext":
                case "FleSurvey":
                    FileCurrentOffset = Utils.MoveLine(CurrentForm, pVal.ItemUID, PELVIVIO_BNO5, FileCurrentOffset, "FileLine", "FileTal");
                    return;
            }
            //子单据：勾选框与按钮
            foreach (string sonTable in CB_LABEL_UDS_DBDS_OBJECT_TABLE_DESC)
            {
                // Each entry must contain a colon, since parts[1] is read. With "A:B:…", pressing
                // A runs ClickSonCheckBox and pressing B runs ClickSonLabel. The first matching
                // entry wins.
                string[] parts = sonTable.Split(':');
                if (parts[0] == pVal.ItemUID)
                {
                    ClickSonCheckBox(pVal, ref BubbleEvent);
                    return;
                }
                if (parts[1] == pVal.ItemUID)
                {
                    ClickSonLabel(pVal);
                    return;
                }
            }
        }

        /// <summary>
        /// 货物、主运单、分提单的值改变后重新计算
        /// </summary>
        private void ValueChanged(B1ItemEvent pVal)
        {
            // Matrix column changes and find mode never trigger a recalculation.
            if (!string.IsNullOrEmpty(pVal.ColUID) || CurrentForm.Mode == BoFormMode.fm_FIND_MODE) return;
            // The cargo, MBL and SBL item lists are checked before any data binding. A uid in one
            // of them recalculates only that sum.
            if (CargoInfoSumItem.Contains(pVal.ItemUID))
            {
                Utils.MaterialSum(CurrentForm, PELVIVIO_OBNO, PELVIVIO_BNO1, SumMapping);
                return;
            }
            if (MBLCharge.Contains(pVal.ItemUID))
            {
                MBLChargeSum(pVal.FormUID);
                return;
            }
            if (SBLCharge.Contains(pVal.ItemUID))
            {
                SBLChargeSum(pVal.FormUID);
                return;
            }
            BoFormItemTypes type = CurrentForm.Items.Item(pVal.ItemUID).Type;
            // Only edit boxes and combo boxes are read through DataBind below. Other item types
            // stop here.
            if (type != BoFormItemTypes.it_EDIT && type != BoFormItemTypes.it_COMBO_BOX) return;
            dynamic specific = CurrentForm.Items.Item(pVal.ItemUID).Specific;
            string table = specific.DataBind.TableName;
            string alias = specific.DataBind.Alias;
            // On BNO3 (master bill) and BNO4 (sub bill), U_OtherPayMethod triggers the
            // other-charge recalculation, and U_Price or U_FreightPayMethod triggers the freight
            // one.
            if (table == PELVIVIO_BNO3)
            {
                if (alias == "U_OtherPayMethod") MBLOtherChangeCharge(pVal.FormUID);
                else if (alias == "U_Price" || alias == "U_FreightPayMethod") MBLFreightCharge(pVal.FormUID);
            }
            else if (table == PELVIVIO_BNO4)
            {
                if (alias == "U_OtherPayMethod") SBLOtherChangeCharge(pVal.FormUID);
                else if (alias == "U_Price" || alias == "U_FreightPayMethod") SBLFreightCharge(pVal.FormUID);
            }
            else if (table == PELVIVIO_OBNO && alias == "U_BillingWeight")
            {
                // A change of the header's U_BillingWeight recalculates freight on both bills.
                MBLFreightCharge(pVal.FormUID);
                SBLFreightCharge(pVal.FormUID);
            }
        }

        private void B1Form_BusinessOperation_Base_frm_FormDataEvent(B1BusinessObjectInfo BusinessObjectInfo, ref bool BubbleEvent)
        {
            // Add and update count as saves. Other data events only reach the offset reset.
            bool save = BusinessObjectInfo.EventType == BoEventTypes.et_FORM_DATA_ADD || BusinessObjectInfo.EventType == BoEventTypes.et_FORM_DATA_UPDATE;
            if (BusinessObjectInfo.BeforeAction)
            {
                //作废前检查是否还有未取消的费用
                if (save) CheckChargeOrderExist(ref BubbleEvent);
                // Before the action only the charge check runs, and it may clear BubbleEvent to
                // stop the save.
                return;
            }
            // A failed action skips every after-save step and also the offset reset.
            if (!BusinessObjectInfo.ActionSuccess) return;
            if (save)
            {
                //更新来源单据状态
                UpdateSourceOrderStatus();
                //登记手工录入的空运单号
                if (BusinessObjectInfo.EventType == BoEventTypes.et_FORM_DATA_ADD && !string.IsNullOrEmpty(PELVIVIO_AirOrderUsed)
                    && CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO).GetValue("U_BaseType", 0).Trim() != PELVIVIO_AirOrderUsed)
                {
                    // Runs only on add, and skipped when the header's U_BaseType at row 0 already
                    // equals the air-order-used type.
                    AddAirOrderUsed();
                }
                RefreshSerNum();
            }
            // Any successful data event that gets here, including a load, shows the first line of
            // each group again.
            CargoCurrentOffset = 0;
            PortCurrentOffset = 0;
            FileCurrentOffset = 0;
        }

        private void B1Form_BusinessOperation_Base_frm_ChooseFormListEvent(B1ChooseFormList pVal, ref bool BubbleEvent)
        {
            // Only header fields are handled, after the action, with a non-empty selection. Only
            // the first selected row is read.
            if (pVal.BeforeAction || !string.IsNullOrEmpty(pVal.ColUID)) return;
            SAPbouiCOM.DataTable selected = pVal.SelectedObjects;
            if (selected == null || selected.Rows.Count == 0) return;
            string objectType = CurrentForm.ChooseFromLists.Item(pVal.ChooseFromListUID).ObjectType;
            DBDataSource OBNO = CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO);
            // For a business-partner chooser (object type 2) bound to U_CardCode, the header gets
            // code and name, then the salesperson and default contact.
            if (objectType == "2" && ((dynamic)CurrentForm.Items.Item(pVal.ItemUID).Specific).DataBind.Alias == "U_CardCode")
            {
                //选择客户：带出客户名称、业务员与默认联系人
                string cardCode = selected.GetValue("CardCode", 0).ToString().Trim();
                OBNO.SetValue("U_CardCode", OBNO.Offset, cardCode);
                OBNO.SetValue("U_CardName", OBNO.Offset, selected.GetValue("CardName", 0).ToString().Trim());
                Utils.GetSalesPerson(OBNO, cardCode);
                dynamic contact = Utils.GetDefaultContractPerson(SBOCompany, cardCode);
                // The default contact comes back as a dynamic object, and its S_ContactPerson is
                // written to U_CntctCode.
                OBNO.SetValue("U_CntctCode", OBNO.Offset, contact.S_ContactPerson);
            }
            else if (objectType == "171")
            {
                //选择员工：带出组别与客服
                int empID = Convert.ToInt32(selected.GetValue("empID", 0));
                // For an employee chooser (object type 171), the chosen empID fills the
                // team-leader and client-service fields.
                GetTeamLeaderNameInformation(empID);
                GetClientNameInformation(empID);
            }
        }

        /// <summary>
        /// 主运单其他费付款方式：预付(PP)时预付栏可编辑，到付(CC)时到付栏可编辑
        /// </summary>
        private void MBLOtherPayChange(SAPbouiCOM.Form form, string payMethod)
        {
            // Master and sub bill share SetPayItemsEnabled. Only the item array differs.
            SetPayItemsEnabled(form, MBLItemData, payMethod);
        }

        /// <summary>
        /// 分提单其他费付款方式：预付(PP)时预付栏可编辑，到付(CC)时到付栏可编辑
        /// </summary>
        protected void SBLOtherPayChange(SAPbouiCOM.Form form, string payMethod)
        {
            SetPayItemsEnabled(form, SBLItemData, payMethod);
        }

        /// <summary>
        /// 分提单其他费付款方式改变后，预付/到付栏随之可编辑
        /// </summary>
        protected void SBLOtherPaySelected(B1ItemEvent pVal)
        {
            // Acts only on header combo selections after the action, and only when bound to BNO4's
            // U_OtherPayMethod.
            if (pVal.BeforeAction || pVal.EventType != BoEventTypes.et_COMBO_SELECT || !string.IsNullOrEmpty(pVal.ColUID)) return;
            if (CurrentForm.Items.Item(pVal.ItemUID).Type != BoFormItemTypes.it_COMBO_BOX) return;
            DataBind bind = ((SAPbouiCOM.ComboBox)CurrentForm.Items.Item(pVal.ItemUID).Specific).DataBind;
            if (bind.TableName == PELVIVIO_BNO4 && bind.Alias == "U_OtherPayMethod")
            {
                DBDataSource bno4 = CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_BNO4);
                // The pay method is read back from the data source at its current offset, where
                // the selection has already been written.
                SBLOtherPayChange(CurrentForm, bno4.GetValue("U_OtherPayMethod", bno4.Offset).Trim());
            }
        }

        /// <summary>
        /// 前五项为预付栏，后五项为到付栏
        /// </summary>
        private void SetPayItemsEnabled(SAPbouiCOM.Form form, string[] items, string payMethod)
        {
            // Find mode leaves every item as it is.
            if (form.Mode == BoFormMode.fm_FIND_MODE) return;
            bool collect = payMethod == "CC";
            // "CC" disables the first five items and enables the rest. Any other value, "PP" or
            // empty included, does the reverse. Take and Skip also work on arrays shorter than
            // ten.
            B1Assistant.Item.SetEnabled(form, items.Take(5).ToArray(), !collect);
            B1Assistant.Item.SetEnabled(form, items.Skip(5).ToArray(), collect);
        }

        /// <summary>
        /// 表格行对应的数据源行
        /// </summary>
        private int GetDBDSOffSet(Matrix m, DBDataSource d, int Row, string KeyCol)
        {
            // Maps a matrix row to its data source offset through the key column.
            return B1Assistant.Matrix.GetdbDsOffset(m, Row, KeyCol, d);
        }

        /// <summary>
        /// 根据委托单清单中勾选的委托单新建业务单（多张委托单合并为一张业务单）
        /// </summary>
        private void CreateNewFromDelegateList(string listFormUID)
        {
            SAPbouiCOM.Form listForm = SBOApp.Forms.Item(listFormUID);
            Grid grid = (Grid)listForm.Items.Item("Grid").Specific;
            List<string> docEntryList = new List<string>();
            List<string> docSerialList = new List<string>();
            for (int row = 0; row < grid.DataTable.Rows.Count; row++)
            {
                // Column 0 marks a checked row with "Y". Columns 1 and 2 hold its DocEntry and
                // serial number.
                if (grid.DataTable.Columns.Item(0).Cells.Item(row).Value.ToString() == "Y")
                {
                    docEntryList.Add(grid.DataTable.Columns.Item(1).Cells.Item(row).Value.ToString().Trim());
                    docSerialList.Add(grid.DataTable.Columns.Item(2).Cells.Item(row).Value.ToString().Trim());
                }
            }
            // With nothing checked the form stays as it was opened.
            if (docEntryList.Count == 0) return;

            // Menu 1282 is activated only when the form is not in add mode, before any data source
            // is filled.
            if (CurrentForm.Mode != BoFormMode.fm_ADD_MODE) SBOApp.Menus.Item("1282").Activate();
            DBDataSource ODLG = CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_ODLG);
            DBDataSource DLG1 = CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_DLG1);
            DBDataSource OBNO = CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO);
            DBDataSource BNO1 = CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_BNO1);

            // 表头取第一张委托单，货物取所有勾选的委托单
            SAPbouiCOM.Conditions conditions = new SAPbouiCOM.Conditions();
            SAPbouiCOM.Condition condition = conditions.Add();
            condition.Alias = "DocEntry";
            condition.CondVal = docEntryList[0];
            condition.Operation = BoConditionOperation.co_EQUAL;
            // ODLG is queried while the condition list holds only the first entry, so the header
            // comes from the first checked order.
            ODLG.Query(conditions);
            for (int i = 1; i < docEntryList.Count; i++)
            {
                // Each next condition is joined by setting OR on the previous one. With entries 5
                // and 9, DLG1 is queried with DocEntry=5 OR DocEntry=9, so it holds the cargo
                // lines of both.
                condition.Relationship = BoConditionRelationship.cr_OR;
                condition = conditions.Add();
                condition.Alias = "DocEntry";
                condition.CondVal = docEntryList[i];
                condition.Operation = BoConditionOperation.co_EQUAL;
            }
            DLG1.Query(conditions);

            Dictionary<string, object> supplyColumn = new Dictionary<string, object>();
            // The next entry for this form type is supplied as DocEntry to both the header copy
            // and the line copy.
            supplyColumn.Add("DocEntry", Utils.GetNextEntry(CurrentForm.TypeEx));
            Utils.CopyDBDS(ODLG, OBNO, supplyColumn, new List<string>() { "U_Status", "U_SerialNum" }, null, true);
            // Clearing BNO1 first means no earlier cargo lines remain beside the copied ones.
            BNO1.Clear();
            Utils.CopyDBDS(DLG1, BNO1, supplyColumn, null, null, false);

            // Today's date is written as yyyyMMdd. The source entries and serials are joined with
            // commas, so entries 5 and 9 become "5,9".
            OBNO.SetValue("U_DocDate", 0, DateTime.Now.ToString("yyyyMMdd"));
            OBNO.SetValue("U_BaseType", 0, SourceObject);
            OBNO.SetValue("U_BaseEntry", 0, string.Join(",", docEntryList));
            OBNO.SetValue("U_BaseSerial", 0, string.Join(",", docSerialList));
            // After the copy, cargo totals are summed, the first cargo line is shown, new-mode
            // items are disabled and a serial number is fetched.
            Utils.MaterialSum(CurrentForm, PELVIVIO_OBNO, PELVIVIO_BNO1, SumMapping);
            Utils.ShowDBDSNum(CurrentForm, PELVIVIO_BNO1, 0, "CargoLine", "CargoTal");
            B1Assistant.Item.SetEnabled(CurrentForm, FormSetting.FormModeSetting.itmNewModeDisable, false);
            SerialNumber.GetInstance().GetSerialNumberByProc(CurrentForm);
        }

    }
}
