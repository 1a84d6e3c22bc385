/*
 * Drives a SAP Business One form that lists receivable or payable bill rows, or the rows of an
 * existing draft, in a grid and builds one billing draft from the rows the user ticks.
 * InitializeForm fixes the AR or AP side from the key value. That side then picks the partner
 * filter, the stored procedure mode and the line tables queried. Find fills the shared DataTable
 * "dt". UIChanged reacts to each tick by adding or removing lines in the shared oBillDraft and
 * moving the running total through Sum, and CreateDraft hands oBillDraft to CreateBillDraft.
 * oBillDraft holds lines for one business partner at a time and is dropped when Find reuses the
 * table or a draft is created.
 */
using System;
using SAPbouiCOM;
using SAPbobsCOM;
using SAPBoAddon;
using BoAddonBiz_FreightForwarder.Cost.Bo;
using System.Xml;

namespace BoAddonBiz_FreightForwarder.Cost.Bill_Draft
{
    partial class B1Form_BillDraft : B1Form
    {
        #region  定义全局变量
        /// <summary>
        /// Draft built from the ticked rows. It is null until the first tick, and it is reset when
        /// Find reuses the table and after a successful create. UIChanged compares its CardCode
        /// with each newly ticked row.
        /// </summary>
        private BillDraft oBillDraft=null;
        /// <summary>
        /// Side of the form, AR or AP, set in InitializeForm from the key value. It picks the
        /// partner type filter, the OpenBill mode and which line tables UIChanged reads.
        /// </summary>
        private OrderType Type;
        /// <summary>
        /// When true, Find runs the bill query whatever the IsBill value is and appends the new
        /// rows after the rows already in the grid. Cleared in the constructor, in InitializeForm,
        /// on an option change and after a successful draft.
        /// </summary>
        private bool AddBill = false;
        #endregion

        #region  构造函数
        public B1Form_BillDraft()
        {
            //增加事件响应
            AddBill = false;
            // Routes item events and choose-from-list events of this form to its handlers.
            frm_ItemEvent += new SAPBoAddon.IB1FormEvents.B1ItemEventEventHandler(B1Form_BillDraft_frm_ItemEvent);
            frm_ChooseFormListEvent += new SAPBoAddon.IB1FormEvents.B1ChooseFormListEventEventHandler(B1Form_BillDraft_frm_ChooseFormListEvent);
        }
        #endregion

        #region 抽象方法实现

        // 数据合法性检查
        protected override bool BeforeSaveCheckFormData()
        {
            // No checks are made here, so this method always lets the save go ahead.
            bool Result = true;

            return Result;
        }

        /// <summary>
        /// Edit mode changes need no handling on this form.
        /// </summary>
        protected override void FormEditModeChange(SAPBoAddon.frmItemEditMode frmEditMode)
        {
        }
        /// <summary>
        /// 设置表单信息
        /// </summary>
        /// <param name="FormSetting"></param>
        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            //FormSetting.FormType
            // 这个表单类型必须设置成你希望响应的表单类型

           base.FormSetting.FormType = "PELVIVIO_BillDraft";

            //FormSetting.FormFileName
            //你希望加载的表单文件  一般情况下你应该吧你的服务中的文件名发布到 

            //[bin 目录下的 Srf目录下  这样 SAPbouiCOM.Framework.Application.StartUpPath +"\Srf";
            // 可以找到你的文件
            // 如果没有设置文件名信息  那么表单将采用SBO自带的界面格式


            base.FormSetting.FormFileName = "PELVIVIO_BillDraftForm.srf";
        }
        /// <summary>
        /// 表单初始化
        /// </summary>
        /// <param name="InitPar"></param>
        protected override void InitializeForm(B1FormInitializePar InitPar)
        {
            //做一些初始化作业
            //新建时初始化
            //一些用到的变量定义，比如曾和case中定义的Type
            //页面初始化风格的设定
            //combobox的加载初始化
            AddBill = false;
            oBillDraft = null;
            // Both tests run independently, so a key matching neither leaves Type as it was and
            // the title without a prefix.
            if (InitPar.KeyValue == "PELVIVIO_BillDraft_AR")
            {
                this.Type = OrderType.ARInvoice;
                this.CurrentForm.Title = "应收 " + this.CurrentForm.Title;
            }
            if (InitPar.KeyValue == "PELVIVIO_BillDraft_AP")
            {
                this.Type = OrderType.APInvoice;
                this.CurrentForm.Title = "应付 " + this.CurrentForm.Title;
            }
            // Loads currency choices into DocCurr from the OCRN code and name columns; UIChanged
            // later reads the DocCurr user data source as the draft currency.
            Utils.InitialItemComboBox(SBOCompany, this.CurrentForm.Items.Item("DocCurr"), "CurrCode", "CurrName", "OCRN");
        }

