/*
 * Lists the rows of OUDO with TYPE '3', leaves out a fixed set of object codes, and joins them
 * with the saved numbering settings in @PELVIVIO_FF_ONNM, so the user can edit each object's
 * auto-key flag and length in matrix mtx_0. InitializeForm fills the @PELVIVIO_FF_ONNM data source
 * from that query and loads it into the matrix. Save flushes the matrix back into the same data
 * source and writes every row inside a company transaction. ChildOp reloads the @PELVIVIO_FF_NNM1
 * line rules of another form for one code. The constructor subscribes a handler to frm_ItemEvent.
 */
using System;
using System.Linq;
using SAPbobsCOM;
using SAPbouiCOM;

namespace BoAddonBiz_FreightForwarder
{
    public partial class B1Form_OrderNumber : SAPBoAddon.B1Form
    {
        #region Form Protects

        /// <summary>
        /// Always returns true, so the base form's pre-save check never stops a save on this form.
        /// </summary>
        protected override bool BeforeSaveCheckFormData()
        {
            return true;
        }
        protected override void FormEditModeChange(SAPBoAddon.frmItemEditMode frmEditMode)
        {
        }

        protected override void FormInfoSetting(SAPBoAddon.B1FormSetting FormSetting)
        {
            FormSetting.FormType = "PELVIVIO_FF_OrderNumber";
            // The layout file name is built from this.FormType plus "Form.srf".
            FormSetting.FormFileName = this.FormType + "Form.srf";
        }

        protected override void InitializeForm(SAPBoAddon.B1FormInitializePar InitPar)
        {
            Matrix oMtx = (Matrix)CurrentForm.Items.Item("mtx_0").Specific;
            SAPbobsCOM.Recordset rs = (Recordset)SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            DBDataSource ds = CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_ONNM");
            // The data source is cleared first so that inserted rows start at index 0 and line up
            // with the recordset positions used below.
            ds.Clear();
            // Rows with no saved settings get a generated DocEntry above the largest numeric Code
            // already in the table, e.g. max Code 12 and three unsaved objects give 13, 14 and 15.
            // On an empty settings table MAX counts as 0, so those rows get 1, 2, 3...
            rs.DoQuery(@"SELECT ISNULL(T1.DocEntry,(ROW_NUMBER() over( order by t1.docentry desc))+(SELECT ISNULL(MAX(Cast(Code as int)),0) FROM [@PELVIVIO_FF_ONNM])) DocEntry,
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
                                'PELVIVIO_ApprovalStages')
                        Order By DocEntry ");
            // Each recordset row becomes the data source row at the same index, with every field
            // copied as text; MoveNext at the end of each pass keeps the cursor in step with i.
            for (int i = 0; i < rs.RecordCount; i++)
            {
                ds.InsertRecord(i);
                ds.SetValue("DocEntry", i, rs.Fields.Item("DocEntry").Value.ToString());
                ds.SetValue("U_ObjectCode", i, rs.Fields.Item("U_ObjectCode").Value.ToString());
                ds.SetValue("U_ObjectName", i, rs.Fields.Item("U_ObjectName").Value.ToString());
                ds.SetValue("U_IsAutokey", i, rs.Fields.Item("U_IsAutokey").Value.ToString());
                ds.SetValue("U_Length", i, rs.Fields.Item("U_Length").Value.ToString());
                rs.MoveNext();
            }
            // Pushes the data source rows into the matrix, which shows nothing until this call.
            oMtx.LoadFromDataSourceEx(false);
            oMtx.AutoResizeColumns();
        }

        #endregion

        #region Event Handle

        public B1Form_OrderNumber()
        {
            this.frm_ItemEvent += new SAPBoAddon.IB1FormEvents.B1ItemEventEventHandler(B1Form_OrderNumber_frm_ItemEvent);
        }

        /// <summary>
        /// Doubles single quotes so the value can sit inside a quoted SQL literal, e.g. O'Neil
        /// becomes O''Neil; null gives an empty string.
        /// </summary>
        private static string SqlText(string value)
        {
            return value == null ? string.Empty : value.Replace("'", "''");
        }

        /// <summary>
        /// Only text that int.TryParse accepts passes through, rewritten by ToString, e.g. " 08"
        /// becomes 8. Empty, non-numeric or overflowing text becomes the literal NULL.
        /// </summary>
        private static string SqlNumber(string value)
        {
            int number;
            return int.TryParse(value, out number) ? number.ToString() : "NULL";
        }

