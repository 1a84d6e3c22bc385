using SAPbouiCOM;
using SAPBoAddon;
using SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder
{
    partial class B1Form_SurverResult
    {
        /// <summary>
        /// A result form opened in add mode starts as a new result with a blank line.
        /// </summary>
        private void B1Form_SurverResult_frm_ItemEvent(B1ItemEvent pVal, ref bool BubbleEvent)
        {
            if (!pVal.BeforeAction && pVal.EventType == BoEventTypes.et_FORM_LOAD && CurrentForm.Mode == BoFormMode.fm_ADD_MODE)
            {
                FormEditModeChange(frmItemEditMode.fe_AddMode);
            }
        }

        private bool IsEmpty(string field)
        {
            DBDataSource result = CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_QS_OQSR");
            return result.GetValue(field, result.Offset).Trim() == "";
        }

        private bool IsSerialNumNull() { return IsEmpty("U_SerialNum"); }
        private bool IsCardCodeNull() { return IsEmpty("U_CardCode"); }
        private bool IsCardNameNull() { return IsEmpty("U_CardName"); }
        private bool IsPhoneNull() { return IsEmpty("U_Phone"); }
        private bool IsReadDateNull() { return IsEmpty("U_ReadDate"); }
        private bool IsSurProcodeNull() { return IsEmpty("U_SurProcode"); }
        private bool IsSurProNameNull() { return IsEmpty("U_SurProName"); }
        private bool IsDocDateNull() { return IsEmpty("U_DocDate"); }
        private bool IsDocDueDateNull() { return IsEmpty("U_DocDueDate"); }
        private bool IsTaxDateNull() { return IsEmpty("U_TaxDate"); }
        private bool IsSureryDateNull() { return IsEmpty("U_SureryDate"); }
        // A field name has at most 18 characters.
        private bool IsReferenceResourcesOneNull() { return IsEmpty("U_ReferenceResOne"); }
        private bool IsReferenceResourcesTwoNull() { return IsEmpty("U_ReferenceResTwo"); }
        private bool IsCntctCodeNull() { return IsEmpty("U_CntctCode"); }
        private bool IsRemarksNull() { return IsEmpty("U_Remarks"); }

        /// <summary>
        /// The line table keeps at least one line once the lines without a value are dropped.
        /// </summary>
        private bool CheckMatrix()
        {
            if (mtx_fct1.VisualRowCount < 1)
            {
                ShowMessageInformation("mtx_0");
                return false;
            }
            return true;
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
