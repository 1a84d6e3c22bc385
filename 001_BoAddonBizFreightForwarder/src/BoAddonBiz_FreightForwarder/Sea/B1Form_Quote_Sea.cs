/*
 * Runs the sea-freight outsourcing quote form on top of B1Form_Quote_Base; the overrides swap in
 * the "@PELVIVIO_SE_" tables and the sea delegate and sales-order object codes that the base uses.
 * It adds a service-detail matrix "mtxService" bound to a private eighth table, QOT8, configured
 * in FormInfoSetting and given its container-type combo after the base initialisation. The click
 * handler records the last matrix clicked in CurrentForm.Settings.MatrixUID. The menu handler
 * reads that value, so the add-row and delete-row menus act on the service matrix only when it was
 * clicked last. Matrix edits are flushed to the data source after a choose-from-list on the matrix
 * and before add or update, and reloaded after a document loads.
 */
using BoAddonBiz_FreightForwarder.BusinessBase;
using SAPbouiCOM;
using SAPBoAddon;
using B1Assistant = SAPBoAddon.B1Assistant;
namespace BoAddonBiz_FreightForwarder.Sea
{
    /// <summary>
    /// 海运--外包报价(非系统预定义报价)
    /// </summary>
    [ControlB1Form(IsNew = true, FormType = B1FormTypes.ado_PELVIVIO_SE_Quote)]
    public partial class B1Form_Quote_Sea : B1Form_Quote_Base
    {
        #region 虚函数重载
        protected override string PELVIVIO_OQOT
        {
            get { return "@PELVIVIO_SE_OQOT"; }
        }

        protected override string PELVIVIO_QOT1
        {
            get { return "@PELVIVIO_SE_QOT1"; }
        }

        protected override string PELVIVIO_QOT2
        {
            get { return "@PELVIVIO_SE_QOT2"; }
        }

        protected override string PELVIVIO_QOT3
        {
            get { return "@PELVIVIO_SE_QOT3"; }
        }

        protected override string PELVIVIO_QOT4
        {
            get { return "@PELVIVIO_SE_QOT4"; }
        }

        protected override string PELVIVIO_QOT5
        {
            get { return "@PELVIVIO_SE_QOT5"; }
        }

        protected override string PELVIVIO_QOT6
        {
            get { return "@PELVIVIO_SE_QOT6"; }
        }

        protected override string PELVIVIO_QOT7
        {
            get { return "@PELVIVIO_SE_QOT7"; }
        }
        /// <summary>
        /// Private rather than an override; within this class it is read only in FormInfoSetting as
        /// the service matrix's table.
        /// </summary>
        private string PELVIVIO_QOT8
        {
            get { return "@PELVIVIO_SE_QOT8"; }
        }

        /// <summary>
        /// The Delegate and SalesOrder targets match B1FormTypes.ado_PELVIVIO_SE_Delegate and
        /// ado_PELVIVIO_SE_SalesOrder and must stay in step with them.
        /// </summary>
        protected override string Target_Delegate_Object
        {
            get { return "PELVIVIO_SE_Delegate"; }
        }

        protected override string Target_SalesOrder_Object
        {
            get { return "PELVIVIO_SE_SalesOrder"; }
        }
        #endregion

        /// <summary>
        /// 构造函数
        /// </summary>
        public B1Form_Quote_Sea()
        {
            // Four handlers are attached. Item clicks and menu handling work together through
            // CurrentForm.Settings.MatrixUID, while the choose-from-list and form data events keep
            // the matrix and its data source in step.
            frm_ItemEvent += new IB1FormEvents.B1ItemEventEventHandler(B1Form_Quote_Sea_frm_ItemEvent);
            frm_ChooseFormListEvent += new IB1FormEvents.B1ChooseFormListEventEventHandler(B1Form_Quote_Sea_frm_ChooseFormListEvent);
            frm_FormDataEvent += new IB1FormEvents.B1FormDataEventEventHandler(B1Form_Quote_Sea_frm_FormDataEvent);
            frm_MenuEvent += new IB1FormEvents.B1MenuEventEventHandler(B1Form_Quote_Sea_frm_MenuEvent);
        }

