/*
 * Drives an SAP Business One user form for a custom invoice document, with its header in
 * @PELVIVIO_OINV, invoice lines in @PELVIVIO_INV1 and linked statement rows in @PELVIVIO_INV2.
 * FormInfoSetting decides which items can be edited in each form mode and header status, and binds
 * the line matrix. BeforeSaveCheckFormData blocks a save until the required header fields,
 * positive totals and filled detail rows are present, then copies the invoice total into the
 * header's U_Amount. Right-click entries that depend on status are added, dispatched by the menu
 * handler and removed after any menu action. List-form handlers write a chosen row back into the
 * header, AddConfrimBill opens the statement picker, and UpdateInvoiceDraft spreads the saved
 * U_Amount over the linked statement drafts.
 */
using System;
using System.Linq;
using SAPBoAddon;
using SAPbouiCOM;
using SAPbobsCOM;
using System.Globalization;
using SAPBoAddon.B1Assistant;
using B1AddonBase = SAPBoAddon.B1AddonBase;
using B1FormList = SAPBoAddon.B1FormList;
using DBDataSource = SAPbouiCOM.DBDataSource;
using BoAddonBiz_FreightForwarder.BusinessBase;


namespace BoAddonBiz_FreightForwarder.Cost.OpenInvoice
{
    //使用这个Attribute可以把类标记为不用手工注册的事件窗体
    [global::BoAddonBiz_FreightForwarder.BusinessBase.ControlB1Form(IsNew = true, FormType = "PELVIVIO_Invoice")]
    partial class B1Form_Invoice : B1Form
    {

        #region 基类方法实现


