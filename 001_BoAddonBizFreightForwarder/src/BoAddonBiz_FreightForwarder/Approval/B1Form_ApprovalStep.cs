/*
 * Runs the approval-step form for a record in the @PELVIVIO_OWDD user table, whose current row
 * supplies every value the methods read. FormInfoSetting binds the form to its screen file and
 * locks four items once the record's status is "C", and SaveBeforeCheck keys the record by copying
 * its DocEntry into Code and Name. Request looks up the approvers for the record's current step,
 * sends each one an internal message, and marks the source document 'A'. Reply applies the
 * approver's answer to the source document and the latest answer line, messages the applicant, and
 * closes the record in one transaction. All database work goes through SBOCompany, with SQL built
 * by string concatenation and values passed through SqlEscape.
 */
using System;
using System.Linq;
using SAPbobsCOM;
using SAPbouiCOM;


namespace BoAddonBiz_FreightForwarder.Approval
{
    partial class B1Form_ApprovalStep : SAPBoAddon.B1Form
    {
        protected override bool BeforeSaveCheckFormData()
        {
            return true;
        }

        protected override void FormEditModeChange(SAPBoAddon.frmItemEditMode frmEditMode)
        {

        }

        protected override void FormInfoSetting(SAPBoAddon.B1FormSetting FormSetting)
        {
            // The form type and the .srf file name must match the form definition loaded by the
            // base class, or the form cannot be opened.
            base.FormSetting.FormType = "PELVIVIO_ApprovalStep";
            base.FormSetting.FormFileName = "PELVIVIO_ApprovalStepForm.srf";

            // Lets the base class fetch the next document number when a new record is added.
            FormSetting.AutoGetObjectNextNumber = true;
            FormSetting.FormModeSetting.StatusItemUID = "39"; //当前单据编码，非嵌入模式不需指定
            SAPBoAddon.BrowseModeSetting bms = FormSetting.FormModeSetting.BrowseModeSettingList.Add();  //固定Browse模式的控制

            // Reply sets U_Status to 'C' when it closes a record, so an answered record reopens
            // with these items read-only.
            bms.Status = "C";  //Closed状态
            bms.itmBrowseModeDisable = new string[] { "40", "41", "27", "29" };  //只读状态锁定按钮
        }

        public B1Form_ApprovalStep()
        {
            // Routes the base class's data and item events to this form's handler methods.
            frm_FormDataEvent += new SAPBoAddon.IB1FormEvents.B1FormDataEventEventHandler(B1Form_ApprovalMessage_frm_FormDataEvent);
            frm_ItemEvent += new SAPBoAddon.IB1FormEvents.B1ItemEventEventHandler(B1Form_ApprovalStep_frm_ItemEvent);
        }

        //保存前检查数据
        private void SaveBeforeCheck(string FormUID, ref bool BubbleEvent)
        {
            // The form is looked up by its UID rather than through CurrentForm, so the check acts
            // on the form that raised the event.
            Form oForm = SBOApp.Forms.Item(FormUID);
            DBDataSource dbDataSource = oForm.DataSources.DBDataSources.Item("@PELVIVIO_OWDD");
            // Find and OK modes skip the copy, so browsing never writes into the data source.
            if (oForm.Mode != BoFormMode.fm_ADD_MODE && oForm.Mode != BoFormMode.fm_UPDATE_MODE && oForm.Mode != BoFormMode.fm_EDIT_MODE)
                return;
            // Code and Name are set from DocEntry on every save, so the record's key always equals
            // its document number. Reply's SQL joins the answer lines on Code and filters the
            // header by DocEntry, which relies on the two values matching.
            dbDataSource.SetValue("Code", dbDataSource.Offset, dbDataSource.GetValue("DocEntry", dbDataSource.Offset).Trim());
            dbDataSource.SetValue("Name", dbDataSource.Offset, dbDataSource.GetValue("DocEntry", dbDataSource.Offset).Trim());
        }

        //SQL字符串转义
        private static string SqlEscape(string Value)
        {
            // Doubles each single quote so a value stays inside its SQL string literal; for
            // example O'Neil becomes O''Neil. A null value gives an empty string.
            return Value == null ? string.Empty : Value.Replace("'", "''");
        }

