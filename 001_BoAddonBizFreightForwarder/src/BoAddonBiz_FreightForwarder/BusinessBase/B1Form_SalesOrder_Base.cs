/*
 * Gives a sales-order form of an SAP Business One add-on its shared behaviour: it fills defaults
 * when a document is created, controls which items are enabled in each document status, and fills
 * a new order from a quotation. Subclasses supply the names of the header and line data sources
 * through the abstract properties. Every data-source lookup, XPath filter and query in this class
 * is built from those names. Both quotation paths, CopyFrom (data sources re-queried by DocEntry)
 * and CreateNewFromQuote (another open form's data sources), copy the header and cargo lines and
 * then run InitialUnit, Utils.MaterialSum and the serial-number procedure, in that order.
 */
using System;
using System.Collections.Generic;
using SAPBoAddon;
using SAPbobsCOM;
using SAPbouiCOM;
using System.Xml;

namespace BoAddonBiz_FreightForwarder.BusinessBase
{
    public abstract partial class B1Form_SalesOrder_Base : B1Form
    {
        protected int CargoCurrentOffset;
        protected int CompanyCurrentOffset;
        protected int FileCurrentOffset;

        #region abstract Property

        /// <summary>
        /// Table name of the order header DB data source. It is used for defaults, copying,
        /// validation and the header combo-box map, so it must match a data source that exists on
        /// the form.
        /// </summary>
        protected abstract string PELVIVIO_OSOD { get; }

        /// <summary>
        /// Table name of the cargo-line data source. Its bound combo boxes make up
        /// Cargo_ComboBoxUID_Field, and it is the target of copied quotation lines.
        /// </summary>
        protected abstract string PELVIVIO_SOD1 { get; }

        protected abstract string PELVIVIO_SOD2 { get; }

        protected abstract string PELVIVIO_SOD3 { get; }

        protected abstract string PELVIVIO_SOD4 { get; }

        protected abstract string PELVIVIO_SOD5 { get; }

        protected abstract string PELVIVIO_OQOT { get; }

        protected abstract string PELVIVIO_QOT3 { get; }

        protected abstract string PELVIVIO_QOT4 { get; }

        /// <summary>
        /// Value written into the "Target" user data source of the sales-order list form.
        /// </summary>
        protected abstract string TargetObject { get; }

        protected abstract string BaseObject { get; }

        /// <summary>
        /// Passed unchanged to Utils.MaterialSum together with the header and cargo-line table
        /// names after every quotation copy.
        /// </summary>
        protected abstract string[] SumMapping { get; }

        #endregion

        #region 初始化字典，用于保存下拉框UID与字段的对应关系
        /// <summary>
        /// Backing field for the lazy map; it stays null until the first read of
        /// Cargo_ComboBoxUID_Field.
        /// </summary>
        private Dictionary<string, string> _Cargo_ComboBoxUID_Field;
        protected Dictionary<string, string> Cargo_ComboBoxUID_Field
        {
            get
            {
                // The map is built only once from the form XML and then cached, so combo boxes
                // added to the form later are not included.
                if (_Cargo_ComboBoxUID_Field == null)
                {
                    _Cargo_ComboBoxUID_Field = new Dictionary<string, string>();
                    XmlDocument doc = new XmlDocument();
                    doc.LoadXml(CurrentForm.GetAsXML());
                    // Selects every combo-box item (type 113) whose databind table is the
                    // cargo-line table. Because the XPath starts with //, it searches the whole
                    // document and not only below the chosen child node.
                    XmlNodeList nodeList = doc.ChildNodes[1].SelectNodes(string.Format("//item[@type='113']/specific/databind[@table='{0}']", PELVIVIO_SOD1));
                    foreach (XmlNode node in nodeList)
                    {
                        // The matched node is databind, its parent is specific, and the
                        // grandparent is the item element that carries the uid. Dictionary.Add
                        // throws if two items give the same uid.
                        string uid = node.ParentNode.ParentNode.Attributes["uid"].Value;
                        string alias = node.Attributes["alias"].Value;
                        _Cargo_ComboBoxUID_Field.Add(uid, alias);
                    }
                }
                return _Cargo_ComboBoxUID_Field;
            }
        }

