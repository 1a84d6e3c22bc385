using SAPbouiCOM;

namespace BoAddonBiz_FreightForwarder
{
    partial class B1Form_CustomsCargo
    {
        private bool IsEmpty(string field)
        {
            DBDataSource cargo = CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_OCUC");
            return cargo.GetValue(field, cargo.Offset).Trim() == "";
        }

        private bool IsItemCodeNull() { return IsEmpty("U_ItemCode"); }
        private bool IsItemNameNull() { return IsEmpty("U_ItemName"); }
        private bool IsItemEnlishNameNull() { return IsEmpty("U_ItemEName"); }
        private bool IsConditionNull() { return IsEmpty("U_Condition"); }
        private bool IsFactorNull() { return IsEmpty("U_Factor"); }
        // The record's number in this master data is its Code, given just before the checks.
        private bool IsDocEntryNull() { return IsEmpty("Code"); }

        /// <summary>
        /// Shows the screen's message of this key (Resource\&lt;language&gt;_Message.resx) on the status bar.
        /// </summary>
        private void ShowMessageInformation(string key)
        {
            SBOApp.StatusBar.SetText(B1ResourceManager.GetInstance().GetMessageFormat(this, SBOApp.Language, key), BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Error);
        }
    }
}
