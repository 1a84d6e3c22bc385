using SAPbouiCOM;
using SAPBoAddon;
using SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder
{
    partial class B1Form_SurveyProgram
    {
        /// <summary>
        /// A program form opened in add mode starts as a new program with a blank line in each table.
        /// </summary>
        private void B1Form_SurveyProgram_frm_ItemEvent(B1ItemEvent pVal, ref bool BubbleEvent)
        {
            if (!pVal.BeforeAction && pVal.EventType == BoEventTypes.et_FORM_LOAD && CurrentForm.Mode == BoFormMode.fm_ADD_MODE)
            {
                FormEditModeChange(frmItemEditMode.fe_AddMode);
            }
        }

        private bool IsEmpty(string field)
        {
            DBDataSource program = CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_QS_OQSP");
            return program.GetValue(field, program.Offset).Trim() == "";
        }

        private bool IsSerialNumNull() { return IsEmpty("U_SerialNum"); }
        private bool IsSurProNameNull() { return IsEmpty("U_SurProName"); }
        private bool IsRemarksNull() { return IsEmpty("U_Remarks"); }
        private bool IsDocEntryNull() { return IsEmpty("DocEntry"); }
        private bool IsDocDateNull() { return IsEmpty("U_DocDate"); }
        private bool IsDocDueDateNull() { return IsEmpty("U_DocDueDate"); }
        private bool IsTaxDateNull() { return IsEmpty("U_TaxDate"); }
        // A field name has at most 18 characters.
        private bool IsReferenceResourcesOneNull() { return IsEmpty("U_ReferenceResOne"); }
        private bool IsReferenceResourcesTwoNull() { return IsEmpty("U_ReferenceResTwo"); }

        /// <summary>
        /// Each line table keeps at least one line once the lines without a value are dropped.
        /// </summary>
        private bool CheckMatrix()
        {
            if (mtx_fct1.VisualRowCount < 1)
            {
                ShowMessageInformation("mtx_0");
                return false;
            }
            if (mtx_fct2.VisualRowCount < 1)
            {
                ShowMessageInformation("mtx_1");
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