        /// <summary>
        /// Same lazy uid-to-alias cache as the cargo map, but built from combo boxes bound to the
        /// header table.
        /// </summary>
        private Dictionary<string, string> _SalesOrder_ComboBoxUID_Field;
        protected Dictionary<string, string> SalesOrder_ComboBoxUID_Field
        {
            get
            {
                if (_SalesOrder_ComboBoxUID_Field == null)
                {
                    _SalesOrder_ComboBoxUID_Field = new Dictionary<string, string>();
                    XmlDocument doc = new XmlDocument();
                    doc.LoadXml(CurrentForm.GetAsXML());
                    XmlNodeList nodeList = doc.ChildNodes[1].SelectNodes(string.Format("//item[@type='113']/specific/databind[@table='{0}']", PELVIVIO_OSOD));
                    foreach (XmlNode node in nodeList)
                    {
                        string uid = node.ParentNode.ParentNode.Attributes["uid"].Value;
                        string alias = node.Attributes["alias"].Value;
                        _SalesOrder_ComboBoxUID_Field.Add(uid, alias);
                    }
                }
                return _SalesOrder_ComboBoxUID_Field;
            }
        }
        #endregion

        //货物总金额、总重量、总体积、总数量、总计重量、总单位运费UID
        protected readonly string[] CargoInfoSumItem = { "cargo_6", "cargo_8", "cargo_10", "cargo_12", "cargo_40", "cargo_24" };
        /// <summary>
        /// Subscribes the item, choose-from-list, form-data and menu handlers once per instance.
        /// Those handlers then drive the private helpers below.
        /// </summary>
        public B1Form_SalesOrder_Base():base()
        {
            frm_ItemEvent += B1Form_SalesOrder_Base_frm_ItemEvent;
            frm_ChooseFormListEvent += B1Form_SalesOrder_Base_frm_ChooseFormListEvent;
            frm_FormDataEvent += B1Form_SalesOrder_Base_frm_FormDataEvent;
            frm_MenuEvent += B1Form_SalesOrder_Base_frm_MenuEvent;
        }

        #region 保存前检查数据合法性
        /// <summary>
        /// The result of the business-partner check on the header's U_CardName field is returned as
        /// it is, and that value is the save check's answer.
        /// </summary>
        protected override bool BeforeSaveCheckFormData()
        {
            return Utils.CheckBusinessPartner(SBOApp, CurrentForm, PELVIVIO_OSOD, "U_CardName");
        }
        #endregion

        #region 设置从表DBDatasource的个数、用户姓名、用户所属部门；其它表头参数的默认值
        /// <summary>
        /// Defaults are written only in add mode. The three line-count displays are refreshed after
        /// every mode change.
        /// </summary>
        protected override void FormEditModeChange(frmItemEditMode frmEditMode)
        {
            switch (frmEditMode)
            {
                case frmItemEditMode.fe_AddMode:
                    {
                        DBDataSource saledatasource = CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OSOD);
                        string CurrentOperator = null;
                        CurrentOperator = Utils.GetCurrentUser().Operator;
                        // Values are written at the data source's current Offset, not at a fixed
                        // row 0, so they land on the row the form is showing.
                        saledatasource.SetValue("U_Operator", saledatasource.Offset, CurrentOperator);
                        Utils.SelectShowEmpId(saledatasource, CurrentOperator, true);
                        // Date fields in a DB data source are set as yyyyMMdd strings; for
                        // example, 5 March of a year is written as that year followed by 0305.
                        saledatasource.SetValue("U_DocDate", saledatasource.Offset, DateTime.Now.ToString("yyyyMMdd"));
                        saledatasource.SetValue("UserSign", saledatasource.Offset, SBOCompany.UserSignature.ToString());
                        Matrix_AutoAddLine();
                        //第一次新建时初始化业务员
                        GetSlpName();
                        ComboBox_SelectDefault();
                        break;
                    }
            }

