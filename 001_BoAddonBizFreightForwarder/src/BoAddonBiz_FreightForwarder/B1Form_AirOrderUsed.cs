/*
 * Runs the master air waybill usage form, which records the use of a master waybill number and
 * tracks the usage document's status. Before saving, the form checks that the waybill number in
 * item "9" is filled in. It also checks that the number exists in @PELVIVIO_FF_OAOD, then marks
 * that waybill "R" and adds one to its use count. The usage document in @PELVIVIO_FF_OAOU moves to
 * "S" (sent) and finally "C" (closed). Closing needs two steps in order: ConformCloseDate sets the
 * "IsClose" user data source to "Y", and CloseAirOrderUse only writes the "C" status when it finds
 * that flag. The methods share state through the form's @PELVIVIO_FF_OAOU data source and the
 * "IsClose" flag.
 */
using System;
using SAPbouiCOM;
using SAPbobsCOM;
using System.Data;
using SAPBoAddon;
using B1Assistant = SAPBoAddon.B1Assistant;
using BoAddonBiz_FreightForwarder.BusinessBase;

namespace BoAddonBiz_FreightForwarder
{
    /// <summary>
    /// 主单领用
    /// FormType = "PELVIVIO_FF_AirOrderUsed"
    /// </summary>
    [ControlB1Form(IsNew = true, FormType = "PELVIVIO_FF_AirOrderUsed")]
    partial class B1Form_AirOrderUsed : B1Form
    {
        public B1Form_AirOrderUsed()
        {
            // The constructor subscribes the menu, choose-from-list, item and form-data handlers,
            // so each event on this form type reaches a method of this partial class.
            this.frm_MenuEvent += new IB1FormEvents.B1MenuEventEventHandler(B1Form_AirOrderUsed_frm_MenuEvent);
            this.frm_ChooseFormListEvent += new IB1FormEvents.B1ChooseFormListEventEventHandler(B1Form_AirOrderUsed_frm_ChooseFormListEvent);
            this.frm_ItemEvent += new IB1FormEvents.B1ItemEventEventHandler(B1Form_AirOrderUsed_frm_ItemEvent);
            this.frm_FormDataEvent += new IB1FormEvents.B1FormDataEventEventHandler(B1Form_AirOrderUsed_frm_FormDataEvent);
        }
         

        protected override bool BeforeSaveCheckFormData()
        {
            // Trim makes a whitespace-only entry count as empty, so it fails the check. The method
            // then shows the error on the status bar and returns false.
            string MasterAirOrder = B1Assistant.Item.GetValue(CurrentForm, "9").ToString().Trim();//主单号

            if (string.IsNullOrEmpty(MasterAirOrder))
            {
                SBOApp.StatusBar.SetText("[主单号] 缺失，请填写.", BoMessageTime.bmt_Medium, BoStatusBarMessageType.smt_Error); 
                
                return false;
            }
            return true;
        }

        protected override void FormEditModeChange(frmItemEditMode frmEditMode)
        {
        }

        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            FormSetting.FormType = "PELVIVIO_FF_AirOrderUsed";//b1 window class name
            FormSetting.FormFileName = "PELVIVIO_FF_AirOrderUsedForm.srf";//form file name

            // In add mode items 3, 7, 61, 63 and 29 are disabled, and find mode enables that same
            // list (see the last setting below).
            FormSetting.FormModeSetting.itmNewModeDisable = new string[] { "3", "7", "61", "63","29" };
            FormSetting.FormModeSetting.StatusItemUID = "7";

            // Item "7" is the status item, and each browse setting applies when it holds the given
            // status. "P" and "S" get identical enable and disable lists, so the form behaves the
            // same for both. "C" only supplies a disable list, built from all form items.
            BrowseModeSetting ms = FormSetting.FormModeSetting.BrowseModeSettingList.Add();
            ms.Status = "P";
            ms.itmBrowseModeEnable = Utils.GetFormItems(FormSetting.FormXmlDocument, true, new string[] { "3", "61", "63" }, null);
            ms.itmBrowseModeDisable = new string[] { "3", "61", "63"  }; 

