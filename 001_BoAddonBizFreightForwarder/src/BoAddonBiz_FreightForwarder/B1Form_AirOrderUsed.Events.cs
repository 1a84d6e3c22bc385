/*
 * Handles the air-waybill usage form, whose header @PELVIVIO_FF_OAOU is always read at its current
 * offset. Before button "1" acts, AirOrderExists runs and a new record with no status gets status
 * P. Before the send button acts, CheckAirOrdervalid may cancel it, and changed items 914_1 or 37
 * run ConformCloseDate. After presses, item 27 refreshes item enabling, the send button calls
 * ChangeOrderStatus and sets status S, and copy-to builds a business order. A successful add runs
 * AirOrderUsed, and a successful update runs CloseAirOrderUse. Updates and record navigation both
 * reset the IsClose user data source to N.
 */
using System;
using SAPbouiCOM;
using B1AddonBase = SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder
{
    /// <summary>
    /// 主单领用：窗体事件
    /// </summary>
    partial class B1Form_AirOrderUsed
    {
        void B1Form_AirOrderUsed_frm_MenuEvent(B1AddonBase.B1MenuEvent pVal, ref bool BubbleEvent)
        {
            if (pVal.BeforeAction) return;
            switch (pVal.MenuUID)
            {
                // The listed menu IDs all reset IsClose after the menu action has run, so a close
                // flag set on one record is not carried over to the next.
                case "1281":
                case "1282":
                case "1288":
                case "1289":
                case "1290":
                case "1291":
                    //换单后清除临时的关闭标记
                    CurrentForm.DataSources.UserDataSources.Item("IsClose").ValueEx = "N";
                    break;
            }
        }

        void B1Form_AirOrderUsed_frm_ChooseFormListEvent(B1AddonBase.B1ChooseFormList pVal, ref bool BubbleEvent)
        {
            // ActionSuccess is required, so a cancelled chooser changes nothing; only the first
            // chosen row is copied.
            if (pVal.BeforeAction || !pVal.ActionSuccess || pVal.SelectedObjects == null) return;
            DBDataSource QTData = CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_OAOU");
            SAPbouiCOM.DataTable selected = pVal.SelectedObjects;
            switch (pVal.ItemUID)
            {
                case "9":   //主单：航空公司代码-主单号
                    // Values are written at QTData.Offset, the record the form currently shows,
                    // not at a fixed row 0.
                    QTData.SetValue("U_AirOrderEntry", QTData.Offset, selected.GetValue("DocEntry", 0).ToString());
                    // The stored order number is the airline code and the order number, each
                    // trimmed and joined by a hyphen: 999 and 12345678 give 999-12345678.
                    QTData.SetValue("U_OrderNumber", QTData.Offset, selected.GetValue("U_AirlineCode", 0).ToString().Trim() + "-" + selected.GetValue("U_OrderNumber", 0).ToString().Trim());
                    QTData.SetValue("U_Airline", QTData.Offset, selected.GetValue("U_Airline", 0).ToString());
                    break;
                case "11":  //委托公司
                    QTData.SetValue("U_CompanyC", QTData.Offset, selected.GetValue("CardCode", 0).ToString());
                    QTData.SetValue("U_Company", QTData.Offset, selected.GetValue("CardName", 0).ToString());
                    break;
            }
        }

        void B1Form_AirOrderUsed_frm_ItemEvent(B1AddonBase.B1ItemEvent pVal, ref bool BubbleEvent)
        {
            try
            {
                if (pVal.BeforeAction)
                {
                    // BubbleEvent is checked so that these steps are skipped when an earlier
                    // handler has already cancelled the press.
                    if (pVal.EventType == BoEventTypes.et_ITEM_PRESSED && pVal.ItemUID == "1" && BubbleEvent)
                    {
                        // An exception from AirOrderExists reaches the catch below, which cancels
                        // the press and shows the message.
                        AirOrderExists();
                        DBDataSource QTData = CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_OAOU");
                        // P is only a default for new records: a status that is already set is
                        // kept, and records in other modes are left as they are.
                        if (CurrentForm.Mode == BoFormMode.fm_ADD_MODE && QTData.GetValue("U_Status", QTData.Offset).Trim() == "")
                            QTData.SetValue("U_Status", QTData.Offset, "P");
                    }
                    if (pVal.EventType == BoEventTypes.et_ITEM_PRESSED && pVal.ItemUID == "btn_Send") CheckAirOrdervalid(ref BubbleEvent);
                    // ItemChanged limits the date check to real edits of items 914_1 or 37, and
                    // the check may cancel the validation through BubbleEvent.
                    if (pVal.EventType == BoEventTypes.et_VALIDATE && pVal.ItemChanged && (pVal.ItemUID == "914_1" || pVal.ItemUID == "37")) ConformCloseDate(ref BubbleEvent);
                    return;
                }
                // After the action, only button presses are handled.
                if (pVal.EventType != BoEventTypes.et_ITEM_PRESSED) return;
                switch (pVal.ItemUID)
                {
                    case "27":          //关闭主单
                        SetItemsEnableInNullify();
                        break;
                    case "btn_Send":    //发送
                        // ChangeOrderStatus runs first, and the header status S is then written
                        // into the form's data source.
                        ChangeOrderStatus();
                        DBDataSource QTData = CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_OAOU");
                        QTData.SetValue("U_Status", QTData.Offset, "S");
                        break;
                    case "btn_copyto":  //创建业务单
                        CopytoBusinessOperation();
                        break;
                }
            }
            catch (Exception ex)
            {
                // Cancelling matters in the before-action branch, where it stops the pressed
                // action; in both branches the error is shown on the status bar.
                BubbleEvent = false;
                SBOApp.StatusBar.SetText(ex.Message, BoMessageTime.bmt_Medium, BoStatusBarMessageType.smt_Error);
            }
        }

        void B1Form_AirOrderUsed_frm_FormDataEvent(B1AddonBase.B1BusinessObjectInfo BusinessObjectInfo, ref bool BubbleEvent)
        {
            // Only completed, successful data events are handled, so a failed add never marks the
            // waybill as used.
            if (BusinessObjectInfo.BeforeAction || !BusinessObjectInfo.ActionSuccess) return;
            try
            {
                switch (BusinessObjectInfo.EventType)
                {
                    case BoEventTypes.et_FORM_DATA_ADD:     //主单改为已领用
                        AirOrderUsed();
                        break;
                    case BoEventTypes.et_FORM_DATA_UPDATE:  //确认航空公司结算日期后关闭
                        // After CloseAirOrderUse, the IsClose flag goes back to N and item
                        // enabling is recomputed for the updated record.
                        CloseAirOrderUse();
                        CurrentForm.DataSources.UserDataSources.Item("IsClose").ValueEx = "N";
                        SetItemsEnableInNullify();
                        break;
                    case BoEventTypes.et_FORM_DATA_LOAD:
                        // Each loaded record gets its item enabling recomputed, so the fields
                        // follow that record's own state.
                        SetItemsEnableInNullify();
                        break;
                }
            }
            catch (Exception ex)
            {
                SBOApp.StatusBar.SetText(ex.Message, BoMessageTime.bmt_Medium, BoStatusBarMessageType.smt_Error);
            }
        }
    }
}