            // Shows the row count for each of the cargo, company and file line tables in its
            // Line/Tal item pair.
            Utils.ShowDBDSNum(CurrentForm, PELVIVIO_SOD1, 0, "CargoLine", "CargoTal");
            Utils.ShowDBDSNum(CurrentForm, PELVIVIO_SOD2, 0, "ComLine", "ComTal");
            Utils.ShowDBDSNum(CurrentForm, PELVIVIO_SOD5, 0, "FileLine", "FileTal");
        }
        #endregion

        #region 初始化表单服务器
        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            FormSetting.AutoGetObjectNextNumber = true;

            // Item UIDs of buttons and navigation controls that stay usable in a saved document.
            // Item "7" is appended to this list further down.
            string[] GoBtnEnables = { "btn_Send", "139", "1000003", "CaPrevious", "CargoNext", "CarSurvey", "FlPrevious", "FileNext", "FleSurvey" };
            string[] statusEnables = { "3", "7", "35", "1000003", "194" };                         //状态，打开时必须激活的输入框

            // statusEnables is passed to GetFormItems here and is also used directly as the
            // new-mode disable list. Together these decide which items a new document opens with
            // enabled.
            FormSetting.FormModeSetting.itmNewModeEnable = Utils.GetFormItems(FormSetting.FormXmlDocument, true, statusEnables, null);
            FormSetting.FormModeSetting.itmNewModeDisable = statusEnables;
            FormSetting.FormModeSetting.StatusItemUID = "7";

            string[] OkMode = Utils.GetFormItems(FormSetting.FormXmlDocument, true, new string[] { "3", "194", "1000003" }, null);
            // The item list is copied into its own array before it is assigned to the "P" setting,
            // so the two settings do not share one array instance.
            string[] OkMode2 = new string[OkMode.Length];
            OkMode.CopyTo(OkMode2, 0);
            BrowseModeSetting okModeSetting = FormSetting.FormModeSetting.BrowseModeSettingList.Add();
            okModeSetting.Status = "P";
            okModeSetting.itmBrowseModeDisable = new[] { "3", "35", "194", "1000003" };
            okModeSetting.itmBrowseModeEnable = OkMode2;

            //修改
            BrowseModeSetting updateModeSetting = FormSetting.FormModeSetting.BrowseModeSettingList.Add();
            // In status "A" only the status item "7" is explicitly enabled. The disable list is
            // derived below.
            updateModeSetting.Status = "A";
            updateModeSetting.itmBrowseModeEnable = new[] { "7" };

            // The status item "7" is added to the navigation buttons, giving the set kept out of
            // what is disabled in update, "C" and "D" states.
            string[] updateMode = new string[GoBtnEnables.Length + 1];
            GoBtnEnables.CopyTo(updateMode, 0);
            updateMode[updateMode.Length - 1] = "7";
            // The same updateMode array also feeds the "C" and "D" settings, so changing it
            // changes all three statuses.
            updateModeSetting.itmBrowseModeDisable = Utils.GetFormItems(FormSetting.FormXmlDocument, true, updateMode, null);

            //删除
            BrowseModeSetting removeModeSetting = FormSetting.FormModeSetting.BrowseModeSettingList.Add();
            removeModeSetting.Status = "R";
            // Status "R" uses the navigation list without "7" and without "1000003".
            removeModeSetting.itmBrowseModeDisable = Utils.GetFormItems(FormSetting.FormXmlDocument, true, new string[] { "btn_Send", "139", "CaPrevious", "CargoNext", "CarSurvey", "FlPrevious", "FileNext", "FleSurvey" }, null);

            BrowseModeSetting addUpModeSetting = FormSetting.FormModeSetting.BrowseModeSettingList.Add();
            addUpModeSetting.Status = "C";
            addUpModeSetting.itmBrowseModeDisable = Utils.GetFormItems(FormSetting.FormXmlDocument, true, updateMode, null);

            BrowseModeSetting findModeSetting = FormSetting.FormModeSetting.BrowseModeSettingList.Add();
            findModeSetting.Status = "D";
            findModeSetting.itmBrowseModeDisable = Utils.GetFormItems(FormSetting.FormXmlDocument, true, updateMode, null);