        /// <summary>
        /// 重载菜单点击事件
        /// </summary>
        /// <param name="pVal">菜单事件信息对象</param>
        /// <param name="BubbleEvent">是否继续操作默认窗体事件</param>
        private void B1Form_Quote_Sea_frm_MenuEvent(SAPBoAddon.B1AddonBase.B1MenuEvent pVal, ref bool BubbleEvent)
        {
            if (pVal.BeforeAction)
            {
                if (pVal.MenuUID == "1292")//添加新行--服务明细
                {
                    // Acts only when the service matrix was the last matrix clicked; for any other
                    // matrix the event bubbles on untouched.
                    if (CurrentForm.Settings.MatrixUID == "mtxService")
                    {
                        SAPbouiCOM.Matrix mtxService = CurrentForm.Items.Item(CurrentForm.Settings.MatrixUID).Specific;
                        // The table name is taken from col_f's data binding, and col_f, LineId and
                        // VisOrder match the matrix settings in FormInfoSetting.
                        B1Assistant.Matrix.AutoAddNewLine(CurrentForm, CurrentForm.Settings.MatrixUID, "col_f", mtxService.Columns.Item("col_f").DataBind.TableName, -1, "LineId", "VisOrder");
                        // Cancelling the bubble stops B1's own add-row handling, so the line is
                        // added once, by the call above.
                        BubbleEvent = false;
                    }
                }
                else if (pVal.MenuUID == "1293")//删除行 --服务明细
                {
                    if (CurrentForm.Settings.MatrixUID == "mtxService")
                    {
                        SAPbouiCOM.Matrix mtxService = CurrentForm.Items.Item(CurrentForm.Settings.MatrixUID).Specific;
                        // With no focused cell nothing is deleted, but the bubble is still
                        // cancelled below, so the menu does nothing.
                        if (mtxService.GetCellFocus() != null)
                        {
                            // Removes the focused matrix row together with its data source line,
                            // matched by LineId.
                            B1Assistant.Matrix.DeleteRowAndDbdsLine(CurrentForm, mtxService.Columns.Item("col_f").DataBind.TableName, "LineId", CurrentForm.Settings.MatrixUID, "col_f", mtxService.GetCellFocus().rowIndex);
                        }
                        BubbleEvent = false;
                    }
                }
            }
        }

        /// <summary>
        /// 点击表格：记下当前表格，添加行、删除行菜单按它处理服务明细
        /// </summary>
        private void B1Form_Quote_Sea_frm_ItemEvent(SAPBoAddon.B1AddonBase.B1ItemEvent pVal, ref bool BubbleEvent)
        {
            // Runs after the click, for mtxService or for any item whose UID starts with "mtx_".
            // Clicking "mtx_Fee", for example, records that matrix, and the add and delete menus
            // then leave the service matrix alone.
            if (!pVal.BeforeAction && pVal.EventType == BoEventTypes.et_CLICK && (pVal.ItemUID == "mtxService" || pVal.ItemUID.StartsWith("mtx_")))
            {
                CurrentForm.Settings.MatrixUID = pVal.ItemUID;
            }
        }

        /// <summary>
        /// 选择报价单（复制）后，服务明细随报价单显示
        /// </summary>
        private void B1Form_Quote_Sea_frm_ChooseFormListEvent(SAPBoAddon.B1AddonBase.B1ChooseFormList pVal, ref bool BubbleEvent)
        {
            // After a choice on the service matrix, FlushToDataSource moves the chosen values from
            // the matrix into its data source so they are saved.
            if (!pVal.BeforeAction && pVal.ItemUID == "mtxService")
            {
                ((Matrix)CurrentForm.Items.Item("mtxService").Specific).FlushToDataSource();
            }
        }

