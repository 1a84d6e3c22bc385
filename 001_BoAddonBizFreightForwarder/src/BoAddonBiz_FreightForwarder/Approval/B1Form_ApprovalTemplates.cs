/*
 * Runs an SAP Business One form for approval templates: a header record in @PELVIVIO_OWTM plus
 * four line matrices bound to user tables. FormInfoSetting registers the matrices with the B1Form
 * framework, InitializeForm fills the user and department combo boxes of mtx_1, and switching to
 * add mode reloads the list of document types into mtx_2. SaveBeforeCheck validates the template
 * name, rejects duplicates in add mode, copies the object's Autokey from ONNM into Code and Name,
 * and prunes unticked document types, cancelling the save when none are left. GetDepartment copies
 * a chosen user's department into the same mtx_1 row.
 */
using System;
using SAPbobsCOM;
using SAPBoAddon;
using SAPbouiCOM;

namespace BoAddonBiz_FreightForwarder.Approval
{
    internal partial class B1Form_ApprovalTemplates : B1Form
    {
        /// <summary>
        /// Returns true unconditionally, so this override adds no check of its own; the name and
        /// document-type checks live in SaveBeforeCheck.
        /// </summary>
        protected override bool BeforeSaveCheckFormData()
        {
            return true;
        }

        protected override void FormEditModeChange(frmItemEditMode frmEditMode)
        {
            switch (frmEditMode)
            {
                case frmItemEditMode.fe_AddMode:
                    {
                        // The document type list is loaded after the form loads, and mtx_4 is
                        // hidden, though it is still bound to @PELVIVIO_WTM4 in the settings.
                        Matrix_AutoAddLine();
                        // Clears and refills @PELVIVIO_WTM3, so a new template starts with the
                        // full list of document types and none ticked.
                        InitOrderType();
                        CurrentForm.Items.Item("19").Specific.Selected = true;
                        CurrentForm.Items.Item("mtx_4").Visible = false;
                        break;
                    }
            }
        }

        /// <summary>
        /// The same MatrixSetting object is filled and committed with Add() once per matrix, so
        /// each block sets all of its properties before its own Add call.
        /// </summary>
        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            FormSetting.FormType = "PELVIVIO_ApprovalTem";
            FormSetting.FormFileName = "PELVIVIO_ApprovalTemForm.srf";
            // Code is not taken from the framework's numbering here; SaveBeforeCheck writes it
            // from the ONNM Autokey instead.
            FormSetting.AutoGetObjectNextNumber = false;

            #region mtx_1

            FormSetting.MatrixSetting.MtxUID = "mtx_1";
            FormSetting.MatrixSetting.AutoAddNewLine = true;
            FormSetting.MatrixSetting.MenuAddNewLine = true;
            FormSetting.MatrixSetting.NotAllowNoLineSave = false;
            FormSetting.MatrixSetting.AutoLineKeyCol = "col_1";

            FormSetting.MatrixSetting.BeforeSaveFixDbDataSourceData = false;
            FormSetting.MatrixSetting.BeforeSaveDeleteNoValueLine = true;
            FormSetting.MatrixSetting.TableKeyField = "LineId";
            FormSetting.MatrixSetting.TableVisOrder = "LineId";
            FormSetting.MatrixSetting.PrimaryLineCol = "col_f";
            FormSetting.MatrixSetting.TableName = "@PELVIVIO_WTM1";

            FormSetting.MatrixSetting.Add();

            #endregion mtx_1

            #region mtx_2

            FormSetting.MatrixSetting.MtxUID = "mtx_2";
            FormSetting.MatrixSetting.AutoAddNewLine = true;
            FormSetting.MatrixSetting.MenuAddNewLine = true;
            FormSetting.MatrixSetting.NotAllowNoLineSave = false;
            FormSetting.MatrixSetting.AutoLineKeyCol = "col_1";

            FormSetting.MatrixSetting.BeforeSaveFixDbDataSourceData = false;
            FormSetting.MatrixSetting.BeforeSaveDeleteNoValueLine = true;
            FormSetting.MatrixSetting.TableKeyField = "LineId";
            FormSetting.MatrixSetting.TableVisOrder = "LineId";
            FormSetting.MatrixSetting.PrimaryLineCol = "col_f";
            // mtx_2 is bound to WTM3 and mtx_3 to WTM2, so the table suffixes do not follow the
            // matrix numbers.
            FormSetting.MatrixSetting.TableName = "@PELVIVIO_WTM3";

            FormSetting.MatrixSetting.Add();

            #endregion mtx_2

            #region mtx_3

            FormSetting.MatrixSetting.MtxUID = "mtx_3";
            FormSetting.MatrixSetting.AutoAddNewLine = true;
            FormSetting.MatrixSetting.MenuAddNewLine = true;
            FormSetting.MatrixSetting.NotAllowNoLineSave = false;
            FormSetting.MatrixSetting.AutoLineKeyCol = "col_1";

