using SAPbouiCOM;
using SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder
{
    partial class B1Form_Port
    {
        /// <summary>
        /// A new port gets its Code just before the client adds it.
        /// </summary>
        void B1Form_Port_frm_FormDataEvent(B1BusinessObjectInfo BusinessObjectInfo, ref bool BubbleEvent)
        {
            if (BusinessObjectInfo.BeforeAction && BusinessObjectInfo.EventType == BoEventTypes.et_FORM_DATA_ADD)
            {
                SetCode();
            }
        }

        private bool IsPortCodeNull()
        {
            DBDataSource port = CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_PORT");
            return port.GetValue("U_PortCode", port.Offset).Trim() == "";
        }

        /// <summary>
        /// Shows the screen's message of this key (Resource\&lt;language&gt;_Message.resx) on the status bar.
        /// </summary>
        private void ShowMessageInformation(string key)
        {
            SBOApp.StatusBar.SetText(B1ResourceManager.GetInstance().GetMessageFormat(this, SBOApp.Language, key), BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Error);
        }
    }
}