            // Find mode enables every item returned for the form plus the statusEnables items
            // appended at the end.
            var items = Utils.GetFormItems(FormSetting.FormXmlDocument, true, null, null);
            string[] ary3 = new string[items.Length + statusEnables.Length];
            items.CopyTo(ary3, 0);
            statusEnables.CopyTo(ary3, items.Length);
            FormSetting.FormModeSetting.itmFindModeEnable = ary3;
        }
        #endregion

        #region 菜单事件
        private void B1Form_SalesOrder_Base_frm_MenuEvent(SAPBoAddon.B1AddonBase.B1MenuEvent pVal, ref bool BubbleEvent)
        {
            if (pVal.BeforeAction)
            {
                switch (pVal.MenuUID)
                {
                    // Before-action "1292" returns at once and leaves BubbleEvent unchanged, so
                    // the platform's own handling goes ahead.
                    case "1292": //添加行
                        return;
                }
            }
            else
            {
                switch (pVal.MenuUID)
                {
                    case "1287":
                        {
                            //复制时清空报价单号
                            CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OSOD).SetValue("U_PriceSheetNo", 0, "");
                            CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_SOD5).Clear();
                            break;
                        }
                }
            }
        }
        #endregion

        #region 复制
        private void CopyFrom(SAPBoAddon.B1AddonBase.B1ChooseFormList pVal)
        {
            // Only row 0 of the chosen-object table is read, so when more than one quotation is
            // chosen only the first is copied.
            var escDocEntry = ((SAPbouiCOM.DataTable)pVal.SelectedObjects).GetValue("DocEntry", 0).ToString();
            DBDataSource osod = CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OSOD);
            DBDataSource sod1 = CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_SOD1);
            DBDataSource oqot = CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OQOT);
            DBDataSource qot3 = CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_QOT3);

            SAPbouiCOM.Conditions conditions = new SAPbouiCOM.Conditions();
            SAPbouiCOM.Condition condition = conditions.Add();
            condition.Alias = "DocEntry";
            condition.CondVal = escDocEntry;
            condition.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL;
            // The same DocEntry condition loads both the quotation header and its cargo lines into
            // this form's own quotation data sources.
            oqot.Query(conditions);
            qot3.Query(conditions);
            // The order's own DocEntry is read before copying and then forced onto the copied
            // header and lines, so they keep the order's key instead of the quotation's.
            string orderEntry = CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OSOD).GetValue("DocEntry", 0).Trim();
            Dictionary<string, object> hardMapping = new Dictionary<string, object>();
            hardMapping.Add("DocEntry", orderEntry);
            // DocNum receives the same value as DocEntry.
            hardMapping.Add("DocNum", orderEntry);
            // Fixed header values, and the order's own period and series, replace the quotation's
            // system fields so the copied row looks like a fresh, open, non-cancelled order of
            // this form's object type.
            hardMapping.Add("Period", osod.GetValue("Period", 0).Trim());
            hardMapping.Add("Instance", 0);
            hardMapping.Add("Series", osod.GetValue("Series", 0).Trim());
            hardMapping.Add("Handwrtten", "N");
            hardMapping.Add("Canceled", "N");
            hardMapping.Add("Object", CurrentForm.TypeEx);
            hardMapping.Add("LogInst", "");
            hardMapping.Add("UserSign", SBOCompany.UserSignature);
            hardMapping.Add("Transfered", "N");
            hardMapping.Add("Status", "O");
            hardMapping.Add("CreateDate", DateTime.UtcNow.ToString("yyyyMMdd"));
            // Hours and minutes are joined and parsed as an integer; for example, 14:05 UTC
            // becomes 1405 and 09:30 becomes 930.
            hardMapping.Add("CreateTime", Convert.ToInt32(DateTime.UtcNow.ToString("HHmm")));
            hardMapping.Add("DataSource", "I");
            // The quotation's U_Status and U_SerialNum are listed here, and the serial number is
            // produced again at the end of the copy.
            List<string> escFieldMapping = new List<string>();
            escFieldMapping.Add("U_Status");
            escFieldMapping.Add("U_SerialNum");
            Utils.CopyDBDS(oqot, osod, hardMapping, escFieldMapping, null, true);

            //明细数据
            Dictionary<string, object> MatrixhardMapping = new Dictionary<string, object>();
            // Each copied cargo line takes the order's DocEntry and this form's object type.
            MatrixhardMapping.Add("DocEntry", orderEntry);
            MatrixhardMapping.Add("Object", CurrentForm.TypeEx);
            Utils.CopyDBDS(qot3, sod1, MatrixhardMapping, null, null, false);
            //初始化单位
            InitialUnit();
            Utils.MaterialSum(CurrentForm, PELVIVIO_OSOD, PELVIVIO_SOD1, SumMapping);
            SerialNumber.GetInstance().GetSerialNumberByProc(CurrentForm);
        }
        #endregion

        /// <summary>
        /// For each field bound to a cargo-line combo box, writes a default unit into the field of
        /// the same name on the header data source at its current offset. Aliases not listed in the
        /// switch are skipped.
        /// </summary>
        private void InitialUnit()
        {
            string NoUnitName = string.Empty;
            string WeightUnitName = string.Empty;//重量单位
            DBDataSource SalseOrder = CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OSOD);
            foreach (KeyValuePair<string, string> child in Cargo_ComboBoxUID_Field)
            {
                switch (child.Value)
                {
                    //数量单位
                    case "U_QuantityUnit":
                        {
                            // The default is looked up in @PELVIVIO_FF_OPRI filtered to U_Type
                            // 'Number'. Each unit type uses its own filter.
                            NoUnitName = Utils.ComboBox_SelectDefault("Code", "Name", "@PELVIVIO_FF_OPRI", string.Empty, "U_Type = 'Number'");
                            SalseOrder.SetValue(child.Value, SalseOrder.Offset, NoUnitName);
                            break;
                        }

                    //毛重单位
                    case "U_GrossWeightUnit":
                    //收费重量单位
                    case "U_BillingWeightUnit":
                        {
                            // The weight default is queried at most once per call and reused for
                            // both gross and billing weight.
                            if (string.IsNullOrEmpty(WeightUnitName))
                            {
                                WeightUnitName = Utils.ComboBox_SelectDefault("Code", "Name", "@PELVIVIO_FF_OPRI", string.Empty, "U_Type = 'Weight'");
                            }
                            NoUnitName = WeightUnitName;
                            SalseOrder.SetValue(child.Value, SalseOrder.Offset, NoUnitName);
                            break;
                        }

                    //体积单位
                    case "U_VolumeUnit":
                        {
                            NoUnitName = Utils.ComboBox_SelectDefault("Code", "Name", "@PELVIVIO_FF_OPRI", string.Empty, "U_Type = 'Volume'");
                            SalseOrder.SetValue(child.Value, SalseOrder.Offset, NoUnitName);
                            break;
                        }
                    //货物估价币种
                    case "U_CargoValueUnit":
                        {
                            // The currency default comes from OCRN (DocCurrCod/CurrName) with no
                            // filter.
                            NoUnitName = Utils.ComboBox_SelectDefault("DocCurrCod", "CurrName", "OCRN", "", null);
                            SalseOrder.SetValue(child.Value, SalseOrder.Offset, NoUnitName);
                            break;
                        }
                }
                // The value is cleared after each entry so that a value cannot carry over to the
                // next alias.
                NoUnitName = string.Empty;
            }
        }

        #region 根据报价单复制生成销售单
        /// <summary>
        /// Pre-assigns the next document key, then copies the header and cargo lines from the
        /// quotation form named by fatherFormUID. It then applies units and totals and takes the
        /// currency and transport type from the quotation.
        /// </summary>
        private void CreateNewFromQuote(string fatherFormUID)
        {
            #region 取文档编号
            Recordset rs = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            // Reads the next AutoKey from ONNM for this form's object code with an UPDLOCK hint.
            // Single quotes in the code are doubled before they are embedded in the SQL.
            var sbo = string.Format("select AutoKey from ONNM WITH(UPDLOCK) where ObjectCode = '{0}'",CurrentForm.TypeEx.Replace("'", "''"));
            rs.DoQuery(sbo);
            #endregion

            DBDataSource tmpDBDS = CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OSOD);
            // The key is written to row 0 of the header and becomes the new order's DocEntry.
            tmpDBDS.SetValue("DocEntry", 0, rs.Fields.Item("AutoKey").Value.ToString());

            SAPbouiCOM.Form frm = SBOApp.Forms.Item(fatherFormUID);
            List<string> escFieldMapping = new List<string>();
            escFieldMapping.Add("U_Status");
            escFieldMapping.Add("U_SerialNum");
            // Pairs order fields with quotation fields; for example, U_BaseEntry is paired with
            // DocEntry and U_PriceSheetNo with U_SerialNum, which links the order back to its
            // quotation.
            Dictionary<string, string> mapping = new Dictionary<string, string>
            {
                {"U_BaseEntry","DocEntry"},
                {"U_PriceSheetNo","U_SerialNum"},
                {"U_BusinessMan","U_SlpCode"}
            };

            Utils.CopyDBDS(frm.DataSources.DBDataSources.Item(PELVIVIO_OQOT), tmpDBDS, null, escFieldMapping, mapping, true);
            Dictionary<string, string> MutableMapping = new Dictionary<string, string>();

            // Lines are copied with an empty field mapping and no fixed values, unlike the header
            // copy.
            Utils.CopyDBDS(frm.DataSources.DBDataSources.Item(PELVIVIO_QOT3), CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_SOD1), null, null, MutableMapping, false);

            InitialUnit();
            Utils.MaterialSum(CurrentForm, PELVIVIO_OSOD, PELVIVIO_SOD1, SumMapping);
            // Runs after InitialUnit, so the currency on the first quotation cargo line replaces
            // the OCRN default that InitialUnit just set.
            tmpDBDS.SetValue("U_CargoValueUnit", tmpDBDS.Offset, frm.DataSources.DBDataSources.Item(PELVIVIO_QOT3).GetValue("U_Currency", 0).Trim());
            // Transport type is taken from row 0 of the quotation's QOT4 table.
            tmpDBDS.SetValue("U_TransportType", 0, frm.DataSources.DBDataSources.Item(PELVIVIO_QOT4).GetValue("U_TransportMode", 0).Trim());
            // Disables the new-mode disable items, the same list as statusEnables, on the filled
            // form.
            SAPBoAddon.B1Assistant.Item.SetEnabled(CurrentForm, FormSetting.FormModeSetting.itmNewModeDisable, false);
            SerialNumber.GetInstance().GetSerialNumberByProc(CurrentForm);
        }
        #endregion

        #region 选择已发货销售订单

        /// <summary>
        /// Opens the sales-order list form. It passes this order's DocEntry, target object and form
        /// UID through user data sources, fills its grid from a stored procedure and sets up the
        /// columns.
        /// </summary>
        private void ShowSalesOrderListForm(SAPbouiCOM.Form oForm)
        {
            try
            {
                // Each entry is caption:visible. For example, ":0" gives the second column no
                // caption and hides it.
                String strkeys = "选择:1;:0;订单号:1;客户编码:1;客户名称:1";//控制显示那些字段

                // The .srf file is loaded from the Form folder under the application's startup
                // path.
                SAPbouiCOM.Form DeliverDepartmentfrm = SAPBoAddon.B1Assistant.Form.LoadToSBOApplciation(System.Windows.Forms.Application.StartupPath + "\\Form\\PELVIVIO_FF_SalesOrderListForm.srf", "", true, -1);
                string orderEntry = oForm.DataSources.DBDataSources.Item(PELVIVIO_OSOD).GetValue("DocEntry", 0);
                // The new form stays frozen while data and columns are set, so it redraws only
                // once at the end.
                DeliverDepartmentfrm.Freeze(true);
                DeliverDepartmentfrm.DataSources.UserDataSources.Item("SODEntry").Value = orderEntry;
                DeliverDepartmentfrm.DataSources.UserDataSources.Item("Target").Value = TargetObject;
                DeliverDepartmentfrm.DataSources.UserDataSources.Item("fatherUID").Value = CurrentForm.UniqueID;

                Grid oGrid = DeliverDepartmentfrm.Items.Item("Grid").Specific;
                DeliverDepartmentfrm.Items.Item("Grid").Enabled = true;
                SAPbouiCOM.DataTable kf = DeliverDepartmentfrm.DataSources.DataTables.Add("dt");
                // Both stored-procedure arguments have their single quotes doubled. A null
                // DocEntry is sent as an empty string.
                string str = string.Format("EXEC [PELVIVIO_SP_FilterSalesOrder] '{0}','{1}'", (orderEntry ?? string.Empty).Replace("'", "''"), PELVIVIO_OSOD.Replace("'", "''"));
                kf.ExecuteQuery(str);
                oGrid.DataTable = kf;
                string[] keys = strkeys.Split(';');
                #region 显示字段
                // Only as many columns as there are both keys and result columns are set up. For
                // example, 5 keys over 8 columns sets up columns 0 to 4 and hides columns 5 to 7.
                var length = keys.Length <= kf.Columns.Count ? keys.Length : kf.Columns.Count;


                for (int i = 0; i < length; i++)
                {
                    string[] key = keys[i].Split(':');
                    oGrid.Columns.Item(i).TitleObject.Caption = key[0];

                    if (i == 0)
                    {
                        // The first column is turned into an editable checkbox used for selection.
                        // All other configured columns are read-only.
                        oGrid.Columns.Item(i).Type = BoGridColumnType.gct_CheckBox;
                        oGrid.Columns.Item(i).Editable = true;
                    }
                    else
                    {
                        oGrid.Columns.Item(i).Editable = false;
                    }

                    oGrid.Columns.Item(i).Visible = key[1] == "1";
                }
                if (length < oGrid.Columns.Count)
                {
                    for (int i = length; i < oGrid.Columns.Count; i++)
                    {
                        oGrid.Columns.Item(i).Visible = false;
                    }
                }
                #endregion
                oGrid.AutoResizeColumns();
                DeliverDepartmentfrm.Freeze(false);
            }
            catch (Exception err)
            {
                throw err;
            }
        }
        #endregion


        #region 从座位号取销售员（销售单，报价单）
        /// <summary>
        /// Looks up the jobTitle of the first OHEM row whose userId equals the current user
        /// signature and stores it in U_SlpCode. If there is no match, the field is left as it is.
        /// </summary>
        private void GetSlpName()
        {
            DBDataSource item = null;
            item = CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OSOD);
            Recordset temRec = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            var SBO_SP_SQL = string.Format("select Top 1 jobTitle from OHEM where userId ={0} ", SBOCompany.UserSignature.ToString().Trim());
            temRec.DoQuery(SBO_SP_SQL);
            if (temRec.RecordCount > 0)
            {
                string slpname = temRec.Fields.Item("jobTitle").Value.ToString();
                item.SetValue("U_SlpCode", item.Offset, slpname.ToString().Trim());
            }
        }
        #endregion

        /// <summary>
        /// 下拉列表初始化
        /// </summary>
        private void Combobox_Initialize()
        {
            // Fills the cargo and header combo boxes from the two lazy maps, which builds those
            // maps on first use.
            Recordset oRecordset = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            Utils.ComboBox_Cargo_Initial(oRecordset, CurrentForm, Cargo_ComboBoxUID_Field);
            Utils.ComboBox_Main_Initial(oRecordset, CurrentForm, SalesOrder_ComboBoxUID_Field);
            // Item "324" is filled from @PELVIVIO_FF_DTYP using CAST(Code AS INT), so every Code
            // in that table must convert to an integer.
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("324"), "Code", "Name", "@PELVIVIO_FF_DTYP", "CAST(Code AS INT)", null, null, true, true, true);
        }
        private void ComboBox_SelectDefault()
        {
            // The form stays frozen while defaults are chosen, and the finally block unfreezes it
            // even when a selection throws.
            CurrentForm.Freeze(true);
            try
            {
                // Header defaults are chosen first, then cargo-line defaults, and the form is
                // refreshed once after both.
                Utils.ComboBox_Main_SelectDefault(CurrentForm, PELVIVIO_OSOD, SalesOrder_ComboBoxUID_Field);
                Utils.ComboBox_Cargo_SelectDefault(CurrentForm, Cargo_ComboBoxUID_Field, PELVIVIO_SOD1);
                CurrentForm.Refresh();
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                CurrentForm.Freeze(false);
            }
        }
    }
}
