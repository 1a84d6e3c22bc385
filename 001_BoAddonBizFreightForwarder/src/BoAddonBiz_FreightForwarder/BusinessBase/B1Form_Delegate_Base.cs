/*
 * Supplies the shared behaviour of a family of SAP Business One add-on document forms, where
 * derived classes name the user tables and object codes and this base fills, checks and configures
 * the form's DB data sources. The constructor attaches item, choose-from-list, form-data and menu
 * handlers, and the add-mode switch stamps operator, date, user sign, salesperson and default
 * combo values. Form settings decide which items are enabled in new, find and browse mode, with
 * browse mode split by a status letter. A document can be built from a quotation form or from
 * sales orders ticked in a list form: each path takes the next key from ONNM, copies header and
 * detail rows, recalculates sums and requests a serial number. Combobox field maps are read from
 * the form XML on first use and cached per instance.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.Xml;
using SAPbouiCOM;
using SAPbobsCOM;
using SAPBoAddon;
using B1Assistant = SAPBoAddon.B1Assistant;
using B1AddonBase = SAPBoAddon.B1AddonBase;

namespace BoAddonBiz_FreightForwarder.BusinessBase
{
    internal abstract partial class B1Form_Delegate_Base : B1Form
    {
        #region 构造函数
        /// <summary>
        /// Subscribes four handlers once per instance; a derived form that also subscribes to the
        /// same events gets both handlers called.
        /// </summary>
        public B1Form_Delegate_Base()
        {
            this.frm_ItemEvent += new IB1FormEvents.B1ItemEventEventHandler(B1Form_Delegate_Base_frm_ItemEvent);
            this.frm_ChooseFormListEvent += new IB1FormEvents.B1ChooseFormListEventEventHandler(B1Form_Delegate_Base_frm_ChooseFormListEvent);
            this.frm_FormDataEvent += new IB1FormEvents.B1FormDataEventEventHandler(B1Form_Delegate_Base_frm_FormDataEvent);
            this.frm_MenuEvent += new IB1FormEvents.B1MenuEventEventHandler(B1Form_Delegate_Base_frm_MenuEvent);
        }
        #endregion
        #region 业务表ID
        #region 委托单

        // 主表
        protected abstract string PELVIVIO_ODLG { get; }
        // 明细表
        protected abstract string PELVIVIO_DLG1 { get; }
        // 公司信息
        protected abstract string PELVIVIO_DLG2 { get; }
        // 附加信息
        protected abstract string PELVIVIO_DLG3 { get; }
        // 费用
        protected abstract string PELVIVIO_DLG4 { get; }

        #endregion
        #region 报价单

        // 主表
        protected abstract string PELVIVIO_OQOT { get; }
        // 明细表
        protected abstract string PELVIVIO_QOT3 { get; }

        #endregion
        #region 销售订单

        // 主表
        protected abstract string PELVIVIO_OSOD { get; }
        // 明细表
        protected abstract string PELVIVIO_SOD1 { get; }
        // 公司信息
        protected abstract string PELVIVIO_SOD2 { get; }
        // 附加信息
        protected abstract string PELVIVIO_SOD3 { get; }

        #endregion
        #endregion

        #region ComboBox项说明字段

        /// <summary>
        /// ComboBox的UID[委托单]
        /// </summary>
        private Dictionary<string, string> _Cargo_ComboBoxUID_Field = null;
        /// <summary>
        /// Maps each combobox item UID to the column alias it is bound to in the PELVIVIO_DLG1
        /// table. The map is built on the first read and then reused, so comboboxes added to the
        /// form later are not picked up.
        /// </summary>
        protected Dictionary<string, string> Cargo_ComboBoxUID_Field
        {
            get
            {
                // CurrentForm must already be loaded on the first read, because the map is built
                // from its XML.
                if (_Cargo_ComboBoxUID_Field == null)
                {
                    _Cargo_ComboBoxUID_Field = new Dictionary<string, string>();
                    XmlDocument xrform = new XmlDocument();
                    xrform.LoadXml(CurrentForm.GetAsXML());

                    // Type '113' is the UI API code for a combo box. Because the XPath starts with
                    // //, it searches the whole document from its root, and ChildNodes[1] only has
                    // to exist. The path goes item/specific/databind, so the item's uid is two
                    // levels above the matched databind node.
                    foreach (XmlNode paraNode in xrform.ChildNodes[1].SelectNodes("//item[@type='113']/specific/databind[@table='" + this.PELVIVIO_DLG1 + "']"))
                    {
                        string uid = paraNode.ParentNode.ParentNode.Attributes["uid"].Value;
                        string name = paraNode.Attributes["alias"].Value;
                        // Dictionary.Add throws if two comboboxes share a UID, which leaves the
                        // cache half-filled but no longer null, so the next read returns it as is.
                        _Cargo_ComboBoxUID_Field.Add(uid, name);
                    }
                }
                return _Cargo_ComboBoxUID_Field;
            }
        }

        /// <summary>
        /// Same lazy cache as the cargo map, but for comboboxes bound to the header table
        /// PELVIVIO_ODLG. ComboBox_Main_Initial and ComboBox_Main_SelectDefault take it as their
        /// item-to-field map.
        /// </summary>
        private Dictionary<string, string> _Delegate_ComboBoxUID_Field = null;
        /// <summary>
        /// ComboBox的UID[销售委托单]
        /// </summary>
        protected Dictionary<string, string> Delegate_ComboBoxUID_Field
        {
            get
            {
                if (_Delegate_ComboBoxUID_Field == null)
                {
                    _Delegate_ComboBoxUID_Field = new Dictionary<string, string>();
                    XmlDocument xrform = new XmlDocument();
                    xrform.LoadXml(CurrentForm.GetAsXML());

                    foreach (XmlNode paraNode in xrform.ChildNodes[1].SelectNodes("//item[@type='113']/specific/databind[@table='" + this.PELVIVIO_ODLG + "']"))
                    {
                        string uid = paraNode.ParentNode.ParentNode.Attributes["uid"].Value;
                        string name = paraNode.Attributes["alias"].Value;
                        _Delegate_ComboBoxUID_Field.Add(uid, name);
                    }
                }
                return _Delegate_ComboBoxUID_Field;
            }
        }

        #endregion

        // 委托单货物信息求和Item
        protected readonly string[] CargoInfoSumItem = new string[] { "cargo_6", "cargo_8", "cargo_10", "cargo_12", "cargo_40", "cargo_24" };

        /// <summary>
        /// The members below are supplied by each derived form. SumMapping is passed straight to
        /// Utils.MaterialSum, TargetObject is written into the list form's "Target" data source,
        /// and SourceSalesOrderObject becomes U_BaseType of documents built from sales orders.
        /// </summary>
        protected abstract string BusinessType { get; }

        protected abstract string TargetObject { get; }

        protected abstract string SourceSalesOrderObject { get; }

        protected abstract string SourceQuoteObject { get; }

        protected abstract string[] SumMapping { get; }

        /// <summary>
        /// Three zero-based row counters, one each for cargo, company and file detail rows. They
        /// start at the first row and are protected so derived code can move them.
        /// </summary>
        protected int CargoCurrentOffset = 0;

        protected int CompanyCurrentOffset = 0;

        protected int FileCurrentOffset = 0;

        #region 重载Base派生类行为方法

        /// <summary>
        /// 数据一致性检验,通过BeforeComFormDataAdd/U事件调用，有判断消息提示
        /// </summary>
        /// <returns>返回True:校验通过，返回False:校验未通过</returns>
        protected override bool BeforeSaveCheckFormData()
        {
            //// 业务伙伴内容检查：客户代码和客户名称
            return Utils.CheckBusinessPartner(SBOApp, this.CurrentForm, this.PELVIVIO_ODLG, "U_CardName");
        }

        /// <summary>
        /// 窗体编辑模式切换动作
        /// </summary>
        /// <param name="frmEditMode">窗体编辑模式</param>
        protected override void FormEditModeChange(frmItemEditMode frmEditMode)
        {
            // Only add mode gets the extra setup. The row counters below are refreshed in every
            // mode.
            switch (frmEditMode)
            {
                case frmItemEditMode.fe_AddMode:
                    // All header values here are written at the data source's current Offset.
                    DBDataSource dbDS_ODLG = CurrentForm.DataSources.DBDataSources.Item(this.PELVIVIO_ODLG);
                    // 新增操作模式下绑定Addon操作员信息
                    string Operator = Utils.GetCurrentUser().Operator;
                    // The operator name comes from the add-on's current user, and SelectShowEmpId
                    // takes that same value, so both are set from one lookup.
                    dbDS_ODLG.SetValue("U_Operator", dbDS_ODLG.Offset, Operator);
                    Utils.SelectShowEmpId(dbDS_ODLG, Operator, true);
                    dbDS_ODLG.SetValue("U_DocDate", dbDS_ODLG.Offset, DateTime.Now.ToString("yyyyMMdd"));
                    // UserSign is stored as the company's numeric user signature rendered as text.
                    dbDS_ODLG.SetValue("UserSign", dbDS_ODLG.Offset, SBOCompany.UserSignature.ToString());

                    // The defaults below are set after the empty matrix line is added, so that
                    // line exists when the cargo combobox defaults are applied to PELVIVIO_DLG1.
                    this.Matrix_AutoAddLine();

                    GetSlpName();   //获取销售人员

                    this.ComboBox_SelectDefault();
                    break;
            }
            // Passes offset 0 together with a pair of label items for each of the DLG1, DLG2 and
            // DLG4 detail sources, so the three counters are reset to the first row on every mode
            // change.
            Utils.ShowDBDSNum(this.CurrentForm, this.PELVIVIO_DLG1, 0, "CargoLine", "CargoTal");
            Utils.ShowDBDSNum(this.CurrentForm, this.PELVIVIO_DLG2, 0, "ComLine", "ComTal");
            Utils.ShowDBDSNum(this.CurrentForm, this.PELVIVIO_DLG4, 0, "FileLine", "FileTal");
        }

        /// <summary>
        /// 窗体信息定义
        /// </summary>
        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            // With this flag set, the next document number is fetched for the object when a new
            // record is started.
            FormSetting.AutoGetObjectNextNumber = true;

            // 浏览时可用的按钮名称集合
            string[] itemNames_Buttons = new string[] { "CaPrevious", "CargoNext", "CarSurvey", "CoPrevious"
                                                            , "ComNext" , "ComSurvey" , "FlPrevious", "FileNext",  "FleSurvey"
                                                            , "btn_Send" , "btn_copyto" };
            // 新增模式下不可用的Items名称集合
            string[] itemNames_New_Disable = new string[] { "3", "7", "1000005", "35" };

            #region 配置FormEditMode
            // In new mode every item of the form XML except the listed ones is enabled, and the
            // listed ones are disabled.
            FormSetting.FormModeSetting.itmNewModeEnable = Utils.GetFormItems(FormSetting.FormXmlDocument, true, itemNames_New_Disable);
            // Item "7" is also the status item named below, so it cannot be edited while a new
            // document is being entered.
            FormSetting.FormModeSetting.itmNewModeDisable = itemNames_New_Disable;

            FormSetting.FormModeSetting.StatusItemUID = "7";
            #endregion

            #region 配置FormBrowseMode
            // Every form item except the eleven navigation and action buttons. The copy keeps a
            // separate array for the browse settings that share it.
            string[] itemNames_BrowseMode_SOORDR = Utils.GetFormItems(FormSetting.FormXmlDocument, true, itemNames_Buttons);
            string[] itemNames_BrowseMode_SOPEN = new string[itemNames_BrowseMode_SOORDR.Length];
            itemNames_BrowseMode_SOORDR.CopyTo(itemNames_BrowseMode_SOPEN, 0);

            // Every item except "3", "1000005", "35" and "199". Its copy is the enable list for
            // status "P", so under "P" those four items stay disabled and everything else can be
            // edited.
            string[] itemNames_BrowseMode_SOPEN_Enable = Utils.GetFormItems(FormSetting.FormXmlDocument, true, new string[] { "3", "1000005", "35", "199" });
            string[] itemNames_BrowseMode_SOPEN_Disable = new string[itemNames_BrowseMode_SOPEN_Enable.Length];
            itemNames_BrowseMode_SOPEN_Enable.CopyTo(itemNames_BrowseMode_SOPEN_Disable, 0);

            // One entry is added per status letter. In browse mode the setting whose Status
            // matches the value in the status item is the one applied.
            BrowseModeSetting BrowseModeDefine = null;

            // 已发布状态
            BrowseModeDefine = FormSetting.FormModeSetting.BrowseModeSettingList.Add();
            BrowseModeDefine.Status = "P";
            BrowseModeDefine.itmBrowseModeDisable = new string[] { "3", "1000005", "35", "199" };
            BrowseModeDefine.itmBrowseModeEnable = itemNames_BrowseMode_SOPEN_Disable;

            // 已审核状态
            BrowseModeDefine = FormSetting.FormModeSetting.BrowseModeSettingList.Add();
            BrowseModeDefine.Status = "A";
            // Statuses "A", "R", "C" and "D" share one list that disables everything except the
            // buttons, so those records can only be navigated, surveyed, sent or copied.
            BrowseModeDefine.itmBrowseModeDisable = itemNames_BrowseMode_SOPEN;

            // 审核中状态
            BrowseModeDefine = FormSetting.FormModeSetting.BrowseModeSettingList.Add();
            BrowseModeDefine.Status = "R";
            BrowseModeDefine.itmBrowseModeDisable = itemNames_BrowseMode_SOPEN;

            // 已取消状态
            BrowseModeDefine = FormSetting.FormModeSetting.BrowseModeSettingList.Add();
            BrowseModeDefine.Status = "C";
            BrowseModeDefine.itmBrowseModeDisable = itemNames_BrowseMode_SOPEN;

            // 草稿状态
            BrowseModeDefine = FormSetting.FormModeSetting.BrowseModeSettingList.Add();
            BrowseModeDefine.Status = "D";
            BrowseModeDefine.itmBrowseModeDisable = itemNames_BrowseMode_SOPEN;
            #endregion

            #region 配置FormFindMode
            // Find mode enables every item in the form XML, with nothing excluded.
            FormSetting.FormModeSetting.itmFindModeEnable = Utils.GetFormItems(FormSetting.FormXmlDocument, true);
            #endregion
        }

        #endregion

        #region 私有方法

        /// <summary>
        /// 菜单事件：复制单据后清空报价单号与费用
        /// </summary>
        private void B1Form_Delegate_Base_frm_MenuEvent(B1AddonBase.B1MenuEvent pVal, ref bool BubbleEvent)
        {
            // Runs only after menu 1287 has finished, so the new copy already holds the duplicated
            // values. It then blanks the header's U_PriceSheetNo on row 0 and empties every row of
            // the DLG4 data source.
            if (!pVal.BeforeAction && pVal.MenuUID == "1287")
            {
                this.CurrentForm.DataSources.DBDataSources.Item(this.PELVIVIO_ODLG).SetValue("U_PriceSheetNo", 0, "");
                this.CurrentForm.DataSources.DBDataSources.Item(this.PELVIVIO_DLG4).Clear();
            }
        }

        /// <summary>
        /// 点击【转销售单】的代码（创建一个或多个订单，公用销售订单业务ID）
        /// </summary>
        /// <param name="fatherFormUID"></param>
        private void CreateNewFromQuote(string fatherFormUID)
        {
            // Reads the next AutoKey for the object whose code equals the form's TypeEx and writes
            // it as DocEntry on row 0 before any copying. The UPDLOCK hint asks SQL Server for an
            // update lock on the ONNM row while the read runs.
            Recordset oRS = (Recordset)SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            string sql = string.Format("select AutoKey from ONNM WITH(UPDLOCK) where ObjectCode = '{0}'", CurrentForm.TypeEx);
            oRS.DoQuery(sql);
            CurrentForm.DataSources.DBDataSources.Item(this.PELVIVIO_ODLG).SetValue("DocEntry", 0, oRS.Fields.Item("AutoKey").Value.ToString());

            // fatherFormUID must name a form that is still open, because the quotation values are
            // read from its data sources.
            SAPbouiCOM.Form fatherForm = SBOApp.Forms.Item(fatherFormUID);

            #region 销售委托单主表
            // U_Status and U_SerialNum go in the removal list, so a new document does not start
            // with the quotation's status or number. The back-column map gives the quotation's
            // DocEntry as U_BaseEntry and its U_SerialNum as both U_BaseSerial and U_PriceSheetNo.
            List<string> target_removedCol = new List<string>();
            target_removedCol.Add("U_Status");
            target_removedCol.Add("U_SerialNum");

            Dictionary<string, string> source_backCol = new Dictionary<string, string>();
            source_backCol.Add("U_BaseEntry", "DocEntry");
            source_backCol.Add("U_BaseSerial", "U_SerialNum");
            source_backCol.Add("U_PriceSheetNo", "U_SerialNum");

            Utils.CopyDBDS(fatherForm.DataSources.DBDataSources.Item(this.PELVIVIO_OQOT)
                , CurrentForm.DataSources.DBDataSources.Item(this.PELVIVIO_ODLG), null, target_removedCol, source_backCol, true);

            // 货物信息
            Utils.CopyDBDS(fatherForm.DataSources.DBDataSources.Item(this.PELVIVIO_QOT3), CurrentForm.DataSources.DBDataSources.Item(this.PELVIVIO_DLG1), null, null, null, false);

            // 判断服务类型是否为空
            foreach (DBDataSource item in CurrentForm.DataSources.DBDataSources)
            {
                // The service table is copied only when this form has a data source whose table
                // name ends with DLG5. Forms without one skip it, and the loop stops at the first
                // match.
                if (item.TableName.EndsWith("DLG5"))
                {
                    // 服务信息
                    Utils.CopyDBDS(fatherForm.DataSources.DBDataSources.Item("@PELVIVIO_SE_QOT8"), CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_SE_DLG5"), null, null, null, false);

                    break;
                }
            }

            #endregion

            // 进行计算未选择的税金和税费
            Utils.MaterialSum(CurrentForm, this.PELVIVIO_ODLG, this.PELVIVIO_DLG1, this.SumMapping);

            // This runs after MaterialSum, so U_BaseEntry (row 0 of the quotation) and U_BaseType
            // (the quotation form's TypeEx) hold their final values whatever the header copy put
            // there.
            CurrentForm.DataSources.DBDataSources.Item(this.PELVIVIO_ODLG).SetValue("U_BaseEntry", 0, fatherForm.DataSources.DBDataSources.Item(this.PELVIVIO_OQOT).GetValue("DocEntry", 0));
            CurrentForm.DataSources.DBDataSources.Item(this.PELVIVIO_ODLG).SetValue("U_BaseType", 0, fatherForm.TypeEx);

            //已复制，不能点击了
            B1Assistant.Item.SetEnabled(this.CurrentForm, this.FormSetting.FormModeSetting.itmNewModeDisable, false);

            //获取自编号
            SerialNumber.GetInstance().GetSerialNumberByProc(CurrentForm);
        }

        // 创建一个或多个订单，公用销售订单业务ID
        private void CreateNewFromSalesOrderList(string fatherFormUID)
        {
            // Writes the current AutoKey as DocEntry right away, even when no order is ticked
            // later on.
            Recordset oRS = (Recordset)SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            string sql = string.Format("select AutoKey from ONNM WITH(UPDLOCK) where ObjectCode = '{0}'", CurrentForm.TypeEx);
            oRS.DoQuery(sql);
            CurrentForm.DataSources.DBDataSources.Item(this.PELVIVIO_ODLG).SetValue("DocEntry", 0, oRS.Fields.Item("AutoKey").Value.ToString());

            SAPbouiCOM.Form fatherForm = SBOApp.Forms.Item(fatherFormUID);
            // Column 0 of the list grid is the "Y"/"N" checkbox, and columns 1 and 2 hold the
            // order's DocEntry and serial, trimmed. For example, ticking the rows for orders 5 and
            // 9 gives docEntryList ["5","9"], which later becomes U_BaseEntry "5,9".
            fatherForm.DataSources.UserDataSources.Item("SODEntry");
            SAPbouiCOM.Grid gridTmp = fatherForm.Items.Item("Grid").Specific;

            List<string> docEntryList = new List<string>();
            List<string> docSerialList = new List<string>();
            for (int row = 0; row < gridTmp.DataTable.Rows.Count; row++)
            {
                dynamic isSelect = gridTmp.DataTable.Columns.Item(0).Cells.Item(row).Value;
                if (isSelect.ToString() == "Y")
                {
                    docEntryList.Add(gridTmp.DataTable.Columns.Item(1).Cells.Item(row).Value.ToString().Trim());
                    docSerialList.Add(gridTmp.DataTable.Columns.Item(2).Cells.Item(row).Value.ToString().Trim());
                }
            }

            // With no row ticked nothing is copied and no message appears. Only DocEntry has been
            // changed.
            if (docEntryList.Count > 0)
            {
                try
                {
                    DBDataSource bDsOSOD = CurrentForm.DataSources.DBDataSources.Item(this.PELVIVIO_OSOD);
                    DBDataSource bDsSOD1 = CurrentForm.DataSources.DBDataSources.Item(this.PELVIVIO_SOD1);
                    DBDataSource bDsSOD2 = CurrentForm.DataSources.DBDataSources.Item(this.PELVIVIO_SOD2);
                    DBDataSource bDsSOD3 = CurrentForm.DataSources.DBDataSources.Item(this.PELVIVIO_SOD3);
                    DBDataSource bDsSOD6 = null;

                    DBDataSource aDsODLG = CurrentForm.DataSources.DBDataSources.Item(this.PELVIVIO_ODLG);
                    DBDataSource aDsDLG1 = CurrentForm.DataSources.DBDataSources.Item(this.PELVIVIO_DLG1);
                    DBDataSource aDsDLG2 = CurrentForm.DataSources.DBDataSources.Item(this.PELVIVIO_DLG2);
                    DBDataSource aDsDLG3 = CurrentForm.DataSources.DBDataSources.Item(this.PELVIVIO_DLG3);
                    DBDataSource aDsDLG5 = null;

                    // The service sources are looked up only when the form has a table ending in
                    // DLG5. Otherwise both stay null and the service copies below are skipped.
                    foreach (DBDataSource item in CurrentForm.DataSources.DBDataSources)
                    {
                        if (item.TableName.EndsWith("DLG5"))
                        {
                            bDsSOD6 = CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_SE_SOD6");
                            aDsDLG5 = CurrentForm.DataSources.DBDataSources.Item("@PELVIVIO_SE_DLG5");
                        }
                    }

                    // The header source is queried while the condition list holds only the first
                    // selected DocEntry, so the header is copied from the first order alone. The
                    // detail sources are queried after all conditions are added.
                    SAPbouiCOM.Conditions conditions = new SAPbouiCOM.Conditions();
                    SAPbouiCOM.Condition condition = conditions.Add();
                    condition.Alias = "DocEntry";
                    condition.CondVal = docEntryList[0];
                    condition.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL;
                    bDsOSOD.Query(conditions);
                    // A condition's Relationship links it to the next one, so each gets cr_OR and
                    // the last is reset to cr_NONE. For entries 5 and 9 this builds DocEntry = 5
                    // OR DocEntry = 9.
                    condition.Relationship = SAPbouiCOM.BoConditionRelationship.cr_OR;
                    for (int i = 1; i < docEntryList.Count; i++)
                    {
                        condition = conditions.Add();
                        condition.Alias = "DocEntry";
                        condition.CondVal = docEntryList[i];
                        condition.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL;
                        condition.Relationship = SAPbouiCOM.BoConditionRelationship.cr_OR;
                    }
                    condition.Relationship = SAPbouiCOM.BoConditionRelationship.cr_NONE;

                    bDsSOD1.Query(conditions);
                    bDsSOD2.Query(conditions);
                    bDsSOD3.Query(conditions);

                    if (bDsSOD6 != null)
                    {
                        bDsSOD6.Query(conditions);
                    }

                    // AutoKey is read a second time. This value, and not the one written earlier,
                    // is what supplyColumn passes as DocEntry to every copy below.
                    sql = string.Format("select AutoKey from ONNM WITH(UPDLOCK) where ObjectCode = '{0}'", CurrentForm.TypeEx);
                    oRS.DoQuery(sql);

                    // 主表
                    int nextKey = Convert.ToInt32(oRS.Fields.Item("AutoKey").Value);
                    Dictionary<String, Object> supplyColumn = new Dictionary<String, Object>();
                    supplyColumn.Add("DocEntry", nextKey);
                    List<string> removedColumn = new List<string>();
                    removedColumn.Add("U_Status");
                    removedColumn.Add("U_SerialNum");
                    // The header copy gets the new DocEntry, and U_Status and U_SerialNum are
                    // listed for removal. Detail copies get the same DocEntry and remove nothing.
                    Utils.CopyDBDS(bDsOSOD, aDsODLG, supplyColumn, removedColumn, null, true);
                    this.SBOApp.StatusBar.SetText(string.Format("委托单主表复制成功...")
                        , SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Success);

                    // 货物明细
                    Utils.CopyDBDS(bDsSOD1, aDsDLG1, supplyColumn, null, null, false);
                    this.SBOApp.StatusBar.SetText(string.Format("货物明细子表复制成功...")
                        , SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Success);

                    // 公司信息
                    Utils.CopyDBDS(bDsSOD2, aDsDLG2, supplyColumn, null, null, false);
                    this.SBOApp.StatusBar.SetText(string.Format("公司信息子表复制成功...")
                        , SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Success);

                    // 附加信息
                    Utils.CopyDBDS(bDsSOD3, aDsDLG3, supplyColumn, null, null, false);
                    this.SBOApp.StatusBar.SetText(string.Format("附加信息子表复制成功...")
                        , SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Success);

                    if (bDsSOD6 != null)
                    {
                        // 服务信息
                        Utils.CopyDBDS(bDsSOD6, aDsDLG5, supplyColumn, null, null, false);
                        this.SBOApp.StatusBar.SetText(string.Format("服务子表复制成功...")
                            , SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Success);
                    }
                    // 由于是复制过来的自编号不应该重复，NextKey会自动获取
                    aDsODLG.SetValue("U_SerialNum", aDsODLG.Offset, string.Empty);

                    // 进行计算未选择的税金和税费
                    Utils.MaterialSum(CurrentForm, this.PELVIVIO_ODLG, this.PELVIVIO_DLG1, this.SumMapping);

                    // 主表的信息修改
                    // 日期根据当前系统日期修改
                    CurrentForm.DataSources.DBDataSources.Item(this.PELVIVIO_ODLG).SetValue("U_DocDate", 0, DateTime.Now.ToString("yyyyMMdd"));
                    CurrentForm.DataSources.DBDataSources.Item(this.PELVIVIO_ODLG).SetValue("U_BaseType", 0, this.SourceSalesOrderObject);
                    // Several source orders are stored as comma-joined lists in matching order.
                    // UpdateSourceOrderStatus splits U_BaseEntry on the same comma.
                    CurrentForm.DataSources.DBDataSources.Item(this.PELVIVIO_ODLG).SetValue("U_BaseEntry", 0, string.Join(",", docEntryList));
                    CurrentForm.DataSources.DBDataSources.Item(this.PELVIVIO_ODLG).SetValue("U_BaseSerial", 0, string.Join(",", docSerialList));

                    this.SBOApp.StatusBar.SetText(string.Format("基于业务订单的委托单创建成功！")
                        , SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Success);
                    //已复制，不能点击了
                    B1Assistant.Item.SetEnabled(this.CurrentForm, this.FormSetting.FormModeSetting.itmNewModeDisable, false);

                    // 获取自编号
                    SerialNumber.GetInstance().GetSerialNumberByProc(CurrentForm);
                }
                catch (Exception exp)
                {
                    // Any failure in the copy steps lands here: the message goes to the status bar
                    // and is not rethrown, and rows already copied stay on the form.
                    this.SBOApp.StatusBar.SetText(string.Format("{0},委托单创建失败！", exp.Message)
                        , SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error);
                }
            }
        }

        /// <summary>
        /// 根据操作者的职位确定是销售还是客服单据也进行调整
        /// </summary>
        private void GetSlpName()
        {
            // 添加销售人员信息，根据当前操作者信息进行匹配
            DBDataSource dbDS_ODLG = null;
            dbDS_ODLG = CurrentForm.DataSources.DBDataSources.Item(this.PELVIVIO_ODLG);
            Recordset oRS = (Recordset)SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            // Finds the employee record whose userId equals the current user signature and takes
            // the first row's jobTitle.
            string sql = string.Format("select Top 1 jobTitle from OHEM where userId={0} "
                    , SBOCompany.UserSignature.ToString().Trim());
            oRS.DoQuery(sql);
            // If no employee matches, U_SlpCode keeps whatever value it already had.
            if (oRS.RecordCount > 0)
            {
                string slp = (oRS.Fields.Item("jobTitle").Value).ToString();
                dbDS_ODLG.SetValue("U_SlpCode", dbDS_ODLG.Offset, slp.ToString().Trim());
            }
        }

        /// <summary>
        /// 显示选择销售委托单列表页
        /// </summary>
        /// <param name="oForm"></param>
        private void ShowDelegateListForm(SAPbouiCOM.Form oForm)
        {
            try
            {
                // 需要显示的列设置
                string showColumn = "选择:1;:0;流水号:1;客户编码:1;客户名称:1";
                // 载入表单
                SAPbouiCOM.Form frm = (SAPbouiCOM.Form)B1Assistant.Form.LoadToSBOApplciation(System.Windows.Forms.Application.StartupPath + "\\Form\\PELVIVIO_FF_DelegateListForm.srf", "", true, -1);
                // The current document's DocEntry, read from row 0, is handed to the list form and
                // to the stored procedure. Single quotes are doubled before it goes into the SQL
                // text.
                string seriesSO = oForm.DataSources.DBDataSources.Item(this.PELVIVIO_ODLG).GetValue("DocEntry", 0);
                // 更改不可见
                frm.Freeze(true);
                // These three user data sources carry the caller's context into the list form.
                // fatherUID is what lets a later step find this form again by UniqueID.
                frm.DataSources.UserDataSources.Item("BaseEntry").Value = seriesSO;
                frm.DataSources.UserDataSources.Item("Target").Value = this.TargetObject;
                frm.DataSources.UserDataSources.Item("fatherUID").Value = this.CurrentForm.UniqueID;
                Grid grid = frm.Items.Item("Grid").Specific;
                frm.Items.Item("Grid").Enabled = true;
                DataTable dt = frm.DataSources.DataTables.Add("dt");
                string SQL = string.Format("EXEC [PELVIVIO_SP_FilterDelegate] '{0}','{1}'", seriesSO.Replace("'", "''"), this.PELVIVIO_ODLG);
                dt.ExecuteQuery(SQL);
                grid.DataTable = dt;
                string[] showInfo = showColumn.Split(';');
                // Only as many columns as both lists have are set up. With 5 show entries and 7
                // result columns, len is 5, and columns 5 and 6 are then hidden. With 3 result
                // columns, only the first 3 entries are used.
                int len = showInfo.Length > dt.Columns.Count ? dt.Columns.Count : showInfo.Length;

                for (int i = 0; i < len; i++)
                {
                    string[] col = showInfo[i].Split(':');

                    grid.Columns.Item(i).TitleObject.Caption = col[0];

                    // 第一列为复选框可编辑，其他为只读
                    if (i == 0)
                    {
                        grid.Columns.Item(i).Type = BoGridColumnType.gct_CheckBox;
                        grid.Columns.Item(i).Editable = true;
                    }
                    else
                    {
                        grid.Columns.Item(i).Editable = false;
                    }

                    grid.Columns.Item(i).Visible = col[1] == "1" ? true : false;
                }
                // Columns the show list does not cover are hidden, so extra procedure columns
                // never appear.
                if (len < grid.Columns.Count)
                {
                    for (int i = len; i < grid.Columns.Count; i++)
                    {
                        grid.Columns.Item(i).Visible = false;
                    }
                }
                grid.AutoResizeColumns();
                frm.Freeze(false);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// 根据员工所属部门获取部门名称
        /// </summary>
        private void GetTeamLeaderNameInformation(int empID)
        {
            Recordset oRS = (Recordset)SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            // Looks up the employee's department code and then that department's Name in OUDP. The
            // same recordset is reused for the second query once dept has been read.
            string sql = string.Format("SELECT dept FROM OHEM WHERE empID={0}", empID);
            oRS.DoQuery(sql);

            string groupName = string.Empty;
            if (oRS.RecordCount > 0)
            {
                string dept = oRS.Fields.Item("dept").Value.ToString().Trim();
                if (!string.IsNullOrEmpty(dept))
                {
                    string deptSql = string.Format("SELECT Name FROM OUDP WHERE Code={0}", dept);
                    oRS.DoQuery(deptSql);
                    if (oRS.RecordCount > 0)
                    {
                        groupName = oRS.Fields.Item("Name").Value.ToString().Trim();
                    }
                }
            }

            // U_Groups is always written, so a missing employee, an empty department or an unknown
            // department code clears it to an empty string.
            DBDataSource dbDS_ODLG = this.CurrentForm.DataSources.DBDataSources.Item(this.PELVIVIO_ODLG);
            dbDS_ODLG.SetValue("U_Groups", dbDS_ODLG.Offset, groupName);
        }

        /// <summary>
        /// 根据员工所属部门获取同部门客服
        /// </summary>
        public void GetClientNameInformation(int empID)
        {
            Recordset oRS = (Recordset)SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            // Position is selected but not read here. Only dept is used to narrow the search.
            string sql = string.Format("SELECT Position,dept FROM OHEM WHERE empID={0}", empID);
            oRS.DoQuery(sql);

            string serviceName = string.Empty;
            if (oRS.RecordCount > 0)
            {
                string dept = oRS.Fields.Item("dept").Value.ToString().Trim();
                if (!string.IsNullOrEmpty(dept))
                {
                    Recordset posRS = (Recordset)SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
                    // If several positions carry this name, only the first row's posID is used.
                    posRS.DoQuery("SELECT posID FROM OHPS WHERE name=N'客服' ");
                    if (posRS.RecordCount > 0)
                    {
                        string posID = posRS.Fields.Item("posID").Value.ToString().Trim();
                        Recordset jobRS = (Recordset)SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
                        // Takes the jobTitle from the first returned employee who has that
                        // position in the same department. The row order is whatever the query
                        // returns.
                        string jobSql = string.Format("SELECT jobTitle  FROM OHEM WHERE Position={0} AND dept={1} ", posID, dept);
                        jobRS.DoQuery(jobSql);
                        if (jobRS.RecordCount > 0)
                        {
                            serviceName = jobRS.Fields.Item("jobTitle").Value.ToString().Trim();
                        }
                    }
                }
            }

            // Always written: any failed lookup step clears U_ServiceName instead of leaving the
            // previous value.
            DBDataSource dbDS_ODLG = this.CurrentForm.DataSources.DBDataSources.Item(this.PELVIVIO_ODLG);
            dbDS_ODLG.SetValue("U_ServiceName", dbDS_ODLG.Offset, serviceName);
        }

        /// <summary>
        /// 货物类型与付款方式，初始化Combobox项在进入表单时初始化
        /// </summary>
        private void Combobox_Initialize()
        {
            // One recordset is shared by both fill calls. Reading the two map properties here also
            // builds their caches from the form XML, if that has not already happened.
            Recordset RS = (Recordset)SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            // 货物类型与付款方式，初始化Combobox
            Utils.ComboBox_Cargo_Initial(RS, this.CurrentForm, this.Cargo_ComboBoxUID_Field);
            // 主表
            Utils.ComboBox_Main_Initial(RS, this.CurrentForm, this.Delegate_ComboBoxUID_Field);
            // 业务类型[委托单]，动态绑定
            Utils.InitialItemComboBox(this.SBOCompany, this.CurrentForm.Items.Item("287"), "Code", "Name",
                   "@PELVIVIO_FF_DTYP", "CAST(Code AS INT)", null, null, true, true, true);
        }

        /// <summary>
        /// 选定Combobox的值作为默认值
        /// </summary>
        private void ComboBox_SelectDefault()
        {
            // Freezing stops the form from repainting once per combobox. The finally block thaws
            // it even when a select-default call throws.
            this.CurrentForm.Freeze(true);
            try
            {
                // 从数据源绑定主表的Combobox
                Utils.ComboBox_Main_SelectDefault(this.CurrentForm, this.PELVIVIO_ODLG, this.Delegate_ComboBoxUID_Field);
                // 从数据源绑定货物匹配的Combobox
                Utils.ComboBox_Cargo_SelectDefault(this.CurrentForm, this.Cargo_ComboBoxUID_Field, this.PELVIVIO_DLG1);
                // Refresh is called while the form is still frozen, just before the finally block
                // thaws it.
                this.CurrentForm.Refresh();
            }
            catch (Exception e)
            {
                throw e;
            }
            finally
            {
                this.CurrentForm.Freeze(false);
            }
        }

        /// <summary>
        /// 委托单保存后更新源【销售订单】的单据状态
        /// </summary>
        private void UpdateSourceOrderStatus()
        {
            // Reads DocEntry and U_BaseEntry from row 0 of the header. The status update happens
            // only while the form is in add mode.
            DBDataSource orderDBDataSource = this.CurrentForm.DataSources.DBDataSources.Item(this.PELVIVIO_ODLG);
            string docEntry = orderDBDataSource.GetValue("DocEntry", 0).Trim();


            Recordset oRS = (Recordset)SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            string baseEntryStr = orderDBDataSource.GetValue("U_BaseEntry", 0).Trim();
            // Each comma-separated entry gets its own UPDATE that sets U_Status to 'A' on the
            // matching row of the PELVIVIO_OSOD table. For example, "5,9" runs two updates, while
            // an empty U_BaseEntry splits into one empty element and runs one update with an empty
            // key.
            foreach (string baseEntry in baseEntryStr.Split(','))
            {
                if (CurrentForm.Mode == BoFormMode.fm_ADD_MODE)
                {
                    // 更改订单状态
                    oRS.DoQuery(string.Format("UPDATE T1 SET T1.U_Status = 'A'/*,T1.U_TargetEntry = {0}*/  " +
                        " FROM [" + this.PELVIVIO_OSOD + "] T1 Where T1.DocEntry = '{1}'", docEntry, baseEntry.Replace("'", "''")));
                }

            }
        }
        #endregion

    }
}