            FormSetting.MatrixSetting.BeforeSaveFixDbDataSourceData = false;
            FormSetting.MatrixSetting.BeforeSaveDeleteNoValueLine = true;
            FormSetting.MatrixSetting.TableKeyField = "LineId";
            FormSetting.MatrixSetting.TableVisOrder = "LineId";
            FormSetting.MatrixSetting.PrimaryLineCol = "col_f";
            FormSetting.MatrixSetting.TableName = "@PELVIVIO_WTM2";

            FormSetting.MatrixSetting.Add();

            #endregion mtx_3

            #region mtx_4

            FormSetting.MatrixSetting.MtxUID = "mtx_4";
            FormSetting.MatrixSetting.AutoAddNewLine = true;
            FormSetting.MatrixSetting.MenuAddNewLine = true;
            FormSetting.MatrixSetting.NotAllowNoLineSave = false;
            FormSetting.MatrixSetting.AutoLineKeyCol = "col_1";

            FormSetting.MatrixSetting.BeforeSaveFixDbDataSourceData = false;
            FormSetting.MatrixSetting.BeforeSaveDeleteNoValueLine = true;
            FormSetting.MatrixSetting.TableKeyField = "LineId";
            FormSetting.MatrixSetting.TableVisOrder = "LineId";
            FormSetting.MatrixSetting.PrimaryLineCol = "col_f";
            FormSetting.MatrixSetting.TableName = "@PELVIVIO_WTM4";

            FormSetting.MatrixSetting.Add();

            #endregion mtx_4
        }

        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
            #region 用户

            // Fills col_1 of mtx_1 from OUSR, with UserID as the stored value and U_Name as the
            // shown description.
            Utils.InitialMatrixComboBox(SBOCompany, CurrentForm.Items.Item("mtx_1").Specific, "col_1", "UserID", "U_Name", "OUSR");

            #endregion 用户

            #region 部门

            // Fills col_2 of mtx_1 with department codes and names from OUDP; GetDepartment relies
            // on these values when it selects by value.
            Utils.InitialMatrixComboBox(SBOCompany, CurrentForm.Items.Item("mtx_1").Specific, "col_2", "Code", "Name", "OUDP", null, "", null, true);

