/*
 * Drives a voucher form that holds one header record in @PELVIVIO_FF_OCCV and two line tables,
 * @PELVIVIO_FF_CCV1 shown in matrix mtx_0 and @PELVIVIO_FF_CCV2 shown in mtx_1. The constructor
 * hooks the handlers, FormInfoSetting registers both matrices, and InitializeForm fills the
 * currency combo boxes and can switch straight into add mode for a parent list form. Add mode
 * fills header defaults, and saving is blocked until each line table has at least one meaningful
 * row. The private helpers set audit fields on the header and lines, and recompute line amounts
 * and the document total from exchange rates.
 */
using SAPbouiCOM;
using SAPbobsCOM;
using System.Data;
using SAPBoAddon;
using B1AddonBase = SAPBoAddon.B1AddonBase;
using BoAddonBiz_FreightForwarder;
using BoAddonBiz_FreightForwarder.BusinessBase;
using System;
using System.Collections.Generic;
namespace BoAddonBiz_FreightForwarder
{
    [ControlB1Form(IsNew = true, FormType = "PELVIVIO_FF_CreateVoucher")]
    public partial class B1Form_CreateVoucher : B1Form
    {
        public B1Form_CreateVoucher()
        {
            frm_ChooseFormListEvent += new IB1FormEvents.B1ChooseFormListEventEventHandler(B1Form_CreateVoucher_frm_ChooseFormListEvent);
            frm_ItemEvent += new IB1FormEvents.B1ItemEventEventHandler(B1Form_CreateVoucher_frm_ItemEvent);
            frm_FormDataEvent += new IB1FormEvents.B1FormDataEventEventHandler(B1Form_CreateVoucher_frm_FormDataEvent);
        }
        /// <summary>
        /// Returns false to stop the save, showing a status-bar error for the first table that
        /// fails. Both checks scan data-source rows for any non-blank value, and a table with zero
        /// rows also fails.
        /// </summary>
        protected override bool BeforeSaveCheckFormData()
        {
            Matrix mtxCost = CurrentForm.Items.Item("mtx_0").Specific;
            Matrix mtxAccount = CurrentForm.Items.Item("mtx_1").Specific;

            DBDataSource dbCost = CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_CCV1");
            DBDataSource dbAccount = CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_CCV2");

            // Matrix edits are not in the DB data sources until flushed, so without these calls
            // the checks below would read stale values.
            mtxCost.FlushToDataSource();
            mtxAccount.FlushToDataSource();

            string valStr = string.Empty;
            bool flag = true;
            bool flag2 = true;

            // flag stays true unless some row has a non-blank U_CardName; for rows "", "ABC" the
            // loop breaks at row 1 with flag false.
            for (int i = 0; i < dbCost.Size; i++)
            {
                valStr = dbCost.GetValue("U_CardName", i).Trim();
                if (!string.IsNullOrEmpty(valStr))
                {
                    flag = false;
                    break;
                }
                else
                {
                    flag = true;
                }
            }
            if (flag)
            {
                SBOApp.StatusBar.SetText("结算单位信息缺失.", BoMessageTime.bmt_Medium, BoStatusBarMessageType.smt_Error);
                return false;
            }

            // Reached only when the first check passed, so at most one error message appears per
            // save attempt.
            for (int i = 0; i < dbAccount.Size; i++)
            {
                valStr = dbAccount.GetValue("U_CostCode", i).Trim();
                if (!string.IsNullOrEmpty(valStr))
                {
                    flag2 = false;
                    break;
                }
                else
                {
                    flag2 = true;
                }
            }
            if (flag2)
            {
                SBOApp.StatusBar.SetText("费用信息缺失.", BoMessageTime.bmt_Medium, BoStatusBarMessageType.smt_Error);
                return false;
            }

            return true;
        }
        /// <summary>
        /// Only add mode is handled; other modes leave the form unchanged.
        /// </summary>
        protected override void FormEditModeChange(frmItemEditMode frmEditMode)
        {
            DBDataSource dbMain = CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_OCCV");
            switch (frmEditMode)
            {
                case frmItemEditMode.fe_AddMode:
                    dbMain.SetValue("U_Operator", dbMain.Offset, (string)Utils.GetCurrentUser().Operator);
                    // DB data sources take dates as yyyyMMdd strings, so the current date is
                    // formatted that way.
                    dbMain.SetValue("U_DocDate", dbMain.Offset, System.DateTime.Now.ToString("yyyyMMdd"));
                    Matrix_AutoAddLine();
                    Utils.SetMatrixRowEnable(CurrentForm, "mtx_0");
                    Utils.SetMatrixRowEnable(CurrentForm, "mtx_1");
                    break;
            }
        }
        /// <summary>
        /// The same MatrixSetting object is filled and Add() is called once per matrix, so the
        /// mtx_1 values are assigned only after mtx_0 has been added.
        /// </summary>
        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            FormSetting.FormType = "PELVIVIO_FF_CreateVoucher";
            FormSetting.FormFileName = "PELVIVIO_FF_CreateVoucherForm.srf";
            FormSetting.AutoGetObjectNextNumber = true;

