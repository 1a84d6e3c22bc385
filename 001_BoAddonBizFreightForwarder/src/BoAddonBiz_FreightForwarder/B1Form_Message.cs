/*
 * Lets the user pick a system user from a grid and sends that user an internal message about the
 * parent form's document. InitializeForm picks the mode from the key value. A "FeeApparel" key
 * runs the caller's query at once and later sends one message per open fee document from the
 * parent's data table. Any other key sends a single message about the parent's current header
 * record. Search fills "grid" from the "DT_Result" data table, and Send reads the selected grid
 * row and hands its user code to FeeSend or BusinessSend, both of which look up the parent form
 * again when sending.
 */
using System;
using System.Collections.Generic;
using SAPbouiCOM;
using SAPbobsCOM;
using SAPBoAddon;
using B1Assistant = SAPBoAddon.B1Assistant;
using System.Linq;

namespace BoAddonBiz_FreightForwarder
{
    public partial class B1Form_Message : B1Form
    {
        /// <summary>
        /// Chooses the send path in Send; only a "FeeApparel" key in InitializeForm sets it to
        /// true.
        /// </summary>
        bool IsFee = false;
        /// <summary>
        /// Fee mode only: the second key part, later compared with "DSend" to choose receivable or
        /// payable data.
        /// </summary>
        string ParentItemUID = string.Empty;
        /// <summary>
        /// Fee mode only: the form UID FeeSend uses to reach the parent form.
        /// </summary>
        string ParentFormUID = string.Empty;
        public B1Form_Message()
        {
            frm_ItemEvent += B1Form_Message_frm_ItemEvent;
        }
        protected override bool BeforeSaveCheckFormData()
        {
            return true;
        }