        private void Save()
        {
            string str = string.Empty;
            SAPbobsCOM.Recordset oRs;
            Matrix Mtx;
            DBDataSource DsOrder;
            try
            {
                Mtx = CurrentForm.Items.Item("mtx_0").Specific;
                DsOrder = CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_ONNM");
                oRs = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
                // Copies the user's matrix edits into DsOrder; without this the loop would write
                // the values loaded when the form opened.
                Mtx.FlushToDataSource();
                // A transaction is started only when none is open, so the writes for all rows
                // commit or roll back together.
                if (!SBOCompany.InTransaction)
                {
                    SBOCompany.StartTransaction();
                }
                // For each row, a count of settings with the same object code decides between an
                // update and an insert.
                for (int i = 0; i < DsOrder.Size; i++)
                {
                    str = string.Format("SELECT COUNT(1) FROM [@PELVIVIO_FF_ONNM] Where U_ObjectCode =N'{0}' ", SqlText(DsOrder.GetValue("U_ObjectCode", i).ToString().Trim()));
                    oRs.DoQuery(str);
                    if (oRs.Fields.Item(0).Value > 0)
                    {
                        // Only the auto-key flag and length change, and only for rows whose
                        // U_ObjectCode matches. Code, Name and DocEntry stay as stored.
                        str = @"UPDATE [@PELVIVIO_FF_ONNM] SET U_IsAutoKey = '" + SqlText(DsOrder.GetValue("U_IsAutoKey", i).ToString().Trim())
                                + "' ,U_Length = " + SqlNumber(DsOrder.GetValue("U_Length", i).ToString().Trim()) + " Where U_ObjectCode = '" + SqlText(DsOrder.GetValue("U_ObjectCode", i).ToString().Trim()) + "'";
                        oRs.DoQuery(str);
                    }
                    else
                    {
                        // A new row uses its DocEntry, generated by the load query for unsaved
                        // objects, as Code, Name and DocEntry alike. An empty length is stored as
                        // 0, while other non-numeric text becomes NULL through SqlNumber.
                        str = "INSERT INTO [@PELVIVIO_FF_ONNM] (Code,Name,DocEntry,U_ObjectCode,U_ObjectName,U_IsAutokey,U_Length) Values ('"
                            + SqlText(DsOrder.GetValue("DocEntry", i).ToString().Trim()) + "','"
                            + SqlText(DsOrder.GetValue("DocEntry", i).ToString().Trim()) + "','"
                            + SqlText(DsOrder.GetValue("DocEntry", i).ToString().Trim()) + "','"
                            + SqlText(DsOrder.GetValue("U_ObjectCode", i).ToString().Trim()) + "','"
                            + SqlText(DsOrder.GetValue("U_ObjectName", i).ToString().Trim()) + "','"
                            + SqlText(DsOrder.GetValue("U_IsAutoKey", i).ToString().Trim()) + "',"
                            + (string.IsNullOrEmpty(DsOrder.GetValue("U_Length", i).ToString().Trim()) || DsOrder.GetValue("U_Length", i).ToString().Trim() == "" ? "0" : SqlNumber(DsOrder.GetValue("U_Length", i).Trim())) + ")";
                        oRs.DoQuery(str);
                        // After each insert, ONNM's AutoKey for PELVIVIO_FF_OrderNumber is set to
                        // that row's DocEntry, so after the loop it holds the value of the last
                        // row inserted.
                        oRs.DoQuery("UPDate ONNM SET AutoKey = " + SqlNumber(DsOrder.GetValue("DocEntry", i).Trim()) + " Where ObjectCode = 'PELVIVIO_FF_OrderNumber'");
                    }
                }
                if (SBOCompany.InTransaction)
                {
                    SBOCompany.EndTransaction(BoWfTransOpt.wf_Commit);
                }
            }
            catch (Exception ex)
            {
                // On any failure the open transaction is rolled back before the exception goes
                // back to the caller.
                if (SBOCompany.InTransaction)
                {
                    SBOCompany.EndTransaction(BoWfTransOpt.wf_RollBack);
                }
                throw ex;
            }
        }


        private void ChildOp(Form oForm)
        {
            Matrix Mtx;
            SAPbobsCOM.Recordset Rs;
            DBDataSource DsLine;
            DsLine = oForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_NNM1");
            Mtx = oForm.Items.Item("mtx_0").Specific;
            Rs = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            // Clearing first ensures no lines from a previously shown code remain.
            DsLine.Clear();
            Rs.DoQuery("select Lineid,U_StartsWith,U_EndsWith,U_CharType,U_AlterType,U_Reset,U_Chars from [@PELVIVIO_FF_NNM1] Where Code = '" + SqlText(oForm.DataSources.UserDataSources.Item("Code").Value.Trim()) + "'");
            // Each recordset row becomes the data source row at the same index, so lines keep the
            // query's order.
            for (int i = 0; i < Rs.RecordCount; i++)
            {

                DsLine.InsertRecord(i);
                DsLine.SetValue("LineId", i, Rs.Fields.Item("LineId").Value.ToString());
                DsLine.SetValue("U_StartsWith", i, Rs.Fields.Item("U_StartsWith").Value.ToString());
                DsLine.SetValue("U_EndsWith", i, Rs.Fields.Item("U_EndsWith").Value.ToString());
                DsLine.SetValue("U_CharType", i, Rs.Fields.Item("U_CharType").Value.ToString());
                DsLine.SetValue("U_AlterType", i, Rs.Fields.Item("U_AlterType").Value.ToString());
                DsLine.SetValue("U_Reset", i, Rs.Fields.Item("U_Reset").Value.ToString());
                DsLine.SetValue("U_Chars", i, Rs.Fields.Item("U_Chars").Value.ToString());
                Rs.MoveNext();
            }
            // The matrix shows the new lines only after this reload from the data source.
            Mtx.LoadFromDataSourceEx(false);
            Mtx.AutoResizeColumns();
        }
        #endregion
    }
}
