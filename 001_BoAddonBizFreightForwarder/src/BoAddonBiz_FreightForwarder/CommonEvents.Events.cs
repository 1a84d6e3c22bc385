/*
 * Wires up the add-on-wide handlers for the module's document forms. The constructor reads the
 * form types from [@PELVIVIO_FORMTYPES] and subscribes the menu, item and right-click handlers.
 * The item handler then applies the status and save checks only to forms whose type is in that
 * list. On the status combo "7", the form mode is stored in CurrentFormMode before the selection,
 * and ControlOrderStatus runs after it. GetPrintTemplateFile opens the print-selection form and
 * fills its grid with the templates registered for the active form's type.
 */
using SAPbouiCOM;
using SAPBoAddon;
using SAPBoAddon.B1AddonBase;
using SAPbobsCOM;
using System.Collections.Generic;
using Form = SAPbouiCOM.Form;

namespace BoAddonBiz_FreightForwarder
{
    /// <summary>
    /// The add-on-wide events of the module's documents: menus (cancel, restore, copy, print,
    /// approval), item events (combo "new" values, the status combo, closing, saving) and the
    /// approval right-click menus.
    /// </summary>
    public partial class CommonEvents
    {
        /// <summary>
        /// Registers this instance in oCommon. The form-type list is read only once here, so rows
        /// added to the table later are not seen until a new instance is built.
        /// </summary>
        public CommonEvents() : base(SAPBoAddon.B1Addon.b.SBOApp, SAPBoAddon.B1Addon.b.SBOCompany)
        {
            oCommon = this;
            // The document form types the add-on handles are those listed in [@PELVIVIO_FORMTYPES].
            FormTypes = new List<string>();
            Recordset oRec = (Recordset)SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            oRec.DoQuery("SELECT DISTINCT U_FormType FROM [@PELVIVIO_FORMTYPES]");
            // DISTINCT keeps each form type once, which is enough because the handlers only test
            // membership with Contains.
            for (; !oRec.EoF; oRec.MoveNext())
                FormTypes.Add(oRec.Fields.Item(0).Value.ToString());
            B1MenuEvent += CommonEvents_B1MenuEvent;
            B1ItemEvent += CommonEvents_B1ItemEvent;
            B1RightClickEvent += CommonEvents_B1RightClickEvent;
        }

        private void CommonEvents_B1ItemEvent(string FormUID, B1ItemEvent pVal, ref bool BubbleEvent)
        {
            switch (pVal.EventType)
            {
                case BoEventTypes.et_COMBO_SELECT:
                    // Before the selection the form still has the mode it had before the change.
                    // That mode is kept in CurrentFormMode for ControlOrderStatus, which runs in
                    // the after-action branch.
                    if (pVal.BeforeAction)
                    {
                        if (pVal.ItemUID == "7") CurrentFormMode = SBOApp.Forms.Item(FormUID).Mode;
                    }
                    else
                    {
                        ComboBoxHandle(pVal.FormTypeEx, FormUID, pVal.ItemUID, pVal.ColUID, pVal.Row);
                        if (pVal.ItemUID == "7" && FormTypes.Contains(pVal.FormTypeEx)) ControlOrderStatus();
                    }
                    break;
                case BoEventTypes.et_ITEM_PRESSED:
                    // Only the before-action half of a press is handled, so the handlers can still
                    // cancel the click through BubbleEvent.
                    if (!pVal.BeforeAction) break;
                    if (pVal.ItemUID == "2") ClickOkButton(ref BubbleEvent);
                    Form oForm = SBOApp.Forms.Item(FormUID);
                    // The save button "1" is checked only on listed form types in add or update
                    // mode. ControlOrderEmpty gets BubbleEvent by reference, so it can stop the
                    // save.
                    if (pVal.ItemUID == "1" && FormTypes.Contains(pVal.FormTypeEx)
                        && (oForm.Mode == BoFormMode.fm_ADD_MODE || oForm.Mode == BoFormMode.fm_UPDATE_MODE))
                        ControlOrderEmpty(oForm, ref BubbleEvent);
                    break;
                case BoEventTypes.et_FORM_CLOSE:
                    if (pVal.BeforeAction) ComboBoxListFormClose(FormUID);
                    break;
            }
        }

        private void CommonEvents_B1RightClickEvent(B1ContextMenuInfo eventInfo, ref bool BubbleEvent)
        {
            if (eventInfo.BeforeAction) AddRightClickMenus();
        }

        /// <summary>
        /// Opens the print-template form for the active document: the templates of its form type
        /// and the document's DocEntry.
        /// </summary>
        private void GetPrintTemplateFile()
        {
            Form oForm = SBOApp.Forms.ActiveForm;
            // The header data source is found through the item the form browses by, whose bound
            // table is the document's header table. Offset points at the record being shown.
            DBDataSource header = oForm.DataSources.DBDataSources.Item(oForm.Items.Item(oForm.DataBrowser.BrowseBy).Specific.DataBind.TableName);
            string docEntry = header.GetValue("DocEntry", header.Offset).Trim();
            B1FormInitializePar par = new B1FormInitializePar();
            par.FatherFormUID = oForm.UniqueID;
            SAPBoAddon.B1Addon.b.ShowForm("PELVIVIO_SelectedPrint", par);
            // The code relies on the freshly shown print form being the active form, so the
            // document form is no longer returned here.
            Form printForm = SBOApp.Forms.ActiveForm;
            printForm.DataSources.UserDataSources.Item("DocEntry").ValueEx = docEntry;
            SAPbouiCOM.DataTable templates = printForm.DataSources.DataTables.Item("Grid");
            Recordset oRec = (Recordset)SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            // All printable templates are read, and the loop skips those of other form types. For
            // example, three printable rows of which one matches oForm.TypeEx give the grid a
            // single row.
            oRec.DoQuery("SELECT U_FormType, U_FileName, U_IsServer FROM [@PELVIVIO_FORMTYPES] Where U_Print = 'Y'");
            for (; !oRec.EoF; oRec.MoveNext())
            {
                if (oRec.Fields.Item("U_FormType").Value.ToString() != oForm.TypeEx) continue;
                // Each match appends one row and fills it at Rows.Count - 1, the index of the row
                // just added.
                templates.Rows.Add(1);
                templates.SetValue("U_FileName", templates.Rows.Count - 1, oRec.Fields.Item("U_FileName").Value.ToString());
                templates.SetValue("U_IsServer", templates.Rows.Count - 1, oRec.Fields.Item("U_IsServer").Value.ToString());
            }
            ((Grid)printForm.Items.Item("Grid").Specific).DataTable = templates;
        }
    }
}
