/*
 * Keeps the order-number settings screen and its numbering rules linked. Pressing "1" in update
 * mode runs Save before the client saves, and a failure blocks that save. Clicking a row's link
 * arrow in mtx_0 opens the numbering-rule screen and hands it that row's DocEntry through the
 * "Code" user data source.
 */
using System;
using SAPbouiCOM;
using SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder
{
    public partial class B1Form_OrderNumber
    {
        /// <summary>
        /// "1" saves the changed settings; a row's link arrow opens the numbering rule of that
        /// object with its rule lines.
        /// </summary>
        private void B1Form_OrderNumber_frm_ItemEvent(B1ItemEvent pVal, ref bool BubbleEvent)
        {
            if (pVal.BeforeAction && pVal.EventType == BoEventTypes.et_ITEM_PRESSED && pVal.ItemUID == "1" && CurrentForm.Mode == BoFormMode.fm_UPDATE_MODE)
            {
                try
                {
                    // Any exception thrown by Save ends up in the catch below rather than escaping
                    // the event.
                    Save();
                }
                catch (Exception ex)
                {
                    SBOApp.StatusBar.SetText(ex.Message, BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Error);
                    // Clearing BubbleEvent before the action stops the client's own save, so
                    // nothing is stored when Save failed.
                    BubbleEvent = false;
                }
            }
            if (!pVal.BeforeAction && pVal.EventType == BoEventTypes.et_MATRIX_LINK_PRESSED && pVal.ItemUID == "mtx_0")
            {
                DBDataSource ds = CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_ONNM");
                // Matrix rows start at 1 and data source offsets at 0, so clicking row 3 reads
                // DocEntry at offset 2.
                string code = ds.GetValue("DocEntry", pVal.Row - 1).Trim();
                ShowForm("PELVIVIO_FF_NumberRule", CurrentForm.UniqueID);
                // The form opened by ShowForm is taken to be the active form, and it receives the
                // code.
                Form rule = SBOApp.Forms.ActiveForm;
                rule.DataSources.UserDataSources.Item("Code").Value = code;
                ChildOp(rule);
                // The NumberRule screen checks its code only in update mode, so it starts here in
                // OK mode.
                rule.Mode = BoFormMode.fm_OK_MODE;
            }
        }
    }
}
