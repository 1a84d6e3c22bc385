/*
 * Lets the user pick a print template from a grid and either stores the choice or sends it to a
 * print service. SelectedRow marks a row and shows the Print item only when that row's U_IsServer
 * is "Y". SelectGridRow and Printing both read the template file name from the first selected grid
 * row and the document key from the DocEntry user data source, so a row must already be selected.
 * SelectGridRow hands both values to Utils.SetPrintSetting; Printing runs only for server
 * templates and reports the result in a message box.
 */
using SAPbouiCOM;
using SAPbobsCOM;
using SAPBoAddon;
using B1Assistant = SAPBoAddon.B1Assistant;
using System;
using System.Windows.Forms;
using System.Configuration;

namespace BoAddonBiz_FreightForwarder.AddonPrint
{
    partial class B1Form_SelectPrintTemplate : B1Form
    {
        /// <summary>
        /// Registers the item-event handler once per instance, so form item events reach this
        /// class.
        /// </summary>
        public B1Form_SelectPrintTemplate()
        {
            this.frm_ItemEvent += new IB1FormEvents.B1ItemEventEventHandler(B1Form_SelectPrintTemplate_frm_ItemEvent);
        }
        protected override bool BeforeSaveCheckFormData()
        {
            return true;
        }

        protected override void FormEditModeChange(frmItemEditMode frmEditMode)
        {
        }

        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            // The form type and the .srf layout file name must match the screen definition that
            // the base form loads.
            this.FormSetting.FormType = "PELVIVIO_SelectedPrint";
            this.FormSetting.FormFileName = "PELVIVIO_SelectedPrintForm.srf";
        }

        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
        }

        private void SelectedRow(int row)
        {
            SAPbouiCOM.Grid dg = CurrentForm.Items.Item("Grid").Specific;
            // Trim makes "Y " count as server, so "Y " gives true; any other value, including
            // empty, gives false and hides Print.
            bool server = (dg.DataTable.GetValue("U_IsServer", row)).Trim().ToString() == "Y" ? true : false;
            if (server)
            {
                B1Assistant.Item.SetVisible(CurrentForm, "Print", true);
            }
            else
            {
                B1Assistant.Item.SetVisible(CurrentForm, "Print", false);
            }
            // Adds the row to the grid selection, which the other methods read later through
            // SelectedRows.Item(0).
            dg.Rows.SelectedRows.Add(row);
        }

        private void SelectGridRow()
        {
            SAPbouiCOM.Grid dg = CurrentForm.Items.Item("Grid").Specific;
            int row = dg.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder);
            string fileName = (dg.DataTable.GetValue("U_FileName", row)).Trim().ToString();
            string docEntry = (CurrentForm.DataSources.UserDataSources.Item("DocEntry").ValueEx).ToString();
            bool server = (dg.DataTable.GetValue("U_IsServer", row)).Trim().ToString() == "Y" ? true : false;
            // Sends only the file name and DocEntry; the server flag read above plays no part in
            // this call.
            Utils.SetPrintSetting(SBOApp, fileName, docEntry);
        }

        private void Printing()
        {
            SAPbouiCOM.Grid dg = CurrentForm.Items.Item("Grid").Specific;
            int row = dg.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder);
            string fileName = (dg.DataTable.GetValue("U_FileName", row)).Trim().ToString();
            string docEntry = (CurrentForm.DataSources.UserDataSources.Item("DocEntry").ValueEx).ToString();

            bool server = (dg.DataTable.GetValue("U_IsServer", row)).Trim().ToString() == "Y" ? true : false;
            if (server)
            {
                bool ret = false;
                var proxy = new PrintService.PrintServiceClient();
                // The printer from app settings is the fallback, replaced below by the printer
                // mapped to the user's business type.
                string printerName = ConfigurationManager.AppSettings["Printer"];
                SAPbobsCOM.Recordset rs = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
                // Goes from the current user's signature to the employee record, then matches
                // U_BusinessType to a Code in @PELVIVIO_OHEM.
                rs.DoQuery(@"SELECT T2.U_Printer
                                FROM OUSR T0
	                                INNER JOIN OHEM T1 ON T0.USERID = T1.userId
	                                INNER JOIN [@PELVIVIO_OHEM] T2 ON T1.U_BusinessType = T2.Code
                                Where T0.USERID = " + SBOCompany.UserSignature.ToString());
                if (rs.RecordCount > 0)
                {
                    // A blank mapped printer leaves the config value in place; for example config
                    // "P1" with mapped "P2" gives "P2", and blank gives "P1".
                    if (!String.IsNullOrEmpty(rs.Fields.Item("U_Printer").Value.ToString().Trim()))
                    {
                        printerName = rs.Fields.Item("U_Printer").Value.ToString().Trim();
                    }
                }

                // When neither source names a printer, the service's default-printer call is used
                // instead.
                if (String.IsNullOrEmpty(printerName))
                {
                    ret = proxy.PrintCommandDefaultPrinter(fileName, docEntry, SBOCompany.UserName);
                }
                else
                {
                    ret = proxy.PrintCommand(fileName, docEntry, printerName, SBOCompany.UserName);
                }
                // The proxy is closed before the message box appears, so the result is shown after
                // the service connection ends.
                proxy.Close();
                if (ret)
                {
                    SBOApp.MessageBox("打印成功！", 1, "Ok", "", "");

                }
                else
                {
                    SBOApp.MessageBox("打印机问题导致打印失败！", 1, "Ok", "", "");
                }
            }
        }
    }
}