        /// <summary>
        /// 发送系统消息
        /// </summary>
        /// <param name="Subject"></param>
        /// <param name="MessageText"></param>
        /// <param name="UserCode"></param>
        /// <param name="DocEntry"></param>
        private void SendMessage(string Subject,string MessageText,string UserCode,string DocEntry = null)
        {
            // Each call builds a separate high-priority internal message with exactly one
            // recipient.
            Messages oMessage = SBOCompany.GetBusinessObject(BoObjectTypes.oMessages);
            oMessage.Subject = Subject;
            oMessage.MessageText = MessageText;
            oMessage.Priority = BoMsgPriorities.pr_High;
            oMessage.Recipients.Add();
            oMessage.Recipients.UserCode = UserCode;
            oMessage.Recipients.SendInternal = BoYesNoEnum.tYES;
            // When a DocEntry is given, a data column carrying that value is attached to the
            // message.
            if(!string.IsNullOrEmpty(DocEntry))
                oMessage.AddDataColumn("单据编码", DocEntry, BoObjectTypes.oMessages, DocEntry);
            // Add returns 0 on success. Any other result is turned into an exception carrying the
            // company's last error text, which stops the caller.
            if (oMessage.Add() != 0)
            {
                //数据添加失败
                int errCode;
                string errMsg;
                SBOCompany.GetLastError(out errCode, out errMsg);
                throw new System.Exception("发送系统信息错误：" + errMsg);
            }
        }

