/*
 * Sets up the invoice list form: it names its screen layout, lets every save through without
 * checks, and hooks an item-event handler when the form object is built. ListFind reads a column
 * name from item "5" and a search value from item "6", then asks the grid helper to find the
 * matching row in the grid "Grid" bound to data table "Table".
 */
using System.Windows.Forms;

using SAPbobsCOM;
using SAPbouiCOM;


using SAPBoAddon;

using BoAddonBiz_FreightForwarder.BusinessBase;

namespace BoAddonBiz_FreightForwarder.Cost.OpenInvoice
{
    public partial class B1Form_InvoiceList : SAPBoAddon.B1Form
    {
        protected override bool BeforeSaveCheckFormData()
        {
            // No check is made here, so saving is never blocked by this form.
            return true;
        }

        protected override void FormEditModeChange(frmItemEditMode frmEditMode)
        {
        }

        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            FormSetting.FormType = "PELVIVIO_InvoiceList";
            // The layout file name is built from the form type, giving
            // "PELVIVIO_InvoiceListForm.srf".
            FormSetting.FormFileName = FormSetting.FormType + "Form.srf";
        }
        protected override void InitializeForm(B1FormInitializePar InitPar)
        {

        }
        public B1Form_InvoiceList()
        {
            this.frm_ItemEvent += new IB1FormEvents.B1ItemEventEventHandler(B1Form_InvoiceList_frm_ItemEvent);
        }

        /// <summary>
        /// 查询匹配
        /// </summary>
        /// <param name="FormUID"></param>
        private void ListFind(string FormUID)
        {
            SBOApp.Forms.Item(FormUID);
            string FindField = (string)SAPBoAddon.B1Assistant.Item.GetValue(FormUID, "5");
            string FindVal = (string)SAPBoAddon.B1Assistant.Item.GetValue(FormUID, "6");
            // A blank or whitespace-only column choice falls back to the CardName column, so a
            // search still runs when the user picks no column.
            if (string.IsNullOrWhiteSpace(FindField))
            {
                FindField = "CardName";
            }
            SAPBoAddon.B1Assistant.Grid.GridTableFindRow(FormUID, "Grid", "Table", FindField, FindVal);
        }

    }
}
