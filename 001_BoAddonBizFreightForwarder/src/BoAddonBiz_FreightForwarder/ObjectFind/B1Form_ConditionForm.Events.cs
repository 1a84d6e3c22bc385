using SAPbouiCOM;
using SAPBoAddon;
using SAPBoAddon.B1AddonBase;
using SAPBoAddon.B1FormList;

namespace BoAddonBiz_FreightForwarder.ObjectFind
{
    partial class B1Form_ConditionForm
    {
        /// <summary>
        /// "1" takes the values entered for each condition (F_ from, T_ to; an empty side is left
        /// out) and lists the documents found; a document chosen in the list is opened.
        /// </summary>
        void B1Form_ConditionForm_frm_ItemEvent(B1ItemEvent pVal, ref bool BubbleEvent)
        {
            if (!pVal.BeforeAction || pVal.EventType != BoEventTypes.et_ITEM_PRESSED || pVal.ItemUID != "1") return;
            foreach (ObjectFindLines.wherefield field in Find.Lines.Wherefields)
            {
                field.FValue = Value("F_" + field.Key);
                field.TValue = Value("T_" + field.Key);
                bool noFrom = string.IsNullOrEmpty(field.FValue), noTo = string.IsNullOrEmpty(field.TValue);
                if (field.count == 1)
                    field.DeleteValue = noFrom ? WhereValue.left : WhereValue.no;
                else
                    field.DeleteValue = noFrom && noTo ? WhereValue.all : noFrom ? WhereValue.left : noTo ? WhereValue.right : WhereValue.no;
            }
            B1FormListSetting list = new B1FormListSetting();
            list.FormType = FormType;
            list.FormUID = CurrentForm.UniqueID;
            list.ListSQL = Find.Lines.SQL;
            list.FindField = "DocEntry";     // the first column, Object, is the same on every row
            CreateFormList(list);
            BubbleEvent = false;
        }

        private string Value(string uid)
        {
            try
            {
                return CurrentForm.DataSources.UserDataSources.Item(uid).ValueEx.Trim();
            }
            catch
            {
                return string.Empty;
            }
        }

        /// <summary>
        /// The document chosen in the list of found documents opens in its own form.
        /// </summary>
        void B1Form_ConditionForm_frm_AddonEvent(AddonEvent pVal, ref bool BubbleEvent)
        {
            B1FormListEvents list = pVal as B1FormListEvents;
            if (list == null || list.EventType != B1FormListEventType.et_SelectedList || !list.BeforeEvent) return;
            string objectType = list.SelectedDataTable.GetValue("Object", 0).ToString();
            string docEntry = list.SelectedDataTable.GetValue("DocEntry", 0).ToString();
            BubbleEvent = false;
            ShowForm(objectType);
            Form document = SBOApp.Forms.ActiveForm;
            document.Mode = BoFormMode.fm_FIND_MODE;
            EditText key = document.Items.Item(document.DataBrowser.BrowseBy).Specific;
            key.Value = docEntry;
            document.Items.Item("1").Click();
        }
    }
}