        /// <summary>
        ///  业务合作伙伴的popup
        /// </summary>
        /// <param name="pVal"></param>
        /// <param name="BubbleEvent"></param>
        private void B1Form_BillDraft_frm_ChooseFormListEvent(SAPBoAddon.B1AddonBase.B1ChooseFormList pVal, ref bool BubbleEvent)
        {
            // Before the list opens, its conditions are set; after a successful pick, the chosen
            // name is copied back.
            if (pVal.Before_Action)
            {
                SAPbouiCOM.ChooseFromList oCFL = CurrentForm.ChooseFromLists.Item(pVal.ChooseFromListUID);
                SAPbouiCOM.Conditions oConds;
                SAPbouiCOM.Condition oCond;
                switch (pVal.ChooseFromListUID)
                {
                    case "CFL_OCRD":
                        // A new Conditions object is set each time, replacing earlier ones:
                        // customers only (CardType "C") for AR and suppliers only ("S") for AP, so
                        // a partner of the wrong side cannot be picked.
                        oConds = new SAPbouiCOM.Conditions();
                        oCond = oConds.Add();
                        oCond.Alias = "CardType";
                        if (this.Type == OrderType.ARInvoice)
                            oCond.CondVal = "C";
                        else
                            oCond.CondVal = "S";
                        oCond.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL;
                        oCFL.SetConditions(oConds);
                        break;
                    default:
                        break;
                }
            }
            else if (pVal.Action_Success)
            {
                switch (pVal.ChooseFromListUID)
                {
                    case "CFL_OCRD":
                        // Only the first selected object's CardName is taken; Find later reads the
                        // CardName field as its partner filter.
                        UserDataSource src = CurrentForm.DataSources.UserDataSources.Item("CardName");
                        src.Value = pVal.SelectedObjects.GetValue("CardName", 0).ToString();
                        break;
                    default:
                        break;
                }
            }
        }
        /// <summary>
        /// 账单和草稿的选择
        /// </summary>
        /// <param name="ItemUID"></param>
        private void IsBill(string ItemUID)
        {
            OptionBtn opt = CurrentForm.Items.Item(ItemUID).Specific;
            // Only an option that is now selected changes anything; a call for an unselected
            // option does nothing.
            if (opt.Selected)
            {
                // Switching options ends append mode, so the next Find replaces the grid instead
                // of adding to it.
                AddBill = false;
                // This option enables the bill number and the add-bill button and puts focus on
                // the bill number; the partner, dates, currency and the bill/fee/all options are
                // locked.
                if (ItemUID == "rdobill")
                {
                    SAPBoAddon.B1Assistant.Item.SetEnabled(CurrentForm, "BillNo", true);
                    EditText edt = CurrentForm.Items.Item("BillNo").Specific;
                    edt.Active = true;
                    SAPBoAddon.B1Assistant.Item.SetEnabled(CurrentForm, "AddBill", true);
                    SAPBoAddon.B1Assistant.Item.SetEnabled(CurrentForm, "CardName", false);
                    SAPBoAddon.B1Assistant.Item.SetEnabled(CurrentForm, "StartDate", false);
                    SAPBoAddon.B1Assistant.Item.SetEnabled(CurrentForm, "EndDate", false);
                    SAPBoAddon.B1Assistant.Item.SetEnabled(CurrentForm, "Currency", false);
                    SAPBoAddon.B1Assistant.Item.SetEnabled(CurrentForm, "rdooBill", false);
                    SAPBoAddon.B1Assistant.Item.SetEnabled(CurrentForm, "rdooFee", false);
                    SAPBoAddon.B1Assistant.Item.SetEnabled(CurrentForm, "rdooAll", false);
                }
                else
                {
                    // The other option reverses that: partner, dates, currency and the
                    // bill/fee/all options are enabled, focus moves to the partner, and bill
                    // number and add-bill are locked.
                    SAPBoAddon.B1Assistant.Item.SetEnabled(CurrentForm, "CardName", true);
                    SAPBoAddon.B1Assistant.Item.SetEnabled(CurrentForm, "StartDate", true);
                    SAPBoAddon.B1Assistant.Item.SetEnabled(CurrentForm, "EndDate", true);
                    EditText edt = CurrentForm.Items.Item("CardName").Specific;
                    edt.Active = true;
                    SAPBoAddon.B1Assistant.Item.SetEnabled(CurrentForm, "BillNo", false);
                    SAPBoAddon.B1Assistant.Item.SetEnabled(CurrentForm, "AddBill", false);
                    SAPBoAddon.B1Assistant.Item.SetEnabled(CurrentForm, "Currency", true);
                    SAPBoAddon.B1Assistant.Item.SetEnabled(CurrentForm, "rdooBill", true);
                    SAPBoAddon.B1Assistant.Item.SetEnabled(CurrentForm, "rdooFee", true);
                    SAPBoAddon.B1Assistant.Item.SetEnabled(CurrentForm, "rdooAll", true);
                }
            }
        }
        /// <summary>
        /// Keeps the "sum" user data source in step with one row's tick: the row's Total is added
        /// when Choose is "Y" and subtracted otherwise, with an empty sum counted as 0. row is a
        /// data table index. Example: sum 150 and Total 50 give 200 when ticked and 100 when
        /// unticked. It must run once per tick change, after Choose has changed, or the total
        /// drifts.
        /// </summary>
        private void Sum(int row)
        {
            SAPbouiCOM.Grid grd = CurrentFormEx.Items.Item("Grid").Specific;
            decimal total=Convert.ToDecimal(grd.DataTable.GetValue("Total",row));
            string Sum = CurrentForm.DataSources.UserDataSources.Item("sum").Value;
            if (String.IsNullOrEmpty(Sum))
                Sum = "0";
            if (grd.DataTable.GetValue("Choose", row) == "Y")
            {
                decimal newsum = Convert.ToDecimal(Sum) +total;
                Sum = newsum.ToString();
            }
            else
            {
                Sum = (Convert.ToDecimal(Sum) - total).ToString();
            }
            CurrentForm.DataSources.UserDataSources.Item("sum").Value = Sum;
        }
        /// <summary>
        /// 查找按钮
        /// </summary>
        private void Find()
        {
            string sql=string.Empty;
            string CardName = string.Empty;
            string StartDate = string.Empty;
            string EndDate = string.Empty;
            string Currency = string.Empty;
            string BillNo = string.Empty;
            // Defaults to "A"; the three options are tested in order, so a later "Y" overrides an
            // earlier one.
            string SelBill = "A";
            string oldxml = string.Empty;
            string oldxml1 = string.Empty;
            CardName = SAPBoAddon.B1Assistant.Item.GetValue(CurrentForm, "CardName").ToString().Trim();
            if (SAPBoAddon.B1Assistant.Item.GetValue(CurrentForm, "StartDate").ToString().Trim() == "")
            {
                StartDate = "";
            }
            else
            {
                // Dates pass through DateTime.ToString, so the text sent to the procedure follows
                // the current culture's date format; an empty field stays empty.
                DateTime dt = SAPBoAddon.B1Assistant.Time.GetDateTime(SAPBoAddon.B1Assistant.Item.GetValue(CurrentForm, "StartDate").ToString().Trim(), "0");
                StartDate = dt.ToString();
            }
            if (SAPBoAddon.B1Assistant.Item.GetValue(CurrentForm, "EndDate").ToString().Trim() == "")
            {
                EndDate = "";
            }
            else
            {
                EndDate = SAPBoAddon.B1Assistant.Time.GetDateTime(SAPBoAddon.B1Assistant.Item.GetValue(CurrentForm, "EndDate").ToString().Trim(), "0").ToString();
            }
            Currency = SAPBoAddon.B1Assistant.Item.GetValue(CurrentForm, "Currency").ToString().Trim();
            if ((SAPBoAddon.B1Assistant.Item.GetValue(CurrentForm, "rdooBill").ToString().Trim() == "Y"))
            {
                SelBill = "B";
            }
            if ((SAPBoAddon.B1Assistant.Item.GetValue(CurrentForm, "rdooFee").ToString().Trim() == "Y"))
            {
                SelBill = "F";
            }
            if ((SAPBoAddon.B1Assistant.Item.GetValue(CurrentForm, "rdooAll").ToString().Trim() == "Y"))
            {
                SelBill = "A";
            }
            BillNo = SAPBoAddon.B1Assistant.Item.GetValue(CurrentForm, "BillNo").ToString().Trim();
            // The total restarts at 0 because the grid is reloaded; in draft-edit mode the replay
            // below adds the preselected rows back.
            CurrentForm.DataSources.UserDataSources.Item("sum").Value = "0";
            SAPbouiCOM.Grid grd = CurrentForm.Items.Item("Grid").Specific;
            // In append mode the current rows are captured before the shared table is cleared
            // below, so they can be merged back after the query.
            if (AddBill)
                oldxml = grd.DataTable.SerializeAsXML(BoDataTableXmlSelect.dxs_DataOnly);
            SAPbouiCOM.DataTable dt1;
            // Adding "dt" fails once the table exists. The catch then reuses the table, clears it
            // and drops the draft built from the old rows.
            try
            {
                dt1 = CurrentForm.DataSources.DataTables.Add("dt");
            }
            catch
            {
                dt1 = CurrentForm.DataSources.DataTables.Item("dt");
                dt1.Clear();
                oBillDraft = null;
            }
            //查看账单
            if (CurrentForm.DataSources.UserDataSources.Item("IsBill").Value == "1" || AddBill)
            {
                if (this.Type == OrderType.ARInvoice)
                {
                    sql = "EXEC PELVIVIO_OpenBill 'AR','{0}','{1}','{2}','{3}','{4}'";
                }
                else
                {
                    sql = "EXEC PELVIVIO_OpenBill 'AP','{0}','{1}','{2}','{3}','{4}'";
                }
                // Single quotes are doubled in the typed values so they stay inside their SQL
                // string literals.
                dt1.ExecuteQuery(string.Format(sql, CardName.Replace("'", "''"), StartDate, EndDate, Currency.Replace("'", "''"), SelBill));
            }
            else //查看草稿
            {
                if (this.Type == OrderType.ARInvoice)
                {
                    sql = "EXEC PELVIVIO_OpenBill 'DR','无意义','2012-12-12','2012-12-12','','{0}','{1}'";
                }
                else
                {
                    sql = "EXEC PELVIVIO_OpenBill 'DP','无意义','2012-12-12','2012-12-12','','{0}','{1}'";
                }
                dt1.ExecuteQuery(string.Format(sql, SelBill, BillNo.Replace("'", "''")));
            }
            //查看账单的时候添加账单中带有对应的单据
            if (AddBill)
            {
                // Every Rows node of the new result has its inner XML appended inside the first
                // Rows node of the saved grid data, so old rows come first, then the new ones. No
                // duplicate filtering is done. Example: 3 old rows and 2 found rows load back into
                // dt1 as 5 rows.
                XmlDocument doc = new XmlDocument();
                doc.LoadXml(oldxml);
                XmlDocument doc1 = new XmlDocument();
                oldxml1 = dt1.SerializeAsXML(BoDataTableXmlSelect.dxs_DataOnly);
                doc1.LoadXml(oldxml1);
                XmlNodeList nodes = doc1.SelectNodes("//Rows");
                foreach (XmlNode node in nodes)
                {
                    doc.SelectSingleNode("//Rows").InnerXml += node.InnerXml.ToString();
                }
                dt1.LoadSerializedXML(BoDataTableXmlSelect.dxs_DataOnly, doc.OuterXml);
            }
            grd.DataTable = dt1;
            // The first column becomes the checkbox that UIChanged reacts to, and every other
            // column is read-only, so only the tick can be edited.
            if (dt1.Columns.Count > 0)
            {
                grd.Columns.Item(0).Type = BoGridColumnType.gct_CheckBox;
                for (int i = 1; i < grd.Columns.Count; i++)
                {
                    grd.Columns.Item(i).Editable = false;
                }
            }
            //修改草稿的时候，默认状态下要选中
            if (CurrentForm.DataSources.UserDataSources.Item("IsBill").Value == "2")
            {
                for (int i = 0; i < grd.Rows.Count; i++)
                {
                    if (grd.DataTable.GetValue("Choose", i) == "Y")
                    {
                        this.UIChanged("Grid", "Choose", GetGridRow(grd, i), true);
                    }
                }
            }
            
        }
        /// <summary>
        /// 当网格被修改，其中的选择修改
        /// </summary>
        /// <param name="ItemUID"></param>
        /// <param name="ColUID"></param>
        /// <param name="row"></param>
        private void UIChanged(string ItemUID, string ColUID = null, int row = -1,bool IsModify=false)
        {
            // Handles a tick change in one grid row. row arrives as a grid row index, and only
            // checkbox columns are acted on; ticks on other columns do nothing.
            string CardCode = string.Empty;
            string BaseType = string.Empty;
            int BaseEntry = 0;
            int BaseLine = 0;
            double Rate = -1;
            string LineType = string.Empty;
            SAPbouiCOM.Grid grd = CurrentFormEx.Items.Item(ItemUID).Specific;
            if (grd.Columns.Item(ColUID).Type == BoGridColumnType.gct_CheckBox)
            {
                // Converts the grid row to its data table row, since the two orders can differ.
                // Values must be read from the row actually ticked; GetGridRow does the reverse
                // for callers.
                row = grd.GetDataTableRowIndex(row);
                CardCode = grd.DataTable.GetValue("CardCode", row);
                // The first tick creates the draft. Each later tick must carry the draft's
                // CardCode; otherwise the tick is undone, a message is shown and nothing is added
                // or summed.
                if (oBillDraft == null)
                {
                    oBillDraft = new BillDraft();
                }
                else if (oBillDraft.CardCode != CardCode)
                {
                    grd.DataTable.SetValue("Choose", row, "N");
                    SBOApp.MessageBox("请选择同一结算单位.");
                    CurrentForm.Refresh();
                    return;
                }
                // On the first replayed row of an existing draft, the draft is flagged as a
                // modification and takes that row's DocEntry as DraftKey, plus its CardName. Later
                // rows leave these unchanged.
                if (IsModify && !oBillDraft.IsModify)
                {
                    oBillDraft.IsModify = true;
                    oBillDraft.DraftKey = Convert.ToInt32(grd.DataTable.GetValue("DocEntry", row));
                    oBillDraft.CardName = grd.DataTable.GetValue("CardName", row);
                }
                oBillDraft.CardCode = CardCode;
                // Header values are rewritten on every tick, so the latest form values win:
                // today's date, the DocCurr currency and the DocRate rate.
                oBillDraft.DocDate = DateTime.Now;
                if (this.Type == OrderType.ARInvoice)
                    oBillDraft.OrderType = BoAddonBiz_FreightForwarder.Cost.Bo.OrderType.ARInvoice;
                else
                    oBillDraft.OrderType = BoAddonBiz_FreightForwarder.Cost.Bo.OrderType.APInvoice;
                BaseType = grd.DataTable.GetValue("BaseType", row).ToString();
                BaseEntry = Convert.ToInt32(grd.DataTable.GetValue("BaseEntry", row).ToString());
                BaseLine = Convert.ToInt32(grd.DataTable.GetValue("BaseLine", row).ToString());
                oBillDraft.Currency = CurrentForm.DataSources.UserDataSources.Item("DocCurr").Value.Trim();
                // An empty DocRate gives a rate of 1; "6.5" gives 6.5, parsed with the current
                // culture.
                Rate = Convert.ToDouble(String.IsNullOrEmpty(CurrentForm.DataSources.UserDataSources.Item("DocRate").Value.Trim()) ? "1" : CurrentForm.DataSources.UserDataSources.Item("DocRate").Value.Trim());
                oBillDraft.Rate = Rate;
                LineType = grd.DataTable.GetValue("OrderType", row);
                // A ticked row adds draft lines and an unticked row removes them, keyed by base
                // type, entry and line.
                if (grd.DataTable.GetValue("Choose", row) == "Y")
                {
                    // A fee row stands for one base line: its currency and rate are read from that
                    // single line of RDR1 for AR or POR1 for AP.
                    if (LineType == "费用")
                    {
                        BillDraftLine vLine = oBillDraft.Lines.Add();
                        vLine.BaseType = int.Parse(BaseType);
                        vLine.BaseEntry = BaseEntry;
                        vLine.BaseLine = BaseLine;
                        Recordset rs =(Recordset) SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
                        if (this.Type == OrderType.ARInvoice)
                            rs.DoQuery("SELECT LineNum,Currency,Rate FROM RDR1 Where ObjType = '" + BaseType + "' And DocEntry = '" + BaseEntry + "' And LineNum = " + BaseLine);
                        else
                            rs.DoQuery("SELECT LineNum,Currency,Rate FROM POR1 Where ObjType = '" + BaseType + "' And DocEntry = '" + BaseEntry + "' And LineNum = " + BaseLine);
                        // Values come from the recordset's current record, the first row returned.
                        vLine.Currency = rs.Fields.Item("Currency").Value;
                        vLine.Rate = rs.Fields.Item("Rate").Value;
                    }
                    else
                    {
                        // Any other row stands for a whole base document. Each line of the
                        // delivery (AR, base type "15", DLN1) or goods receipt (AP, "20", PDN1)
                        // becomes a draft line with its own currency and rate. Other base types
                        // run no query.
                        Recordset rs = (Recordset)SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
                        if (this.Type == OrderType.ARInvoice)
                        {
                            if (BaseType == "15")
                            {
                                rs.DoQuery("SELECT LineNum,Currency,Rate FROM DLN1 Where ObjType = '" + BaseType + "' And DocEntry = '" + BaseEntry +"'");
                            }
                        }
                        else
                        {
                            if (BaseType == "20")
                            {
                                rs.DoQuery("SELECT LineNum,Currency,Rate FROM PDN1 Where ObjType = '" + BaseType + "' And DocEntry = '" + BaseEntry + "'");
                            }
                        }
                        for (int i = 0; i < rs.RecordCount; i++)
                        {
                            BillDraftLine vLine = oBillDraft.Lines.Add();
                            vLine.BaseType = int.Parse(BaseType);
                            vLine.BaseEntry = BaseEntry;
                            vLine.BaseLine = rs.Fields.Item("LineNum").Value;
                            vLine.Currency = rs.Fields.Item("Currency").Value;
                            vLine.Rate = rs.Fields.Item("Rate").Value;
                            rs.MoveNext();
                        }
                        // Releases the COM recordset once its rows are copied into the draft.
                        if (System.Runtime.InteropServices.Marshal.IsComObject(rs)) System.Runtime.InteropServices.Marshal.FinalReleaseComObject(rs);
                    }
                }
                else
                {
                    if (LineType == "费用")
                    {
                        // Removes the single draft line that matches the fee row's base type,
                        // entry and line.
                        oBillDraft.Lines.DeleteDraftLine(int.Parse(BaseType), BaseEntry, BaseLine);
                    }
                    else
                    {
                        // Removes lines found by the same DLN1 or PDN1 query used when adding, so
                        // that unticking a document row takes out each line its tick added.
                        Recordset rs = (Recordset)SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
                        if (this.Type == OrderType.ARInvoice)
                        {
                            if (BaseType == "15")
                            {
                                rs.DoQuery("SELECT LineNum,Rate FROM DLN1 Where ObjType = '" + BaseType + "' And DocEntry = '" + BaseEntry + "'");
                            }
                        }
                        else
                        {
                            if (BaseType == "20")
                            {
                                rs.DoQuery("SELECT LineNum,Rate FROM PDN1 Where ObjType = '" + BaseType + "' And DocEntry = '" + BaseEntry + "'");
                            }
                        }
                        for (int i = 0; i < rs.RecordCount; i++)
                        {
                            oBillDraft.Lines.DeleteDraftLine(int.Parse(BaseType), BaseEntry, rs.Fields.Item("LineNum").Value);
                            rs.MoveNext();
                        }
                    }
                }
                // Updates the total once the lines have changed, using the data table row.
                Sum(row);
            }
        }
        /// <summary>
        /// 生成草稿
        /// </summary>
        /// <param name="BubbleEvent"></param>
        private void CreateDraft(ref bool BubbleEvent)
        {
            // Passes the current draft and company to CreateBillDraft.HandleDraft. On success,
            // append mode and the draft are reset, the message is shown and Find is clicked to
            // reload the grid. On a failed result or an exception, BubbleEvent is set to false so
            // the triggering event stops, and the message is shown.
            CreateBillDraft CBD = new CreateBillDraft();
            CBD.Draft = oBillDraft;
            CBD.SBOCompany = SBOCompany;
            try
            {
                BOResult result = CBD.HandleDraft();
                
                if (result.Value)
                {
                    AddBill = false;
                    oBillDraft = null;
                    SBOApp.MessageBox(result.Message);
                    this.CurrentForm.Items.Item("Find").Click();
                    // The total is set to 0 after the reload Find has run.
                    CurrentForm.DataSources.UserDataSources.Item("sum").Value = "0";
                }
                else
                {
                    SBOApp.MessageBox(result.Message);
                    BubbleEvent = false;
                }
            }
            catch (Exception ex)
            {
                BubbleEvent = false;
                SBOApp.MessageBox(ex.Message);
            }
        }
        /// <summary>
        /// 反选
        /// </summary>
        private void ChooseAbOrder()
        {
            // Inverts every row's tick, then runs UIChanged per row so the draft and total follow.
            // A row of another partner is reset to "N" by UIChanged with its own message. The form
            // is put in update mode once any row changes.
            SAPbouiCOM.Grid grd = CurrentForm.Items.Item("Grid").Specific;
            for (int i = 0; i < grd.Rows.Count; i++)
            {
                if (grd.DataTable.GetValue("Choose", i)=="N")
                {
                    grd.DataTable.SetValue("Choose", i, "Y");
                    this.UIChanged("Grid", "Choose", GetGridRow(grd, i));
                    if (CurrentForm.Mode != BoFormMode.fm_UPDATE_MODE)
                        CurrentForm.Mode = BoFormMode.fm_UPDATE_MODE;
                }
                else
                {
                    grd.DataTable.SetValue("Choose", i, "N");
                    this.UIChanged("Grid", "Choose", GetGridRow(grd, i));
                    if (CurrentForm.Mode != BoFormMode.fm_UPDATE_MODE)
                        CurrentForm.Mode = BoFormMode.fm_UPDATE_MODE;
                }
            }
        }
        /// <summary>
        /// 选择所有或取消所有
        /// </summary>
        /// <param name="IsAll"></param>
        private void ChooseOrder(bool IsAll)
        {
            // IsAll true ticks the unticked rows and false unticks the ticked ones. Rows already
            // in the target state are skipped, so Sum is never applied twice to the same row.
            SAPbouiCOM.Grid grd = CurrentForm.Items.Item("Grid").Specific;
            for (int i = 0; i < grd.Rows.Count; i++)
            {
                if (IsAll)
                {
                    if (grd.DataTable.GetValue("Choose", i) == "N")
                    {
                        grd.DataTable.SetValue("Choose", i, "Y");
                        this.UIChanged("Grid", "Choose", GetGridRow(grd, i));
                        if (CurrentForm.Mode != BoFormMode.fm_UPDATE_MODE)
                            CurrentForm.Mode = BoFormMode.fm_UPDATE_MODE;
                    }
                }
                if (!IsAll)
                {
                    if (grd.DataTable.GetValue("Choose", i) == "Y")
                    {
                        grd.DataTable.SetValue("Choose", i, "N");
                        this.UIChanged("Grid", "Choose", GetGridRow(grd, i));
                        if (CurrentForm.Mode != BoFormMode.fm_UPDATE_MODE)
                            CurrentForm.Mode = BoFormMode.fm_UPDATE_MODE;
                    }
                }
            }
        }
        /// <summary>
        /// Linear search for the grid row showing a data table row. Example: if grid row 2 shows
        /// data table row 0, GetGridRow(grd, 0) returns 2. When no grid row maps to dtRow, dtRow
        /// itself is returned.
        /// </summary>
        private int GetGridRow(SAPbouiCOM.Grid grd, int dtRow)
        {
            for (int r = 0; r < grd.Rows.Count; r++)
            {
                if (grd.GetDataTableRowIndex(r) == dtRow)
                    return r;
            }
            return dtRow;
        }
        #endregion
    }
}
