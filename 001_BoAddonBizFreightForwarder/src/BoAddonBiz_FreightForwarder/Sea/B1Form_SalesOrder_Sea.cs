/*
 * Drives the sea-freight sales order form on top of the shared sales-order base class. It supplies
 * the base with the sea-freight table names and sum mapping, and registers an extra service matrix
 * bound to @PELVIVIO_SE_SOD6. When the form opens in add mode from a quote form, it copies order
 * and contract numbers and the service lines from that parent. Event handlers share one piece of
 * state, CurrentForm.Settings.MatrixUID: the click handler records it, and the menu handler reads
 * it to decide whether to take over line adding and deleting. Other handlers keep the matrix and
 * its data source in step around save and load, and filter the partner choose-from-lists.
 */
using BoAddonBiz_FreightForwarder.BusinessBase;
using SAPbouiCOM;
using System;
using System.Linq;
using SAPBoAddon.B1AddonBase;
using SAPBoAddon;
using B1Assistant = SAPBoAddon.B1Assistant;
using SAPbobsCOM;

namespace BoAddonBiz_FreightForwarder.Sea
{
    [ControlB1Form(IsNew = true, FormType = "PELVIVIO_SE_SalesOrder")]
    partial class B1Form_SalesOrder_Sea : B1Form_SalesOrder_Base
    {
        /// <summary>
        /// These overrides point the base class's shared logic at the sea-freight (SE) user tables
        /// instead of another freight mode's.
        /// </summary>
        protected override string PELVIVIO_OSOD { get { return "@PELVIVIO_SE_OSOD"; } }
        protected override string PELVIVIO_SOD1 { get { return "@PELVIVIO_SE_SOD1"; } }
        protected override string PELVIVIO_SOD2 { get { return "@PELVIVIO_SE_SOD2"; } }
        protected override string PELVIVIO_SOD3 { get { return "@PELVIVIO_SE_SOD3"; } }
        protected override string PELVIVIO_SOD4 { get { return "@PELVIVIO_SE_SOD4"; } }
        protected override string PELVIVIO_SOD5 { get { return "@PELVIVIO_SE_SOD5"; } }

        protected override string PELVIVIO_OQOT { get { return "@PELVIVIO_SE_OQOT"; } }
        protected override string PELVIVIO_QOT3 { get { return "@PELVIVIO_SE_QOT3"; } }
        protected override string PELVIVIO_QOT4 { get { return "@PELVIVIO_SE_QOT4"; } }
        protected override string TargetObject { get { return "PELVIVIO_SE_Delegate"; } }
        protected override string BaseObject { get { return "PELVIVIO_SE_Quote"; } }

        /// <summary>
        /// Unlike the tables above, SOD6 is private and not overridden. It is used only here, as
        /// the service matrix's table and as the copy target for the quote's service lines.
        /// </summary>
        private string PELVIVIO_SOD6 { get { return "@PELVIVIO_SE_SOD6"; } }
        /// <summary>
        /// Each entry is two field names joined by a colon. Only the last pair maps between
        /// differently named fields (U_CargoValue to U_InvoiceValue).
        /// </summary>
        protected override string[] SumMapping
        {
            get
            {
                return new string[] {
                "U_Quantity:U_Quantity","U_GrossWeight:U_GrossWeight","U_BillingWeight:U_BillingWeight",
                "U_Volume:U_Volume","U_CargoValue:U_InvoiceValue"
                };
            }
        }

        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            // FormType and FormFileName are set before the base call; the service matrix is
            // configured after it.
            FormSetting.FormType = "PELVIVIO_SE_SalesOrder";
            // The interpolation gives the file name "PELVIVIO_SE_SalesOrderForm.srf".
            FormSetting.FormFileName = $"{"PELVIVIO_SE_SalesOrder".ToString()}Form.srf";
            base.FormInfoSetting(FormSetting);
            // Every MatrixSetting property must be filled in before Add() at the end registers the
            // setting. mtxService is keyed by LineId, ordered by VisOrder, stored in SOD6, and
            // uses col_2 as its auto line key and col_f as its primary column.
            FormSetting.MatrixSetting.MtxUID = "mtxService";
            FormSetting.MatrixSetting.NotAllowNoLineSave = false;
            FormSetting.MatrixSetting.AutoAddNewLine = true;
            FormSetting.MatrixSetting.MenuAddNewLine = false;
            FormSetting.MatrixSetting.AutoLineKeyCol = "col_2";
            FormSetting.MatrixSetting.BeforeSaveDeleteNoValueLine = false;
            FormSetting.MatrixSetting.BeforeSaveFixDbDataSourceData = false;
            FormSetting.MatrixSetting.TableKeyField = "LineId";
            FormSetting.MatrixSetting.TableVisOrder = "VisOrder";
            FormSetting.MatrixSetting.PrimaryLineCol = "col_f";
            FormSetting.MatrixSetting.TableName = PELVIVIO_SOD6;
            FormSetting.MatrixSetting.Add();

        }