            ms = FormSetting.FormModeSetting.BrowseModeSettingList.Add();
            ms.Status = "S";
            ms.itmBrowseModeEnable = Utils.GetFormItems(FormSetting.FormXmlDocument, true, new string[] { "3", "61", "63" }, null);
            ms.itmBrowseModeDisable = new string[] { "3", "61", "63" };
          
            ms = FormSetting.FormModeSetting.BrowseModeSettingList.Add();
            ms.Status = "C";
            ms.itmBrowseModeDisable =  Utils.GetFormItems(FormSetting.FormXmlDocument, true, null, null);

            FormSetting.FormModeSetting.itmFindModeEnable = new string[] { "3", "7", "61", "63","29" };
       
        }

        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
        }

        

        /// <summary>
        /// 关闭主单框
        /// </summary>
        private void SetItemsEnableInNullify()
        {
            // Outside update and OK mode item 29 is left as it is. In those two modes it is
            // enabled exactly when checkbox 27 is ticked.
            if (CurrentForm.Mode == BoFormMode.fm_UPDATE_MODE || CurrentForm.Mode == BoFormMode.fm_OK_MODE)
            {
                CheckBox cboxIsNullify = ((CheckBox)CurrentForm.Items.Item("27").Specific);
                bool val = cboxIsNullify.Checked;
                B1Assistant.Item.SetEnabled(CurrentForm, "29", val);
            }
        } 

        /// <summary>
        /// 添加单据时，检查主单是否存在
        /// </summary>
        private void AirOrderExists()
        {
            Recordset rec; 

            string MasterAirOrder  = string.Empty;//主单号

            rec = (Recordset)SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            // Modes other than add and update skip the check entirely.
            if (CurrentForm.Mode == BoFormMode.fm_ADD_MODE || CurrentForm.Mode == BoFormMode.fm_UPDATE_MODE)//添加、更新
            {
                // Unlike the pre-save check, this value is not trimmed, so it is compared exactly
                // as entered.
                MasterAirOrder = B1Assistant.Item.GetValue(CurrentForm, "9").ToString(); //主单号
                if (string.IsNullOrEmpty(MasterAirOrder))
                {
                    throw new Exception("单据保存时主单号不能为空，请检查！");
                }
                
                //检查主单信息是否正确
                string Query = string.Format("SELECT Count(1) FROM [@PELVIVIO_FF_OAOD] Where U_AirlineCode+N'-'+U_OrderNumber = N'{0}' ", MasterAirOrder.Replace("'", "''"));
                rec.DoQuery(Query);
                // COUNT returns 0 when no row matches, which raises an exception carrying the
                // entered number.
                if (rec.Fields.Item(0).Value <= 0)
                {
                    throw new Exception("您录入的主单号：" + MasterAirOrder + " 在系统中不存在，请检查！");
                }
                
            }
        }

        /// <summary>
        /// 更新主单状态
        /// </summary>
        private void AirOrderUsed()
        {
            DBDataSource QTData = CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_OAOU");

            Recordset rec = (Recordset)SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);

            // U_AirOrderEntry holds the DocEntry of the master waybill being used. A non-numeric
            // value makes int.Parse below throw.
            string MasterOrderEntry = QTData.GetValue("U_AirOrderEntry", QTData.Offset).Trim();//主单DocEntry

            ///验证才领用数据
            if (String.IsNullOrEmpty(MasterOrderEntry)) {
                throw new Exception("主单领用数据异常.");
            }

            //修改主单状态
            string updateQuery = string.Format("UPDATE [@PELVIVIO_FF_OAOD] SET U_Status = N'R' ,U_UseCount =ISNULL(U_UseCount,0) + 1 Where DocEntry={0}", int.Parse(MasterOrderEntry));
            rec.DoQuery(updateQuery);
        }

        /// <summary>
        /// 检查[主单领用]数据是否为空
        /// </summary>
        /// <param name="BubbleEvent"></param>
        private void CheckAirOrdervalid(ref bool BubbleEvent)
        {
            // The check only proceeds in OK mode, meaning the data is saved and unchanged; in any
            // other mode the event is cancelled.
            if (this.CurrentForm.Mode != BoFormMode.fm_OK_MODE)
            {
                SBOApp.StatusBar.SetText("请先保存数据.", BoMessageTime.bmt_Medium, BoStatusBarMessageType.smt_Error);
                BubbleEvent = false;
                return;
            }

            DBDataSource QTData = CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_OAOU");

            Recordset rec = (Recordset)SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);

            // Fields are checked in this order, and only the first empty one is reported, because
            // the loop breaks there.
            string[] udfArry = { "U_OrderNumber", "U_DestinationPortC", "U_Contact"  };

            string strVal = string.Empty;

            foreach (string item in udfArry)
            {
                strVal = QTData.GetValue(item, QTData.Offset).Trim();
                if (String.IsNullOrEmpty(strVal))
                {
                    // Substring(2) drops the "U_" prefix, since CUFD stores the alias without it;
                    // "U_Contact" becomes "Contact". The field's description from CUFD is what
                    // appears in the message.
                    string QUD = string.Format("SELECT Descr FROM [CUFD] WHERE TableID=N'@PELVIVIO_FF_OAOU' AND AliasID=N'{0}' ", item.Substring(2));
                    rec.DoQuery( QUD );
                    SBOApp.StatusBar.SetText(String.Format("{0} 缺失，请填写...", rec.Fields.Item("Descr").Value), BoMessageTime.bmt_Medium, BoStatusBarMessageType.smt_Error);
                    BubbleEvent = false;
                    break;
                }
            }
        }
        
        /// <summary>
        /// 改变主单领用状态(发送)  hawb
        /// </summary>
        private void ChangeOrderStatus()
        {
            // Item "3" shows the DocEntry. An empty value means no saved document, so nothing is
            // updated.
            string docentry = B1Assistant.Item.GetValue(CurrentForm, "3").ToString().Trim();// Docentry
            if (string.IsNullOrEmpty(docentry)) { 
                return; 
            }
            // The status is written straight to the table, and Refresh is called afterwards for
            // the form.
            string updateQuery = string.Format("UPDATE [@PELVIVIO_FF_OAOU] SET U_Status=N'S' WHERE DocEntry={0} ", int.Parse(docentry));

            Recordset rec = (Recordset)SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            rec.DoQuery(updateQuery);
            CurrentForm.Refresh();
        }

        /// <summary>
        /// 添加[航空公司结算日期]之后，更新之后的组件事件
        /// </summary>
        /// <param name="BubbleEvent"></param>
        private void ConformCloseDate(ref bool BubbleEvent)
        {
            string InvDate = B1Assistant.Item.GetValue(CurrentForm, "914_1").ToString().Trim();//航空公司结算日期
            string DocNum = B1Assistant.Item.GetValue(CurrentForm, "37").ToString().Trim();//采购发票的DocNum
            DBDataSource QTData = CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_OAOU");
            string Status = QTData.GetValue("U_Status", QTData.Offset).Trim();
            // Both the airline settlement date (914_1) and the purchase invoice DocNum (37) must
            // be present before anything happens; otherwise the method returns silently.
            if (string.IsNullOrEmpty(InvDate))
            {
                return;
            }

            if (string.IsNullOrWhiteSpace(DocNum) )
            {
                return;
            }

            //添加时不允许填加
            if (CurrentForm.Mode == BoFormMode.fm_ADD_MODE)
            {
                // A new usage document may not carry a settlement date, so the event is cancelled
                // and an exception is raised.
                BubbleEvent = false;
                throw new Exception("添加[主单领用]不允许存在[航空公司结算日期].");
                
            }
            //启用 零时的 UDF
            if (CurrentForm.Mode == BoFormMode.fm_UPDATE_MODE && Status != "C")
            {
                // The flag is only set in update mode and only when the document is not already
                // "C", so a closed document is not closed again. CloseAirOrderUse reads this flag.
                CurrentForm.DataSources.UserDataSources.Item("IsClose").ValueEx = "Y";
                SBOApp.StatusBar.SetText("请确认 [航空公司结算日期] ,更新之后将关闭该主单领用.", BoMessageTime.bmt_Medium, BoStatusBarMessageType.smt_Warning);
            }
        }

        /// <summary>
        /// 关闭[主单领用],[主单]状态关闭
        /// </summary>
        private void CloseAirOrderUse()
        {
            string DocEntry = ((object)B1Assistant.Item.GetValue(CurrentForm, "3")).ToString().Trim();//DocEntry
            string InvDate = B1Assistant.Item.GetValue(CurrentForm, "914_1").ToString().Trim();//航空公司结算日期
            DBDataSource QTData = CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_OAOU");
            // Without a saved DocEntry or a settlement date there is nothing to close.
            if (string.IsNullOrEmpty(DocEntry) || string.IsNullOrEmpty(InvDate))
            {
                return;
            }
            
            string DocNum = B1Assistant.Item.GetValue(CurrentForm, "37").ToString().Trim();//采购发票的DocNum
            // Only a "Y" left by ConformCloseDate triggers the close.
            if (CurrentForm.DataSources.UserDataSources.Item("IsClose").ValueEx == "Y")
            {
                Recordset rec = (Recordset)SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
                //获取外键值
                string AirOrderEntry = QTData.GetValue("U_AirOrderEntry", QTData.Offset).Trim();
                int airOrderDocEntry;
                // If TryParse fails, airOrderDocEntry stays 0, so the second UPDATE targets
                // DocEntry 0.
                int.TryParse(AirOrderEntry, out airOrderDocEntry);
                // One batch runs two UPDATE statements: it closes this usage document and the
                // master waybill it refers to.
                string updateQuery = string.Format("UPDATE [@PELVIVIO_FF_OAOU] SET U_Status=N'C' WHERE DocEntry={0} UPDATE [@PELVIVIO_FF_OAOD] SET U_Status=N'C' WHERE DocEntry={1} ", int.Parse(DocEntry), airOrderDocEntry);
                rec.DoQuery(updateQuery);
                // Writing "C" into the data source as well keeps the form's status in line with
                // the table without reloading.
                CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_OAOU").SetValue("U_Status", CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_OAOU").Offset, "C");
            }
           
        }

        /// <summary>
        /// 复制到[业务单]
        /// </summary>
        private void CopytoBusinessOperation()
        {
            DBDataSource QTData = CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_FF_OAOU");
           
            // A business document can only be created from saved, unchanged data.
            if (CurrentForm.Mode != BoFormMode.fm_OK_MODE)
            {
                SBOApp.StatusBar.SetText("请先保存主单领用数据，再创建业务单.", BoMessageTime.bmt_Medium, BoStatusBarMessageType.smt_Error);
                return;
            }
            string Status = QTData.GetValue("U_Status", QTData.Offset).Trim();

            // Only a sent ("S") usage document opens the business operation form, and this form's
            // UniqueID is passed to it. Any other status shows an error.
            if (Status == "S")
            {
                ShowForm("PELVIVIO_FF_BusinessOpera", CurrentForm.UniqueID);
            }
            else
            {
                SBOApp.StatusBar.SetText("创建业务单，需要先发送主单领用.", BoMessageTime.bmt_Medium, BoStatusBarMessageType.smt_Error);
            }

        }

    }
}
