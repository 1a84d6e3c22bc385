/*
 * Handles the confirm button on a sales order list form whose type and screen file are set in
 * FormInfoSetting. After item "1" is pressed, CopyTo reads the grid and collects the keys of the
 * ticked rows. If any row is ticked, ShowForm receives the form's "Target" user data source value
 * and the list form closes. Otherwise the form stays open and a status bar warning is shown.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using SAPbouiCOM;
using SAPbobsCOM;
using SAPBoAddon;

namespace BoAddonBiz_FreightForwarder
{
    public partial class B1Form_SalesOrderList : B1Form
    {
        public B1Form_SalesOrderList() : base()
        {
            // Subscribing here means every instance of the form routes its item events to the
            // handler below.
            this.frm_ItemEvent += new IB1FormEvents.B1ItemEventEventHandler(B1Form_SalesOrderList_frm_ItemEvent);
        }

        protected override bool BeforeSaveCheckFormData()
        {
            // No checks are made, so saving is never blocked.
            return true;
        }

        protected override void FormEditModeChange(frmItemEditMode frmEditMode)
        {
        }

        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            FormSetting.FormType = "PELVIVIO_FF_SalesOrderList";
            FormSetting.FormFileName = "PELVIVIO_FF_SalesOrderListForm.srf";
        }

        protected override void InitializeForm(B1FormInitializePar InitPar)
        {

        }

        /// <summary>
        /// 点击“确定”后：按勾选的单据打开目标单据并关闭清单
        /// </summary>
        void B1Form_SalesOrderList_frm_ItemEvent(SAPBoAddon.B1AddonBase.B1ItemEvent pVal, ref bool BubbleEvent)
        {
            // This runs only after the press has been processed, since BeforeAction is false, and
            // only for item "1".
            if (!pVal.BeforeAction && pVal.EventType == BoEventTypes.et_ITEM_PRESSED && pVal.ItemUID == "1")
            {
                CopyTo(pVal.FormUID);
            }
        }

        private void CopyTo(String ListFormUID)
        {
            SAPbouiCOM.Form ListForm = SBOApp.Forms.Item(ListFormUID);
            var outputFlag = ListForm.DataSources.UserDataSources.Item("SODEntry");

            var dt = ListForm.Items.Item("Grid").Specific;
            SAPbouiCOM.Grid grid = ((SAPbouiCOM.Grid)(dt));

            List<String> SODEntry = new List<string>();
            for (int i = 0; i < grid.DataTable.Rows.Count; i++)
            {
                // Column 0 is the tick column, and a row counts as ticked only when its value
                // reads "Y".
                object flag = grid.DataTable.Columns.Item(0).Cells.Item(i).Value;

                if (flag.ToString() == "Y")
                {
                    // The key is taken from column 1 and trimmed, so " 123 " is stored as "123".
                    SODEntry.Add((grid.DataTable.Columns.Item(1).Cells.Item(i).Value).ToString().Trim());
                }
            }

            if (SODEntry.Count > 0)
            {
                ShowForm(ListForm.DataSources.UserDataSources.Item("Target").Value, ListFormUID);
                // The "Target" value has already been read for ShowForm before the list form is
                // closed.
                ListForm.Close();
            }
            else
            {
                SBOApp.StatusBar.SetText(string.Format($"请先勾选至少一个业务订单"), BoMessageTime.bmt_Medium, BoStatusBarMessageType.smt_Warning);
            }
        }
    }
}