        /// <summary>
        /// Adds nothing to the base behaviour; it only forwards the mode change.
        /// </summary>
        protected override void FormEditModeChange(frmItemEditMode frmEditMode)
        {
            base.FormEditModeChange(frmEditMode);
        }

        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
            // The base initialization runs first, so the combos and the quote copy below work on a
            // form the base has already prepared.
            base.InitializeForm(InitPar);
            // The col_1 dropdown lists Code/Name pairs from @PELVIVIO_FF_OBOX.
            Utils.InitialMatrixComboBox(SBOCompany, this.CurrentForm.Items.Item("mtxService").Specific, "col_1", "Code", "Name", "@PELVIVIO_FF_OBOX", "Code", null, null, true, true);
            // The cargo_46 dropdown lists Code/Name from @PELVIVIO_FF_OPRI, limited to rows whose
            // U_Type is Number or Pack.
            Utils.InitialItemComboBox(SBOCompany, this.CurrentForm.Items.Item("cargo_46"), "Code", "Name", "@PELVIVIO_FF_OPRI", "Code", default_value: null, where: "U_Type = N'Number' OR U_Type = N'Pack'");
            // The copy runs only in add mode and only when the parent form's UID contains "Quote".
            // The null checks let the form open standalone with no parent and skip the copy.
            if (CurrentForm.Mode == BoFormMode.fm_ADD_MODE && InitPar != null && InitPar.FatherFormUID != null && InitPar.FatherFormUID.Contains("Quote"))
            {
                var FatherForm = SBOApp.Forms.Item(InitPar.FatherFormUID);
                var dbds_OSOD = CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_SOD1);
                var dbds_QOT3 = FatherForm.DataSources.DBDataSources.Item(PELVIVIO_QOT3);
                // Rows pair up by index: row i of SOD1 takes its order and contract numbers from
                // row i of the parent's QOT3. With 2 SOD1 rows, QOT3 rows 0 and 1 are read, so
                // QOT3 needs at least as many rows.
                for (int i = 0; i < dbds_OSOD.Size; i++)
                {
                    dbds_OSOD.SetValue("U_OrderNumber", i, dbds_QOT3.GetValue("U_OrderNo", i));
                    dbds_OSOD.SetValue("U_ConNumber", i, dbds_QOT3.GetValue("U_ContractNo", i));
                }
                // The parent's SE_QOT8 lines are copied into SOD6. LoadFromDataSource then redraws
                // mtxService so the copied lines actually appear in the grid.
                Utils.CopyDBDS(FatherForm.DataSources.DBDataSources.Item("@PELVIVIO_SE_QOT8"),
                    this.CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_SOD6));
                (this.CurrentForm.Items.Item("mtxService").Specific as Matrix).LoadFromDataSource();
            }
        }
        /// <summary>
        /// Each handler is attached once per form instance here. The menu handler depends on the
        /// click handler having stored the matrix UID first.
        /// </summary>
        public B1Form_SalesOrder_Sea()
        {
            this.frm_ItemEvent += B1Form_SalesOrder_Sea_frm_ItemEvent;
            this.frm_ChooseFormListEvent += B1Form_SalesOrder_Sea_frm_ChooseFormListEvent;
            this.frm_FormDataEvent += B1Form_SalesOrder_Sea_frm_FormDataEvent;

            this.frm_MenuEvent += B1Form_SalesOrder_Sea_frm_MenuEvent;

        }

        private void B1Form_SalesOrder_Sea_frm_MenuEvent(B1MenuEvent pVal, ref bool BubbleEvent)
        {
            // Only the before-action phase is handled. When the last clicked matrix is not
            // mtxService, neither branch sets BubbleEvent, so the menu falls through to its
            // default handling.
            if (pVal.BeforeAction)
            {
                if (pVal.MenuUID == "1292")
                {
                    if (CurrentForm.Settings.MatrixUID == "mtxService")
                    {
                        SAPbouiCOM.Matrix oMatrix = CurrentForm.Items.Item(CurrentForm.Settings.MatrixUID).Specific as SAPbouiCOM.Matrix;
                        // The new line goes into whatever table col_f is bound to, using LineId as
                        // key and VisOrder for ordering. BubbleEvent = false then stops the
                        // default action for this menu.
                        B1Assistant.Matrix.AutoAddNewLine(CurrentForm,
                            CurrentForm.Settings.MatrixUID, "col_f",
                            oMatrix.Columns.Item("col_f").DataBind.TableName,
                            -1, "LineId", "VisOrder");
                        BubbleEvent = false;
                    }
                }
                else if (pVal.MenuUID == "1293")
                {
                    if (CurrentForm.Settings.MatrixUID == "mtxService")
                    {
                        Matrix oMatrix = CurrentForm.Items.Item(CurrentForm.Settings.MatrixUID).Specific as Matrix;
                        // A line is deleted only when a cell has focus; its row index picks the
                        // line. BubbleEvent is still set to false without focus, so the menu then
                        // does nothing at all.
                        if (oMatrix.GetCellFocus() != null)
                        {
                            B1Assistant.Matrix.DeleteRowAndDbdsLine(CurrentForm,
                                oMatrix.Columns.Item("col_f").DataBind.TableName, "LineId",
                                CurrentForm.Settings.MatrixUID, "col_f",
                                oMatrix.GetCellFocus().rowIndex, true);
                        }
                        BubbleEvent = false;
                    }
                }
            }
        }

        /// <summary>
        /// 点击表格：记下当前表格，添加行、删除行菜单按它处理服务明细
        /// </summary>
        private void B1Form_SalesOrder_Sea_frm_ItemEvent(B1ItemEvent pVal, ref bool BubbleEvent)
        {
            // Any matrix on the form overwrites the stored UID after a click. Clicking a different
            // matrix therefore turns off the service-line menu handling until mtxService is
            // clicked again.
            if (!pVal.BeforeAction && pVal.EventType == BoEventTypes.et_CLICK && CurrentForm.Items.Item(pVal.ItemUID).Type == BoFormItemTypes.it_MATRIX)
            {
                CurrentForm.Settings.MatrixUID = pVal.ItemUID;
            }
        }

        /// <summary>
        /// 保存前把服务明细写回数据源；载入后重新显示
        /// </summary>
        private void B1Form_SalesOrder_Sea_frm_FormDataEvent(B1BusinessObjectInfo BusinessObjectInfo, ref bool BubbleEvent)
        {
            // The matrix is looked up on every data event, but only the two cases below use it.
            Matrix mtxService = CurrentForm.Items.Item("mtxService").Specific as Matrix;
            if (BusinessObjectInfo.BeforeAction && (BusinessObjectInfo.EventType == BoEventTypes.et_FORM_DATA_ADD || BusinessObjectInfo.EventType == BoEventTypes.et_FORM_DATA_UPDATE))
            {
                // Runs before add or update so edits typed into the grid reach SOD6 and are saved.
                // Without it, those edits would stay only in the matrix.
                mtxService.FlushToDataSource();
            }
            else if (!BusinessObjectInfo.BeforeAction && BusinessObjectInfo.ActionSuccess && BusinessObjectInfo.EventType == BoEventTypes.et_FORM_DATA_LOAD)
            {
                // Only after a successful load is the grid refreshed from the newly loaded SOD6
                // rows.
                mtxService.LoadFromDataSource();
            }
        }

        private void B1Form_SalesOrder_Sea_frm_ChooseFormListEvent(B1ChooseFormList pVal, ref bool BubbleEvent)
        {
            // Used only in the after-action branch.
            DBDataSource odbds = null;
            if (pVal.Before_Action)
            {
                // Conditions are rebuilt each time a list opens, and SetConditions replaces any
                // earlier set. A UID not listed below gets no conditions from this code.
                var chooseFromList = CurrentForm.ChooseFromLists.Item(pVal.ChooseFromListUID);
                switch (pVal.ChooseFromListUID)
                {
                    case "CFL_SPAgencyInfoCardCode":
                    case "CFL_EPAgencyNameCardCode":
                        // Builds (QryGroup7 = Y OR QryGroup11 = Y OR QryGroup12 = Y OR QryGroup13
                        // = Y) AND validFor = Y. Each condition's Relationship joins it to the
                        // next one. The bracket opens on the first flag and closes on QryGroup13,
                        // so validFor applies to the whole OR group.
                        Conditions oConditions = (Conditions)Activator.CreateInstance(Type.GetTypeFromCLSID(Guid.Parse("2BF953B9-745C-4CFE-8337-094653DE508B")));
                        SAPbouiCOM.Condition oCondition = oConditions.Add();
                        oCondition.BracketOpenNum = 1;
                        oCondition.Alias = "QryGroup7";
                        oCondition.CondVal = "Y";
                        oCondition.Operation = BoConditionOperation.co_EQUAL;
                        oCondition.Relationship = SAPbouiCOM.BoConditionRelationship.cr_OR;
                        oCondition = oConditions.Add();
                        oCondition.Alias = "QryGroup11";
                        oCondition.CondVal = "Y";
                        oCondition.Operation = BoConditionOperation.co_EQUAL;
                        oCondition.Relationship = SAPbouiCOM.BoConditionRelationship.cr_OR;
                        oCondition = oConditions.Add();
                        oCondition.Alias = "QryGroup12";
                        oCondition.CondVal = "Y";
                        oCondition.Operation = BoConditionOperation.co_EQUAL;
                        oCondition.Relationship = SAPbouiCOM.BoConditionRelationship.cr_OR;
                        oCondition = oConditions.Add();
                        oCondition.Alias = "QryGroup13";
                        oCondition.CondVal = "Y";
                        oCondition.Operation = BoConditionOperation.co_EQUAL;
                        oCondition.BracketCloseNum = 1;
                        oCondition.Relationship = SAPbouiCOM.BoConditionRelationship.cr_AND;
                        oCondition = oConditions.Add();
                        oCondition.Alias = "validFor";
                        oCondition.CondVal = "Y";
                        oCondition.Operation = BoConditionOperation.co_EQUAL;
                        chooseFromList.SetConditions(oConditions);
                        break;

                    case "CFL_TPAgencyNameCardCode":
                        // Same shape with fewer flags: (QryGroup7 = Y OR QryGroup13 = Y) AND
                        // validFor = Y.
                        oConditions = (Conditions)Activator.CreateInstance(Type.GetTypeFromCLSID(Guid.Parse("2BF953B9-745C-4CFE-8337-094653DE508B")));
                        oCondition = oConditions.Add();
                        oCondition.BracketOpenNum = 1;
                        oCondition.Alias = "QryGroup7";
                        oCondition.CondVal = "Y";
                        oCondition.Operation = BoConditionOperation.co_EQUAL;
                        oCondition.Relationship = SAPbouiCOM.BoConditionRelationship.cr_OR;
                        oCondition = oConditions.Add();
                        oCondition.Alias = "QryGroup13";
                        oCondition.CondVal = "Y";
                        oCondition.Operation = BoConditionOperation.co_EQUAL;
                        oCondition.BracketCloseNum = 1;
                        oCondition.Relationship = SAPbouiCOM.BoConditionRelationship.cr_AND;
                        oCondition = oConditions.Add();
                        oCondition.Alias = "validFor";
                        oCondition.CondVal = "Y";
                        oCondition.Operation = BoConditionOperation.co_EQUAL;
                        chooseFromList.SetConditions(oConditions);
                        break;
                    case "CFL_CarrierNameCardCode":
                        // A single flag needs no brackets: QryGroup4 = Y AND validFor = Y.
                        oConditions = (Conditions)Activator.CreateInstance(Type.GetTypeFromCLSID(Guid.Parse("2BF953B9-745C-4CFE-8337-094653DE508B")));
                        oCondition = oConditions.Add();
                        oCondition.Alias = "QryGroup4";
                        oCondition.CondVal = "Y";
                        oCondition.Operation = BoConditionOperation.co_EQUAL;
                        oCondition.Relationship = SAPbouiCOM.BoConditionRelationship.cr_AND;

                        oCondition = oConditions.Add();
                        oCondition.Alias = "validFor";
                        oCondition.CondVal = "Y";
                        oCondition.Operation = BoConditionOperation.co_EQUAL;
                        chooseFromList.SetConditions(oConditions);
                        break;
                    case "CFL_BookingAgentCardCode":
                        // Builds (QryGroup4 = Y OR QryGroup5 = Y OR QryGroup7 = Y OR QryGroup13 =
                        // Y) AND validFor = Y.
                        oConditions = (Conditions)Activator.CreateInstance(Type.GetTypeFromCLSID(Guid.Parse("2BF953B9-745C-4CFE-8337-094653DE508B")));
                        oCondition = oConditions.Add();
                        oCondition.BracketOpenNum = 1;
                        oCondition.Alias = "QryGroup4";
                        oCondition.CondVal = "Y";
                        oCondition.Operation = BoConditionOperation.co_EQUAL;
                        oCondition.Relationship = SAPbouiCOM.BoConditionRelationship.cr_OR;

                        oCondition = oConditions.Add();
                        oCondition.Alias = "QryGroup5";
                        oCondition.CondVal = "Y";
                        oCondition.Operation = BoConditionOperation.co_EQUAL;
                        oCondition.Relationship = SAPbouiCOM.BoConditionRelationship.cr_OR;

                        oCondition = oConditions.Add();
                        oCondition.Alias = "QryGroup7";
                        oCondition.CondVal = "Y";
                        oCondition.Operation = BoConditionOperation.co_EQUAL;
                        oCondition.Relationship = SAPbouiCOM.BoConditionRelationship.cr_OR;

                        oCondition = oConditions.Add();
                        oCondition.Alias = "QryGroup13";
                        oCondition.CondVal = "Y";
                        oCondition.Operation = BoConditionOperation.co_EQUAL;
                        oCondition.BracketCloseNum = 1;
                        oCondition.Relationship = SAPbouiCOM.BoConditionRelationship.cr_AND;

                        oCondition = oConditions.Add();
                        oCondition.Alias = "validFor";
                        oCondition.CondVal = "Y";
                        oCondition.Operation = BoConditionOperation.co_EQUAL;
                        chooseFromList.SetConditions(oConditions);
                        break;
                }
            }
            else
            {
                // After selection, only the booking agent list writes back here. The other lists'
                // results are left to other handling.
                switch (pVal.ChooseFromListUID)
                {
                    case "CFL_BookingAgentCardCode":
                        // Only row 0 of the selection is read, so if several partners are picked
                        // only the first is kept. Code and name go into the header row at the data
                        // source's current Offset.
                        odbds = CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OSOD);
                        odbds.SetValue("U_BookingAgentCode", odbds.Offset, pVal.SelectedObjects.GetValue("CardCode", 0).ToString());
                        odbds.SetValue("U_BookingAgentName", odbds.Offset, pVal.SelectedObjects.GetValue("CardName", 0).ToString());
                        break;
                }
            }
        }
    }
}
