/*
 * Shared logic for the business-order forms, driven by table names and a business type that each
 * derived form supplies. Control enters through the handlers wired in the constructor and the
 * overridden form hooks: add mode gets header defaults, saving is gated by partner and SBL checks,
 * and items are enabled per document status. Charge methods move and total amounts on the current
 * row of PELVIVIO_BNO3 or PELVIVIO_BNO4. Copy methods fill a fresh header from a parent form.
 * Child list forms are tracked only by uids held in user data sources named by
 * CB_LABEL_UDS_DBDS_OBJECT_TABLE_DESC.
 */
using SAPBoAddon;
using B1Assistant = SAPBoAddon.B1Assistant;
using SAPBoAddon.B1AddonBase;
using SAPbobsCOM;
using SAPbouiCOM;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Xml;
using System.Text.RegularExpressions;

namespace BoAddonBiz_FreightForwarder.BusinessBase
{
    internal abstract partial class B1Form_BusinessOperation_Base : B1Form
    {
        #region Declaration

        /// <summary>
        /// Derived forms supply the table names. Here PELVIVIO_OBNO is read and written as the
        /// header data source, and items bound to PELVIVIO_BNO1 feed the cargo maps. PELVIVIO_BNO3
        /// and PELVIVIO_BNO4 hold the charge rows, and PELVIVIO_BNO2 and PELVIVIO_BNO5 get their
        /// line counters redrawn on each mode change.
        /// </summary>
        protected abstract string PELVIVIO_OBNO { get; }
        protected abstract string PELVIVIO_BNO1 { get; }
        protected abstract string PELVIVIO_BNO2 { get; }
        protected abstract string PELVIVIO_BNO3 { get; }
        protected abstract string PELVIVIO_BNO4 { get; }
        protected abstract string PELVIVIO_BNO5 { get; }
        /// <summary>
        /// PELVIVIO_ODLG is the table that is queried and updated when the header's base type is
        /// the Delegate type string for this BusinessType.
        /// </summary>
        protected abstract string PELVIVIO_ODLG { get; }
        protected abstract string PELVIVIO_DLG1 { get; }
        protected abstract string PELVIVIO_DLG2 { get; }
        protected abstract string PELVIVIO_DLG3 { get; }
        protected abstract string PELVIVIO_DLG6 { get; }
        /// <summary>
        /// PELVIVIO_AirOrderUsed is used as an object code, both for the ONNM counter and for the
        /// serial number. PELVIVIO_OAOD and PELVIVIO_OAOU are table names in AddAirOrderUsed: the
        /// first is looked up by order number and the second receives the usage row.
        /// </summary>
        protected abstract string PELVIVIO_AirOrder { get; }
        protected abstract string PELVIVIO_AirOrderUsed { get; }
        protected abstract string PELVIVIO_OAOD { get; }
        protected abstract string PELVIVIO_OAOU { get; }
        protected abstract string BusinessType { get; }
        /// <summary>
        /// Each entry is a colon-separated string. Segment 2 names the user data source that holds
        /// the child list form's uid, and segment 3 names the header field that stores the Y/N
        /// flag. Segment 4 is a type, and segment 5 is a text whose part before '/' is passed on as
        /// the child table. Checkbox and label uids are found by substring, so each must occur in
        /// exactly one entry or SingleOrDefault throws.
        /// </summary>
        protected abstract string[] CB_LABEL_UDS_DBDS_OBJECT_TABLE_DESC { get; }

        private readonly string[] CargoInfoSumItem = new string[6] { "cargo_6", "cargo_8", "cargo_10", "cargo_12", "cargo_40", "cargo_24" };
        private string[] MBLItemData = new string[] { "199", "197", "195", "1000062", "203", "270", "269", "268", "273", "271" };
        private string[] SBLItemData = new string[] { "1000105", "1000104", "1000103", "1000122", "1000109", "276", "275", "274", "279", "277" };
        private string[] MBLCharge = new string[] { "191", "193", "1000064" };
        private string[] SBLCharge = new string[] { "1000099", "1000101", "1000124" };

        protected int CargoCurrentOffset = 0;
        protected int PortCurrentOffset = 0;
        /// <summary>
        /// This field is static, so one value is shared by every instance of every form derived
        /// from this class, unlike the per-instance offsets above.
        /// </summary>
        private static int _FileCurrentOffset = 0;
        public static int FileCurrentOffset
        {
            get { return _FileCurrentOffset; }
            set { _FileCurrentOffset = value; }
        }

        /// <summary>
        /// These caches are filled on first access from the form's XML and are never rebuilt for
        /// this instance, so items bound after that first read are missing from the maps.
        /// </summary>
        private Dictionary<string, string> _Cargo_UID_Field;
        private Dictionary<string, string> _Cargo_ComboBoxUID_Field;
        private Dictionary<string, string> _BnsOperation_ComboBoxUID_Field;

        /// <summary>
        /// 货物信息绑定的控件与字段
        /// </summary>
        public Dictionary<string, string> Cargo_UID_Field
        {
            // The map is built on the first get and cached; later gets return the same map. A uid
            // reached by two matched databinds makes Dictionary.Add throw ArgumentException, and a
            // databind without an alias attribute throws when its Value is read.
            get
            {
                if (_Cargo_UID_Field == null)
                {
                    _Cargo_UID_Field = new Dictionary<string, string>();
                    XmlDocument formXml = new XmlDocument();
                    // With the resolver cleared, LoadXml does not fetch external resources that
                    // the form XML might reference.
                    formXml.XmlResolver = null;
                    formXml.LoadXml(CurrentForm.GetAsXML());
                    // The XPath runs from the form XML's second top-level node. It collects every
                    // item whose databind points at the PELVIVIO_BNO1 table, keyed by item uid and
                    // mapped to the field alias.
                    XmlNodeList nodes = formXml.ChildNodes[1].SelectNodes($"//item/specific/databind[@table='{PELVIVIO_BNO1}']");
                    foreach (XmlNode node in nodes)
                    {
                        // The databind node sits under specific, which sits under item, so two
                        // ParentNode steps reach the item that carries the uid attribute.
                        string uid = node.ParentNode.ParentNode.Attributes["uid"].Value;
                        string alias = node.Attributes["alias"].Value;
                        _Cargo_UID_Field.Add(uid, alias);
                    }
                }
                return _Cargo_UID_Field;
            }
        }

        /// <summary>
        /// 货物信息下拉框绑定的控件与字段
        /// </summary>
        internal Dictionary<string, string> Cargo_ComboBoxUID_Field
        {
            get
            {
                if (_Cargo_ComboBoxUID_Field == null)
                {
                    _Cargo_ComboBoxUID_Field = new Dictionary<string, string>();
                    XmlDocument formXml = new XmlDocument();
                    formXml.XmlResolver = null;
                    formXml.LoadXml(CurrentForm.GetAsXML());
                    // Only items of type '113' bound to PELVIVIO_BNO1 are kept, so this map is a
                    // subset of Cargo_UID_Field. It drives the cargo combo initialisation and the
                    // default selection.
                    XmlNodeList nodes = formXml.ChildNodes[1].SelectNodes($"//item[@type='113']/specific/databind[@table='{PELVIVIO_BNO1}']");
                    foreach (XmlNode node in nodes)
                    {
                        string uid = node.ParentNode.ParentNode.Attributes["uid"].Value;
                        string alias = node.Attributes["alias"].Value;
                        _Cargo_ComboBoxUID_Field.Add(uid, alias);
                    }
                }
                return _Cargo_ComboBoxUID_Field;
            }
        }

        /// <summary>
        /// 业务单表头下拉框绑定的控件与字段
        /// </summary>
        internal Dictionary<string, string> BnsOperation_ComboBoxUID_Field
        {
            get
            {
                // This map feeds ComboBox_Main_Initial and ComboBox_Main_SelectDefault. Like the
                // other maps, it is computed once per form instance.
                if (_BnsOperation_ComboBoxUID_Field == null)
                {
                    _BnsOperation_ComboBoxUID_Field = new Dictionary<string, string>();
                    XmlDocument formXml = new XmlDocument();
                    formXml.XmlResolver = null;
                    formXml.LoadXml(CurrentForm.GetAsXML());
                    // This is the same scan as the cargo combo lookup, but over header
                    // (PELVIVIO_OBNO) combo boxes.
                    XmlNodeList nodes = formXml.ChildNodes[1].SelectNodes($"//item[@type='113']/specific/databind[@table='{PELVIVIO_OBNO}']");
                    foreach (XmlNode node in nodes)
                    {
                        string uid = node.ParentNode.ParentNode.Attributes["uid"].Value;
                        string alias = node.Attributes["alias"].Value;
                        _BnsOperation_ComboBoxUID_Field.Add(uid, alias);
                    }
                }
                return _BnsOperation_ComboBoxUID_Field;
            }
        }

        #endregion

        #region Constructor

        /// <summary>
        /// The constructor subscribes the base handlers to the item, form-data, choose-from-list
        /// and menu events, so every derived form runs them through this constructor.
        /// </summary>
        public B1Form_BusinessOperation_Base()
        {
            frm_ItemEvent += B1Form_BusinessOperation_Base_frm_ItemEvent;
            frm_FormDataEvent += B1Form_BusinessOperation_Base_frm_FormDataEvent;
            frm_ChooseFormListEvent += B1Form_BusinessOperation_Base_frm_ChooseFormListEvent;
            frm_MenuEvent += B1Form_BusinessOperation_Base_frm_MenuEvent;
        }

