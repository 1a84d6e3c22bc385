/*
 * Configures and drives the sea-freight ("SE") variant of the PELVIVIO delegate form on top of
 * B1Form_Delegate_Base. The overrides hand the base class sea-specific table names, object codes
 * and sum mappings. FormInfoSetting and InitializeForm set up the service matrix, its combo boxes
 * and the values copied from a parent quotation. The constructor subscribes four handlers that
 * share one piece of state, CurrentForm.Settings.MatrixUID. The item handler records the last
 * clicked matrix there, and the menu handler reads it to decide whether to take over SAP's add-row
 * and delete-row menus. The data handler keeps the service matrix and its data source in step
 * around saves and loads.
 */
using System;
using System.Linq;
using BoAddonBiz_FreightForwarder.BusinessBase;
using SAPBoAddon;
using B1Assistant = SAPBoAddon.B1Assistant;
using B1AddonBase = SAPBoAddon.B1AddonBase;
using SAPbobsCOM;
using SAPbouiCOM;
namespace BoAddonBiz_FreightForwarder.Sea
{
    [ControlB1Form(IsNew = true, FormType = "PELVIVIO_SE_Delegate")]
    partial class B1Form_Delegate_Sea : B1Form_Delegate_Base
    {
        #region 业务字段
        protected override string PELVIVIO_ODLG { get { return "@PELVIVIO_SE_ODLG"; } }
        protected override string PELVIVIO_DLG1 { get { return "@PELVIVIO_SE_DLG1"; } }
        protected override string PELVIVIO_DLG2 { get { return "@PELVIVIO_SE_DLG2"; } }
        protected override string PELVIVIO_DLG3 { get { return "@PELVIVIO_SE_DLG3"; } }
        protected override string PELVIVIO_DLG4 { get { return "@PELVIVIO_SE_DLG4"; } }

        protected override string PELVIVIO_OQOT { get { return "@PELVIVIO_SE_OQOT"; } }
        protected override string PELVIVIO_QOT3 { get { return "@PELVIVIO_SE_QOT3"; } }

        protected override string PELVIVIO_OSOD { get { return "@PELVIVIO_SE_OSOD"; } }
        protected override string PELVIVIO_SOD1 { get { return "@PELVIVIO_SE_SOD1"; } }
        protected override string PELVIVIO_SOD2 { get { return "@PELVIVIO_SE_SOD2"; } }
        protected override string PELVIVIO_SOD3 { get { return "@PELVIVIO_SE_SOD3"; } }

        /// <summary>
        /// Business type code and the object codes for this form's target and its two possible
        /// sources. All of them are sea-specific strings, like the table names above.
        /// </summary>
        protected override string BusinessType { get { return "SE"; } }
        protected override string TargetObject { get { return "PELVIVIO_SE_BusinessOpera"; } }
        protected override string SourceSalesOrderObject { get { return "PELVIVIO_SE_SalesOrder"; } }
        protected override string SourceQuoteObject { get { return "PELVIVIO_SE_Quote"; } }
        #endregion

        #region 内部字段
        /// <summary>
        /// Not an override: only this class uses DLG5, as the table behind the service matrix
        /// mtxService.
        /// </summary>
        string PELVIVIO_DLG5 { get { return "@PELVIVIO_SE_DLG5"; } }
        #endregion
        /// <summary>
        /// 求和字段映射
        /// </summary>
        protected override string[] SumMapping
        {
            get
            {
                // Each entry is two field names joined by a colon. Four entries pair a field with
                // itself, and the cargo-value entry pairs U_CargoValue with U_InvoiceValue. A new
                // array is built on every read of the property.
                string[] _SumMapping = { "U_Quantity:U_Quantity", "U_GrossWeight:U_GrossWeight", 
                                           "U_BillingWeight:U_BillingWeight", "U_Volume:U_Volume", 
                                           "U_CargoValue:U_InvoiceValue" };
                return _SumMapping;
            }
        }
        #region 窗体相关
        /// <summary>
        /// Form 初始化设置
        /// </summary>
        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            // The form type must equal the FormType in the ControlB1Form attribute. The layout
            // file resolves to "PELVIVIO_SE_DelegateForm.srf". Both are set before the base call
            // runs.
            FormSetting.FormType = "PELVIVIO_SE_Delegate";
            FormSetting.FormFileName = "PELVIVIO_SE_Delegate" + "Form.srf";
            base.FormInfoSetting(FormSetting);

