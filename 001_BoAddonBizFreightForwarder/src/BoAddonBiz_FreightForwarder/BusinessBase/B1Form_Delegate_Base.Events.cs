/*
 * Handles the delegate form's events. When the form is opened from a quote or from a sales-order
 * list form, it starts a new document and copies the source into it. After item presses it runs
 * the copy-to, send and paging buttons for cargo, company and file lines, and after a changed
 * cargo value it re-sums cargo into the header. After a successful data event it marks source
 * orders and resets the paging offsets, and after a choose-from-list it fills in customer or
 * employee details. The three offset fields are shared state: each paging press stores what
 * Utils.MoveLine returns, and data events set them back to zero.
 */
using System;
using System.Linq;
using SAPbouiCOM;
using SAPBoAddon;
using B1AddonBase = SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder.BusinessBase
{
    /// <summary>
    /// 委托单：窗体事件
    /// </summary>
    internal abstract partial class B1Form_Delegate_Base
    {
        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
            Combobox_Initialize();
            // Combo boxes are always set up; without a parent form UID the form simply opens as it
            // is.
            if (InitPar == null || string.IsNullOrEmpty(InitPar.FatherFormUID)) return;
            // 从报价单或业务订单清单打开时，新建委托单并复制来源单据
            string fatherType = SBOApp.Forms.Item(InitPar.FatherFormUID).TypeEx;
            // Only a quote parent or a parent whose type ends with "SalesOrderList" leads to a
            // copy; any other parent leaves the form untouched.
            if (fatherType != SourceQuoteObject && !fatherType.EndsWith("SalesOrderList")) return;
            // The copy needs an add-mode form, so menu 1282 is activated only when the form is in
            // some other mode.
            if (CurrentForm.Mode != BoFormMode.fm_ADD_MODE) SBOApp.Menus.Item("1282").Activate();
            if (fatherType == SourceQuoteObject)
            {
                CreateNewFromQuote(InitPar.FatherFormUID);
            }
            else
            {
                CreateNewFromSalesOrderList(InitPar.FatherFormUID);
            }
        }

        private void B1Form_Delegate_Base_frm_ItemEvent(B1AddonBase.B1ItemEvent pVal, ref bool BubbleEvent)
        {
            // Only after-action events are handled, so this handler never clears BubbleEvent and
            // cannot veto anything.
            if (pVal.BeforeAction) return;
            switch (pVal.EventType)
            {
                case BoEventTypes.et_ITEM_PRESSED:
                    switch (pVal.ItemUID)
                    {
                        case "btn_copyto":  //选择委托单生成业务单
                            ShowDelegateListForm(CurrentForm);
                            break;
                        case "btn_Send":
                            Utils.SendDocument(CurrentForm);
                            break;
                        case "CaPrevious":
                        case "CargoNext":
                        case "CarSurvey":
                            // All three buttons of a group go to the same call with their own UID;
                            // the returned offset is kept so the next press continues from that
                            // line.
                            CargoCurrentOffset = Utils.MoveLine(CurrentForm, pVal.ItemUID, PELVIVIO_DLG1, CargoCurrentOffset, "CargoLine", "CargoTal");
                            break;
                        case "CoPrevious":
                        case "ComNext":
                        case "ComSurvey":
                            CompanyCurrentOffset = Utils.MoveLine(CurrentForm, pVal.ItemUID, PELVIVIO_DLG2, CompanyCurrentOffset, "ComLine", "ComTal");
                            break;
                        case "FlPrevious":
                        case "FileNext":
                        case "FleSurvey":
                            FileCurrentOffset = Utils.MoveLine(CurrentForm, pVal.ItemUID, PELVIVIO_DLG4, FileCurrentOffset, "FileLine", "FileTal");
                            break;
                    }
                    break;
                case BoEventTypes.et_VALIDATE:
                    //货物数量、重量、体积、金额改变后重新汇总到表头
                    if (pVal.ItemChanged && CargoInfoSumItem.Contains(pVal.ItemUID))
                    {
                        // Runs only when the value really changed and the item is listed in
                        // CargoInfoSumItem, so plain tabbing through fields does not re-sum.
                        Utils.MaterialSum(CurrentForm, PELVIVIO_ODLG, PELVIVIO_DLG1, SumMapping);
                    }
                    break;
            }
        }

        private void B1Form_Delegate_Base_frm_FormDataEvent(B1AddonBase.B1BusinessObjectInfo BusinessObjectInfo, ref bool BubbleEvent)
        {
            // Before-action and failed events change nothing.
            if (BusinessObjectInfo.BeforeAction || !BusinessObjectInfo.ActionSuccess) return;
            //委托单添加后来源业务订单改为已委托
            if (BusinessObjectInfo.EventType == BoEventTypes.et_FORM_DATA_ADD)
            {
                // Only a successful add marks the source order; updates and loads do not.
                UpdateSourceOrderStatus();
            }
            // Every successful data event, including a load, resets paging so the newly shown
            // record starts at its first line.
            CargoCurrentOffset = 0;
            CompanyCurrentOffset = 0;
            FileCurrentOffset = 0;
        }

        private void B1Form_Delegate_Base_frm_ChooseFormListEvent(B1AddonBase.B1ChooseFormList pVal, ref bool BubbleEvent)
        {
            // Choose-from-lists on matrix columns are ignored; only header fields are handled.
            if (pVal.BeforeAction || !string.IsNullOrEmpty(pVal.ColUID)) return;
            SAPbouiCOM.DataTable selected = pVal.SelectedObjects;
            // Only the first selected row (index 0) is read.
            if (selected == null || selected.Rows.Count == 0) return;
            string objectType = CurrentForm.ChooseFromLists.Item(pVal.ChooseFromListUID).ObjectType;
            DBDataSource ODLG = CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_ODLG);
            // The item's Specific is read through dynamic, so DataBind.Alias is resolved only at
            // run time.
            if (objectType == "2" && ((dynamic)CurrentForm.Items.Item(pVal.ItemUID).Specific).DataBind.Alias == "U_CardCode")
            {
                //选择客户：带出客户名称、业务员与默认联系人
                string cardCode = selected.GetValue("CardCode", 0).ToString().Trim();
                ODLG.SetValue("U_CardCode", ODLG.Offset, cardCode);
                ODLG.SetValue("U_CardName", ODLG.Offset, selected.GetValue("CardName", 0).ToString().Trim());
                Utils.GetSalesPerson(ODLG, cardCode);
                dynamic contact = Utils.GetDefaultContractPerson(SBOCompany, cardCode);
                ODLG.SetValue("U_CntctCode", ODLG.Offset, contact.S_ContactPerson);
            }
            else if (objectType == "171")
            {
                //选择员工：带出组别与客服
                int empID = Convert.ToInt32(selected.GetValue("empID", 0));
                GetTeamLeaderNameInformation(empID);
                GetClientNameInformation(empID);
            }
        }

    }
}
