/*
 * Handles the sales order form's events. When it is opened from a form whose type equals
 * BaseObject, it starts a new document and copies that quote in. After item presses it runs the
 * order-list, send and paging buttons for cargo, company and file lines, and it re-sums cargo into
 * the header after a changed cargo value. Successful data events reset the three shared paging
 * offsets. The choose-from-list either copies a chosen quote in or fills in customer details.
 */
using System;
using System.Linq;
using SAPbouiCOM;
using SAPBoAddon;
using B1AddonBase = SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder.BusinessBase
{
    /// <summary>
    /// 业务订单：窗体事件
    /// </summary>
    public abstract partial class B1Form_SalesOrder_Base
    {
        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
            // Combo boxes are set up on every open; the copy below needs a parent form UID.
            Combobox_Initialize();
            if (InitPar == null || string.IsNullOrEmpty(InitPar.FatherFormUID)) return;
            // 从报价单打开时，新建业务订单并复制报价单
            if (SBOApp.Forms.Item(InitPar.FatherFormUID).TypeEx != BaseObject) return;
            // The copy needs add mode; menu 1282 is activated only when the form is in another
            // mode.
            if (CurrentForm.Mode != BoFormMode.fm_ADD_MODE) SBOApp.Menus.Item("1282").Activate();
            CreateNewFromQuote(InitPar.FatherFormUID);
        }

        private void B1Form_SalesOrder_Base_frm_ItemEvent(B1AddonBase.B1ItemEvent pVal, ref bool BubbleEvent)
        {
            // Only after-action events are handled; BubbleEvent is never changed.
            if (pVal.BeforeAction) return;
            switch (pVal.EventType)
            {
                case BoEventTypes.et_ITEM_PRESSED:
                    switch (pVal.ItemUID)
                    {
                        // Item "139" opens the list of sales orders used to create a delegate.
                        case "139":     //选择业务订单生成委托单
                            ShowSalesOrderListForm(CurrentForm);
                            break;
                        case "btn_Send":
                            Utils.SendDocument(CurrentForm);
                            break;
                        case "CaPrevious":
                        case "CargoNext":
                        case "CarSurvey":
                            // The offset returned by Utils.MoveLine is kept so later presses
                            // continue from it.
                            CargoCurrentOffset = Utils.MoveLine(CurrentForm, pVal.ItemUID, PELVIVIO_SOD1, CargoCurrentOffset, "CargoLine", "CargoTal");
                            break;
                        case "CoPrevious":
                        case "ComNext":
                        case "ComSurvey":
                            CompanyCurrentOffset = Utils.MoveLine(CurrentForm, pVal.ItemUID, PELVIVIO_SOD2, CompanyCurrentOffset, "ComLine", "ComTal");
                            break;
                        case "FlPrevious":
                        case "FileNext":
                        case "FleSurvey":
                            FileCurrentOffset = Utils.MoveLine(CurrentForm, pVal.ItemUID, PELVIVIO_SOD5, FileCurrentOffset, "FileLine", "FileTal");
                            break;
                    }
                    break;
                case BoEventTypes.et_VALIDATE:
                    //货物数量、重量、体积、金额改变后重新汇总到表头
                    if (pVal.ItemChanged && CargoInfoSumItem.Contains(pVal.ItemUID))
                    {
                        // Sums cargo table SOD1 into header OSOD, only when a value in
                        // CargoInfoSumItem actually changed.
                        Utils.MaterialSum(CurrentForm, PELVIVIO_OSOD, PELVIVIO_SOD1, SumMapping);
                    }
                    break;
            }
        }

        private void B1Form_SalesOrder_Base_frm_FormDataEvent(B1AddonBase.B1BusinessObjectInfo BusinessObjectInfo, ref bool BubbleEvent)
        {
            // Unlike the delegate form, a successful add here updates no source document; only the
            // offsets are reset.
            if (BusinessObjectInfo.BeforeAction || !BusinessObjectInfo.ActionSuccess) return;
            //载入或保存后各明细从第一行显示
            CargoCurrentOffset = 0;
            CompanyCurrentOffset = 0;
            FileCurrentOffset = 0;
        }

        private void B1Form_SalesOrder_Base_frm_ChooseFormListEvent(B1AddonBase.B1ChooseFormList pVal, ref bool BubbleEvent)
        {
            // Column-level lists are ignored, as are empty selections.
            if (pVal.BeforeAction || !string.IsNullOrEmpty(pVal.ColUID)) return;
            SAPbouiCOM.DataTable selected = pVal.SelectedObjects;
            if (selected == null || selected.Rows.Count == 0) return;
            string objectType = CurrentForm.ChooseFromLists.Item(pVal.ChooseFromListUID).ObjectType;
            // A list of the same object type as the parent check above copies the chosen quote
            // through CopyFrom.
            if (objectType == BaseObject)
            {
                //选择报价单：复制报价单到本订单
                CopyFrom(pVal);
            }
            else if (objectType == "2" && ((dynamic)CurrentForm.Items.Item(pVal.ItemUID).Specific).DataBind.Alias == "U_CardCode")
            {
                //选择客户：带出客户名称、业务员与默认联系人
                DBDataSource OSOD = CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OSOD);
                // Only the first selected customer is used; as on the delegate form, only the
                // contact code is filled, not phone or fax.
                string cardCode = selected.GetValue("CardCode", 0).ToString().Trim();
                OSOD.SetValue("U_CardCode", OSOD.Offset, cardCode);
                OSOD.SetValue("U_CardName", OSOD.Offset, selected.GetValue("CardName", 0).ToString().Trim());
                Utils.GetSalesPerson(OSOD, cardCode);
                dynamic contact = Utils.GetDefaultContractPerson(SBOCompany, cardCode);
                OSOD.SetValue("U_CntctCode", OSOD.Offset, contact.S_ContactPerson);
            }
        }

    }
}
