/*
 * Lists a settlement unit's open charges for the current fee document and opens the voucher
 * creation form for the unit or for chosen charges. ShowOpenFeeItems reads the unit selected in
 * CloseGrid and the checked transport option, fills the shared "Dt_OpenFee" data table, binds it
 * to the OpenFee grid and switches to pane 2. LoadVoucher then checks the selection for the
 * current pane. On pane 2 it reads LineIds from that same data table. It passes FeeDocEntry and an
 * optional LineId filter to the "PELVIVIO_FF_CreateVoucher" form.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using SAPbouiCOM;
using SAPBoAddon;
using B1Assistant = SAPBoAddon.B1Assistant;
using BoAddonBiz_FreightForwarder.Cost;

namespace BoAddonBiz_FreightForwarder
{
    public partial class B1Form_CreateVoucherList : B1Form
    {
        /// <summary>
        /// DocEntry of the fee document whose charges are listed; it goes into the query's DocEntry
        /// filter and is passed on as the child form's KeyValue.
        /// </summary>
        private int FeeDocEntry;

        /// <summary>
        /// 初始化
        /// </summary>
        public B1Form_CreateVoucherList()
        {
            // Routes this form's item events to B1Form_CreateVoucherList_frm_ItemEvent.
            frm_ItemEvent += new IB1FormEvents.B1ItemEventEventHandler(B1Form_CreateVoucherList_frm_ItemEvent);
        }


        /// <summary>
        /// 窗体数据检查
        /// </summary>
        /// <returns></returns>
        protected override bool BeforeSaveCheckFormData()
        {
            // No form data check: every save passes.
            return true;
        }


        /// <summary>
        /// 窗体编辑模式变化
        /// </summary>
        /// <param name="frmEditMode"></param>
        protected override void FormEditModeChange(frmItemEditMode frmEditMode)
        {

        }

        /// <summary>
        /// 定义窗体信息
        /// </summary>
        /// <param name="FormSetting"></param>
        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            // Form type id and the .srf layout file the form is built from.
            FormSetting.FormType = "PELVIVIO_FF_CreateVoucherList";
            FormSetting.FormFileName = "PELVIVIO_FF_CreateVoucherListForm.srf";
        }
        #region 本地函数

        /// <summary>
        /// 显示未生成凭证费用
        /// </summary>
        private void ShowOpenFeeItems()
        {
            // Grid that shows the open charges on pane 2.
            Grid grdFee = this.CurrentForm.Items.Item("OpenFee").Specific;
            SAPbouiCOM.DataTable dtOpenFee = null;
            int feeDocEntry = FeeDocEntry;
            string strSql = string.Empty;
            // Grid of settlement units; its first selected row picks the card code.
            Grid grdTarget = this.CurrentForm.Items.Item("CloseGrid").Specific;
            string strFeetableName = string.Empty;
            SAPbouiCOM.DataTable dtClose = this.CurrentForm.DataSources.DataTables.Item("CloseCustoms");
            string strCardCode = string.Empty;
            int rIndexClose;
            if (grdTarget.Rows.SelectedRows.Count > 0)
            {
                // The first selected row in row order is used; with several selected, the rest are
                // ignored.
                rIndexClose = grdTarget.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder);
                strCardCode = dtClose.GetValue("U_CardCode", rIndexClose).ToString();
            }
            else
            {
                this.SBOApp.StatusBar.SetText("请选中一结算单位.", BoMessageTime.bmt_Medium, BoStatusBarMessageType.smt_Warning);
                return;
            }

            // The first checked transport option picks the charge table. If none is checked, the
            // method warns and returns before any query runs.
            if (B1Assistant.Item.GetValue(this.CurrentForm, "11").ToString() == "Y")//空运
                strFeetableName = "[@PELVIVIO_FF_CCTV] ";
            else if (B1Assistant.Item.GetValue(this.CurrentForm, "12").ToString() == "Y")//海运
                strFeetableName = "[@PELVIVIO_FF_CCT1] ";
            else if (B1Assistant.Item.GetValue(this.CurrentForm, "13").ToString() == "Y")//陆运
                strFeetableName = "[@PELVIVIO_FF_CCT2] ";
            else
            {
                this.SBOApp.StatusBar.SetText("请选择运输方式.", BoMessageTime.bmt_Medium, BoStatusBarMessageType.smt_Warning);
                return;
            }
            // Scan the form's data tables by UniqueID so that Item is only called for a table that
            // exists and Add only for one that does not, which lets this method run again on the
            // same form.
            for (int i = 0; i < this.CurrentForm.DataSources.DataTables.Count; i++)
            {
                if ("Dt_OpenFee" == this.CurrentForm.DataSources.DataTables.Item(i).UniqueID)
                {
                    dtOpenFee = this.CurrentForm.DataSources.DataTables.Item("Dt_OpenFee");
                    break;
                }
            }
            if (dtOpenFee == null)
            {
                dtOpenFee = this.CurrentForm.DataSources.DataTables.Add("Dt_OpenFee");
            }
            // Clear before re-querying so rows from an earlier unit or transport mode do not stay
            // behind.
            dtOpenFee.Clear();

            // Selects rows for the chosen card code that have no voucher yet (U_VoucherEntry null
            // or 'N'), belong to document FeeDocEntry and have status 'P'. Single quotes in the
            // card code are doubled so the literal stays closed.
            strSql = string.Format(@" SELECT LineId,U_CostCode,U_CostName,U_CostMoney FROM {0} WHERE U_CardCode=N'{1}' And ISNULL(U_VoucherEntry,N'N')=N'N' And DocEntry ={2}  AND U_Status=N'P' ",
                                                                        strFeetableName, strCardCode.Replace("'", "''"), feeDocEntry);
            dtOpenFee.ExecuteQuery(strSql);

            // 拿到数据源，重新设置宽度
            grdFee.DataTable = dtOpenFee;
            // The cost code is hidden but stays in the table.
            grdFee.Columns.Item("U_CostCode").Visible = false;
            grdFee.Columns.Item("U_CostName").TitleObject.Caption = "费用";
            grdFee.Columns.Item("U_CostName").Width = 89;
            grdFee.Columns.Item("U_CostMoney").TitleObject.Caption = "金额";
            grdFee.Columns.Item("U_CostName").Width = 43;
            grdFee.AutoResizeColumns();

            this.CurrentForm.Items.Item("OpenFee").Enabled = false;
            grdFee.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Auto;

            // Pane 2 holds the fee grid; LoadVoucher uses the pane level to decide which selection
            // to check.
            CurrentForm.PaneLevel = 2;
        }

        /// <summary>
        /// 加载凭证列表界面
        /// </summary>
        /// <param name="ItemUID"></param>
        private void LoadVoucher(string ItemUID)
        {
            Grid grdSetTarget = this.CurrentForm.Items.Item("CloseGrid").Specific;
            Grid grdFee = this.CurrentForm.Items.Item("OpenFee").Specific;
            // The same "Dt_OpenFee" table that ShowOpenFeeItems filled, so selected grid row
            // indexes point at the matching LineIds.
            DataTable dtFeeItem = CreateFeeItemDataTable();
            string strLId = string.Empty;
            string strParm = string.Empty;
            // On pane 1 only a unit row is required; strParm stays empty, so the child form gets
            // no LineId filter.
            if (CurrentForm.PaneLevel == 1)
            {
                if (grdSetTarget.Rows.SelectedRows.Count == 0)
                {
                    this.SBOApp.StatusBar.SetText("请选择结算单位行...", BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Warning);
                    return;
                }
            }
            else
            {
                if (grdFee.Rows.SelectedRows.Count == 0)
                {
                    this.SBOApp.StatusBar.SetText("请选择费用行...", BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Warning);
                    return;
                }
                else
                {
                    int rindex = 0;
                    // Collects the LineIds of every selected fee row in row order. For example,
                    // rows with LineIds 1 and 3 give "1,3,".
                    for (int i = 0;i < grdFee.Rows.SelectedRows.Count;i++)
                    {
                        rindex = grdFee.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder);
                        strLId += dtFeeItem.GetValue("LineId", rindex) + ",";
                    }
                    // Drops the trailing comma, so "1,3," becomes " AND LineId In(1,3) ". At least
                    // one row is selected here, so strLId is never empty.
                    strParm = string.Format(" AND LineId In({0}) ", strLId.Remove(strLId.Length - 1));
                }
            }

            // The child form receives this form's UID as its parent, the fee document's DocEntry
            // as its key and the filter string as parObject.
            B1FormInitializePar pa = new B1FormInitializePar();
            pa.FatherFormUID = this.CurrentForm.UniqueID;
            pa.KeyValue = FeeDocEntry.ToString();
            pa.parObject = strParm;
            this.ShowForm("PELVIVIO_FF_CreateVoucher", pa, SAPBoAddon.B1AddonBase.enumShowFormType.st_CommonWindows);
        }

        /// <summary>
        /// 根据表单数据创建费用和金额的列表
        /// </summary>
        private SAPbouiCOM.DataTable CreateFeeItemDataTable()
        {
            // Find-or-create lookup of "Dt_OpenFee", the same as in ShowOpenFeeItems. If the fee
            // grid was never loaded, the table is created empty.
            SAPbouiCOM.DataTable dtFee = null;
            for (int i = 0; i < this.CurrentForm.DataSources.DataTables.Count; i++)
            {
                if ("Dt_OpenFee" == this.CurrentForm.DataSources.DataTables.Item(i).UniqueID)
                {
                    dtFee = this.CurrentForm.DataSources.DataTables.Item("Dt_OpenFee");
                    break;
                }
            }
            if (dtFee == null)
            {
                dtFee = this.CurrentForm.DataSources.DataTables.Add("Dt_OpenFee");
            }
            return dtFee;
        }

        #endregion
    }
}
