/*
 * Lets the user pick rows in a list and then opens a target document form. The constructor hooks
 * the item-event handler. When the OK button is released, CopyTo reads the grid's check column. If
 * at least one row is ticked, it hands the "Target" value to ShowForm and closes the list;
 * otherwise it shows a warning.
 */
using SAPbobsCOM;
using SAPbouiCOM;
using System.Collections.Generic;
using System;
using System.Data;
using SAPBoAddon;
using BoAddonBiz_FreightForwarder.BusinessBase;

namespace BoAddonBiz_FreightForwarder
{
    public partial class B1Form_DelegateList:B1Form
    {
        public B1Form_DelegateList()
        {
            frm_ItemEvent += B1Form_DelegateList_frm_ItemEvent;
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
            FormSetting.FormType = "PELVIVIO_FF_DelegateList";
            FormSetting.FormFileName = "PELVIVIO_FF_DelegateListForm.srf";
        }

        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
        }
        /// <summary>
        /// 点击“确定”后：按勾选的单据打开目标单据并关闭清单
        /// </summary>
        void B1Form_DelegateList_frm_ItemEvent(SAPBoAddon.B1AddonBase.B1ItemEvent pVal, ref bool BubbleEvent)
        {
            // Runs only after the press has been handled (BeforeAction false) and only for item
            // "1", so the form's own OK processing has already taken place.
            if (!pVal.BeforeAction && pVal.EventType == BoEventTypes.et_ITEM_PRESSED && pVal.ItemUID == "1")
            {
                CopyTo(pVal.FormUID);
            }
        }

        void CopyTo(string ListFormUID)
        {
            SAPbouiCOM.Form ListForm =  SBOApp.Forms.Item(ListFormUID);
            ListForm.DataSources.UserDataSources.Item("BaseEntry");
            SAPbouiCOM.Grid g = ListForm.Items.Item("Grid").Specific;
            List<string> DocEntrys = new List<string>();
            // Column 0 holds the tick state and only an exact "Y" counts; column 1 of each ticked
            // row is stored trimmed.
            for (int i = 0; i < g.DataTable.Rows.Count; i++)
            {
                object v = g.DataTable.Columns.Item(0).Cells.Item(i).Value;
                if (v.ToString() == "Y")
                {
                    DocEntrys.Add(g.DataTable.Columns.Item(1).Cells.Item(i).Value.ToString().Trim());

                }
            }
            // ShowForm runs before Close, so ListFormUID still refers to an open form while
            // ShowForm executes.
            if (DocEntrys.Count > 0)
            {
                ShowForm(ListForm.DataSources.UserDataSources.Item("Target").Value, ListFormUID);
                ListForm.Close();
            }
            else
            {
                // With nothing ticked, the list stays open so the user can tick rows and press OK
                // again.
                SBOApp.StatusBar.SetText(string.Format("请先勾选至少一个委托单"), BoMessageTime.bmt_Medium, BoStatusBarMessageType.smt_Warning);
            }
        }
    }
}
