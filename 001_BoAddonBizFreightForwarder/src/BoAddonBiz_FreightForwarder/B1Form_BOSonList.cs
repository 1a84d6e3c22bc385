/*
 * Lists the documents of one node type that belong to a business order, and opens, adds or deletes
 * them. The business-order form passes five semicolon-separated values. InitializeForm stores them
 * in user data sources, tells the parent form this list's UID, and loads the node table's DocEntry
 * values for that business order into DT. Grid double-clicks and the add and del buttons are
 * handed to Utils, together with this form's UID.
 */
using SAPbouiCOM;
using SAPBoAddon;
using B1AddonBase = SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder
{
    /// <summary>
    /// 业务单的操作节点清单：业务单上一种节点（提货、仓储…）的单据；双击打开，新增，删除
    /// </summary>
    public class B1Form_BOSonList : B1Form
    {
        public B1Form_BOSonList()
        {
            frm_ItemEvent += B1Form_BOSonList_frm_ItemEvent;
        }

        /// <summary>
        /// Always returns true, so this check never blocks a save.
        /// </summary>
        protected override bool BeforeSaveCheckFormData()
        {
            return true;
        }

        protected override void FormEditModeChange(frmItemEditMode frmEditMode)
        {
        }

        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            FormSetting.FormType = B1FormTypes.ado_PELVIVIO_FF_BusinessOpreationSonList;
            FormSetting.FormFileName = "PELVIVIO_FF_BOSonListForm.srf";
            FormSetting.OpenVisiable = false;
        }

        /// <summary>
        /// 参数：业务单窗体;节点表;节点类型;业务单DocEntry;业务单中存放本清单窗体的用户数据源
        /// </summary>
        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
            // FatherFormUID carries parameters rather than a single UID, and fewer than five parts
            // throws. For example, "F1;@T;P;57;L" sets parent F1, table @T, type P and entry 57,
            // and stores this form's UID in the parent's source L.
            string[] par = InitPar.FatherFormUID.Split(';');
            UserDataSources uds = CurrentForm.DataSources.UserDataSources;
            uds.Item("ParentUID").Value = par[0];
            uds.Item("SonTable").Value = par[1];
            uds.Item("SonType").Value = par[2];
            uds.Item("BNOEntry").Value = par[3];
            // The parent form named in par[0] must already be open, because its user data source
            // is written here.
            SBOApp.Forms.Item(par[0]).DataSources.UserDataSources.Item(par[4]).Value = CurrentForm.UniqueID;

            int entry;
            // A non-numeric entry leaves entry at 0, so the query then looks for U_BaseEntry = 0;
            // only the parsed number goes into the SQL text.
            int.TryParse(par[3], out entry);
            // Doubling ] keeps the table name inside one bracketed identifier; each row also gets
            // an empty FormUID column of up to 100 characters.
            CurrentForm.DataSources.DataTables.Item("DT").ExecuteQuery(string.Format(
                "SELECT DocEntry, CAST('' AS NVARCHAR(100)) FormUID FROM [{0}] WHERE U_BaseEntry = {1} ORDER BY DocEntry", par[1].Replace("]", "]]"), entry));
        }

        void B1Form_BOSonList_frm_ItemEvent(B1AddonBase.B1ItemEvent pVal, ref bool BubbleEvent)
        {
            if (pVal.BeforeAction) return;
            // Every action runs after the event; a double-click with a negative Row, outside the
            // data rows, is ignored.
            if (pVal.EventType == BoEventTypes.et_DOUBLE_CLICK && pVal.ItemUID == "Grid" && pVal.Row >= 0)
                Utils.ShowSonForm(SBOApp, pVal.FormUID, pVal.Row, ShowForm);
            else if (pVal.EventType == BoEventTypes.et_ITEM_PRESSED && pVal.ItemUID == "add")
                Utils.AddSonForm(SBOApp, pVal.FormUID, ShowForm);
            else if (pVal.EventType == BoEventTypes.et_ITEM_PRESSED && pVal.ItemUID == "del")
                Utils.DeleteSonForm(SBOApp, pVal.FormUID);
        }
    }
}