        /// <summary>
        /// 保存前把服务明细写回数据源；载入后重新显示
        /// </summary>
        private void B1Form_Quote_Sea_frm_FormDataEvent(SAPBoAddon.B1AddonBase.B1BusinessObjectInfo BusinessObjectInfo, ref bool BubbleEvent)
        {
            Matrix mtxService = (Matrix)CurrentForm.Items.Item("mtxService").Specific;
            // Before add or update, matrix edits are flushed so the saved document includes them.
            if (BusinessObjectInfo.BeforeAction && (BusinessObjectInfo.EventType == BoEventTypes.et_FORM_DATA_ADD || BusinessObjectInfo.EventType == BoEventTypes.et_FORM_DATA_UPDATE))
            {
                mtxService.FlushToDataSource();
            }
            else if (!BusinessObjectInfo.BeforeAction && BusinessObjectInfo.ActionSuccess && BusinessObjectInfo.EventType == BoEventTypes.et_FORM_DATA_LOAD)
            {
                mtxService.LoadFromDataSource();
            }
        }

        protected override void FormEditModeChange(SAPBoAddon.frmItemEditMode frmEditMode)
        {
            base.FormEditModeChange(frmEditMode);
        }

        /// <summary>
        /// 设置窗体设置对象属性值
        /// </summary>
        /// <param name="FormSetting">窗体设置对象</param>
        protected override void FormInfoSetting(SAPBoAddon.B1FormSetting FormSetting)
        {
            FormSetting.FormType = B1FormTypes.ado_PELVIVIO_SE_Quote;
            //srf窗体资源文件名
            FormSetting.FormFileName = B1FormTypes.ado_PELVIVIO_SE_Quote.ToString() + "Form.srf";
            // The service matrix is described only after the base call, and each property below
            // must be set before MatrixSetting.Add() is called.
            base.FormInfoSetting(FormSetting);
            //明细区域
            {
                FormSetting.MatrixSetting.MtxUID = "mtxService";

                //附加列 
                FormSetting.MatrixSetting.NotAllowNoLineSave = false;
                // New lines are added automatically, and MenuAddNewLine is off; for mtxService the
                // menu handler above adds lines itself.
                FormSetting.MatrixSetting.AutoAddNewLine = true;
                FormSetting.MatrixSetting.MenuAddNewLine = false;
                // The auto-add key column is col_2, while PrimaryLineCol and the menu handler's
                // key column are col_f.
                FormSetting.MatrixSetting.AutoLineKeyCol = "col_2";
                // Empty lines are kept and no data source fix-up is requested here; the flush in
                // the form data handler writes matrix edits before add or update.
                FormSetting.MatrixSetting.BeforeSaveDeleteNoValueLine = false;
                FormSetting.MatrixSetting.BeforeSaveFixDbDataSourceData = false;
                FormSetting.MatrixSetting.TableKeyField = "LineId";
                FormSetting.MatrixSetting.TableVisOrder = "VisOrder";
                FormSetting.MatrixSetting.PrimaryLineCol = "col_f";
                // Binds the matrix to "@PELVIVIO_SE_QOT8", the one table this class adds to the
                // seven overridden above.
                FormSetting.MatrixSetting.TableName = PELVIVIO_QOT8;
                //附加表
                FormSetting.MatrixSetting.Add();
            }
        }

        /// <summary>
        /// 初始化窗体
        /// </summary>
        /// <param name="InitPar">窗体初始化参数对象</param>
        protected override void InitializeForm(SAPBoAddon.B1FormInitializePar InitPar)
        {
            base.InitializeForm(InitPar);
            // Container type combo in column col_1 is filled from @PELVIVIO_FF_OBOX. This runs
            // after the base init has loaded the matrix.
            Utils.InitialMatrixComboBox(SBOCompany, CurrentForm.Items.Item("mtxService").Specific, "col_1", "Code", "Name", "@PELVIVIO_FF_OBOX", "Code");
        }
    }
}
