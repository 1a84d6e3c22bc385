/*
 * Drives the quote form. There, matrix mtx_4 is parent of mtx_1 and mtx_5, and these are parents
 * of mtx_2 and mtx_6; a child line is linked to its parent when its col_FID value equals the
 * parent's col_f key. The DB data sources hold every line, but a child matrix shows only the lines
 * of the selected parent row. So FlushMatrix writes the visible rows back before anything that
 * rebuilds, clears, deletes, copies or saves, or matrix edits would be lost. Deleting cascades by
 * removing lines whose parent key is gone, and copying appends records with new keys and clones
 * their children under the new key.
 */
using System;
using System.Collections.Generic;
using SAPbouiCOM;
using SAPBoAddon;
using B1Assistant = SAPBoAddon.B1Assistant;
using B1AddonBase = SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder.BusinessBase
{
    /// <summary>
    /// 报价单：窗体事件
    /// </summary>
    public abstract partial class B1Form_Quote_Base
    {
        /// <summary>
        /// The quote form only sets up its combo boxes; unlike the other forms, it copies nothing
        /// from a parent form.
        /// </summary>
        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
            Combobox_Initialize();
        }

        private void B1Form_Quote_Base_frm_ItemEvent(B1AddonBase.B1ItemEvent pVal, ref bool BubbleEvent)
        {
            // Before-action work is limited to a press of item "1" in add or update mode while
            // BubbleEvent is still true.
            if (pVal.BeforeAction)
            {
                //保存前子表格显示全部子行：客户端保存时从表格取行
                if (pVal.EventType == BoEventTypes.et_ITEM_PRESSED && pVal.ItemUID == "1" && BubbleEvent
                    && (CurrentForm.Mode == BoFormMode.fm_ADD_MODE || CurrentForm.Mode == BoFormMode.fm_UPDATE_MODE))
                {
                    // Each pair is a child matrix UID and its table. mtx_4 is not listed because
                    // SelectedRow never filters it; LoadFromDataSource then replaces the filtered
                    // child view with every line.
                    foreach (string[] child in new[] { new[] { "mtx_1", PELVIVIO_QOT1 }, new[] { "mtx_2", PELVIVIO_QOT2 }, new[] { "mtx_5", PELVIVIO_QOT5 }, new[] { "mtx_6", PELVIVIO_QOT6 } })
                    {
                        FlushMatrix(child[0], child[1], null);
                        ((Matrix)CurrentForm.Items.Item(child[0]).Specific).LoadFromDataSource();
                    }
                }
                // Returns without touching BubbleEvent, so the save goes on.
                return;
            }
            switch (pVal.EventType)
            {
                case BoEventTypes.et_CLICK:
                    //记录当前表格，添加行时使用
                    if (pVal.ItemUID.StartsWith("mtx_")) CurrentMatrix = pVal.ItemUID;
                    //选中父行，显示其子行
                    if (pVal.Row <= 0) break;
                    switch (pVal.ItemUID)
                    {
                        case "mtx_4":
                            SelectedRow(pVal.ColUID, pVal.Row, "mtx_4", "mtx_1", PELVIVIO_QOT1, "col_14");
                            SelectedRow(pVal.ColUID, pVal.Row, "mtx_4", "mtx_5", PELVIVIO_QOT5, "col_10");
                            // No parent row is chosen yet in mtx_1 or mtx_5, so their
                            // grandchildren are flushed and emptied rather than left showing lines
                            // of the previously selected parent.
                            ClearChildMatrix("mtx_2", PELVIVIO_QOT2, "col_15");
                            ClearChildMatrix("mtx_6", PELVIVIO_QOT6, "col_15");
                            break;
                        case "mtx_1":
                            SelectedRow(pVal.ColUID, pVal.Row, "mtx_1", "mtx_2", PELVIVIO_QOT2, "col_15");
                            break;
                        case "mtx_5":
                            SelectedRow(pVal.ColUID, pVal.Row, "mtx_5", "mtx_6", PELVIVIO_QOT6, "col_15");
                            break;
                    }
                    break;
                case BoEventTypes.et_ITEM_PRESSED:
                    switch (pVal.ItemUID)
                    {
                        case "btn_tosod":   //生成销售订单
                            CopyTo(Target_SalesOrder_Object);
                            break;
                        case "btn_todlg":   //生成委托单
                            CopyTo(Target_Delegate_Object);
                            break;
                        case "btn_Send":    //转发单据
                            Utils.SendDocument(CurrentForm);
                            break;
                        case "QuPrevious":
                        case "QuoteNext":
                        case "QuoSurvey":
                            // Cargo paging on the quote uses table QOT3; these offsets are reset
                            // after every successful data event.
                            CargoCurrentOffset = Utils.MoveLine(CurrentForm, pVal.ItemUID, PELVIVIO_QOT3, CargoCurrentOffset, "CargoLine", "CargoTal");
                            break;
                        case "FlPrevious":
                        case "FileNext":
                        case "FleSurvey":
                            FileCurrentOffset = Utils.MoveLine(CurrentForm, pVal.ItemUID, PELVIVIO_QOT7, FileCurrentOffset, "FileLine", "FileTal");
                            break;
                    }
                    break;
            }
        }

        private void B1Form_Quote_Base_frm_FormDataEvent(B1AddonBase.B1BusinessObjectInfo BusinessObjectInfo, ref bool BubbleEvent)
        {
            if (BusinessObjectInfo.BeforeAction)
            {
                //保存前把当前显示的子行写回数据源
                if (BusinessObjectInfo.EventType == BoEventTypes.et_FORM_DATA_ADD || BusinessObjectInfo.EventType == BoEventTypes.et_FORM_DATA_UPDATE)
                {
                    // All five matrices are flushed with no primary column, so no line is dropped
                    // for being blank at save time.
                    FlushMatrix("mtx_4", PELVIVIO_QOT4, null);
                    FlushMatrix("mtx_1", PELVIVIO_QOT1, null);
                    FlushMatrix("mtx_2", PELVIVIO_QOT2, null);
                    FlushMatrix("mtx_5", PELVIVIO_QOT5, null);
                    FlushMatrix("mtx_6", PELVIVIO_QOT6, null);
                }
            }
            else if (BusinessObjectInfo.ActionSuccess)
            {
                //载入或保存后货物、文件从第一行显示
                CargoCurrentOffset = 0;
                FileCurrentOffset = 0;
            }
        }

        private void B1Form_Quote_Base_frm_ChooseFormListEvent(B1AddonBase.B1ChooseFormList pVal, ref bool BubbleEvent)
        {
            // Same guard as the other forms: after-action, header field, at least one row
            // selected.
            if (pVal.BeforeAction || !string.IsNullOrEmpty(pVal.ColUID)) return;
            SAPbouiCOM.DataTable selected = pVal.SelectedObjects;
            if (selected == null || selected.Rows.Count == 0) return;
            //选择客户：带出客户名称、业务员与默认联系人
            if (CurrentForm.ChooseFromLists.Item(pVal.ChooseFromListUID).ObjectType == "2"
                && ((dynamic)CurrentForm.Items.Item(pVal.ItemUID).Specific).DataBind.Alias == "U_CardCode")
            {
                // Only the first selected customer is used. Unlike the other forms, the quote also
                // stores the default contact's phone and fax.
                DBDataSource OQOT = CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OQOT);
                string cardCode = selected.GetValue("CardCode", 0).ToString().Trim();
                OQOT.SetValue("U_CardCode", OQOT.Offset, cardCode);
                OQOT.SetValue("U_CardName", OQOT.Offset, selected.GetValue("CardName", 0).ToString().Trim());
                Utils.GetSalesPerson(OQOT, cardCode);
                dynamic contact = Utils.GetDefaultContractPerson(SBOCompany, cardCode);
                OQOT.SetValue("U_CntctCode", OQOT.Offset, contact.S_ContactPerson);
                OQOT.SetValue("U_CntctPhone", OQOT.Offset, contact.S_Tel);
                OQOT.SetValue("U_CntctFax", OQOT.Offset, contact.S_Fax);
            }
        }

        /// <summary>
        /// 表格中显示的行按行号写回数据源（子表格只显示选中父行的子行）
        /// </summary>
        private void FlushMatrix(string mtxUID, string table, string checkPrimaryCol)
        {
            Matrix mtx = (Matrix)CurrentForm.Items.Item(mtxUID).Specific;
            // An empty matrix writes nothing back, so a cleared child view never overwrites its
            // data source lines.
            if (mtx.VisualRowCount == 0) return;
            DBDataSource dbds = CurrentForm.DataSources.DBDataSources.Item(table);
            // Visible rows are matched to data source lines through the col_f key column, not by
            // row position. A null checkPrimaryCol means no line is deleted for a blank primary
            // column.
            B1Assistant.Matrix.UpdateDataTodbDataSource(CurrentForm, mtx, dbds, "col_f", mtx.Columns.Item("col_f").DataBind.Alias, checkPrimaryCol);
        }

        private void ClearChildMatrix(string mtxUID, string table, string checkPrimaryCol)
        {
            // The flush comes before Clear, so edits made in the child view are kept in the data
            // source.
            FlushMatrix(mtxUID, table, checkPrimaryCol);
            ((Matrix)CurrentForm.Items.Item(mtxUID).Specific).Clear();
        }

        /// <summary>
        /// 选中父表格的行，子表格只显示该行的子行
        /// </summary>
        /// <param name="ColUID">点击的列</param>
        /// <param name="Row">父表格行</param>
        /// <param name="ParentMatrixUID">父表格</param>
        /// <param name="ChildMatrixUID">子表格</param>
        /// <param name="ChildDataTable">子表格数据表</param>
        /// <param name="ChildCheckPrimaryCol">子表格主列，此列为空的行写回时删除</param>
        private void SelectedRow(string ColUID, int Row, string ParentMatrixUID, string ChildMatrixUID, string ChildDataTable, string ChildCheckPrimaryCol)
        {
            Matrix parent = (Matrix)CurrentForm.Items.Item(ParentMatrixUID).Specific;
            Matrix child = (Matrix)CurrentForm.Items.Item(ChildMatrixUID).Specific;
            // Header rows and rows past the visible count are ignored.
            if (Row <= 0 || Row > parent.VisualRowCount) return;
            // Freezing stops redraws while the child view is rebuilt; the finally block unfreezes
            // even if an exception is thrown.
            CurrentForm.Freeze(true);
            try
            {
                parent.SelectRow(Row, true, false);
                // The parent key is read from the displayed col_f cell of the clicked row.
                string parentKey = ((dynamic)parent.GetCellSpecific("col_f", Row)).Value;
                // Edits shown for the previously selected parent are written back before the view
                // is cleared.
                FlushMatrix(ChildMatrixUID, ChildDataTable, ChildCheckPrimaryCol);
                // A parent row with an empty key has no children, so the child view is just
                // emptied.
                if (string.IsNullOrEmpty(parentKey))
                {
                    child.Clear();
                    return;
                }
                DBDataSource dbds = CurrentForm.DataSources.DBDataSources.Item(ChildDataTable);
                string fidField = child.Columns.Item("col_FID").DataBind.Alias;
                child.Clear();
                for (int i = 0; i < dbds.Size; i++)
                {
                    if (dbds.GetValue(fidField, i).Trim() != parentKey.Trim()) continue;
                    dbds.Offset = i;
                    child.AddRow(1);
                    child.SetLineData(child.VisualRowCount);
                }
            }
            finally
            {
                CurrentForm.Freeze(false);
            }
        }

        #region 删除行

        /// <summary>
        /// 删除选中的港口及其子行、孙行；没有选中行时删除已没有父行的子行、孙行
        /// </summary>
        private void PortDeleteRow(string ParentMatrixUID, string ParentDataTable, string ChildMatrixUID, string ChildDataTable, string GrandMatrixUID, string GrandDataTable)
        {
            // Both lower levels are flushed first so the orphan passes see current values.
            FlushMatrix(ChildMatrixUID, ChildDataTable, null);
            FlushMatrix(GrandMatrixUID, GrandDataTable, null);
            // Order matters: the parent line goes first, then orphaned children, then
            // grandchildren whose child has just been removed. Deleting port 3 thus removes its
            // conditions and their charges; with no selection, only existing orphans are removed.
            DeleteSelectedRow(ParentMatrixUID, ParentDataTable);
            RemoveOrphanLines(ParentMatrixUID, ParentDataTable, ChildMatrixUID, ChildDataTable);
            RemoveOrphanLines(ChildMatrixUID, ChildDataTable, GrandMatrixUID, GrandDataTable);
            ((Matrix)CurrentForm.Items.Item(ChildMatrixUID).Specific).Clear();
            ((Matrix)CurrentForm.Items.Item(GrandMatrixUID).Specific).Clear();
        }

        /// <summary>
        /// 删除选中的执行条件及其费用
        /// </summary>
        private void ChargeDeleteRow(string ParentMatrixUID, string ParentDataTable, string ChildMatrixUID, string ChildDataTable)
        {
            // Same cascade as the port delete, one level deep.
            FlushMatrix(ChildMatrixUID, ChildDataTable, null);
            DeleteSelectedRow(ParentMatrixUID, ParentDataTable);
            RemoveOrphanLines(ParentMatrixUID, ParentDataTable, ChildMatrixUID, ChildDataTable);
            ((Matrix)CurrentForm.Items.Item(ChildMatrixUID).Specific).Clear();
        }

        private void DeleteSelectedRow(string mtxUID, string table)
        {
            Matrix mtx = (Matrix)CurrentForm.Items.Item(mtxUID).Specific;
            int row = mtx.GetNextSelectedRow();
            // A value of 0 or less means no row is selected; only the first selected row is
            // deleted.
            if (row <= 0) return;
            B1Assistant.Matrix.DeleteRowAndDbdsLine(CurrentForm, table, mtx.Columns.Item("col_f").DataBind.Alias, mtxUID, "col_f", row, true);
        }

        /// <summary>
        /// 删除父行已不存在的子行
        /// </summary>
        private void RemoveOrphanLines(string ParentMatrixUID, string ParentDataTable, string ChildMatrixUID, string ChildDataTable)
        {
            DBDataSource parent = CurrentForm.DataSources.DBDataSources.Item(ParentDataTable);
            DBDataSource child = CurrentForm.DataSources.DBDataSources.Item(ChildDataTable);
            string parentKey = ((Matrix)CurrentForm.Items.Item(ParentMatrixUID).Specific).Columns.Item("col_f").DataBind.Alias;
            string childFID = ((Matrix)CurrentForm.Items.Item(ChildMatrixUID).Specific).Columns.Item("col_FID").DataBind.Alias;
            // Every parent key, trimmed, is collected into a set for lookup.
            HashSet<string> keys = new HashSet<string>();
            for (int i = 0; i < parent.Size; i++)
            {
                keys.Add(parent.GetValue(parentKey, i).Trim());
            }
            // Walks backwards so RemoveRecord shifting later lines cannot skip any; a child with a
            // blank FID is removed unless some parent line has a blank key.
            for (int i = child.Size - 1; i >= 0; i--)
            {
                if (!keys.Contains(child.GetValue(childFID, i).Trim()))
                {
                    child.RemoveRecord(i);
                }
            }
        }
        #endregion

        #region 复制行

        /// <summary>
        /// 复制港口行及其执行条件、费用、底价条件、底价费用
        /// </summary>
        private void CopyMatrix4Row(int matrix_row, List<string> removed)
        {
            // A null newKey means the row was out of range and nothing was copied.
            string newKey = CopyLineWithChildren("mtx_4", PELVIVIO_QOT4, matrix_row, removed, out string oldKey);
            if (newKey == null) return;
            // All descendants are flushed so their clones carry unsaved edits.
            FlushMatrix("mtx_1", PELVIVIO_QOT1, null);
            FlushMatrix("mtx_2", PELVIVIO_QOT2, null);
            FlushMatrix("mtx_5", PELVIVIO_QOT5, null);
            FlushMatrix("mtx_6", PELVIVIO_QOT6, null);
            // Each returned pair maps an old condition key to its copy's key. For example, port 5
            // copied as 9 copies condition 12 (FID 5) as 20 with FID 9, then charges with FID 12
            // as lines with FID 20.
            foreach (KeyValuePair<string, string> condition in CopyChildLines("mtx_4", "mtx_1", PELVIVIO_QOT1, oldKey, newKey))
            {
                CopyChildLines("mtx_1", "mtx_2", PELVIVIO_QOT2, condition.Key, condition.Value);
            }
            foreach (KeyValuePair<string, string> condition in CopyChildLines("mtx_4", "mtx_5", PELVIVIO_QOT5, oldKey, newKey))
            {
                CopyChildLines("mtx_5", "mtx_6", PELVIVIO_QOT6, condition.Key, condition.Value);
            }
        }

        /// <summary>
        /// 复制执行条件行及其费用
        /// </summary>
        private void CopyMatrix1Row(int matrix_row, List<string> removed)
        {
            string newKey = CopyLineWithChildren("mtx_1", PELVIVIO_QOT1, matrix_row, removed, out string oldKey);
            if (newKey == null) return;
            FlushMatrix("mtx_2", PELVIVIO_QOT2, null);
            CopyChildLines("mtx_1", "mtx_2", PELVIVIO_QOT2, oldKey, newKey);
        }

        /// <summary>
        /// 复制底价条件行及其底价费用
        /// </summary>
        private void CopyMatrix5Row(int matrix_row, List<string> removed)
        {
            string newKey = CopyLineWithChildren("mtx_5", PELVIVIO_QOT5, matrix_row, removed, out string oldKey);
            if (newKey == null) return;
            FlushMatrix("mtx_6", PELVIVIO_QOT6, null);
            CopyChildLines("mtx_5", "mtx_6", PELVIVIO_QOT6, oldKey, newKey);
        }

        /// <summary>
        /// 复制费用行（removed中的字段不复制）
        /// </summary>
        private void CopyMatrixRow(string mtx_uid, int matrix_row, List<string> removed)
        {
            // The table comes from col_f's binding, and only the line itself is copied; no
            // children follow it.
            CopyLineWithChildren(mtx_uid, ((Matrix)CurrentForm.Items.Item(mtx_uid).Specific).Columns.Item("col_f").DataBind.TableName, matrix_row, removed, out string oldKey);
        }

        /// <summary>
        /// 把表格的一行复制为数据源的新行并显示在表格末尾，返回新行号；没有可复制的行时返回null
        /// </summary>
        private string CopyLineWithChildren(string mtxUID, string table, int matrix_row, List<string> removed, out string oldKey)
        {
            // oldKey stays null when the row is rejected.
            oldKey = null;
            Matrix mtx = (Matrix)CurrentForm.Items.Item(mtxUID).Specific;
            if (matrix_row <= 0 || matrix_row > mtx.VisualRowCount)
            {
                SBOApp.StatusBar.SetText("请选择要复制的行", BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Warning);
                return null;
            }
            DBDataSource dbds = CurrentForm.DataSources.DBDataSources.Item(table);
            string keyField = mtx.Columns.Item("col_f").DataBind.Alias;
            // Flushing first makes the copy include values edited in the matrix.
            FlushMatrix(mtxUID, table, null);
            // Child matrices show a filtered subset, so the visual row is mapped to its data
            // source offset through col_f rather than used directly.
            int source = B1Assistant.Matrix.GetdbDsOffset(mtx, matrix_row, "col_f", dbds);
            oldKey = dbds.GetValue(keyField, source).Trim();
            int target = CopyRecord(dbds, source, keyField, removed);
            // Offset points at the new line so SetLineData shows it in the added last row.
            dbds.Offset = target;
            mtx.AddRow(1);
            mtx.SetLineData(mtx.VisualRowCount);
            // Moving from OK to update mode lets the copied line be saved.
            if (CurrentForm.Mode == BoFormMode.fm_OK_MODE) CurrentForm.Mode = BoFormMode.fm_UPDATE_MODE;
            return dbds.GetValue(keyField, target).Trim();
        }

        /// <summary>
        /// 复制父行的所有子行，挂到新父行下；返回旧子行号与新子行号
        /// </summary>
        private Dictionary<string, string> CopyChildLines(string ParentMatrixUID, string ChildMatrixUID, string ChildDataTable, string oldParentKey, string newParentKey)
        {
            Dictionary<string, string> copied = new Dictionary<string, string>();
            Matrix child = (Matrix)CurrentForm.Items.Item(ChildMatrixUID).Specific;
            string keyField = child.Columns.Item("col_f").DataBind.Alias;
            string fidField = child.Columns.Item("col_FID").DataBind.Alias;
            DBDataSource dbds = CurrentForm.DataSources.DBDataSources.Item(ChildDataTable);
            // Size is taken before the loop, so lines appended by CopyRecord are not scanned again
            // and copies are never recopied.
            int size = dbds.Size;
            for (int i = 0; i < size; i++)
            {
                // oldParentKey is compared as given, while the FID is trimmed; callers pass
                // trimmed keys.
                if (dbds.GetValue(fidField, i).Trim() != oldParentKey) continue;
                int target = CopyRecord(dbds, i, keyField, null);
                // The copies exist only in the data source; they are shown when their new parent
                // row is selected.
                dbds.SetValue(fidField, target, newParentKey);
                // Keyed by the old line key; a repeated old key would overwrite the earlier entry.
                copied[dbds.GetValue(keyField, i).Trim()] = dbds.GetValue(keyField, target).Trim();
            }
            return copied;
        }

        /// <summary>
        /// 在数据源末尾追加一行，复制源行的值（行号、显示顺序取新值，removed中的字段不复制）
        /// </summary>
        private int CopyRecord(DBDataSource dbds, int source, string keyField, List<string> removed)
        {
            // The next key is computed before the insert, so the new empty line cannot affect it.
            // Appending at the end leaves the source index valid.
            int next = SAPBoAddon.B1Assistant.DBDataSource.GetFieldNextValue(dbds, 1, keyField);
            dbds.InsertRecord(dbds.Size);
            int target = dbds.Size - 1;
            foreach (string field in Utils.GetDbdsFields(dbds, false))
            {
                // Key, VisOrder and fields named in removed are skipped; the rest come from the
                // source line.
                if (field == keyField || field == "VisOrder" || (removed != null && removed.Contains(field))) continue;
                dbds.SetValue(field, target, dbds.GetValue(field, source));
            }
            // Key and VisOrder both get the same new value; for example, if GetFieldNextValue
            // returns 5, the new line gets key 5 and VisOrder 5.
            dbds.SetValue(keyField, target, next.ToString());
            dbds.SetValue("VisOrder", target, next.ToString());
            return target;
        }
        #endregion
    }
}