        /// <summary>
        /// Each check stops at the first failure with a message box and returns false, which blocks
        /// the save. True is returned only after every check passes and the header's Object and
        /// U_Amount fields have been written. Header values are read at row 0, and the two totals
        /// come from the form's user data sources InvAmount and Amount, not from the tables.
        /// </summary>
        protected override bool BeforeSaveCheckFormData()
        {
            string strCardName = string.Empty;
            string strInvoice = string.Empty;
            string strInvoiceTaxType = string.Empty;
            decimal decInvAmount = 0;
            decimal decAmount = 0;
            int intLine = 0;

            strCardName = base.CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_OINV").GetValue("U_CardName", 0).Trim();
            strInvoice = base.CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_OINV").GetValue("U_Invoice", 0).Trim();
            strInvoiceTaxType = base.CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_OINV").GetValue("U_InvoiceTaxType", 0).Trim();
            decInvAmount = Convert.ToDecimal(base.CurrentForm.DataSources.UserDataSources.Item("InvAmount").Value.ToString());
            decAmount = Convert.ToDecimal(base.CurrentForm.DataSources.UserDataSources.Item("Amount").Value.Trim());

            // Customer, invoice title and invoice tax type are checked in that order, so only the
            // first blank field is reported.
            if (string.IsNullOrWhiteSpace(strCardName))
            {
                SBOApp.MessageBox("客户不能为空");
                return false;
            }

            if (string.IsNullOrWhiteSpace(strInvoice))
            {
                SBOApp.MessageBox("发票抬头不能为空");
                return false;
            }

            if (string.IsNullOrWhiteSpace(strInvoiceTaxType))
            {
                SBOApp.MessageBox("发票类型不能为空");
                return false;
            }

            // Zero and negative totals are both refused, so an invoice whose lines sum to 0 cannot
            // be saved.
            if (decInvAmount <= 0)
            {
                SBOApp.MessageBox("发票金额不为空，请检查发票明细！");
                return false;
            }

            if (decAmount <= 0)
            {
                SBOApp.MessageBox("对账单金额不能为空，请检查对账单的数据！");
                return false;
            }

            DBDataSource dbsDetail = base.CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_INV1");
            // Every row of @PELVIVIO_INV1 must name a cargo. When the data source has no rows, the
            // loop does not run and this check passes.
            for (intLine = 0; intLine < dbsDetail.Size; intLine++)
            {
                if (string.IsNullOrEmpty(dbsDetail.GetValue("U_CargoName", intLine).Trim()))
                {
                    SBOApp.MessageBox("发票明细没有选择，请检查发票明细！");
                    return false;
                }
            }

            dbsDetail = base.CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_INV2");
            // Each linked statement row must carry a draft DocEntry in U_BaseEntry, because
            // UpdateInvoiceDraft joins that value against ODRF.
            for (intLine = 0; intLine < dbsDetail.Size; intLine++)
            {
                if (string.IsNullOrEmpty(dbsDetail.GetValue("U_BaseEntry", intLine).Trim()))
                {
                    SBOApp.MessageBox("没有添加对账单，请检查对账单！");
                    return false;
                }
            }

            // Object is set to the form's object type and then read back; the save is refused if
            // the read still returns blank.
            base.CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_OINV").SetValue("Object", 0, "PELVIVIO_Invoice");
            if (string.IsNullOrEmpty(base.CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_OINV").GetValue("Object", 0).Trim()))
            {
                SBOApp.MessageBox("保存单据出现问题，请窗体此单据，重新录入");
                return false;
            }

            // The header U_Amount takes the invoice total from InvAmount. DraftShare later
            // multiplies this stored value by each draft's share of DocTotal.
            base.CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_OINV").SetValue("U_Amount", 0, base.CurrentForm.DataSources.UserDataSources.Item("InvAmount").Value);
            return true;
        }

        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            base.FormSetting.FormType = "PELVIVIO_Invoice";
            base.FormSetting.FormFileName = FormSetting.FormType + "Form.srf";

            // These items are disabled in Add mode and in browse status P. For the same cases, the
            // enable list is produced by Utils.GetFormItems from the form XML, with this array
            // passed in.
            string[] newItems = new string[] { "3", "7", "InvDate", "InvAmount", "InvNum", "Invoice", "49", "42", "43", "l43", "50", "51", "52", "53", "57", "58", "58" };
            FormSetting.FormModeSetting.itmNewModeEnable = Utils.GetFormItems(FormSetting.FormXmlDocument, true, newItems, null);
            FormSetting.FormModeSetting.itmNewModeDisable = newItems;

            // Item 7 is named as the status item, and each BrowseModeSetting below is keyed by one
            // status code: P, O, G, C, R or D.
            FormSetting.FormModeSetting.StatusItemUID = "7";
            BrowseModeSetting res_status_p = FormSetting.FormModeSetting.BrowseModeSettingList.Add();
            res_status_p.Status = "P";
            res_status_p.itmBrowseModeEnable = Utils.GetFormItems(FormSetting.FormXmlDocument, true, newItems, null);
            res_status_p.itmBrowseModeDisable = newItems;

            // Statuses O, G, C, R and D share one rule. Their disable list is whatever
            // GetFormItems returns from the form XML for item 2, and none of them sets an enable
            // list.
            BrowseModeSetting res_status_o = FormSetting.FormModeSetting.BrowseModeSettingList.Add();
            res_status_o.Status = "O";
            res_status_o.itmBrowseModeDisable = Utils.GetFormItems(FormSetting.FormXmlDocument, true, new string[] { "2" }, null);

            BrowseModeSetting res_status_g = FormSetting.FormModeSetting.BrowseModeSettingList.Add();
            res_status_g.Status = "G";
            res_status_g.itmBrowseModeDisable = Utils.GetFormItems(FormSetting.FormXmlDocument, true, new string[] { "2" }, null);

            BrowseModeSetting res_status_c = FormSetting.FormModeSetting.BrowseModeSettingList.Add();
            res_status_c.Status = "C";
            res_status_c.itmBrowseModeDisable = Utils.GetFormItems(FormSetting.FormXmlDocument, true, new string[] { "2" }, null);

            BrowseModeSetting res_status_r = FormSetting.FormModeSetting.BrowseModeSettingList.Add();
            res_status_r.Status = "R";
            res_status_r.itmBrowseModeDisable = Utils.GetFormItems(FormSetting.FormXmlDocument, true, new string[] { "2" }, null);


            BrowseModeSetting res_status_d = FormSetting.FormModeSetting.BrowseModeSettingList.Add();
            res_status_d.Status = "D";
            res_status_d.itmBrowseModeDisable = Utils.GetFormItems(FormSetting.FormXmlDocument, true, new string[] { "2" }, null);

            // The Find mode enable list comes from GetFormItems called with both item lists null.
            FormSetting.FormModeSetting.itmFindModeEnable = Utils.GetFormItems(FormSetting.FormXmlDocument, true, null, null);

            


            FormSetting.AutoGetObjectNextNumber = true;
            // The matrix mtx_0 is bound to @PELVIVIO_INV1, keyed by LineId and ordered by
            // VisOrder. Rows are never added automatically or through the menu, and rows with no
            // value are deleted before save. NotAllowNoLineSave is false, so a document with no
            // lines is not refused here either.
            FormSetting.MatrixSetting.MtxUID = "mtx_0";
            FormSetting.MatrixSetting.MenuAddNewLine = false;
            FormSetting.MatrixSetting.AutoAddNewLine = false;
            FormSetting.MatrixSetting.NotAllowNoLineSave = false;
            FormSetting.MatrixSetting.AutoLineKeyCol = "col_0";
            FormSetting.MatrixSetting.BeforeSaveFixDbDataSourceData = true;
            FormSetting.MatrixSetting.BeforeSaveDeleteNoValueLine = true;
            FormSetting.MatrixSetting.TableKeyField = "LineId";
            FormSetting.MatrixSetting.TableVisOrder = "VisOrder";
            FormSetting.MatrixSetting.PrimaryLineCol = "col_f";
            FormSetting.MatrixSetting.TableName = "@PELVIVIO_INV1";
            FormSetting.MatrixSetting.Add();
        }

        #endregion

        #region  窗体特殊事件处理

        /// <summary>
        /// Wires the base form's item, choose-from-list, menu, right-click and form-data events to
        /// this class's handlers, once per form object.
        /// </summary>
        public B1Form_Invoice()
        {
            //注册窗体事件
            base.frm_ItemEvent += new IB1FormEvents.B1ItemEventEventHandler(B1Form_Invoice_frm_ItemEvent);
            base.frm_ChooseFormListEvent += new IB1FormEvents.B1ChooseFormListEventEventHandler(B1Form_Invoice_frm_ChooseFormListEvent);
            base.frm_MenuEvent += new IB1FormEvents.B1MenuEventEventHandler(B1Form_Invoice_frm_MenuEvent);
            base.frm_RightClickEvent += new IB1FormEvents.B1RightClickEventEventHandler(B1Form_Invoice_frm_RightClickEvent);
            base.frm_FormDataEvent += new IB1FormEvents.B1FormDataEventEventHandler(B1Form_Invoice_frm_FormDataEvent);
        }

        /// <summary>
        /// Before the action, the Canceled and Invalid UIDs run the routine that matches the
        /// entries AddRightClickMenus creates. After the action, for any menu UID, both custom
        /// entries are removed from the application menus. BubbleEvent is left as passed in.
        /// </summary>
        void B1Form_Invoice_frm_MenuEvent(B1AddonBase.B1MenuEvent pVal, ref bool BubbleEvent)
        {
            if (pVal.BeforeAction)
            {
                if (pVal.MenuUID == "Canceled")
                {
                    Canceled();
                }

                // The Canceled branch falls through to this test, which then fails, so at most one
                // routine runs per event.
                if (pVal.MenuUID == "Invalid")
                {
                    Invalid();
                    return;
                }
            }
            else
            {
                RemoveRightClickMenus();
            }
        }



        /// <summary>
        /// Acts only on the after-event of the title picker. The first selected row fills the
        /// header's invoice title, taxpayer number, address, bank and card number at the data
        /// source's current offset.
        /// </summary>
        void B1FormList_B1ListFormEvent_Invoice(B1FormList.B1FormListEvents pVal, ref bool BubbleEvent)
        {
            if (!pVal.BeforeEvent)
            {
                pVal.CloseForm = false;
                DBDataSource dds = base.CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_OINV");
                dds.SetValue("U_Invoice", dds.Offset, pVal.SelectedDataTable.GetValue("Invoice", 0));
                dds.SetValue("U_TaxpayerNo", dds.Offset, pVal.SelectedDataTable.GetValue("TaxNo", 0));
                dds.SetValue("U_TaxpayerAddress", dds.Offset, pVal.SelectedDataTable.GetValue("AdrPho", 0));
                dds.SetValue("U_TaxpayerBank", dds.Offset, pVal.SelectedDataTable.GetValue("Bank", 0));
                dds.SetValue("U_TaxpayerCardNo", dds.Offset, pVal.SelectedDataTable.GetValue("CardNo", 0));
                // The handler detaches itself after one use, so a later selection from any list
                // form does not overwrite these fields unless the handler is subscribed again.
                SAPBoAddon.B1Addon.b.B1FormList.B1ListFormEvent -= new B1FormList.B1FormList.B1ListFormEventEventHandler(B1FormList_B1ListFormEvent_Invoice);
                // A form in OK mode, or in any mode other than Add or Update, is switched to
                // Update so the new values can be saved. Add and Update are left as they are.
                if (base.CurrentForm.Mode != BoFormMode.fm_ADD_MODE && base.CurrentForm.Mode != BoFormMode.fm_UPDATE_MODE)
                {
                    base.CurrentForm.Mode = BoFormMode.fm_UPDATE_MODE;
                }
            }
        }

        /// <summary>
        /// Follows the same pattern as the title picker. Here the first selected row's U_Company,
        /// U_TaxNo, AdrPhe and BankNo columns fill the header's deliver company, tax number,
        /// address and bank fields.
        /// </summary>
        void B1FormList_B1ListFormEvent_Deliver(B1FormList.B1FormListEvents pVal, ref bool BubbleEvent)
        {
            if (!pVal.BeforeEvent)
            {
                pVal.CloseForm = false;
                DBDataSource dds = base.CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_OINV");
                dds.SetValue("U_Deliver", dds.Offset, pVal.SelectedDataTable.GetValue("U_Company", 0));
                dds.SetValue("U_DeliverTaxNo", dds.Offset, pVal.SelectedDataTable.GetValue("U_TaxNo", 0));
                dds.SetValue("U_DeliverAddress", dds.Offset, pVal.SelectedDataTable.GetValue("AdrPhe", 0));
                dds.SetValue("U_DeliverBank", dds.Offset, pVal.SelectedDataTable.GetValue("BankNo", 0));
                // Same one-shot unsubscribe and switch to Update mode as the title picker.
                SAPBoAddon.B1Addon.b.B1FormList.B1ListFormEvent -= new B1FormList.B1FormList.B1ListFormEventEventHandler(B1FormList_B1ListFormEvent_Deliver);
                if (base.CurrentForm.Mode != BoFormMode.fm_ADD_MODE && base.CurrentForm.Mode != BoFormMode.fm_UPDATE_MODE)
                {
                    base.CurrentForm.Mode = BoFormMode.fm_UPDATE_MODE;
                }
            }
        }



        private void AddConfrimBill()
        {
            SAPbouiCOM.Form frmParent = base.CurrentForm;
            // The statement list opens only in Add, OK or Update mode; in Find mode the method
            // does nothing.
            if (frmParent.Mode != BoFormMode.fm_ADD_MODE && frmParent.Mode != BoFormMode.fm_OK_MODE && frmParent.Mode != BoFormMode.fm_UPDATE_MODE)
            {
                return;
            }

            SAPbouiCOM.Form frmChild = SAPBoAddon.B1Assistant.Form.LoadToSBOApplciation(System.Windows.Forms.Application.StartupPath + @"\Form\PELVIVIO_InvoiceListForm.srf", "", true, -1);
            // Each form stores the other's UniqueID in its ChildUID or ParentUID user data source,
            // which links the two forms.
            frmParent.DataSources.UserDataSources.Item("ChildUID").Value = frmChild.UniqueID;
            frmChild.DataSources.UserDataSources.Item("ParentUID").Value = frmParent.UniqueID;


            SAPbouiCOM.Grid item = frmChild.Items.Item("Grid").Specific;
            DataTable dt = frmChild.DataSources.DataTables.Add("Table");
            //Title
            frmChild.Title = frmChild.Title +" - 对账单";
            // Lists open, uncancelled receivable (ObjType 13, labelled 应收) and payable (18, 应付)
            // drafts not yet flagged U_IsInvoice. Amount is the open line total minus
            // U_InvoiceAmount already invoiced. It counts only lines not manually closed and items
            // outside item group 100, and the inner join drops drafts with no such lines. Each
            // line adds LineTotal when CurSource is L or S, Price*Quantity when DocCur is RBM, and
            // otherwise Price*Quantity*Rate/DocRate, e.g. 10*3*7/1 = 210.
            dt.ExecuteQuery(@"
                           SELECT Case When T0.ObjType = '13' Then '应收' Else '应付' End Direction,T0.DocEntry,T0.CardName,T0.CreateDate,T0.DocCur,T0.DocRate
	                            ,T0.DocTotal,T1.Amount - ISNULL(T0.U_InvoiceAmount,0) Amount
                            FROM ODRF T0
	                            INNER JOIN (SELECT t0.DocEntry
		                            ,Case When T0.CurSource = 'L' Or T0.CurSource = 'S' 
			                            Then SUM(ISNULL(T1.LineTotal,0)) 
			                            ELSE 
				                            Case When T0.DocCur = 'RBM' Then  SUM(ISNULL(T1.Price * T1.Quantity,0))
					                            Else  SUM(ISNULL(T1.Price * T1.Quantity * T1.Rate / T0.DocRate,0))
				                            End
			                            End Amount
	                            FROM ODRF T0
		                            INNER JOIN DRF1 T1 ON T0.DocEntry = T1.DocEntry
		                            INNER JOIN OITM T2 ON T1.ItemCode = T2.ItemCode
	                            Where T0.DocStatus = 'O' And T0.CANCELED = 'N' And T1.LinManClsd = 'N'
		                            And T2.ItmsGrpCod <> 100
	                            Group by T0.DocEntry,T0.CurSource,T0.DocCur,T0.DocRate
	                            ) T1 ON T0.DocEntry = T1.DocEntry
                            Where T0.DocStatus = 'O' And T0.CANCELED = 'N' And ISNULL(T0.U_IsInvoice,'N') = 'N'
                                And T0.ObjType IN ('13','18')");
            // The grid builds its columns from this table, so the table must be assigned before
            // the loop below reads their captions.
            item.DataTable = dt;
            //查询时禁止用户输入,只读
            frmChild.Items.Item("Grid").Enabled = false;

            //set combobox
            ComboBox cb = frmChild.Items.Item("5").Specific;
            // Column i of the table and column i of the grid are paired by position: each combobox
            // value is a column name, and its description is the grid caption. DocEntry is then
            // selected as the starting choice.
            for (int i = 0; i < dt.Columns.Count; i++)
            {
                cb.ValidValues.Add(dt.Columns.Item(i).Name, item.Columns.Item(i).TitleObject.Caption);
            }
            cb.Select("DocEntry", BoSearchKey.psk_ByValue);
        }


        /// <summary>
        /// 添加右键菜单
        /// </summary>
        private void AddRightClickMenus()
        {

            SAPbouiCOM.Form frmThis = base.CurrentForm;

            // System forms get no custom entries.
            if (frmThis.IsSystem) return;

            MenuItem objMenuItemSettle = null;
            Menus objMenusSettle = null;
            MenuCreationParams objMenuCreationParamsSettle = null;
            string strStatus = string.Empty;
            try
            {
                // Status C offers Canceled under menu 1280, and status P offers Invalid. Only one
                // status value is read, so at most one entry is added per call.
                if (base.CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_OINV").GetValue("U_Status", 0).Trim() == "C")
                {
                    objMenuCreationParamsSettle = (MenuCreationParams)SBOApp.CreateObject(BoCreatableObjectType.cot_MenuCreationParams);
                    objMenuCreationParamsSettle.Type = BoMenuType.mt_STRING;
                    objMenuCreationParamsSettle.UniqueID = "Canceled";
                    objMenuCreationParamsSettle.String = "制作红字发票";
                    objMenuCreationParamsSettle.Enabled = true;

                    //增加至菜单项
                    objMenuItemSettle = SBOApp.Menus.Item("1280");
                    objMenusSettle = objMenuItemSettle.SubMenus;
                    // Exists is checked first, so a repeated right-click does not add the same UID
                    // twice.
                    if (!objMenusSettle.Exists("Canceled"))
                    {
                        objMenusSettle.AddEx(objMenuCreationParamsSettle);
                    }

                }


                if (base.CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_OINV").GetValue("U_Status", 0).Trim() == "P")
                {
                    objMenuCreationParamsSettle = (MenuCreationParams)SBOApp.CreateObject(BoCreatableObjectType.cot_MenuCreationParams);
                    objMenuCreationParamsSettle.Type = BoMenuType.mt_STRING;
                    objMenuCreationParamsSettle.UniqueID = "Invalid";
                    objMenuCreationParamsSettle.String = "作废";
                    objMenuCreationParamsSettle.Enabled = true;

                    //增加至菜单项
                    objMenuItemSettle = SBOApp.Menus.Item("1280");
                    objMenusSettle = objMenuItemSettle.SubMenus;
                    if (!objMenusSettle.Exists("Invalid"))
                    {
                        objMenusSettle.AddEx(objMenuCreationParamsSettle);
                    }

                }

            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// 删除右键定义菜单
        /// </summary>
        private void RemoveRightClickMenus()
        {

            try
            {
                // Each UID is removed only if it exists, so the call does nothing when neither
                // entry was added.
                if (SBOApp.Menus.Exists("Canceled"))
                {
                    SBOApp.Menus.RemoveEx("Canceled");
                }
                if (SBOApp.Menus.Exists("Invalid"))
                {
                    SBOApp.Menus.RemoveEx("Invalid");
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// 添加自定义表中的对账单金额
        /// </summary>
        private void UpdateInvoiceDraft()
        {

            // Works on the header row at the current offset. Only status P triggers the update;
            // any other status returns without touching the drafts.
            DBDataSource dbsHead = base.CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_OINV");
            string strBaseEntry = dbsHead.GetValue("DocEntry", dbsHead.Offset).Trim();
            string strStatus = dbsHead.GetValue("U_Status", dbsHead.Offset).Trim();
            Recordset rsUpd = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            string strSql = string.Empty;

            if (strStatus == "P")
            {
                int intBaseEntry;
                // A DocEntry that does not parse as an integer, such as a blank one, ends the
                // method quietly. Only the parsed integer is formatted into the query.
                if (!int.TryParse(strBaseEntry, NumberStyles.Integer, CultureInfo.InvariantCulture, out intBaseEntry))
                {
                    return;
                }
                // Adds this invoice's header U_Amount to the linked statement drafts, each its
                // share by DocTotal (330 over drafts of 230 and 100 adds 230 and 100): INV2
                // direction 'I' matches receivable drafts (ObjType 13), 'O' matches payable drafts
                // (ObjType 18). A draft is flagged U_IsInvoice = 'Y' once its running invoiced
                // total reaches DocTotal, e.g. 600 already invoiced + 400 now against a DocTotal
                // of 1000 gives 'Y'. Each call adds the amount again, so running it twice for one
                // invoice counts it twice.
                strSql = @"UPDATE T2 SET T2.U_InvoiceAmount = ISNULL(T2.U_InvoiceAmount,0) + " + DraftShare + @",T2.U_IsInvoice = (Case When ISNULL(T2.U_InvoiceAmount,0) + " + DraftShare + @" >= T2.DocTotal Then 'Y' Else 'N' End )
                        FROM [@PELVIVIO_OINV] T0
	                        INNER JOIN [@PELVIVIO_INV2] T1 ON T0.DocEntry = T1.DocEntry
	                        INNER JOIN ODRF T2 ON ((T1.U_Direction = 'I' And T2.ObjType = '13') Or (T1.U_Direction = 'O' And T2.ObjType = '18')) And T2.DocEntry = T1.U_BaseEntry
                        Where T0.DocEntry = {0}";
                // The update runs through a Recordset from the company connection, and its result
                // is not checked here.
                rsUpd.DoQuery(string.Format(CultureInfo.InvariantCulture, strSql, intBaseEntry));
            }
        }

        /// <summary>
        /// Statement draft T2's share of invoice T0's amount: by its DocTotal over that of all the
        /// invoice's drafts.
        /// </summary>
        internal const string DraftShare = @"ISNULL(T0.U_Amount,0) * T2.DocTotal / (SELECT SUM(D.DocTotal) FROM [@PELVIVIO_INV2] L
                INNER JOIN ODRF D ON ((L.U_Direction = 'I' And D.ObjType = '13') Or (L.U_Direction = 'O' And D.ObjType = '18')) And D.DocEntry = L.U_BaseEntry
            Where L.DocEntry = T0.DocEntry)";
        #endregion
    }
}