        #region 业务逻辑
        //批准拒绝
        private void Reply()
        {
            try
            {
                // Reads the header row at the data source's current Offset, so the form must show
                // the record being answered.
                Form oForm = this.CurrentForm;
                DBDataSource dbDataSource = oForm.DataSources.DBDataSources.Item("@PELVIVIO_OWDD");
                string sql;
                string UserID = string.Empty;
                string User_Code = string.Empty;
                string DocEntry = string.Empty;//单据编号
                string SerialNum = string.Empty;//流水号
                string Response = string.Empty;//回复意见

                Recordset oRecordset = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
                // Reuses a transaction that is already open instead of starting a nested one. The
                // commit or rollback below then ends it either way.
                if (!SBOCompany.InTransaction)
                    SBOCompany.StartTransaction();
                // "2" and "1" select the two answers. For any other value neither case runs, but
                // the record is still set to 'C' and the transaction is committed.
                switch (dbDataSource.GetValue("U_AppStatus", dbDataSource.Offset).Trim())
                {
                    case "2":
                        {
                            //取得业务对象表名称
                            oRecordset.DoQuery("select TableName,Name from OUDO  where Code = '"
                                + SqlEscape(dbDataSource.GetValue("U_OrderType", dbDataSource.Offset).Trim()) + "'");
                            // Despite its name, UserID receives the object's Name from OUDO, which
                            // becomes the first words of the message.
                            UserID = oRecordset.Fields.Item("Name").Value;
                            // The table name from OUDO is wrapped as [@TableName], so the source
                            // document in that user object's table gets status 'R' and the current
                            // user's signature as appraiser.
                            sql = "UPDATE [@" + oRecordset.Fields.Item("TableName").Value.Trim() + "] SET U_Status = 'R',U_Appraiser='"
                                + SBOCompany.UserSignature.ToString() + "' Where DocEntry = '" + SqlEscape(dbDataSource.GetValue("U_DocEntry", dbDataSource.Offset).Trim()) + "'";
                            oRecordset.DoQuery(sql);
                            //获取申请人的User_Code，用来发送系统信息
                            oRecordset.DoQuery("SELECT User_Code FROM OUSR Where UserID = '" + SqlEscape(dbDataSource.GetValue("U_OwnerID", dbDataSource.Offset).Trim()) + "'");
                            // This is the applicant's login code, resolved from the record's owner
                            // ID so the message can be addressed to them.
                            User_Code = oRecordset.Fields.Item("User_Code").Value;
                            DocEntry = dbDataSource.GetValue("U_DocEntry", dbDataSource.Offset).Trim();
                            SerialNum = dbDataSource.GetValue("U_SerialNum", dbDataSource.Offset).Trim();
                            Response = dbDataSource.GetValue("U_Response", dbDataSource.Offset).Trim();
                            sql = @"UPDATE T1 SET T1.U_WstCode = '{0}',T1.U_UserID = '{1}',T1.U_Response = '{2}',T1.U_ResponseDate = '{3}',T1.U_ResponseTime = '{4}'
                                FROM [@PELVIVIO_OWDD] T0
	                                INNER JOIN [@PELVIVIO_WDD1] T1 ON T0.Code = T1.Code And T1.LineId = (SELECT MAX(LineId) LineId FROM [@PELVIVIO_WDD1] Where Code = T0.Code)
                                Where T0.DocEntry = '{5}'";
                            // The date is written as yyyyMMdd, which reads the same on any culture,
                            // and the time is a 4-digit 24-hour value, for example 14:05 gives "1405".
                            oRecordset.DoQuery(string.Format(sql, SqlEscape(dbDataSource.GetValue("U_WstCode", dbDataSource.Offset).Trim()),
                                SBOCompany.UserSignature.ToString(), SqlEscape(dbDataSource.GetValue("U_Response", dbDataSource.Offset).Trim()),
                                DateTime.Now.ToString("yyyyMMdd"), DateTime.Now.ToString("HHmm"), SqlEscape(dbDataSource.GetValue("DocEntry", dbDataSource.Offset).Trim())));
                            //发送审批通过消息
                            SendMessage("审批通过", UserID + " 单据编号：" + DocEntry + " 流水号：" + SerialNum + " 审核通过。\r\n" + Response, User_Code);
                            break;
                        }
                    case "1":
                        {
                            //取得业务对象表名称
                            oRecordset.DoQuery("select TableName,Name from OUDO  where Code = '"
                                + SqlEscape(dbDataSource.GetValue("U_OrderType", dbDataSource.Offset).Trim()) + "'");
                            UserID = oRecordset.Fields.Item("Name").Value;
                            // Same steps as the "2" branch, but the source document gets status
                            // 'P' and the message text includes the reason.
                            sql = "UPDATE [@" + oRecordset.Fields.Item("TableName").Value.Trim() + "] SET U_Status = 'P',U_Appraiser='"
                                + SBOCompany.UserSignature.ToString() + "' Where DocEntry = '" + SqlEscape(dbDataSource.GetValue("U_DocEntry", dbDataSource.Offset).Trim()) + "'";
                            oRecordset.DoQuery(sql);
                            //获取申请人的User_Code，用来发送系统信息
                            oRecordset.DoQuery("SELECT User_Code FROM OUSR Where UserID = '" + SqlEscape(dbDataSource.GetValue("U_OwnerID", dbDataSource.Offset).Trim()) + "'");
                            User_Code = oRecordset.Fields.Item("User_Code").Value;
                            DocEntry = dbDataSource.GetValue("U_DocEntry", dbDataSource.Offset).Trim();
                            SerialNum = dbDataSource.GetValue("U_SerialNum", dbDataSource.Offset).Trim();
                            Response = dbDataSource.GetValue("U_Response", dbDataSource.Offset).Trim();
                            sql = @"UPDATE T1 SET T1.U_WstCode = '{0}',T1.U_UserID = '{1}',T1.U_Response = '{2}',T1.U_ResponseDate = '{3}',T1.U_ResponseTime = '{4}'
                                FROM [@PELVIVIO_OWDD] T0
	                                INNER JOIN [@PELVIVIO_WDD1] T1 ON T0.Code = T1.Code And T1.LineId = (SELECT MAX(LineId) LineId FROM [@PELVIVIO_WDD1] Where Code = T0.Code)
                                Where T0.DocEntry = '{5}'";
                            oRecordset.DoQuery(string.Format(sql, SqlEscape(dbDataSource.GetValue("U_WstCode", dbDataSource.Offset).Trim()),
                                SBOCompany.UserSignature.ToString(), SqlEscape(dbDataSource.GetValue("U_Response", dbDataSource.Offset).Trim()),
                                DateTime.Now.ToString("yyyyMMdd"), DateTime.Now.ToString("HHmm"), SqlEscape(dbDataSource.GetValue("DocEntry", dbDataSource.Offset).Trim())));
                            //发送审批拒绝消息
                            SendMessage("审批未通过", UserID + " 单据编号：" + DocEntry + " 流水号：" + SerialNum + " 审核未通过。\r\n原因：\r\n" + Response, User_Code);
                            break;
                        }
                }
                //将审批状态修改为已完成
                oRecordset.DoQuery("UPDATE [@PELVIVIO_OWDD] SET U_Status='C' Where DocEntry = '" + SqlEscape(dbDataSource.GetValue("DocEntry", dbDataSource.Offset).Trim()) + "'");
                if (SBOCompany.InTransaction)
                    SBOCompany.EndTransaction(BoWfTransOpt.wf_Commit);
            }
            catch (Exception ex)
            {
                // Any failure, including an exception thrown by SendMessage, rolls back all
                // updates made since the transaction began and then rethrows.
                if (SBOCompany.InTransaction)
                    SBOCompany.EndTransaction(BoWfTransOpt.wf_RollBack);
                throw ex;
            }
        }
        //发送审批请求
        private void Request(string FormUID)
        {
            Form oForm = SBOApp.Forms.Item(FormUID);
            // The ParentUID user data source holds the UID of the form this one was opened from,
            // and that form must still be open for Item to find it.
            Form ParentForm = SBOApp.Forms.Item(oForm.DataSources.UserDataSources.Item("ParentUID").Value);//原始单据
            DBDataSource dbDataSource = oForm.DataSources.DBDataSources.Item("@PELVIVIO_OWDD");
            Recordset oRecordset = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            string DocEntry = string.Empty;
            string Code = string.Empty;
            string User_Code = string.Empty;
            DocEntry = dbDataSource.GetValue("DocEntry", dbDataSource.Offset).Trim();
            // U_Enquire is used as the message body sent to each approver.
            Code = dbDataSource.GetValue("U_Enquire", dbDataSource.Offset).Trim();
            // Finds every approver assigned to the current step of this approval record and
            // returns one row per matching approver with their login code. The LEFT JOIN only
            // narrows which answer rows pair up, so it does not drop an approver who has already
            // answered; DISTINCT keeps it from repeating an approver once per answer line.
            string sql = @"SELECT DISTINCT T0.U_WtmCode,T0.U_WstCode,T6.USER_CODE
                                                FROM [@PELVIVIO_OWDD] T0
	                                                INNER JOIN [@PELVIVIO_OWTM] T1 ON T0.U_WtmCode = T1.U_AppCode
	                                                INNER JOIN [@PELVIVIO_WTM2] T2 ON T1.Code = T2.Code And T0.U_WstCode = T2.U_WstCode
	                                                INNER JOIN [@PELVIVIO_OWST] T3 ON T2.U_WstCode = T3.U_AppCode
	                                                INNER JOIN [@PELVIVIO_WST1] T4 ON T3.Code = T4.Code
	                                                LEFT JOIN [@PELVIVIO_WDD1] T5 ON T0.Code = T5.Code And T4.U_UserID <> T5.U_UserID
	                                                INNER JOIN [OUSR] T6 ON T4.U_UserID = T6.USERID
                                                Where T0.DocEntry = '{0}'";
            // No transaction is opened here, so each message and update below takes effect on its
            // own.
            oRecordset.DoQuery(string.Format(sql, SqlEscape(DocEntry)));
            if (oRecordset.RecordCount > 0)
            {
                for (int i = 0; i < oRecordset.RecordCount; i++)
                {
                    // Rows are read in order and the cursor advances after each message. User_Code
                    // keeps the last approver, and the status-bar text uses that value.
                    User_Code = oRecordset.Fields.Item("USER_CODE").Value.ToString();
                    //发送审批通知
                    SendMessage("单据审批", Code, User_Code, DocEntry);
                    oRecordset.MoveNext();
                }
            }
            oRecordset.DoQuery("select TableName from [OUDO] where Code = '" + SqlEscape(dbDataSource.GetValue("U_OrderType", dbDataSource.Offset).Trim()) + "'");
            string strDocEntry = string.Empty;
            strDocEntry = dbDataSource.GetValue("U_DocEntry", dbDataSource.Offset).Trim();
            // The source document is marked 'A' even when no approver row was found.
            sql = "UPDATE [@" + oRecordset.Fields.Item("TableName").Value.Trim() + "] SET U_Status = 'A' Where DocEntry = '" + SqlEscape(strDocEntry) + "'";
            oRecordset.DoQuery(sql);
            // With several approvers, only the last code is shown. With none, the text ends with
            // an empty code.
            SBOApp.StatusBar.SetText("审批信息已发送到" + User_Code, BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Success);
        }
        #endregion
    }
}