            #endregion 部门
        }

        public B1Form_ApprovalTemplates()
        {
            // Hooks the item and choose-from-list handlers as soon as the form object is
            // constructed.
            frm_ItemEvent += B1Form_ApprovalTemplates_frm_ItemEvent;
            frm_ChooseFormListEvent += B1Form_ApprovalTemplates_frm_ChooseFormListEvent;
        }

        /// <summary>
        /// Cancels the save by setting BubbleEvent to false and showing a message; in any other
        /// outcome BubbleEvent is left as the caller passed it.
        /// </summary>
        private void SaveBeforeCheck(string FormUID, ref bool BubbleEvent)
        {
            Form oForm;
            DBDataSource drvDataTemp;
            Recordset oRec = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            string AppCode = string.Empty;
            oForm = SBOApp.Forms.Item(FormUID);
            drvDataTemp = oForm.DataSources.DBDataSources.Item("@PELVIVIO_OWTM");

            // Find and OK modes return at once, so validation and the Code/Name assignment happen
            // only in add, update or edit mode.
            if (oForm.Mode != BoFormMode.fm_ADD_MODE && oForm.Mode != BoFormMode.fm_UPDATE_MODE && oForm.Mode != BoFormMode.fm_EDIT_MODE)
                return;

            // Trimmed first, so a name of only spaces counts as empty and is rejected.
            AppCode = drvDataTemp.GetValue("U_AppCode", drvDataTemp.Offset).Trim();
            if (string.IsNullOrEmpty(AppCode))
            {
                BubbleEvent = false;
                SBOApp.MessageBox("名称不能为空，请检查！", 1, "Ok", "", "");
                return;
            }
            if (oForm.Mode == BoFormMode.fm_ADD_MODE)
            {
                // Single quotes are doubled, so a name like O'Neil becomes O''Neil inside the SQL
                // literal; the duplicate check runs only when adding.
                oRec.DoQuery("SELECT COUNT(1) FROM [@PELVIVIO_OWTM] Where U_AppCode='" + AppCode.Replace("'", "''") + "'");
                if (oRec.Fields.Item(0).Value > 0)
                {
                    BubbleEvent = false;
                    SBOApp.MessageBox("此名称：" + AppCode + " 已存在系统中，请检查！", 1, "Ok", "", "");
                    return;
                }
            }
            // Code and Name both receive the current Autokey of the PELVIVIO_ApprovalTem entry in
            // ONNM; this code reads that value and never increments it.
            oRec.DoQuery("SELECT Autokey FROM ONNM  Where ObjectCode = 'PELVIVIO_ApprovalTem'");
            drvDataTemp.SetValue("Code", drvDataTemp.Offset, Convert.ToString(oRec.Fields.Item("Autokey").Value));
            drvDataTemp.SetValue("Name", drvDataTemp.Offset, Convert.ToString(oRec.Fields.Item("Autokey").Value));

            #region 判断是否有选择审核单据

            Matrix matrix = oForm.Items.Item("mtx_2").Specific;
            // VisualRowCount is re-read on every pass because rows are deleted; after
            // DeleteRow(i), i is stepped back so the row that moved up is checked next. Example:
            // rows 1 to 3 with row 2 unticked, row 2 is deleted, i returns to 1, and the next pass
            // checks the former row 3 as row 2.
            for (int i = 1; i <= matrix.VisualRowCount; i++)
            {
                var IsSelect = matrix.GetCellSpecific("col_1", i);
                if (IsSelect.Checked != true)
                {
                    matrix.DeleteRow(i);
                    i--;
                }
            }
            // No ticked rows means every row was deleted, so the form goes back to pane 2, the
            // full list is reloaded for ticking, and the save is cancelled.
            if (matrix.VisualRowCount <= 0)
            {
                SBOApp.MessageBox("请选择需要审批的单据！", 1, "Ok", "", "");
                oForm.PaneLevel = 2;
                InitOrderType();
                BubbleEvent = false;
            }

            #endregion 判断是否有选择审核单据
        }

        /// <summary>
        /// Looks up the department of the user chosen in col_1 of the given row and selects it in
        /// col_2; if OUSR returns no row, col_2 is left unchanged.
        /// </summary>
        private void GetDepartment(int row)
        {
            Matrix oMatrix = CurrentForm.Items.Item("mtx_1").Specific;
            Recordset oRecord = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            ComboBox cb_UserId = oMatrix.GetCellSpecific("col_1", row); ;
            oRecord.DoQuery("SELECT Department FROM OUSR Where UserID = '" + cb_UserId.Selected.Value.Replace("'", "''") + "'");
            if (oRecord.RecordCount > 0)
            {
                // The cb_UserId variable is reused here to hold the department combo box in col_2.
                cb_UserId = oMatrix.GetCellSpecific("col_2", row);
                string DeptId = oRecord.Fields.Item("Department").Value.ToString();
                // Selection is by value, so the department code must be among the values loaded
                // into col_2 by InitializeForm.
                cb_UserId.SelectExclusive(DeptId, BoSearchKey.psk_ByValue);
            }
        }

        private void InitOrderType()
        {
            Matrix oMatrix = CurrentForm.Items.Item("mtx_2").Specific;
            Recordset oRecord = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            DBDataSource drvDataTemp = CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_WTM3");
            drvDataTemp.Clear();
            // Lists user-defined objects of TYPE 3 from OUDO joined to @PELVIVIO_FF_ONNM, falling
            // back to the OUDO Code and Name when the joined code or name is empty, and leaves out
            // the add-on's own objects named in the list. Only U_ObjectCode and U_ObjectName are
            // read below.
            oRecord.DoQuery(@"SELECT ISNULL(T1.DocEntry,ROW_NUMBER() over( order by t1.docentry desc)) DocEntry,
	                        Case When ISNULL(U_ObjectCode,'') = '' then T0.Code else U_ObjectCode End U_ObjectCode,
	                        Case When ISNULL(U_ObjectName,'') = '' then T0.Name else U_ObjectName End U_ObjectName,U_IsAutokey,U_Length
                        FROM OUDO T0
	                        FULL JOIN [@PELVIVIO_FF_ONNM] T1 ON t0.Code = T1.U_ObjectCode
                        Where T0.[TYPE] = '3'
                             And Not T0.Code IN (
                                'PELVIVIO_FF_OrderNumber',
                                'PELVIVIO_FF_Inventory',
                                'PELVIVIO_FF_GoodsReceipt',
                                'PELVIVIO_FF_GoodsIssue',
                                'PELVIVIO_FF_AirLine',
                                'PELVIVIO_FF_AirLine',
                                'PELVIVIO_FF_AffixUpload',
                                'PELVIVIO_Control',
                                'PELVIVIO_AU_TARGET',
                                'PELVIVIO_ApprovalTem',
                                'PELVIVIO_ApprovalStep',
                                'PELVIVIO_ApprovalStages')");
            for (int i = 0; i < oRecord.RecordCount; i++)
            {
                // After Clear the data source is empty, so record i is inserted at position i and
                // filled from the current query row before MoveNext advances it.
                drvDataTemp.InsertRecord(i);
                drvDataTemp.SetValue("U_TransType", i, oRecord.Fields.Item("U_ObjectCode").Value);
                drvDataTemp.SetValue("U_TransName", i, oRecord.Fields.Item("U_ObjectName").Value);
                oRecord.MoveNext();
            }
            // Copies the rebuilt data source into the matrix rows, then column widths are fitted
            // to the new content.
            oMatrix.LoadFromDataSourceEx(false);
            oMatrix.AutoResizeColumns();
        }
    }
}