        protected override void FormEditModeChange(frmItemEditMode frmEditMode)
        {
            
        }

        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            FormSetting.FormType = "PELVIVIO_FF_Message";
            FormSetting.FormFileName = "PELVIVIO_FF_MessageForm.srf";
        }

        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
            // A key such as "FeeApparel;DSend" splits into two parts and enters fee mode, while a
            // key with several parts but another first part leaves IsFee at its default false.
            if (InitPar.KeyValue.Split(';').Count() > 1)
            {
                string type = InitPar.KeyValue.Split(';')[0];
                if (type == "FeeApparel")
                {
                    IsFee = true;
                    ParentItemUID = InitPar.KeyValue.Split(';')[1].ToString();
                    ParentFormUID = InitPar.FatherFormUID;
                    // In fee mode the grid is filled straight from the SQL text passed in
                    // parObject, not from the search fields.
                    Search(InitPar.parObject.ToString());
                }
            }
            else IsFee = false;
            
        }

        private void Search()
        {
            string employee = B1Assistant.Item.GetValue(CurrentForm, "3").ToString().Trim();
            // Sch_Pars is appended to the WHERE clause as given, so it must be empty or hold a
            // complete condition starting with a connective such as "and". Only the job title text
            // from item 3 has its quotes doubled.
            string department = CurrentForm.DataSources.UserDataSources.Item("Sch_Pars").ValueEx.Trim();

            string SQL = string.Format(@"select t0.USERID,t1.empID,t0.USER_CODE, t1.firstName+ISNULL(t1.middleName,'')+t1.lastName as ChnName,t1.jobTitle as EngName 
                                                            from OUSR t0 left join OHEM t1 on t0.USERID = t1.userId 
                                                            where  t1.jobTitle like '%{0}%' {1} order by t1.jobTitle  ", employee.Replace("'", "''"), department);
            Search(SQL);
        }

        private void Search(string SQL)
        {
            Grid grid = (Grid)CurrentForm.Items.Item("grid").Specific;
            SAPbouiCOM.DataTable dt = CurrentForm.DataSources.DataTables.Item("DT_Result");
            dt.ExecuteQuery(SQL);
            grid.DataTable = dt;
            // In the query built by Search(), columns 0 to 2 are USERID, empID and USER_CODE,
            // which are hidden but still read by Send. A query passed in fee mode needs the same
            // column layout.
            grid.Columns.Item(0).Visible = false;
            grid.Columns.Item(1).Visible = false;
            grid.Columns.Item(2).Visible = false;
            grid.Columns.Item(3).Editable = false;
            grid.Columns.Item(3).TitleObject.Caption = "英文名";
            grid.Columns.Item(4).Editable = false;
            grid.Columns.Item(4).TitleObject.Caption = "中文名";
            grid.AutoResizeColumns();
            // A query with no matches can leave one blank row in the data table, so a single row
            // whose USERID is 0 also counts as empty.
            if (dt.Rows.Count == 0 || (dt.Rows.Count == 1 && dt.GetValue("USERID", 0) == 0))
            {
                SBOApp.MessageBox("没有查到符合条件的员工数据，请更换条件重新检索", 1, "Ok", "", "");
            }
        }

        private bool Send()
        {
            Grid grid = (Grid)CurrentForm.Items.Item("grid").Specific;
            // Only the first selected row is used, because both send paths return from inside the
            // loop.
            for (int i = 0; i < grid.Rows.Count; i++)
            {
                if (grid.Rows.IsSelected(i))
                {
                    // GetDataTableRowIndex maps the grid row to its data table row, which can
                    // differ from i.
                    string userEngName = grid.DataTable.GetValue("EngName", grid.GetDataTableRowIndex(i));
                    string user = grid.DataTable.GetValue("USER_CODE", grid.GetDataTableRowIndex(i)).ToString().Trim();
                    if (IsFee)
                    {
                        
                        return FeeSend(user);
                        
                    }
                    else
                    {
                       return BusinessSend(user, userEngName);
                        
                    }
                }
            }
            SBOApp.StatusBar.SetText("请先选择发送用户", BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Warning);
            return false;
        }

        private bool BusinessSend(string USER_CODE, string userEngName)
        {
            string parentID = CurrentForm.DataSources.UserDataSources.Item("ParentUID").Value;
            SAPbouiCOM.Form parent = SBOApp.Forms.Item(parentID);
            // The parent's form type doubles as the UDO code looked up in OUDO below.
            string tableName = parent.TypeEx;

            System.Collections.IEnumerator ie = parent.DataSources.DBDataSources.GetEnumerator();
            while (ie.MoveNext())
            {
                DBDataSource db = ie.Current as DBDataSource;
                // Table names with digits ending a word, such as "@ABC1", are skipped and "@ABC"
                // is kept, so only the first source without such a suffix is used.
                if (!new System.Text.RegularExpressions.Regex(@"\d+\b").Match(db.TableName).Success)
                {
                    string DocEntry = string.Empty, U_SerialNum = string.Empty;
                    System.Collections.IEnumerator ie_field = db.Fields.GetEnumerator();
                    while (ie_field.MoveNext())
                    {
                        SAPbouiCOM.Field field = ie_field.Current as SAPbouiCOM.Field;
                        if (field.Name == "DocEntry")
                        {
                            // Both values come from the record at the source's current offset; a
                            // field missing from the table leaves its string empty.
                            DocEntry = db.GetValue("DocEntry", db.Offset);
                        }
                        if (field.Name == "U_SerialNum")
                        {
                            U_SerialNum = db.GetValue("U_SerialNum", db.Offset);
                        }

                    }
                    string message = B1Assistant.Item.GetValue(CurrentForm, "6").ToString().Trim();
                    Recordset oRecordset = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset) as Recordset;
                    oRecordset.DoQuery(string.Format("select Name from OUDO where Code = '{0}'", tableName.Replace("'", "''")));
                    if (oRecordset.RecordCount > 0)
                    {
                        string documentDesc = oRecordset.Fields.Item("Name").Value;
                        Utils.SendMessage(SBOCompany, "单据传送 " + documentDesc + " 单据号:[" + DocEntry.ToString() + "] 流水号:[" + U_SerialNum.Trim() + "]", message, USER_CODE, DocEntry, U_SerialNum, documentDesc);
                        SBOApp.StatusBar.SetText(string.Format("向“{0}”的消息发送成功！", userEngName), BoMessageTime.bmt_Medium, BoStatusBarMessageType.smt_Success);
                    }
                    // Returns true after the first qualifying source even when OUDO has no row for
                    // the form type, in which case no message is sent.
                    return true;
                }
            }
            return false;
        }
        private bool FeeSend(string UserCode)
        {
            SAPbouiCOM.Form parent = SBOApp.Forms.Item(ParentFormUID);
            string BPTable = parent.DataSources.UserDataSources.Item("BPTable").ValueEx;
            // The parent item "DSend" selects the receivables table, and later invoices as the
            // linked object type; any other item selects payables and purchase invoices.
            SAPbouiCOM.DataTable dt = (ParentItemUID == "DSend" ? parent.DataSources.DataTables.Item("DT_Rece") : parent.DataSources.DataTables.Item("DT_Pay"));
            int docEntry = 0;
            List<int> docEntryList = new List<int>();
            // Each open line's DocEntry is collected once, so three open lines of document 12
            // produce a single message.
            for (int i = 0; i < dt.Rows.Count; i++)
            {
                if (dt.GetValue("LineStatus", i) == "O")
                {
                    docEntry = dt.GetValue("DocEntry", i);
                    if (!docEntryList.Contains(docEntry))
                    {
                        docEntryList.Add(docEntry);
                    }
                }
            }
            if (docEntryList.Count == 0)
            {
                SBOApp.StatusBar.SetText("暂无需要审核的费用项...",BoMessageTime.bmt_Medium,BoStatusBarMessageType.smt_Warning);
                return false;
            }
            BoObjectTypes objType = ParentItemUID == "DSend" ? BoObjectTypes.oInvoices : BoObjectTypes.oPurchaseInvoices;
            SAPbobsCOM.Messages oMsg = SBOCompany.GetBusinessObject(BoObjectTypes.oMessages);
            string BoEntry = parent.DataSources.UserDataSources.Item("BoEntry").ValueEx;
            string BoSerial = parent.DataSources.UserDataSources.Item("BoSerial").ValueEx;
            foreach (int DocEntry in docEntryList)
            {
                oMsg.Subject = "费用单审核";
                oMsg.MessageText = "请审核之后生成账单.\r\n" + B1Assistant.Item.GetValue(CurrentForm, "6").ToString().Trim();
                oMsg.Recipients.Add();
                oMsg.Recipients.UserCode = UserCode;
                oMsg.Recipients.SendInternal = SAPbobsCOM.BoYesNoEnum.tYES;
                oMsg.AddDataColumn("业务单", string.Format("流水号:[{0}] - 业务单号:[{1}]", BoEntry, BoSerial), BoObjectTypes.oMessages, BoEntry);
                oMsg.AddDataColumn("业务单客户", parent.DataSources.UserDataSources.Item("CardName").ValueEx, BoObjectTypes.oBusinessPartners, parent.DataSources.UserDataSources.Item("CardCode").ValueEx);
                oMsg.AddDataColumn("费用单", DocEntry.ToString(), objType, DocEntry.ToString());
                // A failed Add stops the loop and returns false, but messages already added for
                // earlier documents stay sent.
                if (oMsg.Add() != 0)
                {
                    int Code;
                    string ErrMsg;
                    SBOCompany.GetLastError(out Code, out ErrMsg);
                    SBOApp.StatusBar.SetText("发送系统信息错误：" + ErrMsg, BoMessageTime.bmt_Medium, BoStatusBarMessageType.smt_Error);
                    return false;
                }
                // A new Messages object for each document means the next message starts without
                // the previous one's recipients and data columns.
                oMsg = SBOCompany.GetBusinessObject(BoObjectTypes.oMessages) as SAPbobsCOM.Messages;
            }
            // Only the last Messages object is released here.
            if (System.Runtime.InteropServices.Marshal.IsComObject(oMsg)) System.Runtime.InteropServices.Marshal.FinalReleaseComObject(oMsg);
            SBOApp.StatusBar.SetText("费用审核信息已发送至客服.", BoMessageTime.bmt_Medium, BoStatusBarMessageType.smt_Success);
            return true;
        }
    }
}