        private void B1Form_BusinessOperation_Base_frm_MenuEvent(B1MenuEvent pVal, ref bool BubbleEvent)
        {
            // Only the after-action pass is handled, so the writes below land after the menu has
            // done its own work on the form.
            if (pVal.BeforeAction) return;

            //清除菜单
            if (pVal.MenuUID == "1287")
            {
                // On menu "1287", this resets the header so the copy does not keep the source
                // link, the approval flags or the service flags. File lines in PELVIVIO_BNO5 are
                // dropped.
                CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO).SetValue("U_BaseEntry", 0, "");
                CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO).SetValue("U_PayApproved", 0, "N");
                CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO).SetValue("U_ReceApproved", 0, "N");
                CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO).SetValue("U_IsPickup", 0, "N");
                CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO).SetValue("U_IsCustoms", 0, "N");
                CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO).SetValue("U_IsClearance", 0, "N");
                CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO).SetValue("U_IsDelivery", 0, "N");
                CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO).SetValue("U_IsInsure", 0, "N");
                CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO).SetValue("U_IsArrivePort", 0, "N");
                CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO).SetValue("U_IsWarehouse", 0, "N");
                // Clear removes every row from the form's PELVIVIO_BNO5 data source.
                CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_BNO5).Clear();
            }
        }
        #endregion

        #region Override

        #region B1Form

        /// <summary>
        /// Returning false stops the save. The partner check runs first. The SBL check is skipped
        /// for the LN form type, and CheckSBLNumber also skips it in every mode except add.
        /// </summary>
        protected override bool BeforeSaveCheckFormData()
        {
            //业务对象检查
            var source_name = Utils.CheckBusinessPartner(SBOApp, CurrentForm, PELVIVIO_OBNO, "U_CardName");
            if (!source_name) return false;

            //分提单
            //添加模式下不能重复
            if (CurrentForm.TypeEx != "PELVIVIO_LN_BusinessOpera" && !CheckSBLNumber()) return false;

            return true;
        }

        /// <summary>
        /// Add mode gets the operator, date, user sign, default combo values and an auto-added
        /// matrix line, all inside one freeze. Whatever the mode, child forms are then closed,
        /// their uid holders are cleared and the line counters of three tables are redrawn.
        /// </summary>
        protected override void FormEditModeChange(frmItemEditMode frmEditMode)
        {
            switch (frmEditMode)
            {
                case frmItemEditMode.fe_AddMode:

                    // 清理业务单据
                    CurrentForm.Freeze(true);
                    {
                        DBDataSource DT = CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO);
                        // Utils returns a dynamic object. Its Operator and empID members are bound
                        // at run time, so a missing member fails only when these lines run.
                        dynamic currentUser = Utils.GetCurrentUser();

                        DT.SetValue("U_Operator", DT.Offset, currentUser.Operator);

                        DT.SetValue("U_OperatorCode", DT.Offset, currentUser.empID);

                        Utils.SelectShowEmpId(DT, currentUser.Operator);

                        // Dates are written as yyyyMMdd text, the same format used for every date
                        // this class writes.
                        DT.SetValue("U_DocDate", DT.Offset, System.DateTime.Now.ToString("yyyyMMdd"));
                        // UserSign comes from the company connection, not from the dynamic user
                        // object above.
                        DT.SetValue("UserSign", DT.Offset, SBOCompany.UserSignature.ToString());

                        ComboBox_SelectDefault();
                        Matrix_AutoAddLine();
                    }
                    CurrentForm.Freeze(false);

                    break;
            }

            // This runs outside the switch, so it applies in every mode. CloseSonForms must come
            // before ClearUserDateSource, because it finds the child forms through the very uids
            // that the clearing step blanks.
            CloseSonForms();
            ClearUserDateSource();

            // The line display of the cargo, transport and file tables is redrawn at offset 0,
            // each using its own pair of item uids.
            Utils.ShowDBDSNum(CurrentForm, PELVIVIO_BNO1, 0, "CargoLine", "CargoTal");
            Utils.ShowDBDSNum(CurrentForm, PELVIVIO_BNO2, 0, "TnsLine", "TnsTal");
            Utils.ShowDBDSNum(CurrentForm, PELVIVIO_BNO5, 0, "FileLine", "FileTal");
        }

        /// <summary>
        /// This builds the item lists for add mode, for one browse setting per status letter (P, A,
        /// R, C and D) and for find mode. Each list is either a fixed uid array or the result of
        /// Utils.GetFormItems over the form XML, with an array passed as its third argument.
        /// </summary>
        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            FormSetting.AutoGetObjectNextNumber = true;

            // These are the navigation, survey and action buttons. Statuses C and D pass them to
            // GetFormItems as the third argument of their disable list.
            var common_mode_enable_items = new string[] { "btn_Send", "btn_Fee", "CaPrevious", "CargoNext", "CarSurvey", "PtPrevious", "PortNext", "PrtSurvey", "FlPrevious", "FileNext", "FleSurvey" };

            // The document items are enabled in both status A and status R.
            var document_mode_enable_items = new string[] { "334", "340", "342", "344", "350", "336", "346", "352", "338", "348", "354", "356", "Upload", "FileAdd", "FileDel" };

            var itemsDisable = new string[] { "3", "7", "35", "378", "379", "417", "txtApp" };

            // The same itemsDisable array is the third argument here and also the add-mode disable
            // list below, so both lists derive from one array.
            FormSetting.FormModeSetting.itmNewModeEnable = Utils.GetFormItems(FormSetting.FormXmlDocument, true, itemsDisable, null);
            FormSetting.FormModeSetting.itmNewModeDisable = itemsDisable;
            // Item "7" is the status item. CheckChargeOrderExist also reads its value to detect
            // status D.
            FormSetting.FormModeSetting.StatusItemUID = "7";

            var formBrowseModeSetting = FormSetting.FormModeSetting.BrowseModeSettingList.Add();
            // For status P, the enable list comes from GetFormItems with no exclusion, and a fixed
            // list of seven items is disabled.
            formBrowseModeSetting.Status = "P";
            formBrowseModeSetting.itmBrowseModeEnable = Utils.GetFormItems(FormSetting.FormXmlDocument, true, null, null);
            formBrowseModeSetting.itmBrowseModeDisable = new string[] { "3", "35", "45", "378", "379", "417", "txtApp" };

            // This is the union of the document and common items, used as the third GetFormItems
            // argument for statuses A and R.
            var draft_add_enable_items = document_mode_enable_items.Concat(common_mode_enable_items).ToArray();
            formBrowseModeSetting = FormSetting.FormModeSetting.BrowseModeSettingList.Add();
            formBrowseModeSetting.Status = "A";
            // Status A enables the document items plus the status item "7".
            var itemsParform = document_mode_enable_items.Concat(new string[] { "7" }).ToArray();
            formBrowseModeSetting.itmBrowseModeEnable = itemsParform;

            var itemsDisformr = draft_add_enable_items.Concat(new string[] { "7" }).ToArray();

            // The argument here is the union plus "7", so the common buttons appear in neither the
            // A enable list nor the A disable list.
            formBrowseModeSetting.itmBrowseModeDisable = Utils.GetFormItems(FormSetting.FormXmlDocument, true, itemsDisformr, null);

            formBrowseModeSetting = FormSetting.FormModeSetting.BrowseModeSettingList.Add();
            formBrowseModeSetting.Status = "R";
            // Status R enables the same document items but not "7". Because "7" is absent from its
            // GetFormItems argument, it is treated differently from status A.
            formBrowseModeSetting.itmBrowseModeEnable = document_mode_enable_items;
            formBrowseModeSetting.itmBrowseModeDisable = Utils.GetFormItems(FormSetting.FormXmlDocument, true, draft_add_enable_items, null);

            formBrowseModeSetting = FormSetting.FormModeSetting.BrowseModeSettingList.Add();
            formBrowseModeSetting.Status = "C";
            // Statuses C and D set only a disable list and leave their enable list unset; the two
            // settings are identical.
            formBrowseModeSetting.itmBrowseModeDisable = Utils.GetFormItems(FormSetting.FormXmlDocument, true, common_mode_enable_items, null);

            formBrowseModeSetting = FormSetting.FormModeSetting.BrowseModeSettingList.Add();
            formBrowseModeSetting.Status = "D";
            formBrowseModeSetting.itmBrowseModeDisable = Utils.GetFormItems(FormSetting.FormXmlDocument, true, common_mode_enable_items, null);

            var both_disable_items = Utils.GetFormItems(FormSetting.FormXmlDocument, true, null, null);
            // Find mode uses GetFormItems with no exclusion for its enable list.
            FormSetting.FormModeSetting.itmFindModeEnable = both_disable_items;
        }
        #endregion

        /// <summary>
        /// This blocks an add when the SBL number is blank or already used. Example: adding "S100"
        /// while another row of the header table holds "S100" with status C gives a count of 1, and
        /// the save stops. If the only other row has status D, the count is 0 and the add goes on.
        /// Only the PELVIVIO_OBNO table is searched.
        /// </summary>
        private bool CheckSBLNumber()
        {
            if (CurrentForm.Mode != BoFormMode.fm_ADD_MODE) return true;

            string SBLNum = CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO).GetValue("U_SBLNumber", 0).Trim();

            if (SBLNum.Length == 0)
            {
                SBOApp.MessageBox("分单号不能为空！");
                return false;
            }

            // 判断SBLNumber是否与其他单据号一样，若一样的话，则提示下不保存
            dynamic Rs = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);

            // Single quotes are doubled, so a number such as O'1 stays inside the string literal.
            Rs.DoQuery($"select count(*) as C from [{PELVIVIO_OBNO}] " +
                       $"where U_Status <> 'D' And U_SBLNumber='{SBLNum.Replace("'", "''")}'");

            // 重复提示
            if (Rs.Fields.Item("C").Value != 0)
            {
                SBOApp.MessageBox($"分单号不能重复，分单号'{SBLNum}'已经存在", Btn1Caption: "OK");
                return false;
            }
            return true;
        }

        /// <summary>
        /// 业务场景单更新源单据状态
        /// </summary>
        private void UpdateSourceOrderStatus()
        {
            // This writes link data back to the document this one was created from, chosen by an
            // exact match of the header U_BaseType with the Delegate, ArrivePort or BusinessOpera
            // type. Any other non-blank type writes nothing. Despite its name, formBno4 is the
            // header data source, and every value is read from row 0.
            DBDataSource formBno4 = CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO);

            // MBLNumber holds the header DocEntry. It goes unquoted into the Delegate close-out
            // update, so it must be a non-empty number by the time this runs in add mode.
            string MBLNumber = formBno4.GetValue("DocEntry", 0).Trim();

            if (string.IsNullOrWhiteSpace(formBno4.GetValue("U_BaseType", 0).Trim())) return;

            // The base type string must equal "PELVIVIO_" + BusinessType + "_Delegate" exactly.
            // Any other value falls through to the ArrivePort and BusinessOpera branches, or to no
            // action at all.
            if (formBno4.GetValue("U_BaseType", 0).Trim() == "PELVIVIO_" + BusinessType + "_Delegate")
            {
                dynamic DA = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);

                // U_BaseEntry can list several delegate entries. Example: "12,15" loops twice. In
                // add mode, each delegate gets status C and a U_TargetEntry equal to this
                // DocEntry. Then its own U_BaseEntry is read to reach the OSOD records.
                string SerialNum = formBno4.GetValue("U_BaseEntry", 0).Trim();

                foreach (string SN in SerialNum.Split(',')) //格式：123,321,333 SourceEntry:一个或多个的BaseEntry
                {
                    if (CurrentForm.Mode == BoFormMode.fm_ADD_MODE)
                    {
                        DA.DoQuery($"UPDATE T1 SET T1.U_Status = 'C',T1.U_TargetEntry = {MBLNumber}  FROM [{PELVIVIO_ODLG}] T1 Where T1.DocEntry = '{SN.Replace("'", "''")}'");
                    }

                    // The delegate's own U_BaseEntry may again be a comma list such as "7,9", and
                    // each part is used as an OSOD DocEntry below.
                    DA.DoQuery($"SELECT U_BaseEntry FROM [{PELVIVIO_ODLG}] Where DocEntry = '{SN.Replace("'", "''")}'");

                    string DANum = DA.Fields.Item("U_BaseEntry").Value.ToString();

                    foreach (string DAN in DANum.Trim().Split(',')) //多个情况
                    {
                        // This moves the linked PELVIVIO_{BusinessType}_OSOD record one step
                        // forward: 'P' becomes 'R' and 'R' becomes 'C'. It runs only when this
                        // document's base type is the Delegate type, and it runs in every mode,
                        // not only add mode.
                        DA.DoQuery($"UPDATE T2 SET T2.U_Status = Case When T0.U_Status = 'P' Then 'R' When T0.U_Status = 'R' Then 'C' End " +
                                   $" FROM [{PELVIVIO_OBNO}] T0 INNER JOIN [{PELVIVIO_ODLG}] T1 ON T1.DocEntry = '{SN.Replace("'", "''")}' " +
                                   $" INNER JOIN [@PELVIVIO_{BusinessType}_OSOD] T2 ON T2.DocEntry = '{DAN.Replace("'", "''")}'" +
                                   $" Where T0.U_BaseType = 'PELVIVIO_{BusinessType}_Delegate' And T0.DocEntry = '{MBLNumber.Replace("'", "''")}'");
                    }
                }
            }
            else if (formBno4.GetValue("U_BaseType", 0).Trim() == "PELVIVIO_" + BusinessType + "_ArrivePort")
            {
                // ArrivePort sources are touched only in add mode. Here U_BaseEntry is used as one
                // entry and is not split on commas. The target serial, DocEntry and MBL number are
                // written onto that OARP record.
                dynamic AP = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);

                if (CurrentForm.Mode == BoFormMode.fm_ADD_MODE)
                {
                    string AP_Sql = $"UPDATE T1 \r\n " +
                                    $"                SET T1.U_TargetSerial = '{formBno4.GetValue("U_SerialNum", 0).Trim().Replace("'", "''")}' \r\n" +
                                    $"                    ,T1.U_TargetEntry = '{formBno4.GetValue("DocEntry", 0).Trim()}' \r\n" +
                                    $"                    ,T1.U_TargetMBLNum = '{formBno4.GetValue("U_MBLNumber", 0).Trim().Replace("'", "''")}' \r\n" +
                                    $"                FROM [@PELVIVIO_{BusinessType}_OARP] T1 Where T1.DocEntry = '{formBno4.GetValue("U_BaseEntry", 0).Trim().Replace("'", "''")}'";
                    AP.DoQuery(AP_Sql);
                }
            }
            else if (formBno4.GetValue("U_BaseType", 0).Trim() == "PELVIVIO_" + BusinessType + "_BusinessOpera")
            {
                dynamic BS = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);

                if (CurrentForm.Mode == BoFormMode.fm_ADD_MODE)
                {
                    // When the document was copied from another business order, the source is
                    // updated in the fixed @PELVIVIO_FF_OBNO table, whatever this form's
                    // BusinessType is. The SBL number is also written back.
                    string AP_Sql = $"UPDATE T1 \r\n " +
                                    $"                SET T1.U_TargetSerial = '{formBno4.GetValue("U_SerialNum", 0).Trim().Replace("'", "''")}' \r\n" +
                                    $"                    ,T1.U_TargetEntry = '{formBno4.GetValue("DocEntry", 0).Trim()}' \r\n" +
                                    $"                    ,T1.U_TargetMBLNum = '{formBno4.GetValue("U_MBLNumber", 0).Trim().Replace("'", "''")}' \r\n" +
                                    $"                    ,T1.U_TargetSBLNum = '{formBno4.GetValue("U_SBLNumber", 0).Trim().Replace("'", "''")}'\r\n" +
                                    $"                FROM [@PELVIVIO_FF_OBNO] T1 Where T1.DocEntry = '{formBno4.GetValue("U_BaseEntry", 0).Trim().Replace("'", "''")}'";
                    BS.DoQuery(AP_Sql);
                }
            }
        }

        /// <summary>
        /// 检查单据是否关联了费用
        /// </summary>
        /// <param name="BubbleEvent"></param>
        private void CheckChargeOrderExist(ref bool BubbleEvent)
        {
            // This acts only when the status item "7" holds "D". It then counts the open sales and
            // purchase order lines tagged with this document. If any exist, it shows the message
            // and clears BubbleEvent so the caller's action stops.
            if (B1Assistant.Item.GetValue(CurrentForm, "7").ToString().Trim() != "D") return;

            DBDataSource formBno4 = CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO);

            string MBLNumber = formBno4.GetValue("DocEntry", formBno4.Offset).Trim();

            // The form type is mapped to the letter stored in the orders' U_BoType. Any other form
            // type leaves the letter empty, and the query then matches orders whose U_BoType is
            // empty or null.
            string bo_type = string.Empty;
            switch (CurrentForm.TypeEx)
            {
                case "PELVIVIO_FF_BusinessOpera":
                    bo_type = "A";
                    break;

                case "PELVIVIO_SE_BusinessOpera":
                    bo_type = "S";
                    break;

                case "PELVIVIO_LN_BusinessOpera":
                    bo_type = "L";
                    break;

                case "PELVIVIO_OR_BusinessOpera":
                    bo_type = "O";
                    break;
            }

            dynamic rset = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);

            // Each half counts lines of uncancelled orders whose U_BoEntry is this DocEntry and
            // whose U_BoType is bo_type. It skips manually closed lines and lines whose follow-on
            // document leads to a return or credit memo. Example: one open sales order line linked
            // here gives 1 in the first half and 0 in the second, so the sum is 1 and the action
            // is blocked. Joins can repeat a line, but only whether the total is above zero
            // matters.
            string sql = $@"
                            SELECT SUM([Counter])
                            FROM (
	                            SELECT COUNT('A') [Counter]
		                        FROM ORDR T0
			                        INNER JOIN RDR1 T1 ON T0.DocEntry = T1.DocEntry 
			                        LEFT JOIN [DLN1] T3 ON T1.DocEntry=ISNULL(T3.BaseEntry,-1) AND T1.LineNum=ISNULL(T3.BaseLine,-1)
			                        LEFT JOIN [INV1] T4 ON T3.DocEntry=ISNULL(T4.BaseEntry,-1) AND T3.LineNum=ISNULL(T4.BaseLine,-1) AND T4.BaseType=15
			                        LEFT JOIN [INV1] T5 ON T1.DocEntry=ISNULL(T5.BaseEntry,-1) AND T1.LineNum=ISNULL(T5.BaseLine,-1) AND T5.BaseType=17
		                        Where T0.CANCELED = 'N'  AND ISNULL(T0.U_BoType,N'')='{bo_type}'  And T0.U_BoEntry = '{MBLNumber}' 
		                         AND T1.LinManClsd<>N'Y' --非手动关闭行
		                         AND ISNULL(T3.TargetType,-1)<>16  --销售订单交货目标凭证不是[退货]
		                         AND ISNULL(T4.TargetType,-1)<>14  --应收发票目标凭证不是[贷项凭证]
		                         AND ISNULL(T5.TargetType,-1)<>14  --应收发票目标凭证不是[贷项凭证]

	                            UNION ALL	

	                            SELECT COUNT('A') Counter
		                        FROM OPOR T0
			                        INNER JOIN POR1 T1 ON T0.DocEntry = T1.DocEntry 			                        
			                        LEFT JOIN [PDN1] T3 ON T1.DocEntry=ISNULL(T3.BaseEntry,-1) AND T1.LineNum=ISNULL(T3.BaseLine,-1)
			                        LEFT JOIN [PCH1] T4 ON T3.DocEntry=ISNULL(T4.BaseEntry,-1) AND T3.LineNum=ISNULL(T4.BaseLine,-1)  AND T4.BaseType=20
			                        LEFT JOIN [PCH1] T5 ON T1.DocEntry=ISNULL(T5.BaseEntry,-1) AND T1.LineNum=ISNULL(T5.BaseLine,-1)  AND T5.BaseType=22
		                        Where T0.CANCELED = 'N'  AND ISNULL(T0.U_BoType,N'')='{bo_type}' And T0.U_BoEntry = '{MBLNumber}' 
		                         AND T1.LinManClsd<>N'Y' --非手动关闭行
		                         AND ISNULL(T3.TargetType,-1)<>21  --采购订单收货目标凭证不是[退货]
		                         AND ISNULL(T4.TargetType,-1)<>19  --应付发票目标凭证不是[贷项凭证]
		                         AND ISNULL(T5.TargetType,-1)<>19  --应付发票目标凭证不是[贷项凭证]
                            ) T0                            ";

            rset.DoQuery(sql);
            if (rset.Fields.Item(0).Value > 0)
            {
                SBOApp.MessageBox("此业务单有费用没有取消不能直接作废，需要处理费用。\r\n" +
                                    "需要先把费用取消，再进行作废操作。\r\n\r\n" +
                                    "操作方法：\r\n" +
                                    "1、打开制作费用。\r\n" +
                                    "2、删除费用项。");
                BubbleEvent = false;
            }
        }

        /// <summary>
        /// 复制到港单据
        /// </summary>
        /// <param name="ParentFormUID"></param>
        private void CopyFromArrivePort(string ParentFormUID)
        {
            //获取从哪个单据复制来的
            Form Fm_new = null;
            // This turns the current form into a new document copied from the form ParentFormUID.
            // The add command runs first, so every value written afterwards lands on the new
            // document. Then the parent's header is located, its DocEntry and serial become
            // U_BaseEntry and U_BaseSerial, and the new DocEntry, serial number, transport mode,
            // cargo combos and date are filled in.
            Form Fm_previous = null;
            DBDataSource Ds_previous = null;
            DBDataSource Ds_new = null;
            string Ds_previousDocEntry = string.Empty;
            string Ds_previousSerialNumber = string.Empty;

            try
            {
                //获取新窗口和旧窗口
                Fm_new = CurrentForm;

                Utils.SetRemarkByItem(CurrentForm, "13", "ABC");

                SBOApp.Menus.Item("1282").Activate(); // 增加

                Ds_new = Fm_new.DataSources.DBDataSources.Item(PELVIVIO_OBNO);

                Fm_previous = SBOApp.Forms.Item(ParentFormUID);
                // The parent's header is taken to be the data source whose table name has no digit
                // run that ends a word. "@PELVIVIO_XX_BNO1" matches \d+\b and is skipped, while a
                // name without digits is kept. If several qualify, the last one enumerated wins.
                // If none does, Ds_previous stays null and the reads below throw.
                var Fmdbds = Fm_previous.DataSources.DBDataSources.GetEnumerator();
                while (Fmdbds.MoveNext())
                {
                    var ds = Fmdbds.Current as DBDataSource;
                    var isord = new Regex(@"\d+\b").Match(ds.TableName).Success;
                    if (!isord)
                    {
                        Ds_previous = ds;
                    }
                }

                Ds_previousDocEntry = Ds_previous.GetValue("DocEntry", Ds_previous.Offset).Trim();
                Ds_previousSerialNumber = Ds_previous.GetValue("U_SerialNum", Ds_previous.Offset).Trim();

                // The BaseEntry and ParentUID user data sources must exist on every derived form,
                // because Item throws for an unknown uid.
                Fm_new.DataSources.UserDataSources.Item("BaseEntry").Value = Ds_previousDocEntry;
                Fm_new.DataSources.UserDataSources.Item("ParentUID").Value = ParentFormUID;

                dynamic rset = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
                // The next DocEntry is read from ONNM for an object code equal to the form's
                // TypeEx, using an UPDLOCK hint. The value is only placed on the form; ONNM is not
                // advanced here.
                string strsql = $"select AutoKey from ONNM WITH(UPDLOCK) where ObjectCode = '{Fm_new.TypeEx.Trim()}'";
                rset.DoQuery(strsql);
                Ds_new.SetValue("DocEntry", 0, rset.Fields.Item("AutoKey").Value.ToString());

                //表头取值
                Ds_new.SetValue("U_TransportType", Ds_new.Offset, Ds_previous.GetValue("U_OnwardTransMode", Ds_previous.Offset).Trim());
                // The serial number is requested with DocEntry already in place, and the cargo
                // combos are filled from the cached cargo map.
                SerialNumber.GetInstance().GetSerialNumberByProc(Fm_new);
                Utils.InitialCargoComboBox(SBOCompany, Fm_new, Cargo_UID_Field);

                Ds_new.SetValue("U_DocDate", 0, System.DateTime.Now.ToString("yyyyMMdd"));
                // U_BaseType receives the parent form's TypeEx. UpdateSourceOrderStatus later
                // compares this text with its type strings to decide which source table to update.
                Ds_new.SetValue("U_BaseType", 0, Fm_previous.TypeEx.Trim());
                Ds_new.SetValue("U_BaseEntry", 0, Ds_previousDocEntry);
                Ds_new.SetValue("U_BaseSerial", 0, Ds_previousSerialNumber);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// 复制运单（出运港）
        /// </summary>
        /// <param name="ParentFormUID"></param>
        private void CopyFromOperaGoOnPort(string ParentFormUID)
        {
            //获取从哪个单据复制来的
            Form Fm_new = null;
            // This follows the same steps as CopyFromArrivePort, except that the parent header is
            // a named data source rather than one found by table name. U_BaseType again receives
            // the parent's TypeEx, which UpdateSourceOrderStatus compares with its three type
            // strings.
            Form Fm_previous = null;
            DBDataSource Ds_previous = null;
            DBDataSource Ds_new = null;
            string Ds_previousDocEntry = string.Empty;
            string Ds_previousSerialNumber = string.Empty;
            try
            {
                //获取新窗口和旧窗口
                Fm_new = CurrentForm;

                Utils.SetRemarkByItem(CurrentForm, "13", "ABC");

                SBOApp.Menus.Item("1282").Activate(); // 增加

                Ds_new = Fm_new.DataSources.DBDataSources.Item(PELVIVIO_OBNO);

                Fm_previous = SBOApp.Forms.Item(ParentFormUID);
                // The source header is always read from @PELVIVIO_FF_OBNO, whatever the parent
                // form's business type is.
                Ds_previous = Fm_previous.DataSources.DBDataSources.Item("@PELVIVIO_FF_OBNO");

                Ds_previousDocEntry = Ds_previous.GetValue("DocEntry", Ds_previous.Offset).Trim();
                Ds_previousSerialNumber = Ds_previous.GetValue("U_SerialNum", Ds_previous.Offset).Trim();

                Fm_new.DataSources.UserDataSources.Item("BaseEntry").Value = Ds_previousDocEntry;
                Fm_new.DataSources.UserDataSources.Item("ParentUID").Value = ParentFormUID;


                dynamic rset = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
                string strsql = $"select AutoKey from ONNM WITH(UPDLOCK) where ObjectCode = '{Fm_new.TypeEx.Trim()}'";
                rset.DoQuery(strsql);
                Ds_new.SetValue("DocEntry", 0, rset.Fields.Item("AutoKey").Value.ToString());

                //表头取值
                Ds_new.SetValue("U_TransportType", Ds_new.Offset, Ds_previous.GetValue("U_OnwardTransMode", Ds_previous.Offset).Trim());
                SerialNumber.GetInstance().GetSerialNumberByProc(Fm_new);
                Utils.InitialCargoComboBox(SBOCompany, Fm_new, Cargo_UID_Field);

                Ds_new.SetValue("U_DocDate", 0, System.DateTime.Now.ToString("yyyyMMdd"));
                Ds_new.SetValue("U_BaseType", 0, Fm_previous.TypeEx.Trim());
                Ds_new.SetValue("U_BaseEntry", 0, Ds_previousDocEntry);
                Ds_new.SetValue("U_BaseSerial", 0, Ds_previousSerialNumber);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// 关闭子表单（客户端）
        /// </summary>
        /// <param name="close"></param>
        /// <returns></returns>
        private List<string> CloseSonForms(bool close = true)
        {
            // This closes, or only lists, the forms opened from child list forms. For every open
            // form whose uid is stored in a child uid data source, each non-empty FormUID row of
            // its "DT" table is matched to an open form. That form is recorded, set to OK mode
            // and, when close is true, dismissed through item "2"; the list form itself is then
            // closed. With close false, nothing is closed and the returned uids are the only
            // result.
            var closArr = new List<string>();
            // ToList takes a snapshot first, so closing forms inside the loop does not change the
            // sequence being enumerated.
            foreach (Form formSon in SBOApp.Forms.Cast<Form>().Where(f => CB_LABEL_UDS_DBDS_OBJECT_TABLE_DESC.Any(t => f.UniqueID == CurrentForm.DataSources.UserDataSources.Item(t.Split(':')[2]).Value)).ToList())
            {
                foreach (string sonTable in CB_LABEL_UDS_DBDS_OBJECT_TABLE_DESC)
                {
                    string sonFormUserDataSourceUid = sonTable.Split(':')[2];
                    if (formSon.UniqueID == CurrentForm.DataSources.UserDataSources.Item(sonFormUserDataSourceUid).Value)
                    {
                        SAPbouiCOM.DataTable dbdsDT = formSon.DataSources.DataTables.Item("DT");
                        for (int i = 0; i < dbdsDT.Rows.Count; i++)
                        {
                            string FormUID = dbdsDT.GetValue("FormUID", i).ToString();
                            if (!string.IsNullOrEmpty(FormUID))
                            {
                                foreach (Form form in SBOApp.Forms)
                                {
                                    if (form.UniqueID == FormUID)
                                    {
                                        closArr.Add(form.UniqueID);
                                        // The mode is set to OK before the click on item "2". With
                                        // close false, the loop stops right after this, leaving
                                        // the form open in OK mode.
                                        form.Mode = BoFormMode.fm_OK_MODE;

                                        if (!close) break;

                                        form.Items.Item("2").Visible = true;
                                        form.Items.Item("2").Click();
                                        break;
                                    }
                                }
                            }
                        }

                        // Once the list form is closed, the loop over entries stops for that form.
                        if (close)
                        {
                            formSon.Close();
                            break;
                        }
                    }
                }
            }
            return closArr;
        }

        /// <summary>
        /// 单据转移清空多余单据一些数据
        /// </summary>
        private void ClearUserDateSource()
        {
            // Every child uid data source named in segment 2 is blanked, so the links that
            // CloseSonForms follows are gone afterwards. Nothing happens when CurrentForm is null.
            if (CurrentForm != null)
            {
                foreach (string sonTable in CB_LABEL_UDS_DBDS_OBJECT_TABLE_DESC)
                {
                    string sonFormUserDataSourceUid = sonTable.Split(':')[2];
                    CurrentForm.DataSources.UserDataSources.Item(sonFormUserDataSourceUid).Value = "";
                }
            }
        }

        /// <summary>
        /// 点击子单据checkbox
        /// </summary>
        /// <param name="pVal"></param>
        /// <param name="BubbleEvent"></param>
        private void ClickSonCheckBox(B1ItemEvent pVal, ref bool BubbleEvent)
        {
            // This handles a click on a child checkbox, whose entry is found by "{ItemUID}:".
            // Segment 2 of the entry gives the uid data source and segment 3 the header flag
            // field. Confirming with button 1 closes every child document form listed in the list
            // grid, closes the list, writes "N" and clears the uid. Declining writes "Y" back and
            // clears BubbleEvent so the click does not go through.
            SAPbouiCOM.Form sonForm = null;
            CheckBox SonItem = CurrentForm.Items.Item(pVal.ItemUID).Specific;
            string sonFormUserDataSourceUid = string.Empty;
            string sonCheckBoxItemUID = string.Empty;
            string sonTable = CB_LABEL_UDS_DBDS_OBJECT_TABLE_DESC.SingleOrDefault(s => s.Contains($"{pVal.ItemUID}:"));
            // A checkbox that is not named in any entry is ignored.
            if (string.IsNullOrEmpty(sonTable)) return;
            sonFormUserDataSourceUid = sonTable.Split(':')[2];
            // The entry is looked up again by ":{uds}:", and that text must also match exactly one
            // entry.
            sonCheckBoxItemUID = CB_LABEL_UDS_DBDS_OBJECT_TABLE_DESC.SingleOrDefault(s => s.Contains($":{sonFormUserDataSourceUid}:")).Split(':')[3];
            // Nothing is asked while the box reads as checked; the prompt appears only in the
            // unchecked state.
            if (SonItem.Checked) return;
            // The second button is the default, and it leads to the else branch that restores "Y".
            int sn = SBOApp.MessageBox("取消后已经保存的子单据将会丢失，是否继续？", DefaultBtn: 2, Btn1Caption: "确定", Btn2Caption: "取消");
            if (sn == 1)
            {
                // When the user confirms but no list form uid is stored, the method changes
                // nothing itself.
                if (CurrentForm.DataSources.UserDataSources.Item(sonFormUserDataSourceUid).Value.Length > 0)
                {
                    sonForm = SBOApp.Forms.Item(CurrentForm.DataSources.UserDataSources.Item(sonFormUserDataSourceUid).Value);

                    var SonGrid = sonForm.Items.Item("Grid").Specific as Grid;

                    for (int i = 0; i < SonGrid.DataTable.Rows.Count; i++)
                    {
                        var formuid = SonGrid.DataTable.GetValue("FormUID", i).ToString().Trim();
                        if (!string.IsNullOrEmpty(formuid))
                        {
                            // Rows for which Utils.GetForm yields null are skipped.
                            Form formSon = Utils.GetForm(SBOApp, formuid);
                            if (formSon != null)
                            {
                                formSon.Items.Item("2").Visible = true;
                                formSon.Items.Item("2").Click();
                            }
                        }
                    }
                    sonForm.Close();
                    CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO).SetValue(sonCheckBoxItemUID, 0, "N");
                    CurrentForm.DataSources.UserDataSources.Item(sonFormUserDataSourceUid).Value = "";
                }
            }
            else
            {
                CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO).SetValue(sonCheckBoxItemUID, 0, "Y");
                BubbleEvent = false;
            }
            return;
        }

        /// <summary>
        /// 点击子单据Label
        /// </summary>
        /// <param name="pVal"></param>
        private void ClickSonLabel(B1ItemEvent pVal)
        {
            // This opens the child documents behind a label, but only when that entry's header
            // flag field is "Y". A leading grid row with DocEntry "0" is dropped first. Then zero
            // rows opens a new child form, one row opens that child directly, and more rows show
            // the list form. Example: rows with DocEntry 0 and 35 shrink to one row, so child 35
            // opens and the list stays hidden.
            SAPbouiCOM.Form sonForm = null;
            string DocEntry = CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO).GetValue("DocEntry", 0);
            string sonCheckBoxItemUID = string.Empty;
            // Labels are matched by ":{ItemUID}:", so a label uid must sit between two colons in
            // its entry.
            string sonTable = CB_LABEL_UDS_DBDS_OBJECT_TABLE_DESC.SingleOrDefault(s => s.Contains($":{pVal.ItemUID}:"));
            if (string.IsNullOrEmpty(sonTable)) return;
            string sonFormUserDataSourceUid = sonTable.Split(':')[2];
            sonCheckBoxItemUID = CB_LABEL_UDS_DBDS_OBJECT_TABLE_DESC.SingleOrDefault(s => s.Contains($":{sonFormUserDataSourceUid}:")).Split(':')[3];
            if (CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO).GetValue(sonCheckBoxItemUID, 0) == "Y")
            {
                if (CurrentForm.DataSources.UserDataSources.Item(sonFormUserDataSourceUid).Value.Length > 0)
                {
                    sonForm = SBOApp.Forms.Item(CurrentForm.DataSources.UserDataSources.Item(sonFormUserDataSourceUid).Value);

                    var SonGrid = sonForm.Items.Item("Grid").Specific as Grid;

                    if (SonGrid.DataTable.Rows.Count > 0 && SonGrid.DataTable.GetValue("DocEntry", 0).ToString() == "0")
                    {
                        SonGrid.DataTable.Rows.Remove(0);
                    }

                    if (SonGrid.DataTable.Rows.Count == 0)
                    {
                        sonForm.Visible = false;
                        Utils.AddSonForm(SBOApp, sonForm.UniqueID, ShowForm);
                        return;
                    }
                    else if (SonGrid.DataTable.Rows.Count <= 1)
                    {
                        // This branch is reached only with exactly one row, because zero rows were
                        // handled above. Row 0 is opened and the list stays hidden.
                        sonForm.Visible = false;
                        Utils.ShowSonForm(SBOApp, sonForm.UniqueID, 0, ShowForm);
                        return;
                    }
                    sonForm.Visible = true;
                }
                else
                {
                    // No list form is open yet, so one is built from segment 4 as the type and
                    // from the part of segment 5 before '/' as the table.
                    string sonType = CB_LABEL_UDS_DBDS_OBJECT_TABLE_DESC.SingleOrDefault(s => s.Contains($":{sonFormUserDataSourceUid}:")).Split(':')[4];
                    string sonTable_2 = CB_LABEL_UDS_DBDS_OBJECT_TABLE_DESC.SingleOrDefault(s => s.Contains($":{sonFormUserDataSourceUid}:")).Split(':')[5];
                    string mainsonFormTitle = sonTable_2.Split('/')[0];
                    InitialSonListForm(mainsonFormTitle, sonType, sonFormUserDataSourceUid, DocEntry, false);
                    // This read takes the list form uid from the user data source, so opening the
                    // list form must already have stored it there.
                    sonForm = SBOApp.Forms.Item(CurrentForm.DataSources.UserDataSources.Item(sonFormUserDataSourceUid).Value);

                    var SonGrid = sonForm.Items.Item("Grid").Specific as Grid;

                    if (SonGrid.DataTable.Rows.Count > 0 && SonGrid.DataTable.GetValue("DocEntry", 0).ToString() == "0")
                    {
                        SonGrid.DataTable.Rows.Remove(0);
                    }

                    // The row handling is the same as above, except that the list form is not
                    // hidden first; it was opened with show set to false.
                    if (SonGrid.DataTable.Rows.Count == 0)
                    {
                        Utils.AddSonForm(SBOApp, sonForm.UniqueID, ShowForm);
                        return;
                    }
                    else if (SonGrid.DataTable.Rows.Count <= 1)
                    {
                        Utils.ShowSonForm(SBOApp, sonForm.UniqueID, 0, ShowForm);
                        return;
                    }
                    sonForm.Visible = true;
                }
                return;
            }
            return;
        }

        /// <summary>
        /// 初始化、加载数据、窗口展示
        /// </summary>
        /// <param name="sonTable"></param>
        /// <param name="sonType"></param>
        /// <param name="sonFormUserDataSourceUid"></param>
        /// <param name="BNOEntry"></param>
        /// <param name="show"></param>
        private void InitialSonListForm(string sonTable, string sonType, string sonFormUserDataSourceUid, string BNOEntry, bool show = false)
        {
            // The list form receives one semicolon-joined parameter. For form "F1", table "@T",
            // type "X", entry "35" and holder "uds1", the parameter is "F1;@T;X;35;uds1". The same
            // list form type is opened for every BusinessType.
            string param = $"{CurrentForm.UniqueID};{sonTable};{sonType};{BNOEntry};{sonFormUserDataSourceUid}";
            ShowForm("PELVIVIO_FF_BOSonList", param);
            // With show false, the caller decides visibility. With show true, the form is fetched
            // through the uid stored in the holder and made visible.
            if (show)
            {
                SAPbouiCOM.Form sonForm = SBOApp.Forms.Item(CurrentForm.DataSources.UserDataSources.Item(sonFormUserDataSourceUid).Value);
                sonForm.Visible = true;
            }
        }

        /// <summary>
        /// 主运单分提单物流信息其他费方式改变重新计算
        /// </summary>
        /// <param name="FormUID"></param>
        private void MBLOtherChangeCharge(string FormUID)
        {
            // This moves the valuation, tax, TOCDA and TOCDC amounts of the current PELVIVIO_BNO3
            // row to the side that matches the other-pay method. For "CC", the P fields are copied
            // to the C fields, and the P fields and the P total are blanked. Any other value
            // copies C to P and blanks the C side. The weight charge stays where it is. Example:
            // "CC" with U_PTax "12.5" leaves U_CTax "12.5" and U_PTax blank. Every source field
            // must parse as a decimal.
            var form = SBOApp.Forms.Item(FormUID);
            form.Freeze(true);
            DBDataSource formBN3 = form.DataSources.DBDataSources.Item(PELVIVIO_BNO3);

            if (formBN3.GetValue("U_OtherPayMethod", formBN3.Offset).Trim() == "CC")
            {
                var PValuationCharge = decimal.Parse(formBN3.GetValue("U_PValuationCharge", formBN3.Offset));
                var PTax = decimal.Parse(formBN3.GetValue("U_PTax", formBN3.Offset));
                var PTOCDA = decimal.Parse(formBN3.GetValue("U_PTOCDA", formBN3.Offset));
                var PTOCDC = decimal.Parse(formBN3.GetValue("U_PTOCDC", formBN3.Offset));

                formBN3.SetValue("U_CValuationcharge", formBN3.Offset, PValuationCharge.ToString());
                formBN3.SetValue("U_CTax", formBN3.Offset, PTax.ToString());
                formBN3.SetValue("U_CTOCDA", formBN3.Offset, PTOCDA.ToString());
                formBN3.SetValue("U_CTOCDC", formBN3.Offset, PTOCDC.ToString());

                formBN3.SetValue("U_PValuationCharge", formBN3.Offset, "");
                formBN3.SetValue("U_PTax", formBN3.Offset, "");
                formBN3.SetValue("U_PTOCDA", formBN3.Offset, "");
                formBN3.SetValue("U_PTOCDC", formBN3.Offset, "");
                formBN3.SetValue("U_PTPOTC", formBN3.Offset, "");
            }
            else
            {
                var CValuationCharge = decimal.Parse(formBN3.GetValue("U_CValuationCharge", formBN3.Offset));
                var CTax = decimal.Parse(formBN3.GetValue("U_CTax", formBN3.Offset));
                var CTOCDA = decimal.Parse(formBN3.GetValue("U_CTOCDA", formBN3.Offset));
                var CTOCDC = decimal.Parse(formBN3.GetValue("U_CTOCDC", formBN3.Offset));

                formBN3.SetValue("U_PValuationCharge", formBN3.Offset, CValuationCharge.ToString());
                formBN3.SetValue("U_PTax", formBN3.Offset, CTax.ToString());
                formBN3.SetValue("U_PTOCDA", formBN3.Offset, CTOCDA.ToString());
                formBN3.SetValue("U_PTOCDC", formBN3.Offset, CTOCDC.ToString());

                formBN3.SetValue("U_CValuationCharge", formBN3.Offset, "");
                formBN3.SetValue("U_CTax", formBN3.Offset, "");
                formBN3.SetValue("U_CTOCDA", formBN3.Offset, "");
                formBN3.SetValue("U_CTOCDC", formBN3.Offset, "");
                formBN3.SetValue("U_CTPOTC", formBN3.Offset, "");
            }
            // Totals are recomputed before MBLOtherPayChange receives the method, so they are
            // already up to date when it runs.
            MBLSum(FormUID);
            MBLOtherPayChange(form, formBN3.GetValue("U_OtherPayMethod", formBN3.Offset).Trim());

            form.Freeze(false);
        }

        /// <summary>
        /// 主运单分提单费用金额计算(其他费用)
        /// </summary>
        /// <param name="FormUID"></param>
        private void MBLChargeSum(string FormUID)
        {
            // U_FSC, U_SSC and U_OtherCost are added into one other-charge amount; for example,
            // 100 + 20 + 5 gives 125. The sum goes to U_PTOCDC when the method is "PP" and to
            // U_CTOCDC for any other value, including blank. The opposite side keeps its old
            // value, and MBLSum then refreshes both totals.
            var form = SBOApp.Forms.Item(FormUID);
            form.Freeze(true);
            DBDataSource formBN3 = form.DataSources.DBDataSources.Item(PELVIVIO_BNO3);

            var FeeTotal = decimal.Parse(formBN3.GetValue("U_FSC", formBN3.Offset));//燃油附加费
            var OtherFee = decimal.Parse(formBN3.GetValue("U_SSC", formBN3.Offset)); //监管附加费
            var OtherCost = decimal.Parse(formBN3.GetValue("U_OtherCost", formBN3.Offset)); //其他费用

            var TotalPriceCharge = FeeTotal + OtherFee + OtherCost;

            if (formBN3.GetValue("U_OtherPayMethod", formBN3.Offset).Trim() == "PP")
            {
                formBN3.SetValue("U_PTOCDC", formBN3.Offset, TotalPriceCharge.ToString());
            }
            else
            {
                formBN3.SetValue("U_CTOCDC", formBN3.Offset, TotalPriceCharge.ToString());
            }

            MBLSum(FormUID);

            form.Freeze(false);
        }

        /// <summary>
        /// 主运单分提单金额总计(包括三个Payment Total Cost)
        /// </summary>
        /// <param name="FormUID"></param>
        private void MBLSum(string FormUID)
        {
            // Each total is the sum of the five fields on its side. Example: P weight 300 +
            // valuation 0 + tax 15 + TOCDA 10 + TOCDC 125 gives a U_PTPOTC of 450. Both totals are
            // rewritten on every call, and all ten fields must parse as decimals.
            var form = SBOApp.Forms.Item(FormUID);
            form.Freeze(true);
            DBDataSource formBN3 = form.DataSources.DBDataSources.Item(PELVIVIO_BNO3);

            var PWeightCharge = decimal.Parse(formBN3.GetValue("U_PWeightCharge", formBN3.Offset));
            var PValuationCharge = decimal.Parse(formBN3.GetValue("U_PValuationCharge", formBN3.Offset));
            var PTax = decimal.Parse(formBN3.GetValue("U_PTax", formBN3.Offset));
            var PTOCDA = decimal.Parse(formBN3.GetValue("U_PTOCDA", formBN3.Offset));
            var PTOCDC = decimal.Parse(formBN3.GetValue("U_PTOCDC", formBN3.Offset));

            var PTPOTC = PWeightCharge + PValuationCharge + PTax +
                            PTOCDA + PTOCDC;
            formBN3.SetValue("U_PTPOTC", formBN3.Offset, PTPOTC.ToString());

            var CWeightCharge = decimal.Parse(formBN3.GetValue("U_CWeightCharge", formBN3.Offset));
            var CValuationCharge = decimal.Parse(formBN3.GetValue("U_CValuationCharge", formBN3.Offset));
            var CTax = decimal.Parse(formBN3.GetValue("U_CTax", formBN3.Offset));
            var CTOCDA = decimal.Parse(formBN3.GetValue("U_CTOCDA", formBN3.Offset));
            var CTOCDC = decimal.Parse(formBN3.GetValue("U_CTOCDC", formBN3.Offset));

            var CTPOTC = CWeightCharge + CValuationCharge + CTax +
                            CTOCDA + CTOCDC;
            formBN3.SetValue("U_CTPOTC", formBN3.Offset, CTPOTC.ToString());
            form.Freeze(false);
        }

        /// <summary>
        /// 主运单分提单Billed Weight改变后，触发Weight Charge计算等操作
        /// </summary>
        /// <param name="FormUID"></param>
        private void MBLFreightCharge(string FormUID)
        {
            // The weight charge is the billed weight times the price. Example: "150.5" times "2"
            // gives 301.0, which is stored in U_TotalPrice and also in U_PWeightCharge for freight
            // method "PP" or in U_CWeightCharge otherwise. The opposite weight field keeps its
            // value.
            var form = SBOApp.Forms.Item(FormUID);
            form.Freeze(true);
            DBDataSource Dsm = form.DataSources.DBDataSources.Item(PELVIVIO_OBNO);
            DBDataSource formBN3 = form.DataSources.DBDataSources.Item(PELVIVIO_BNO3);
            // Billed weight comes from the header (PELVIVIO_OBNO), while the price comes from the
            // MBL line data source.
            var BilledWeight = decimal.Parse(Dsm.GetValue("U_BillingWeight", Dsm.Offset).Trim());
            var Price = decimal.Parse(formBN3.GetValue("U_Price", formBN3.Offset).Trim());

            var WeightCharge = BilledWeight * Price;
            formBN3.SetValue("U_TotalPrice", formBN3.Offset, WeightCharge.ToString());
            if (formBN3.GetValue("U_FreightPayMethod", formBN3.Offset).Trim() == "PP")
            {
                formBN3.SetValue("U_PWeightCharge", formBN3.Offset, WeightCharge.ToString());
            }
            else
            {
                formBN3.SetValue("U_CWeightCharge", formBN3.Offset, WeightCharge.ToString());
            }

            MBLSum(FormUID);
            form.Freeze(false);
        }

        /// <summary>
        /// 分提单其他费方式改变重新计算
        /// </summary>
        /// <param name="FormUID"></param>
        protected void SBLOtherChangeCharge(string FormUID)
        {
            // SBLSum recomputes the totals before SBLOtherPayChange receives the method, so they
            // are already updated when that call runs.
            var form = SBOApp.Forms.Item(FormUID);
            form.Freeze(true);
            DBDataSource formBN4 = form.DataSources.DBDataSources.Item(PELVIVIO_BNO4);

            // This is the same PP/CC move as the MBL version, but applied to the PELVIVIO_BNO4
            // data source.
            if (formBN4.GetValue("U_OtherPayMethod", formBN4.Offset).Trim() == "CC")
            {
                var PValuationCharge = decimal.Parse(formBN4.GetValue("U_PValuationCharge", formBN4.Offset));
                var PTax = decimal.Parse(formBN4.GetValue("U_PTax", formBN4.Offset));
                var PTOCDA = decimal.Parse(formBN4.GetValue("U_PTOCDA", formBN4.Offset));
                var PTOCDC = decimal.Parse(formBN4.GetValue("U_PTOCDC", formBN4.Offset));

                formBN4.SetValue("U_CValuationCharge", formBN4.Offset, PValuationCharge.ToString());
                formBN4.SetValue("U_CTax", formBN4.Offset, PTax.ToString());
                formBN4.SetValue("U_CTOCDA", formBN4.Offset, PTOCDA.ToString());
                formBN4.SetValue("U_CTOCDC", formBN4.Offset, PTOCDC.ToString());

                formBN4.SetValue("U_PValuationCharge", formBN4.Offset, "");
                formBN4.SetValue("U_PTax", formBN4.Offset, "");
                formBN4.SetValue("U_PTOCDA", formBN4.Offset, "");
                formBN4.SetValue("U_PTOCDC", formBN4.Offset, "");
                formBN4.SetValue("U_PTPOTC", formBN4.Offset, "");
            }
            else
            {
                var CValuationCharge = decimal.Parse(formBN4.GetValue("U_CValuationCharge", formBN4.Offset));
                var CTax = decimal.Parse(formBN4.GetValue("U_CTax", formBN4.Offset));
                var CTOCDA = decimal.Parse(formBN4.GetValue("U_CTOCDA", formBN4.Offset));
                var CTOCDC = decimal.Parse(formBN4.GetValue("U_CTOCDC", formBN4.Offset));

                formBN4.SetValue("U_PValuationCharge", formBN4.Offset, CValuationCharge.ToString());
                formBN4.SetValue("U_PTax", formBN4.Offset, CTax.ToString());
                formBN4.SetValue("U_PTOCDA", formBN4.Offset, CTOCDA.ToString());
                formBN4.SetValue("U_PTOCDC", formBN4.Offset, CTOCDC.ToString());

                formBN4.SetValue("U_CValuationCharge", formBN4.Offset, "");
                formBN4.SetValue("U_CTax", formBN4.Offset, "");
                formBN4.SetValue("U_CTOCDA", formBN4.Offset, "");
                formBN4.SetValue("U_CTOCDC", formBN4.Offset, "");
                formBN4.SetValue("U_CTPOTC", formBN4.Offset, "");
            }
            SBLSum(FormUID);
            SBLOtherPayChange(form, formBN4.GetValue("U_OtherPayMethod", formBN4.Offset).Trim());
            form.Freeze(false);
        }

        /// <summary>
        /// 分提单费用金额计算(其他费用)
        /// </summary>
        /// <param name="FormUID"></param>
        protected void SBLChargeSum(string FormUID)
        {
            // This is the SBL counterpart of MBLChargeSum on PELVIVIO_BNO4. Example: U_FSC 40 +
            // U_SSC 0 + U_OtherCost 10 gives 50, written to U_PTOCDC for "PP" and to U_CTOCDC
            // otherwise.
            var form = SBOApp.Forms.Item(FormUID);
            form.Freeze(true);
            DBDataSource formBN4 = form.DataSources.DBDataSources.Item(PELVIVIO_BNO4);

            var FeeTotal = decimal.Parse(formBN4.GetValue("U_FSC", formBN4.Offset));//燃油附加费
            var OtherFee = decimal.Parse(formBN4.GetValue("U_SSC", formBN4.Offset));//监管附加费
            var OtherCost = decimal.Parse(formBN4.GetValue("U_OtherCost", formBN4.Offset));//其他费用

            var TotalPriceCharge = FeeTotal + OtherFee + OtherCost;

            if (formBN4.GetValue("U_OtherPayMethod", formBN4.Offset).Trim() == "PP")
            {
                formBN4.SetValue("U_PTOCDC", formBN4.Offset, TotalPriceCharge.ToString());
            }
            else
            {
                formBN4.SetValue("U_CTOCDC", formBN4.Offset, TotalPriceCharge.ToString());
            }

            SBLSum(FormUID);

            form.Freeze(false);
        }

        /// <summary>
        /// 分提单单据三个组合金额总计
        /// </summary>
        /// <param name="FormUID"></param>
        protected void SBLSum(string FormUID)
        {
            // This is the SBL counterpart of MBLSum. It writes U_PTPOTC and U_CTPOTC on the
            // current PELVIVIO_BNO4 row from the five fields on each side.
            var form = SBOApp.Forms.Item(FormUID);
            form.Freeze(true);
            DBDataSource formBN4 = form.DataSources.DBDataSources.Item(PELVIVIO_BNO4);

            var PWeightCharge = decimal.Parse(formBN4.GetValue("U_PWeightCharge", formBN4.Offset));
            var PValuationCharge = decimal.Parse(formBN4.GetValue("U_PValuationCharge", formBN4.Offset));
            var PTax = decimal.Parse(formBN4.GetValue("U_PTax", formBN4.Offset));
            var PTOCDA = decimal.Parse(formBN4.GetValue("U_PTOCDA", formBN4.Offset));
            var PTOCDC = decimal.Parse(formBN4.GetValue("U_PTOCDC", formBN4.Offset));

            var PTPOTC = PWeightCharge + PValuationCharge + PTax +
                            PTOCDA + PTOCDC;
            formBN4.SetValue("U_PTPOTC", formBN4.Offset, PTPOTC.ToString());

            var CWeightCharge = decimal.Parse(formBN4.GetValue("U_CWeightCharge", formBN4.Offset));
            var CValuationCharge = decimal.Parse(formBN4.GetValue("U_CValuationCharge", formBN4.Offset));
            var CTax = decimal.Parse(formBN4.GetValue("U_CTax", formBN4.Offset));
            var CTOCDA = decimal.Parse(formBN4.GetValue("U_CTOCDA", formBN4.Offset));
            var CTOCDC = decimal.Parse(formBN4.GetValue("U_CTOCDC", formBN4.Offset));

            var CTPOTC = CWeightCharge + CValuationCharge + CTax +
                            CTOCDA + CTOCDC;
            formBN4.SetValue("U_CTPOTC", formBN4.Offset, CTPOTC.ToString());
            form.Freeze(false);
        }

        /// <summary>
        /// 分提单Billed Weight改变后，触发Weight Charge计算等操作
        /// </summary>
        /// <param name="FormUID"></param>
        protected void SBLFreightCharge(string FormUID)
        {
            // SE forms skip the weight calculation entirely, so their SBL weight fields and totals
            // are not touched here.
            if (BusinessType == "SE") return;

            var form = SBOApp.Forms.Item(FormUID);
            form.Freeze(true);
            DBDataSource Dsm = form.DataSources.DBDataSources.Item(PELVIVIO_OBNO);
            DBDataSource formBN4 = form.DataSources.DBDataSources.Item(PELVIVIO_BNO4);
            // As in MBLFreightCharge, the weight comes from the header and the price from the SBL
            // row. Example: 80 times 3.5 gives 280.0.
            var BilledWeight = decimal.Parse(Dsm.GetValue("U_BillingWeight", Dsm.Offset).Trim());
            var Price = decimal.Parse(formBN4.GetValue("U_Price", formBN4.Offset).Trim());

            var WeightCharge = BilledWeight * Price;
            formBN4.SetValue("U_TotalPrice", formBN4.Offset, WeightCharge.ToString());
            if (formBN4.GetValue("U_FreightPayMethod", formBN4.Offset).Trim() == "PP")
            {
                formBN4.SetValue("U_PWeightCharge", formBN4.Offset, WeightCharge.ToString());
            }
            else
            {
                formBN4.SetValue("U_CWeightCharge", formBN4.Offset, WeightCharge.ToString());
            }

            SBLSum(FormUID);
            form.Freeze(false);
        }

        /// <summary>
        /// 根据员工所在部门带出组别
        /// </summary>
        /// <param name="empID"></param>
        private void GetTeamLeaderNameInformation(int empID)
        {
            // This fills U_Groups with the name of the employee's department: OHEM gives the dept
            // code and OUDP gives the name. A missing employee, a blank dept or an unknown
            // department code each write an empty string, so every outcome overwrites the field.
            dynamic rset = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            string strsql_dep = "SELECT dept FROM OHEM WHERE empID={0}";
            var sql_dep = string.Format(strsql_dep, empID);
            rset.DoQuery(sql_dep);
            if (rset.RecordCount > 0)
            {
                if (!string.IsNullOrEmpty(rset.Fields.Item("dept").Value.ToString().Trim()))
                {
                    var dptid = rset.Fields.Item("dept").Value.ToString().Trim();
                    var strsql_dpn = "SELECT Name FROM OUDP WHERE Code={0}";
                    strsql_dpn = string.Format(strsql_dpn, dptid);
                    rset.DoQuery(strsql_dpn);
                    if (rset.RecordCount > 0)
                    {
                        var dptname = rset.Fields.Item("Name").Value.ToString().Trim();
                        DBDataSource Dsm = null;
                        Dsm = CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO);
                        Dsm.SetValue("U_Groups", Dsm.Offset, dptname.ToString());
                    }
                    else
                    {
                        DBDataSource Dsm = null;
                        Dsm = CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO);
                        Dsm.SetValue("U_Groups", Dsm.Offset, "");
                    }
                }
                else
                {
                    DBDataSource Dsm = null;
                    Dsm = CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO);
                    Dsm.SetValue("U_Groups", Dsm.Offset, "");
                }
            }
            else
            {
                DBDataSource Dsm = null;
                Dsm = CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO);
                Dsm.SetValue("U_Groups", Dsm.Offset, "");
            }
        }

        /// <summary>
        /// 根据员工所在部门带出客服名称
        /// </summary>
        /// <param name="empID"></param>
        public void GetClientNameInformation(int empID)
        {
            // This fills U_ServiceName with the jobTitle of an employee in the same department as
            // empID who holds the position named in the OHPS query. When several employees match,
            // the first row of the recordset is used. Every step that finds nothing writes an
            // empty string.
            dynamic rset = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            string strsql_pos = "SELECT Position,dept FROM OHEM WHERE empID={0}";
            strsql_pos = string.Format(strsql_pos, empID);
            rset.DoQuery(strsql_pos);
            if (rset.RecordCount > 0)
            {
                if (!string.IsNullOrEmpty(rset.Fields.Item("dept").Value.ToString().Trim()))
                {
                    var dptid = rset.Fields.Item("dept").Value.ToString().Trim();

                    //获取职位ID
                    string strsql_dpt = "SELECT posID FROM OHPS WHERE name=N'客服' ";
                    var Rset_dpt = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
                    Rset_dpt.DoQuery(strsql_dpt);
                    if (Rset_dpt.RecordCount > 0)
                    {
                        var PositionId = Rset_dpt.Fields.Item("posID").Value.ToString().Trim();
                        var strsql_col = "SELECT jobTitle  FROM OHEM WHERE Position={0} AND dept={1} ";
                        strsql_col = string.Format(strsql_col, PositionId, dptid);
                        rset.DoQuery(strsql_col);
                        if (rset.RecordCount > 0)
                        {
                            var name = rset.Fields.Item("jobTitle").Value.ToString().Trim();

                            DBDataSource Dsm = null;
                            Dsm = CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO);
                            Dsm.SetValue("U_ServiceName", Dsm.Offset, name.ToString());
                        }
                        else
                        {
                            DBDataSource Dsm = null;
                            Dsm = CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO);
                            Dsm.SetValue("U_ServiceName", Dsm.Offset, "");
                        }
                    }
                    else
                    {
                        DBDataSource Dsm = null;
                        Dsm = CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO);
                        Dsm.SetValue("U_ServiceName", Dsm.Offset, "");
                    }
                }
                else
                {
                    DBDataSource Dsm = null;
                    Dsm = CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO);
                    Dsm.SetValue("U_ServiceName", Dsm.Offset, "");
                }
            }
            else
            {
                DBDataSource Dsm = null;
                Dsm = CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO);
                Dsm.SetValue("U_ServiceName", Dsm.Offset, "");
            }
        }

        /// <summary>
        /// 刷新航次序号，防止跨天
        /// </summary>
        private void RefreshSerNum()
        {
            // This reloads U_SerialNum from the saved header row with the same DocEntry,
            // overwriting the value on the form. A blank DocEntry returns before any recordset
            // exists. When no saved row is found, the field is left as it is.
            DBDataSource Dsm = CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OBNO);
            string docentry = Dsm.GetValue("DocEntry", Dsm.Offset).Trim();
            if (string.IsNullOrEmpty(docentry)) return;
            dynamic rset = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            string strsqlsernum = $"SELECT U_SerialNum FROM [{PELVIVIO_OBNO}] WHERE DocEntry={docentry} ";
            rset.DoQuery(strsqlsernum);
            if (rset.RecordCount > 0)
            {
                Dsm.SetValue("U_SerialNum", Dsm.Offset, (dynamic)rset.Fields.Item("U_SerialNum").Value);
            }

            // The recordset COM object is released as soon as it has been read.
            if (Marshal.IsComObject((object)rset)) Marshal.FinalReleaseComObject(rset);
        }

        /// <summary>
        /// 复制单据（新单）
        /// </summary>
        /// <param name="ParentFormUID"></param>
        private void CopyFromAirOrderUsed(string ParentFormUID)
        {
            // This starts a new document from a parent form that holds @PELVIVIO_FF_OAOU. Like the
            // other copy methods, it runs the add command, stores BaseEntry and ParentUID, sets
            // DocEntry, serial number, cargo combos, date and base fields, and then copies eight
            // header fields. Unlike them, it writes at Ds_new.Offset, reads ONNM by
            // BusinessObject.Key without a lock hint, and sets no U_BaseSerial.
            SAPbouiCOM.Form Fm_new = null;
            SAPbouiCOM.Form Fm_previous = null;
            SAPbouiCOM.DBDataSource Ds_previous = null;
            SAPbouiCOM.DBDataSource Ds_new = null;
            string Ds_previousDocEntry = string.Empty;
            // The keys are source fields on the parent, and the values are target header fields.
            // Example: the parent's U_OrderNumber becomes U_MBLNumber, and its DocEntry becomes
            // U_MBLEntry.
            Dictionary<string, string> MapCardCodeToOND = new Dictionary<string, string>()
            {
                  ["DocEntry"] = "U_MBLEntry",
                  ["U_OrderNumber"] = "U_MBLNumber",
                  ["U_PortCode"] = "U_EndPortCode",
                  ["U_DestinationPortC"] = "U_EndPortThCode",
                  ["U_DestinationPort"] = "U_EndPort",
                  ["U_CompanyC"] = "U_CardCode",
                  ["U_Company"] = "U_CardName",
                  ["U_Contact"] = "U_CntctCode",
            };

            try
            {
                //获取新窗口和旧窗口
                Fm_new = CurrentForm;

                Utils.SetRemarkByItem(CurrentForm, "13", "ABC");

                SBOApp.Menus.Item("1282").Activate(); // 增加

                Ds_new = Fm_new.DataSources.DBDataSources.Item(PELVIVIO_OBNO);

                Fm_previous = SBOApp.Forms.Item(ParentFormUID);

                Ds_previous = Fm_previous.DataSources.DBDataSources.Item("@PELVIVIO_FF_OAOU");

                Ds_previousDocEntry = Ds_previous.GetValue("DocEntry", Ds_previous.Offset).Trim();

                Fm_new.DataSources.UserDataSources.Item("BaseEntry").Value = Ds_previousDocEntry;
                Fm_new.DataSources.UserDataSources.Item("ParentUID").Value = ParentFormUID;

                dynamic rset = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
                string strsql = $"SELECT AutoKey FROM ONNM  WHERE OBJECTCODE = N'{Fm_new.BusinessObject.Key}'";
                rset.DoQuery(strsql);
                Ds_new.SetValue("DocEntry", Ds_new.Offset, rset.Fields.Item("AutoKey").Value.ToString());

                SerialNumber.GetInstance().GetSerialNumberByProc(Fm_new);
                Utils.InitialCargoComboBox(SBOCompany, Fm_new, Cargo_UID_Field);

                Ds_new.SetValue("U_DocDate", Ds_new.Offset, System.DateTime.Now.ToString("yyyyMMdd"));
                Ds_new.SetValue("U_BaseType", Ds_new.Offset, Fm_previous.TypeEx.Trim());
                Ds_new.SetValue("U_BaseEntry", Ds_new.Offset, Ds_previousDocEntry);

                // The mapped fields are written after the base fields, so a mapping onto one of
                // those fields would overwrite it.
                foreach (var key in MapCardCodeToOND.Keys)
                {
                    Ds_new.SetValue(MapCardCodeToOND[key], Ds_new.Offset, Ds_previous.GetValue(key, Ds_previous.Offset).Trim());
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        #region 辅助方法
        internal void SetTabHidden(string ItemUID, string TabUID)
        {
            // A checked box hides the tab item TabUID and an unchecked box shows it. The refresh
            // runs inside the freeze.
            CurrentForm.Freeze(true);

            CheckBox CB = CurrentForm.Items.Item(ItemUID).Specific;

            CurrentForm.Items.Item(TabUID).Visible = !CB.Checked;
            CurrentForm.Refresh();
            CurrentForm.Freeze(false);
        }

        protected abstract string SourceObject { get; }

        protected abstract string[] SumMapping { get; }

        #region Combobox

        protected virtual void Combobox_Initialize()
        {
            // One recordset is reused for every fill. The cargo and header combos always fill. The
            // currency combos "1000093" and "185" fill only when BusinessType is not "OR",
            // "txt_asc" fills only on the FF form, and "336" fills from @PELVIVIO_FF_DTYP for
            // every type. Each listed item must exist on the forms that reach its call.
            var s = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            //计费方式
            Utils.ComboBox_Cargo_Initial(s, CurrentForm, Cargo_ComboBoxUID_Field);

            //业务类型
            Utils.ComboBox_Main_Initial(s, CurrentForm, BnsOperation_ComboBoxUID_Field);

            if (BusinessType != "OR")
            {
                //费用币种
                Utils.ComboBox_InitialItem(s, CurrentForm.Items.Item("1000093"), "DocCurrCod",
                                            "CurrName", "OCRN", null, null, true, true);

                //应收币种
                Utils.ComboBox_InitialItem(s, CurrentForm.Items.Item("185"), "DocCurrCod",
                                            "CurrName", "OCRN", null, null, true, true);
                if (CurrentForm.TypeEx == "PELVIVIO_FF_BusinessOpera")
                {
                    //分管公司
                    Utils.ComboBox_InitialItem(s, CurrentForm.Items.Item("txt_asc"), "Code",
                                               "Name", "@PELVIVIO_FF_OASC", null, null, true, true);
                }
            }
            //地址模式
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("336"), "Code", "Name",
                                            "@PELVIVIO_FF_DTYP", @"CAST(Code AS INT)", null, null, true, true, true);

        }

        private void ComboBox_SelectDefault()
        {
            // This selects default header and cargo combo values. The finally block unfreezes the
            // form even when a default fails. The exception still reaches the caller, such as
            // FormEditModeChange in add mode.
            CurrentForm.Freeze(true);
            try
            {
                //默认业务类型
                Utils.ComboBox_Main_SelectDefault(CurrentForm, PELVIVIO_OBNO, BnsOperation_ComboBoxUID_Field);

                //默认计费方式
                Utils.ComboBox_Cargo_SelectDefault(CurrentForm, Cargo_ComboBoxUID_Field, PELVIVIO_BNO1);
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
        #endregion

        /// <summary>
        /// 登记已使用的空运单号
        /// </summary>
        public void AddAirOrderUsed()
        {
            // This records one use of the order number typed in item "1000013". It inserts a usage
            // row into PELVIVIO_OAOU, raises the source row's U_UseCount by one and advances the
            // ONNM AutoKey of the used-object code, all in one batch. A blank number returns at
            // once.
            dynamic rset = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            string objectCode = PELVIVIO_AirOrderUsed;
            string orderNumber = B1Assistant.Item.GetValue(CurrentForm, "1000013").ToString().Trim();
            if (string.IsNullOrEmpty(orderNumber)) return;

            string safeOrderNumber = orderNumber.Replace("'", "''");
            rset.DoQuery($"SELECT 1 FROM [{PELVIVIO_OAOD}] WHERE U_OrderNumber=N'{safeOrderNumber}' ");
            // A usage is recorded only for order numbers that exist in the PELVIVIO_OAOD table. An
            // unknown number is ignored without any message.
            if (rset.RecordCount > 0)
            {
                string docEntry = string.Empty;
                string serialNum = string.Empty;
                // The AutoKey read here becomes both the DocEntry and the DocNum of the new row.
                // The batch then adds one to AutoKey for the next call.
                rset.DoQuery($" SELECT AutoKey  FROM [ONNM] WHERE ObjectCode=N'{PELVIVIO_AirOrderUsed}' ");
                if (rset.RecordCount > 0)
                {
                    docEntry = Convert.ToString(rset.Fields.Item("AutoKey").Value);
                    serialNum = SerialNumber.GetInstance().CreateSerialNumber(objectCode, "");
                    // The placeholders are: {0} DocEntry, {1} serial, {2} escaped order number,
                    // {3} usage table, {4} object code and {5} source table. The '--' before
                    // CreateTime comments out the rest of that SQL line, so 14 columns line up
                    // with 14 selected values. Port, destination and airline come from the
                    // matching source row, and the dates use GETDATE().
                    string sql = string.Format("INSERT INTO [{3}](DocEntry,DocNum,[Object],[Status],CreateDate,--CreateTime,\r\n" +
                                               "      U_Status,U_SerialNum,U_OrderNumber,U_PortCode,U_DestinationPortC,U_DestinationPort,U_Airline,U_DocDueDate,U_UsedDate) \r\n" +
                                               "      SELECT {0},{0},N'{4}',N'O',GETDATE(),N'P',N'{1}',N'{2}',U_PortCode,U_DestinationPortC,U_DestinationPort,U_Airline,GETDATE(),GETDATE()\r\n" +
                                               "      FROM [{5}] WHERE U_OrderNumber=N'{2}';  \r\n" +
                                               "  UPDATE [{5}] SET U_UseCount = ISNULL(U_UseCount,0)+1 Where U_OrderNumber = '{2}'\r\n" +
                                               "  UPDATE [ONNM] SET AutoKey=AutoKey+1 WHERE ObjectCode=N'{4}' ",
                                               docEntry, serialNum, safeOrderNumber, PELVIVIO_OAOU, PELVIVIO_AirOrderUsed, PELVIVIO_OAOD);
                    try
                    {
                        rset.DoQuery(sql);
                    }
                    catch (Exception ex)
                    {
                        throw ex;
                    }
                }
            }
        }

        #endregion
        #endregion

        #region Matrix

        private void SelectClickRowAndSetOffset(string MatrixUID, string TableName, int Row, string KeyCol = "col_LineId")
        {
            // This selects the clicked matrix row with single selection and moves the data
            // source's Offset to that row's record, which GetDBDSOffSet finds through KeyCol. Rows
            // beyond VisualRowCount are ignored, and Offset is assigned only when it changes.
            Matrix m = CurrentForm.Items.Item(MatrixUID).Specific;
            DBDataSource d = CurrentForm.DataSources.DBDataSources.Item(TableName);
            if (m.VisualRowCount >= Row)
            {
                m.SelectRow(Row, true, false);
                var offset = GetDBDSOffSet(m, d, Row, KeyCol);
                if (d.Offset != offset)
                {
                    d.Offset = offset;
                }
            }
        }
        #endregion
    }
}