            FormSetting.MatrixSetting.MtxUID = "mtx_0";
            FormSetting.MatrixSetting.AutoAddNewLine = true;
            FormSetting.MatrixSetting.AutoLineKeyCol = "col_2";
            FormSetting.MatrixSetting.BeforeSaveDeleteNoValueLine = true;
            FormSetting.MatrixSetting.BeforeSaveFixDbDataSourceData = false;
            FormSetting.MatrixSetting.TableKeyField = "VisOrder";
            FormSetting.MatrixSetting.TableVisOrder = "VisOrder";
            FormSetting.MatrixSetting.PrimaryLineCol = "col_f";
            FormSetting.MatrixSetting.TableName = "@PELVIVIO_FF_CCV1";
            FormSetting.MatrixSetting.Add();

            FormSetting.MatrixSetting.MtxUID = "mtx_1";
            FormSetting.MatrixSetting.AutoAddNewLine = true;
            FormSetting.MatrixSetting.AutoLineKeyCol = "col_2";
            FormSetting.MatrixSetting.BeforeSaveDeleteNoValueLine = true;
            FormSetting.MatrixSetting.BeforeSaveFixDbDataSourceData = false;
            FormSetting.MatrixSetting.TableKeyField = "VisOrder";
            FormSetting.MatrixSetting.TableVisOrder = "VisOrder";
            FormSetting.MatrixSetting.PrimaryLineCol = "col_f";
            FormSetting.MatrixSetting.TableName = "@PELVIVIO_FF_CCV2";
            FormSetting.MatrixSetting.Add();
        }
        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
            // The header combo item "67" and the mtx_1 column col_8 are both filled from table
            // OCRN.
            Utils.ComboBox_InitialItem(SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset), CurrentForm.Items.Item("67"), "DocCurrCod", "CurrName", "OCRN");
            Utils.InitialMatrixComboBox(SBOCompany, CurrentForm.Items.Item("mtx_1").Specific, "col_8", "CurrCode", "CurrName", "OCRN", null, null, null);

            // Only when opened from a form whose UID starts with the list form's prefix;
            // Convert.ToInt32 throws if KeyValue is not numeric.
            if (InitPar != null && InitPar.FatherFormUID.StartsWith("PELVIVIO_FF_CreateVoucherList"))
            {
                string FatherFormUID = InitPar.FatherFormUID;
                SBOApp.Menus.Item("1282").Activate(); //添加模式
                AddToParentForm(FatherFormUID, Convert.ToInt32(InitPar.KeyValue), InitPar.parObject.ToString());
            }
        }
        private void B1Form_CreateVoucher_frm_FormDataEvent(B1AddonBase.B1BusinessObjectInfo pVal, ref bool BubbleEvent)
        {
            // Before-action events return at once; after-action events fall into a switch that has
            // only an empty default.
            if (pVal.BeforeAction)
            {
                return;
            }

            switch (pVal.EventType)
            {
                default: break;
            }
        }
        /// <summary>
        /// Item "49" decides the outcome: "Y" stamps auditor, employee name, today's date and
        /// status R, and any other value clears those fields and sets status P. The same value is
        /// then copied to the AdtRece and AdtPay user data sources and applied to both line tables
        /// through items "64" and "65". The header is read through oForm and the user data sources
        /// through CurrentForm, so both must be the same form.
        /// </summary>
        private void IsApprove(string FormUID)
        {
            //获取Form
            SAPbouiCOM.Form oForm = SBOApp.Forms.Item(FormUID);
            DBDataSource dbMain = oForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_OCCV");
            string IsApprove = string.Empty;

            IsApprove = SAPBoAddon.B1Assistant.Item.GetValue(FormUID, "49").ToString();

            if (IsApprove == "Y")
            {
                // The current user signature is mapped to an employee record, and it is looked up
                // once for the id and again for the name.
                dbMain.SetValue("U_AuditorMan", dbMain.Offset, ((dynamic)Utils.GetUserToEmployee(SBOCompany, SBOCompany.UserSignature)).EmpId.ToString());

                dbMain.SetValue("U_AuditorName", dbMain.Offset, ((dynamic)Utils.GetUserToEmployee(SBOCompany, SBOCompany.UserSignature)).Name);

                dbMain.SetValue("U_AuditorDate", dbMain.Offset, DateTime.Now.ToString("yyyyMMdd"));

                dbMain.SetValue("U_Status", dbMain.Offset, "R");
            }
            else
            {
                dbMain.SetValue("U_AuditorMan", dbMain.Offset, "");
                dbMain.SetValue("U_AuditorName", dbMain.Offset, "");
                dbMain.SetValue("U_AuditorDate", dbMain.Offset, "");
                dbMain.SetValue("U_Status", dbMain.Offset, "P");
            }

            CurrentForm.DataSources.UserDataSources.Item("AdtRece").Value = IsApprove;
            CurrentForm.DataSources.UserDataSources.Item("AdtPay").Value = IsApprove;
            AuditReceivePayLine("64");
            AuditReceivePayLine("65");
            oForm.Refresh();
        }
        private void AuditReceivePayLine(string ItemUID)
        {
            string strMtx = "mtx_0";
            string strTB = "@PELVIVIO_FF_CCV1";
            if (ItemUID == "65")
            {
                strMtx = "mtx_1";
                strTB = "@PELVIVIO_FF_CCV2";
            }

            Recordset oRecordset = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);

            List<string> listLineNo = new List<string>();

            string docEntry = SAPBoAddon.B1Assistant.Item.GetValue(CurrentForm, "3").ToString();
            int docEntryNo;
            // If item "3" is not a number, docEntryNo stays 0, the query matches no row, and every
            // line is updated.
            int.TryParse(docEntry, out docEntryNo);
            // ISNULL makes lines with no audit value count as not audited.
            string strSQL = string.Format("SELECT LineId FROM [{0}] WHERE DocEntry={1} AND ISNULL(U_IsAudit,N'N')=N'Y' ", strTB, docEntryNo);

            oRecordset.DoQuery(strSQL);
            for (int i = 0; i < oRecordset.RecordCount; i++)
            {
                listLineNo.Add(oRecordset.Fields.Item("LineId").Value.ToString());
                oRecordset.MoveNext();
            }

            Matrix m = CurrentForm.Items.Item(strMtx).Specific;
            string isApprove = SAPBoAddon.B1Assistant.Item.GetValue(CurrentForm.UniqueID, ItemUID).ToString();
            string lineNo = string.Empty;

            DBDataSource dbItem = CurrentForm.DataSources.DBDataSources.Item(strTB);
            for (int i = 0; i < dbItem.Size; i++)
            {
                // SetLineData copies the row at the data source's current offset, so the offset
                // must point at row i first.
                dbItem.Offset = i;
                lineNo = dbItem.GetValue("LineId", i).Trim();
                if (!listLineNo.Contains(lineNo))
                {
                    dbItem.SetValue("U_IsAudit", i, isApprove);
                    // Matrix rows are 1-based while data-source rows are 0-based, hence i + 1.
                    m.SetLineData(i + 1);
                }
            }
        }
        private void DataAdd(string FormUID)
        {
            //获取Form
            SAPbouiCOM.Form oForm = SBOApp.Forms.Item(FormUID);
            // The local named mtx_0 holds matrix mtx_1.
            Matrix mtx_0 = oForm.Items.Item("mtx_1").Specific;

            mtx_0.LoadFromDataSource();
        }
        /// <summary>
        /// With isChangeRate true, the rate for the header currency is fetched and stored in
        /// U_Rate; otherwise the stored header rate is used. Each line gets U_AmountRMB =
        /// U_CostMoney * line U_Rate / header rate, and the line results are summed into U_DocSum.
        /// </summary>
        private void ChangeCurrency(bool isChangeRate = true)
        {
            string docCurr = SAPBoAddon.B1Assistant.Item.GetValue(CurrentForm, "67").ToString().Trim();
            Matrix mtxAccount = CurrentForm.Items.Item("mtx_1").Specific;
            DBDataSource dbMain = CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_OCCV");
            DBDataSource dbAccount = CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_CCV2");

            // Convert.ToDecimal throws on an empty or non-numeric stored rate.
            decimal rate = Convert.ToDecimal(dbMain.GetValue("U_Rate", dbMain.Offset));
            decimal amount = 0;
            decimal amount2 = 0;
            decimal tmp = 0;
            decimal docSum = 0;

            if (isChangeRate)
            {
                rate = Utils.GetRateByCurrency(docCurr, null);
                dbMain.SetValue("U_Rate", dbMain.Offset, rate.ToString());
            }

            // Flushing first lets amounts typed in the matrix take part in the calculation.
            mtxAccount.FlushToDataSource();

            for (int i = 0; i < dbAccount.Size; i++)
            {
                dbAccount.Offset = i;
                amount = Convert.ToDecimal(dbAccount.GetValue("U_CostMoney", i).Trim());
                amount2 = Convert.ToDecimal(dbAccount.GetValue("U_Rate", i).Trim());
                // For 100 at line rate 7 and header rate 1, the result is 700; a header rate of 0
                // throws DivideByZeroException.
                tmp = (amount * amount2) / rate;
                dbAccount.SetValue("U_AmountRMB", i, tmp.ToString());

                docSum += tmp;
            }

            dbMain.SetValue("U_DocSum", dbMain.Offset, docSum.ToString());

            // Pushes the recomputed U_AmountRMB values back into the matrix.
            mtxAccount.LoadFromDataSourceEx(false);
        }
    }
}
