/*
 * Runs the close handling of an operation-node form. CheckExistsAffix subscribes
 * B1FormList_B1ListFormEvent only when the document's attachment table has rows for the base
 * entry. The close handler unsubscribes it again, and first calls Cancel for an unsaved add-mode
 * node whose list form is still open.
 */
using System;
using SAPbobsCOM;
using SAPbouiCOM;
using SAPBoAddon;
using B1AddonBase = SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder
{
    /// <summary>
    /// 操作节点基类：窗体事件
    /// </summary>
    public abstract partial class B1Form_BaseOperationSon
    {
        private void B1Form_BaseOperationSon_frm_ItemEvent(B1AddonBase.B1ItemEvent pVal, ref bool BubbleEvent)
        {
            // Only the before-action of a close is handled, so Cancel runs while this form and its
            // data sources are still open.
            if (pVal.EventType != BoEventTypes.et_FORM_CLOSE || !pVal.BeforeAction) return;
            //未保存的新节点关闭时，从节点清单中去掉
            if (CurrentForm.Mode == BoFormMode.fm_ADD_MODE && Utils.GetForm(SBOApp, ListFormUID) != null) Cancel();
            B1Addon.b.B1FormList.B1ListFormEvent -= B1FormList_B1ListFormEvent;
        }

        private string ListFormUID
        {
            get { return CurrentForm.DataSources.UserDataSources.Item("ParentUID").Value; }
        }

        /// <summary>
        /// 业务单有附件时，附件清单中选中的文件可下载
        /// </summary>
        private void CheckExistsAffix()
        {
            string files = AVA_BNO5;
            if (string.IsNullOrEmpty(files)) return;
            int jobEntry;
            // TryParse leaves jobEntry at 0 for a blank or non-numeric U_BaseEntry, so the count
            // then looks up DocEntry 0.
            int.TryParse(CurrentForm.DataSources.DBDataSources.Item(ThisTableName).GetValue("U_BaseEntry", 0).Trim(), out jobEntry);
            Recordset rs = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            rs.DoQuery(string.Format("SELECT COUNT(*) FROM [{0}] WHERE DocEntry = {1}", files, jobEntry));
            if (Convert.ToInt32(rs.Fields.Item(0).Value) > 0)
                B1Addon.b.B1FormList.B1ListFormEvent += B1FormList_B1ListFormEvent;
        }
    }
}