            //Matrix
            FormSetting.MatrixSetting.MtxUID = "mtxService";
            // Lines without values are kept on save. New lines are added automatically, with col_2
            // as the auto-filled line key, but not through the menu, which the menu handler below
            // intercepts. All properties must be set before Add() registers the matrix setting.
            FormSetting.MatrixSetting.NotAllowNoLineSave = false;
            FormSetting.MatrixSetting.AutoAddNewLine = true;
            FormSetting.MatrixSetting.MenuAddNewLine = false;
            FormSetting.MatrixSetting.AutoLineKeyCol = "col_2";
            FormSetting.MatrixSetting.BeforeSaveDeleteNoValueLine = false;
            FormSetting.MatrixSetting.BeforeSaveFixDbDataSourceData = false;
            FormSetting.MatrixSetting.TableKeyField = "LineId";
            FormSetting.MatrixSetting.TableVisOrder = "VisOrder";
            FormSetting.MatrixSetting.PrimaryLineCol = "col_f";
            FormSetting.MatrixSetting.TableName = PELVIVIO_DLG5;
            FormSetting.MatrixSetting.Add();
        }

        protected override void FormEditModeChange(frmItemEditMode frmEditMode)
        {
            base.FormEditModeChange(frmEditMode);
        }

        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
            base.InitializeForm(InitPar);
            // Fills matrix column col_1 from the shared @PELVIVIO_FF_OBOX table (Code shown with
            // Name). Item cargo_46 is filled from @PELVIVIO_FF_OPRI, limited to rows whose U_Type
            // is Number or Pack.
            Utils.InitialMatrixComboBox(SBOCompany, CurrentForm.Items.Item("mtxService").Specific, 
                "col_1", "Code", "Name", "@PELVIVIO_FF_OBOX", "Code", null, null, true, true);
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("cargo_46"), 
                "Code", "Name", "@PELVIVIO_FF_OPRI", "Code", null, "U_Type = N'Number' OR U_Type = N'Pack'", true, false, true);

            // The base initialisation runs first, so the data sources are already populated before
            // the copy below. Forms opened in any mode other than add are left as loaded.
            if (CurrentForm.Mode == BoFormMode.fm_ADD_MODE)
            {
                // The parent is recognised only by the substring "Quote" in its form UID. The null
                // checks let a form opened without a parent skip the copy.
                if (InitPar != null && InitPar.FatherFormUID != null && InitPar.FatherFormUID.Contains("Quote"))
                {
                    SAPbouiCOM.Form _frm = SBOApp.Forms.Item(InitPar.FatherFormUID);
                    DBDataSource _QuoteDts = CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_DLG1);
                    DBDataSource _SaleQuoteDts = _frm.DataSources.DBDataSources.Item(PELVIVIO_QOT3);

                    // Rows are paired by index: row i of the booking lines takes the values of row
                    // i in the quotation's PELVIVIO_QOT3 source. The loop runs over the booking line
                    // count, so the quotation source is expected to hold at least as many rows.
                    for (int i = 0; i < _QuoteDts.Size; i++)
                    {
                        _QuoteDts.SetValue("U_OrderNumber", i, _SaleQuoteDts.GetValue("U_OrderNo", i));
                        _QuoteDts.SetValue("U_ConNumber", i, _SaleQuoteDts.GetValue("U_ContractNo", i));
                    }
                }
                // 从报价单或业务订单复制来的服务明细
                (CurrentForm.Items.Item("mtxService").Specific as SAPbouiCOM.Matrix).LoadFromDataSource();
            }
        }
        #endregion

        #region 事件处理程序
        /// <summary>
        /// Each handler is attached once per form instance, when the object is constructed.
        /// </summary>
        public B1Form_Delegate_Sea()
        {
            base.frm_ItemEvent += new IB1FormEvents.B1ItemEventEventHandler(B1Form_Delegate_Sea_frm_ItemEvent);
            base.frm_ChooseFormListEvent += new IB1FormEvents.B1ChooseFormListEventEventHandler(B1Form_Delegate_Sea_frm_ChooseFormListEvent);
            base.frm_FormDataEvent += new IB1FormEvents.B1FormDataEventEventHandler(B1Form_Delegate_Sea_frm_FormDataEvent);
            base.frm_MenuEvent += new IB1FormEvents.B1MenuEventEventHandler(B1Form_Delegate_Sea_frm_MenuEvent);
        }

        void B1Form_Delegate_Sea_frm_MenuEvent(B1AddonBase.B1MenuEvent pVal, ref bool BubbleEvent)
        {
            // Only before-action menu events are handled. 1292 and 1293 are SAP Business One's
            // add-row and delete-row menu IDs, and they are taken over only when mtxService was
            // the last matrix clicked. Otherwise the standard behaviour runs.
            if (pVal.BeforeAction)
            {
                if (pVal.MenuUID == "1292")
                {
                    if (CurrentForm.Settings.MatrixUID == "mtxService")
                    {
                        Matrix mtx = CurrentForm.Items.Item(CurrentForm.Settings.MatrixUID).Specific;
                        // Adds a line to the table bound to col_f, using LineId and VisOrder as
                        // its key and order fields. Setting BubbleEvent to false then stops SAP's
                        // own add-row.
                        B1Assistant.Matrix.AutoAddNewLine(CurrentForm, CurrentForm.Settings.MatrixUID, "col_f",
                            mtx.Columns.Item("col_f").DataBind.TableName, -1, "LineId", "VisOrder", true);
                        BubbleEvent = false;
                    }
                }
                if (pVal.MenuUID == "1293")
                {
                    if (CurrentForm.Settings.MatrixUID == "mtxService")
                    {
                        Matrix mtx = CurrentForm.Items.Item(CurrentForm.Settings.MatrixUID).Specific;
                        // The row is removed from both the matrix and its data source, and only
                        // when a cell has focus. BubbleEvent is set to false even without focus,
                        // so in that case the menu does nothing.
                        if (mtx.GetCellFocus() != null)
                        {
                            B1Assistant.Matrix.DeleteRowAndDbdsLine(CurrentForm, mtx.Columns.Item("col_f").DataBind.TableName, "LineId", CurrentForm.Settings.MatrixUID, "col_f", mtx.GetCellFocus().rowIndex, true);
                        }
                        BubbleEvent = false;
                    }
                }
            }
        }

        /// <summary>
        /// 点击表格：记下当前表格，添加行、删除行菜单按它处理服务明细
        /// </summary>
        void B1Form_Delegate_Sea_frm_ItemEvent(B1AddonBase.B1ItemEvent pVal, ref bool BubbleEvent)
        {
            // On every after-action click on a matrix item, its UID is stored in the form
            // settings. That stored UID is the value the menu handler checks.
            if (!pVal.BeforeAction && pVal.EventType == BoEventTypes.et_CLICK && CurrentForm.Items.Item(pVal.ItemUID).Type == BoFormItemTypes.it_MATRIX)
            {
                CurrentForm.Settings.MatrixUID = pVal.ItemUID;
            }
        }

        /// <summary>
        /// 保存前把服务明细写回数据源；载入后重新显示
        /// </summary>
        void B1Form_Delegate_Sea_frm_FormDataEvent(B1AddonBase.B1BusinessObjectInfo BusinessObjectInfo, ref bool BubbleEvent)
        {
            // Before an add or update, FlushToDataSource copies the matrix edits into DLG5 so they
            // are saved with the document. After a successful load, the matrix is redrawn from the
            // data source. Failed loads and other events are ignored.
            Matrix mtxService = CurrentForm.Items.Item("mtxService").Specific;
            if (BusinessObjectInfo.BeforeAction && (BusinessObjectInfo.EventType == BoEventTypes.et_FORM_DATA_ADD || BusinessObjectInfo.EventType == BoEventTypes.et_FORM_DATA_UPDATE))
            {
                mtxService.FlushToDataSource();
            }
            else if (!BusinessObjectInfo.BeforeAction && BusinessObjectInfo.ActionSuccess && BusinessObjectInfo.EventType == BoEventTypes.et_FORM_DATA_LOAD)
            {
                mtxService.LoadFromDataSource();
            }
        }

        void B1Form_Delegate_Sea_frm_ChooseFormListEvent(B1AddonBase.B1ChooseFormList pVal, ref bool BubbleEvent)
        {
            SAPbouiCOM.DBDataSource _Dts = null;
            SAPbobsCOM.Recordset _Recordset = (SAPbobsCOM.Recordset)SBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset);
            // Before the list opens, a new Conditions set is built and applied, replacing any
            // earlier filter. The list then shows only business partners whose property flags
            // (QryGroupN) match.
            if (pVal.Before_Action)
            {
                switch (pVal.ChooseFromListUID)
                {
                    // The two agency lists share one filter: QryGroup7, 11, 12 or 13 equal to Y.
                    // Every condition except the last carries cr_OR, because nothing follows the
                    // last one.
                    case "CFL_SPAgencyInfoCardCode":
                    case "CFL_EPAgencyNameCardCode":
                        SAPbouiCOM.ChooseFromList cflAgency = CurrentForm.ChooseFromLists.Item(pVal.ChooseFromListUID);
                        SAPbouiCOM.Conditions oConditions = new SAPbouiCOM.Conditions();
                        SAPbouiCOM.Condition oCondition = oConditions.Add();
                        oCondition.Alias = "QryGroup7";
                        oCondition.CondVal = "Y";
                        oCondition.Operation = BoConditionOperation.co_EQUAL;
                        oCondition.Relationship = BoConditionRelationship.cr_OR;
                        oCondition = oConditions.Add();
                        oCondition.Alias = "QryGroup11";
                        oCondition.CondVal = "Y";
                        oCondition.Operation = BoConditionOperation.co_EQUAL;
                        oCondition.Relationship = BoConditionRelationship.cr_OR;
                        oCondition = oConditions.Add();
                        oCondition.Alias = "QryGroup12";
                        oCondition.CondVal = "Y";
                        oCondition.Operation = BoConditionOperation.co_EQUAL;
                        oCondition.Relationship = BoConditionRelationship.cr_OR;
                        oCondition = oConditions.Add();
                        oCondition.Alias = "QryGroup13";
                        oCondition.CondVal = "Y";
                        oCondition.Operation = BoConditionOperation.co_EQUAL;
                        cflAgency.SetConditions(oConditions);
                        break;
                    // This list shows partners with QryGroup7 or QryGroup13 set to Y.
                    case "CFL_TPAgencyNameCardCode":
                        SAPbouiCOM.ChooseFromList cflTPAgency = CurrentForm.ChooseFromLists.Item(pVal.ChooseFromListUID);
                        SAPbouiCOM.Conditions oTPConditions = new SAPbouiCOM.Conditions();
                        SAPbouiCOM.Condition oTPCondition = oTPConditions.Add();
                        oTPCondition.Alias = "QryGroup7";
                        oTPCondition.CondVal = "Y";
                        oTPCondition.Operation = BoConditionOperation.co_EQUAL;
                        oTPCondition.Relationship = BoConditionRelationship.cr_OR;
                        oTPCondition = oTPConditions.Add();
                        oTPCondition.Alias = "QryGroup13";
                        oTPCondition.CondVal = "Y";
                        oTPCondition.Operation = BoConditionOperation.co_EQUAL;
                        cflTPAgency.SetConditions(oTPConditions);
                        break;
                    // The carrier list takes a single condition, QryGroup4 = Y, so no relationship
                    // is needed.
                    case "CFL_CarrierNameCardCode":
                        SAPbouiCOM.ChooseFromList xCFL = CurrentForm.ChooseFromLists.Item(pVal.ChooseFromListUID);
                        SAPbouiCOM.Conditions xConds = new SAPbouiCOM.Conditions();
                        SAPbouiCOM.Condition Cond = xConds.Add();
                        Cond.Alias = "QryGroup4";
                        Cond.CondVal = "Y";
                        Cond.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL;
                        xCFL.SetConditions(xConds);
                        break;
                    // The booking-agent list shows partners with any of QryGroup4, 5, 7 or 13 set
                    // to Y.
                    case "CFL_BookingAgentCardCode":
                        SAPbouiCOM.ChooseFromList cflBA = CurrentForm.ChooseFromLists.Item(pVal.ChooseFromListUID);
                        SAPbouiCOM.Conditions oBAConditions = new SAPbouiCOM.Conditions();
                        SAPbouiCOM.Condition oBACondition = oBAConditions.Add();
                        oBACondition.Alias = "QryGroup4";
                        oBACondition.CondVal = "Y";
                        oBACondition.Operation = BoConditionOperation.co_EQUAL;
                        oBACondition.Relationship = BoConditionRelationship.cr_OR;
                        oBACondition = oBAConditions.Add();
                        oBACondition.Alias = "QryGroup5";
                        oBACondition.CondVal = "Y";
                        oBACondition.Operation = BoConditionOperation.co_EQUAL;
                        oBACondition.Relationship = BoConditionRelationship.cr_OR;
                        oBACondition = oBAConditions.Add();
                        oBACondition.Alias = "QryGroup7";
                        oBACondition.CondVal = "Y";
                        oBACondition.Operation = BoConditionOperation.co_EQUAL;
                        oBACondition.Relationship = BoConditionRelationship.cr_OR;
                        oBACondition = oBAConditions.Add();
                        oBACondition.Alias = "QryGroup13";
                        oBACondition.CondVal = "Y";
                        oBACondition.Operation = BoConditionOperation.co_EQUAL;
                        cflBA.SetConditions(oBAConditions);
                        break;
                }          
            }
            else
            {
                // After selection, only the booking-agent list writes back. It takes the first
                // selected row (index 0) and stores it in the header record at the data source's
                // current Offset. The code is trimmed and the name is stored as returned. Other
                // lists get no after-action handling here.
                switch (pVal.ChooseFromListUID)
                {
                    case "CFL_BookingAgentCardCode":
                        _Dts = CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_ODLG);
                        _Dts.SetValue("U_BookingAgentCode", _Dts.Offset, ((object)pVal.SelectedObjects.GetValue("CardCode", 0)).ToString().Trim());
                        _Dts.SetValue("U_BookingAgentName", _Dts.Offset, ((object)pVal.SelectedObjects.GetValue("CardName", 0)).ToString());
                        break;
                }
            }
        }        
        #endregion
    }
}
