/*
 * Runs the freight-forwarding quote form on top of B1Form: it registers its five linked matrices
 * and per-status item enablement, fills header defaults in add mode, and handles the add, copy and
 * delete row menu commands itself. Port rows in mtx_4 are parents of mtx_1 and mtx_5 rows, which
 * in turn parent mtx_2 and mtx_6 rows. AddRow links a child row to its parent by copying the
 * parent's col_f key into the child's col_FID cell. Subclasses supply every data source name, so
 * one base serves several form types, and the form's TypeEx picks which transport modes are
 * listed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using SAPbouiCOM;
using SAPbobsCOM;
using SAPBoAddon;
using B1AddonBase = SAPBoAddon.B1AddonBase;
using SAPBoAddon.B1FormList;

namespace BoAddonBiz_FreightForwarder.BusinessBase
{
    /// <summary>
    /// 报价单
    /// </summary>
    public abstract partial class B1Form_Quote_Base : B1Form
    {
        protected BoFormMode CurrentMode; //存储落地的Mode值
        protected int CargoCurrentOffset =0;
        protected int FileCurrentOffset = 0;

        /// <summary>
        /// Subclasses supply these data source names. OQOT is the header, read at row 0 for
        /// U_Status and U_CardName. QOT1, QOT2, QOT4, QOT5 and QOT6 back the matrices with the same
        /// digit. QOT3 feeds the cargo combo boxes, and QOT3 and QOT7 are the sets counted in
        /// FormEditModeChange.
        /// </summary>
        protected abstract String PELVIVIO_OQOT { get; }
        protected abstract String PELVIVIO_QOT1 { get; }
        protected abstract String PELVIVIO_QOT2 { get; }
        protected abstract String PELVIVIO_QOT3 { get; }
        protected abstract String PELVIVIO_QOT4 { get; }
        protected abstract String PELVIVIO_QOT5 { get; }
        protected abstract String PELVIVIO_QOT6 { get; }
        protected abstract string PELVIVIO_QOT7 { get; }

		protected abstract string Target_Delegate_Object { get; }
		protected abstract string Target_SalesOrder_Object { get; }

        /// <summary>
        /// 当前模式和单据状态下是否允许添加或删除行
        /// </summary>
        private bool AllowAddMatrixRow
        {
            // Showing the warning is a side effect of reading this property. Only the copy-row
            // menu path reads it, so adding rows through the menu does not go through this check.
            get
            {
                if (CurrentForm.Mode == BoFormMode.fm_FIND_MODE || CurrentForm.Mode == BoFormMode.fm_VIEW_MODE || CurrentForm.Mode == BoFormMode.fm_PRINT_MODE)
                {
                    SBOApp.StatusBar.SetText(string.Format("当前编辑模式下不允许添加或删除行"),
                        BoMessageTime.bmt_Short,
                        BoStatusBarMessageType.smt_Warning);
                    return false;
                }
                // Reads header row 0, so only a document whose status is still "P" accepts row
                // changes. Any other code, including an empty one on a new record, blocks them.
                if (CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OQOT).GetValue("U_Status", 0) != "P")
                {
                    SBOApp.StatusBar.SetText(string.Format("当前单据状态下不允许添加或删除行"),
                        BoMessageTime.bmt_Short,
                        BoStatusBarMessageType.smt_Warning);
                    return false;
                }
                return true;
            }
        }

        /// <summary>
        /// Stays null until the first read of Cargo_ComboBoxUID_Field. The map is then built once
        /// per form instance and never rebuilt.
        /// </summary>
        private Dictionary<string, string> _Cargo_ComboBoxUID_Field = null;
        /// <summary>
        /// 存储货物信息窗体的所有下拉框控件名称和数据源别名
        /// </summary>
        public Dictionary<string, string> Cargo_ComboBoxUID_Field
        {
            get
            {
                if (_Cargo_ComboBoxUID_Field == null)
                {
                    _Cargo_ComboBoxUID_Field = new Dictionary<string, string>();
                    //调用方法扫描
                    XmlDocument sXmlDQT = new XmlDocument();
                    sXmlDQT.LoadXml(CurrentForm.GetAsXML());
                    // This finds combo boxes (type 113) bound to the cargo table PELVIVIO_QOT3.
                    // ChildNodes[1] assumes the form XML starts with a declaration node. A second
                    // combo box with the same uid would make the dictionary Add throw.
                    XmlNodeList FormItemList = sXmlDQT.ChildNodes[1].SelectNodes(string.Format("//item[@type='113']/specific/databind[@table='{0}']", PELVIVIO_QOT3));
                    foreach (XmlNode node in FormItemList)
                    {
                        // The databind node sits under specific, which sits under the item
                        // element, so two ParentNode steps reach the item that carries the uid.
                        // The map goes from item uid to column alias.
                        string item_uid = node.ParentNode.ParentNode.Attributes["uid"].Value;
                        string value = node.Attributes["alias"].Value;
                        _Cargo_ComboBoxUID_Field.Add(item_uid, value);
                    }
                }
                return _Cargo_ComboBoxUID_Field;
            }
        }

        protected string CurrentMatrix = string.Empty;

        /// <summary>
        /// Subscribes the handlers to the base-class events once per instance. Each handler then
        /// runs whenever the base raises that event.
        /// </summary>
        public B1Form_Quote_Base()
        {
            this.frm_ItemEvent += B1Form_Quote_Base_frm_ItemEvent;
            this.frm_MenuEvent += B1Form_Quote_Base_frm_MenuEvent;
            this.frm_ChooseFormListEvent += B1Form_Quote_Base_frm_ChooseFormListEvent;
            this.frm_FormDataEvent += B1Form_Quote_Base_frm_FormDataEvent;

        }

        /// <summary>
        /// Rows in these matrices are added, copied and deleted here in the before-action phase.
        /// BubbleEvent is then cancelled so the system does not repeat the operation on the matrix.
        /// </summary>
        private void B1Form_Quote_Base_frm_MenuEvent(B1AddonBase.B1MenuEvent pVal, ref bool BubbleEvent)
        {
            // Menu events are not tied to this form, so any form whose TypeEx differs from the
            // configured form type is ignored.
            if (CurrentForm.TypeEx == FormSetting.FormType)
            {
                #region beforeAction and UID = 复制行
                // Copying only applies to items whose uid starts with mtx_. The row taken is the
                // first selected row; GetNextSelectedRow yields -1 when no row is selected.
                if (pVal.BeforeAction == true && pVal.MenuUID == "1294" && pVal.ItemUID.StartsWith("mtx_"))
                {
                    Matrix matrix = CurrentForm.Items.Item(pVal.ItemUID).Specific;
                    int matrix_row = matrix.GetNextSelectedRow();
                    if (AllowAddMatrixRow)
                    {
                        CopyMatrixRow(pVal.ItemUID, matrix_row);
                    }
                    // Cancelled even when AllowAddMatrixRow refused, so a blocked copy does
                    // nothing rather than falling back to the system's own copy.
                    BubbleEvent = false;
                }
                #endregion
                #region beforeAction and UID = 添加行
                else if (pVal.BeforeAction == true && pVal.MenuUID == "1292")
                {
                    // When the menu was not raised from a matrix, the command falls back to adding
                    // a port row in mtx_4.
                    string itemUID = pVal.ItemUID.StartsWith("mtx_") ? pVal.ItemUID : "mtx_4";
                    switch (itemUID)
                    {
                        case "mtx_4":
                            Matrix mtx4 = CurrentForm.Items.Item("mtx_4").Specific;
                            // Uses col_11 as the check column here, while Add passes col_10 for
                            // the same matrix and FormEditModeChange passes none.
                            SAPBoAddon.B1Assistant.Matrix.AutoAddNewLine(CurrentForm, "mtx_4", "col_f", PELVIVIO_QOT4, -1, "Lineid", "VisOrder", true, "col_11");
                            break;
                        case "mtx_1":
                            AddRow("mtx_4", "mtx_1", PELVIVIO_QOT1, "col_14", "港口"); //AddRow
                            break;
                        case "mtx_2":
                            AddRow("mtx_1", "mtx_2", PELVIVIO_QOT2, "col_15", "费用项");
                            break;
                        case "mtx_5":
                            AddRow("mtx_4", "mtx_5", PELVIVIO_QOT5, "col_10", "港口");
                            break;
                        case "mtx_6":
                            AddRow("mtx_5", "mtx_6", PELVIVIO_QOT6, "col_15", "底价费用项");
                            break;
                        default:
                            break;
                    }
                    // 行已由上面添加，系统不再添加
                    BubbleEvent = false;
                }
                #endregion
                #region beforeAction and UID = 删除行
                else if (pVal.BeforeAction == true && pVal.MenuUID == "1293")
                {
                    switch (pVal.ItemUID)
                    {
                        case "mtx_4":
                            // Deleting a port must cascade down both child chains: first the
                            // mtx_1/mtx_2 branch, then the mtx_5/mtx_6 branch. That takes two
                            // calls with the same parent.
                            PortDeleteRow("mtx_4", PELVIVIO_QOT4, "mtx_1", PELVIVIO_QOT1, "mtx_2", PELVIVIO_QOT2);
                            PortDeleteRow("mtx_4", PELVIVIO_QOT4, "mtx_5", PELVIVIO_QOT5, "mtx_6", PELVIVIO_QOT6);
                            break;
                        case "mtx_1":
                            ChargeDeleteRow("mtx_1", PELVIVIO_QOT1, "mtx_2", PELVIVIO_QOT2);
                            break;
                        case "mtx_2":
                            // mtx_2 and mtx_6 are leaf tables with no children, so the clicked row
                            // and its data source line are removed directly.
                            SAPBoAddon.B1Assistant.Matrix.DeleteRowAndDbdsLine(CurrentForm, PELVIVIO_QOT2, "Lineid", "mtx_2", "col_f", pVal.Row, true);
                            break;
                        case "mtx_5":
                            ChargeDeleteRow("mtx_5", PELVIVIO_QOT5, "mtx_6", PELVIVIO_QOT6);
                            break;
                        case "mtx_6":
                            SAPBoAddon.B1Assistant.Matrix.DeleteRowAndDbdsLine(CurrentForm, PELVIVIO_QOT6, "Lineid", "mtx_6", "col_f", pVal.Row, true);
                            break;
                        default:
                            break;
                    }
                    // Cancelled for every item, not only the matrices listed above. The system's
                    // own delete-row never runs on this form.
                    BubbleEvent = false;
                }
                #endregion
                #region 滚动到文件
                else if (pVal.MenuUID == "1287" && pVal.BeforeAction == false)
                {
                    // Runs only after menu 1287 has finished, and empties the QOT7 data source so
                    // none of its lines remain on the form.
                    CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_QOT7).Clear();
                }
                #endregion
            }
        }

        /// <summary>
        /// Fires only in the after phase. It copies the first selected row's Name, Cellolar and Fax
        /// into the header's contact code, phone and fax fields.
        /// </summary>
        private void B1FormList_B1ListFormEvent(B1FormListEvents pVal, ref bool BubbleEvent)
        {
            //联系人窗口处理
            if (!pVal.BeforeEvent)
            {
                // Setting CloseForm to false asks the list form to stay open after the selection.
                pVal.CloseForm = false;
                CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OQOT).SetValue("U_CntctCode", 0, pVal.SelectedDataTable.GetValue("Name", 0));
                CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OQOT).SetValue("U_CntctPhone", 0, pVal.SelectedDataTable.GetValue("Cellolar", 0));
                CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OQOT).SetValue("U_CntctFax", 0, pVal.SelectedDataTable.GetValue("Fax", 0));

            }
        }

        /// <summary>
        /// The save check is the business partner check on the header's U_CardName field, and its
        /// result is returned unchanged.
        /// </summary>
        protected override bool BeforeSaveCheckFormData()
        {
            return Utils.CheckBusinessPartner(SBOApp, CurrentForm, PELVIVIO_OQOT, "U_CardName");
        }

        /// <summary>
        /// Add mode seeds one empty port row and the header defaults. Browse mode empties the child
        /// matrices so no stale child rows remain from the previous record. The cargo and file
        /// counters are refreshed in every mode.
        /// </summary>
        protected override void FormEditModeChange(frmItemEditMode frmEditMode)
        {
            switch (frmEditMode)
            {
                case frmItemEditMode.fe_AddMode:
                    // A null check column means the seeded port row is added without checking a
                    // column for a value first.
                    SAPBoAddon.B1Assistant.Matrix.AutoAddNewLine(CurrentForm, "mtx_4", "col_f", PELVIVIO_QOT4, -1, "Lineid", "VisOrder", true, null);

                    DBDataSource OQOT = CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OQOT);
                    // The operator defaults to the logged-in user's Operator value.
                    // SelectShowEmpId is then given the same code to update the header from it.
                    string sale_code = Utils.GetCurrentUser().Operator;
                    OQOT.SetValue("U_Operator", OQOT.Offset, sale_code);
                    Utils.SelectShowEmpId(OQOT, sale_code);
                    // The date is stored as yyyyMMdd text, the format the date field's data source
                    // accepts. For example, 5 March 2024 becomes "20240305".
                    OQOT.SetValue("U_DocDate", OQOT.Offset, DateTime.Now.ToString("yyyyMMdd"));
                    OQOT.SetValue("UserSign", OQOT.Offset, SBOCompany.UserSignature.ToString());

                    // Defaults are chosen before item 7, the status item, is enabled, so the
                    // status can be edited on a new quote.
                    ComboBox_SelectDefault();
                    SAPBoAddon.B1Assistant.Item.SetEnabled(CurrentForm, new string[] { "7" }, true);
                    break;
                case frmItemEditMode.fe_BrowseMode:
                    // mtx_4 is left alone; only the child matrices mtx_1, mtx_2, mtx_5 and mtx_6
                    // are cleared.
                    string[] matrix_array = new string[] { "mtx_1", "mtx_2", "mtx_5", "mtx_6" };
                    foreach (string mtx in matrix_array)
                    {
                        Matrix matrix = (Matrix)CurrentForm.Items.Item(mtx).Specific;
                        matrix.Clear();
                    }
                    break;
                default:
                    break;
            }
            // Both counters read position 0 of their data source, and the results go to the
            // CargoLine/CargoTal and FileLine/FileTal items.
            Utils.ShowDBDSNum(CurrentForm, PELVIVIO_QOT3, 0, "CargoLine", "CargoTal");
            Utils.ShowDBDSNum(CurrentForm, PELVIVIO_QOT7, 0, "FileLine", "FileTal");
        }

        /// <summary>
        /// Registers the five matrices one block at a time. Each block reassigns the uid, the key
        /// column and the table on the shared MatrixSetting before Add records it. The method then
        /// builds the item lists for new mode, browse mode per header status, and find mode.
        /// </summary>
        protected override void FormInfoSetting(B1FormSetting FormSetting)
        {
            // With automatic line adding and menu line adding switched off for every matrix, the
            // menu handler and AddRow are the only paths that create rows.
            FormSetting.AutoGetObjectNextNumber = true;
            FormSetting.MatrixSetting.MtxUID = "mtx_1";
            FormSetting.MatrixSetting.NotAllowNoLineSave = false;
            FormSetting.MatrixSetting.AutoAddNewLine = false;
            FormSetting.MatrixSetting.MenuAddNewLine = false;
            FormSetting.MatrixSetting.AutoLineKeyCol = "col_14";
            FormSetting.MatrixSetting.BeforeSaveDeleteNoValueLine = true;
            FormSetting.MatrixSetting.BeforeSaveFixDbDataSourceData = true;
            FormSetting.MatrixSetting.TableKeyField = "LineId";
            FormSetting.MatrixSetting.TableVisOrder = "VisOrder";

            FormSetting.MatrixSetting.PrimaryLineCol = "col_f";
            FormSetting.MatrixSetting.TableName = PELVIVIO_QOT1;
            // The mtx_1 block also sets NotAllowNoLineSave to false. The later blocks leave it
            // unassigned.
            FormSetting.MatrixSetting.Add();
            
            //FeeEntery
            FormSetting.MatrixSetting.MtxUID = "mtx_2";
            FormSetting.MatrixSetting.AutoAddNewLine = false;
            FormSetting.MatrixSetting.MenuAddNewLine = false;
            FormSetting.MatrixSetting.AutoLineKeyCol = "col_17";
            FormSetting.MatrixSetting.BeforeSaveDeleteNoValueLine = true;
            FormSetting.MatrixSetting.BeforeSaveFixDbDataSourceData = true;
            FormSetting.MatrixSetting.TableKeyField = "LineId";
            FormSetting.MatrixSetting.TableVisOrder = "VisOrder";
            FormSetting.MatrixSetting.PrimaryLineCol = "col_f";
            FormSetting.MatrixSetting.TableName = PELVIVIO_QOT2;
            FormSetting.MatrixSetting.Add();

            FormSetting.MatrixSetting.MtxUID = "mtx_4";
            FormSetting.MatrixSetting.AutoAddNewLine = false;
            FormSetting.MatrixSetting.MenuAddNewLine = false;
            FormSetting.MatrixSetting.AutoLineKeyCol = "col_10";
            FormSetting.MatrixSetting.BeforeSaveDeleteNoValueLine = true;
            FormSetting.MatrixSetting.BeforeSaveFixDbDataSourceData = true;
            FormSetting.MatrixSetting.TableKeyField = "LineId";
            FormSetting.MatrixSetting.TableVisOrder = "VisOrder";

            FormSetting.MatrixSetting.PrimaryLineCol = "col_f";
            FormSetting.MatrixSetting.TableName = PELVIVIO_QOT4;
            FormSetting.MatrixSetting.Add();

            FormSetting.MatrixSetting.MtxUID = "mtx_5";
            FormSetting.MatrixSetting.AutoAddNewLine = false;
            FormSetting.MatrixSetting.MenuAddNewLine = false;
            FormSetting.MatrixSetting.AutoLineKeyCol = "col_10";
            FormSetting.MatrixSetting.BeforeSaveDeleteNoValueLine = true;
            FormSetting.MatrixSetting.BeforeSaveFixDbDataSourceData = true;
            FormSetting.MatrixSetting.TableKeyField = "LineId";
            FormSetting.MatrixSetting.TableVisOrder = "VisOrder";

            FormSetting.MatrixSetting.PrimaryLineCol = "col_f";
            FormSetting.MatrixSetting.TableName = PELVIVIO_QOT5;
            FormSetting.MatrixSetting.Add();

            FormSetting.MatrixSetting.MtxUID = "mtx_6";
            FormSetting.MatrixSetting.AutoAddNewLine = false;
            FormSetting.MatrixSetting.MenuAddNewLine = false;
            FormSetting.MatrixSetting.AutoLineKeyCol = "col_17";
            FormSetting.MatrixSetting.BeforeSaveDeleteNoValueLine = true;
            FormSetting.MatrixSetting.BeforeSaveFixDbDataSourceData = true;
            FormSetting.MatrixSetting.TableKeyField = "LineId";
            FormSetting.MatrixSetting.TableVisOrder = "VisOrder";

            FormSetting.MatrixSetting.PrimaryLineCol = "col_f";
            FormSetting.MatrixSetting.TableName = PELVIVIO_QOT6;
            FormSetting.MatrixSetting.Add();

            // Items 3, 7, 154 and 35 are disabled in new mode. Find mode explicitly re-enables
            // them further down.
            string[] itmNewModeDisable = new string[] { "3", "7", "154", "35" };
            string[] itmBrowseModeNo = new string[] { 
                "btn_Send",
                "btn_tosod",
                "btn_todlg",
                "QuPrevious",
                "QuoteNext",
                "QuoSurvey",
                "FlPrevious",
                "FileNext",
                "FleSurvey",
             };

            FormSetting.FormModeSetting.itmNewModeDisable = itmNewModeDisable;
            // Item 7 holds the status that the browse settings below are matched against: P, A, R,
            // F or D.
            FormSetting.FormModeSetting.StatusItemUID = "7";

            // The browse-mode buttons are passed to GetFormItems against the form XML, and the
            // returned list becomes the disabled set for every status except P.
            string[] noConditionItems = Utils.GetFormItems(FormSetting.FormXmlDocument, true, itmBrowseModeNo);
            string[] itmNoHavingStatusItems = new string[noConditionItems.Length]; //下文中用到的含状态不使能，未防止复制数组后的操作不能对原始进行影响，写个等长数组
            noConditionItems.CopyTo(itmNoHavingStatusItems, 0);


            string[] itmBrowseModeDisable = Utils.GetFormItems(FormSetting.FormXmlDocument, true, itmNewModeDisable);
            // The array has one slot more than itmBrowseModeDisable, so "7" can be appended at the
            // end without overwriting any copied item.
            string[] itmBrowseModePOModeDisable = new string[itmBrowseModeDisable.Length + 1];
            itmBrowseModeDisable.CopyTo(itmBrowseModePOModeDisable, 0);
            BrowseModeSetting BrowseModeSetting = FormSetting.FormModeSetting.BrowseModeSettingList.Add();
            BrowseModeSetting.Status = "P";
            // For status P the status item 7 is added to the enabled list. With a list of 20
            // items, index 20 receives "7" and the array holds 21 entries.
            itmBrowseModePOModeDisable[itmBrowseModePOModeDisable.Length - 1] = "7";
            BrowseModeSetting.itmBrowseModeEnable = itmBrowseModePOModeDisable;

            BrowseModeSetting = FormSetting.FormModeSetting.BrowseModeSettingList.Add();
            BrowseModeSetting.Status = "A";
            // Statuses A, R, F and D all point at the same array instance. Any change to
            // itmNoHavingStatusItems would therefore affect all four settings.
            BrowseModeSetting.itmBrowseModeDisable = itmNoHavingStatusItems;

            BrowseModeSetting = FormSetting.FormModeSetting.BrowseModeSettingList.Add();
            BrowseModeSetting.Status = "R";
            BrowseModeSetting.itmBrowseModeDisable = itmNoHavingStatusItems;

            //完结
            BrowseModeSetting = FormSetting.FormModeSetting.BrowseModeSettingList.Add();
            BrowseModeSetting.Status = "F";
            BrowseModeSetting.itmBrowseModeDisable = itmNoHavingStatusItems;

            //拒绝
            BrowseModeSetting = FormSetting.FormModeSetting.BrowseModeSettingList.Add();
            BrowseModeSetting.Status = "D";
            BrowseModeSetting.itmBrowseModeDisable = itmNoHavingStatusItems;

            //查找模式配置
            string[] itmAllItems = Utils.GetFormItems(FormSetting.FormXmlDocument, true);

            // For example, 40 form items plus the 4 new-mode-disabled items give an array of 44
            // entries. Items 3, 7, 154 and 35 appear twice, once in each block.
            string[] itmFindModeEnable = new string[itmNewModeDisable.Length + itmAllItems.Length];
            itmAllItems.CopyTo(itmFindModeEnable, 0);

            // Copying at offset itmAllItems.Length appends after the first
            // block, so neither block overwrites the other.
            itmNewModeDisable.CopyTo(itmFindModeEnable, itmAllItems.Length);

            FormSetting.FormModeSetting.itmFindModeEnable = itmFindModeEnable;
        }

        /// <summary>
        /// 复制单据
        /// </summary>
        /// <param name="targetObject">目标单据代码</param>
        protected void CopyTo(string targetObject)
        {
            // Two conditions must hold before a downstream form opens. The form must be in OK
            // mode, which means saved with no pending edits. The header status must be "R", which
            // the message calls approved.
            if (CurrentForm.Mode != BoFormMode.fm_OK_MODE)
            {
                SBOApp.StatusBar.SetText(string.Format("请先点击“更新”或“添加”，保存当前单据。"),
                    BoMessageTime.bmt_Medium,
                    BoStatusBarMessageType.smt_Warning);
                return;
            }
            else if (CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OQOT).GetValue("U_Status", 0) != "R")
            {
                SBOApp.StatusBar.SetText(string.Format("只有批准状态下的报价才能生成下游单据"),
                    BoMessageTime.bmt_Medium,
                    BoStatusBarMessageType.smt_Warning);
                return;
            }
            // Passes this form's UniqueID so the target form can tell which quote it was opened
            // from.
            ShowForm(targetObject, CurrentForm.UniqueID);

        }

        /// <summary>
        /// 执行复制行操作
        /// </summary>
        /// <param name="mtx_uid"></param>
        /// <param name="matrix_row"></param>
        private void CopyMatrixRow(string mtx_uid, int matrix_row)
        {
            // The copied row is assumed to land as the last visible row. VisualRowCount is
            // therefore passed to SelectedRow to make that new row the active parent.
            switch (mtx_uid)
            {
                case "mtx_4":
                    // Copies the port row with the U_TransportMode field.
                    CopyMatrix4Row(matrix_row, new List<string>() { "U_TransportMode"});
                    //港口复制行生成新的港口费用执行条件和费用
                    SelectedRow("", ((Matrix)CurrentForm.Items.Item(mtx_uid).Specific).VisualRowCount, "mtx_4", "mtx_1", PELVIVIO_QOT1, "col_14");
                    // After both child matrices are reloaded for the new port, mtx_2 and mtx_6 are
                    // emptied. Their rows belonged to the previously selected children.
                    SelectedRow("", ((Matrix)CurrentForm.Items.Item(mtx_uid).Specific).VisualRowCount, "mtx_4", "mtx_5", PELVIVIO_QOT5, "col_10");
                    ((Matrix)CurrentForm.Items.Item("mtx_2").Specific).Clear();
                    ((Matrix)CurrentForm.Items.Item("mtx_6").Specific).Clear();
                    break;
                case "mtx_1":
                    // After a child row is copied, its own children in mtx_2 or mtx_5's mtx_6 are
                    // reloaded for the new last row.
                    CopyMatrix1Row(matrix_row, new List<string>() { "U_ItemName", "U_CargoType"});
                    SelectedRow("", ((Matrix)CurrentForm.Items.Item(mtx_uid).Specific).VisualRowCount, "mtx_1", "mtx_2", PELVIVIO_QOT2, "col_15");
                    break;
                case "mtx_2":
                    // This three-argument call resolves to a different CopyMatrixRow overload, not
                    // this method, so there is no recursion. It copies U_Condition and U_Value.
                    CopyMatrixRow(mtx_uid, matrix_row, new List<string>() { "U_Condition", "U_Value" });
                    break;
                case "mtx_5":
                    CopyMatrix5Row(matrix_row, new List<string>() { "U_ItemName", "U_CargoType" });
                    SelectedRow("", ((Matrix)CurrentForm.Items.Item(mtx_uid).Specific).VisualRowCount, "mtx_5", "mtx_6", PELVIVIO_QOT6, "col_15");
                    break;
                case "mtx_6":
                    CopyMatrixRow(mtx_uid, matrix_row, new List<string>() { "U_Condition", "U_Value" });
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// 通用的添加子表方法
        /// </summary>
        /// <param name="ParentMatrixUID">选定的父Matrix表Uid</param>
        /// <param name="ChildMatrixUID">要添加的子Matrix表Uid</param>
        /// <param name="ChildDataTable">要添加的子表对应的数据表</param>
        /// <param name="ChildCheckPrimaryCol">子表要检查的主列</param>
        /// <param name="MatrixValue">提示号条件码号信息</param>
        private void AddRow(string ParentMatrixUID, string ChildMatrixUID, string ChildDataTable, string ChildCheckPrimaryCol, string MatrixValue = null)
        {
            // A parent row must be selected first. Otherwise the user gets a message built from
            // MatrixValue, for example "请选择要为哪一个港口添加执行条件。"
            if ((CurrentForm.Mode == BoFormMode.fm_FIND_MODE))
            {
                return;
            }
            Matrix ParentMatrix = (Matrix)CurrentForm.Items.Item(ParentMatrixUID).Specific;            
            Matrix ChildMatrix = (Matrix)CurrentForm.Items.Item(ChildMatrixUID).Specific;
            int ParentMatrixRow = ParentMatrix.GetNextSelectedRow();
            if (ParentMatrixRow <= 0)
            {
                SBOApp.MessageBox("请选择要为哪一个" + MatrixValue + "添加执行条件。");
                return;
            }
            string ParentPrimaryKey = string.Empty;
            // The parent's col_f cell holds the key that identifies its children. Reading it
            // before the new row is added keeps it tied to the parent row that was selected.
            dynamic parent_cell_specific = ParentMatrix.GetCellSpecific("col_f", ParentMatrixRow);
            ParentPrimaryKey = parent_cell_specific.Value;
            //从数据表获取相关字段
            int AddLineRow = SAPBoAddon.B1Assistant.Matrix.AutoAddNewLine(CurrentForm, ChildMatrixUID, "col_f", ChildDataTable, -1, "Lineid", "VisOrder", true, ChildCheckPrimaryCol);
            if (AddLineRow == -1)
            {
                return;
            }
            // Writing the parent key into col_FID is what links the new child row to its parent.
            dynamic Child_FID_Specific = ChildMatrix.GetCellSpecific("col_FID", AddLineRow);
            Child_FID_Specific.Value = ParentPrimaryKey;
            // Only children of a port (mtx_1 and mtx_5) get their cargo_cty combo copied from the
            // first row.
            if (ParentMatrixUID == "mtx_4")
            {
                InitialNewRow(ChildMatrixUID, new string[] { "cargo_cty" });
            }
        }

        /// <summary>
        /// 将所需要的列之前添加的所有行的下拉框改为选定
        /// </summary>
        /// <param name="mtxUID">mtx的UID</param>
        /// <param name="mapping">所需要改变的列的UID</param>
        private void InitialNewRow(string mtxUID, string[] mapping)
        {
            // Only the last visible row is changed. Its combo is set to the value in row 1 of the
            // same column. With 3 rows, row 3 takes row 1's cargo_cty value; with a single row
            // nothing happens.
            if ((CurrentForm.Mode == BoFormMode.fm_FIND_MODE))
            {
                return;
            }
            if (mapping == null || mapping.Length == 0)
            {
                return;
            }
            Matrix mtx =(Matrix)CurrentForm.Items.Item(mtxUID).Specific;
            if (mtx.VisualRowCount > 1)
            {
                foreach (string mp in mapping)
                {
                    var cell1 = mtx.GetCellSpecific(mp, 1);
                    var cell2 = mtx.GetCellSpecific(mp, mtx.VisualRowCount);
                    ((ComboBox)cell2).Select(cell1.Value, BoSearchKey.psk_ByValue);
                }
            }
        }


        /// <summary>
        /// 初始化表格用户下拉框
        /// </summary>
        /// <param name="itemuid">控件UID</param>
        /// <param name="select_current">默认选择</param>
        private void InitialMatrixUserComboBox(string itemuid, bool select_current)
        {
            // Lists employees joined to users, using empID as the value and jobTitle, aliased
            // empName, as the description.
            Recordset rst = (Recordset)SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            string query = string.Format("select empID, t0.userId,jobTitle as empName from OHEM t0 left join OUSR t1 on t0.userId = t1.USERID");
            if (select_current)
            {
                // When select_current is true, only the employee linked to the logged-in user's
                // signature is kept.
                query += " where t0.userId =" + this.SBOCompany.UserSignature.ToString();
            }
            rst.DoQuery(query);
            ComboBox cbo = (ComboBox)CurrentForm.Items.Item(itemuid).Specific;
            // Values are removed from the highest index down. Removing by index from the front
            // would shift the later entries and skip every second one.
            for (int i = cbo.ValidValues.Count - 1; i >= 0; i--)
            {
                cbo.ValidValues.Remove(i, BoSearchKey.psk_Index);
            }
            for (int i = 0; i < rst.RecordCount; i++)
            {
                cbo.ValidValues.Add(rst.Fields.Item("empID").Value.ToString(), rst.Fields.Item("empName").Value.ToString());
                rst.MoveNext();
            }
            // The first value is selected only in select_current mode, and only if the query
            // returned at least one row.
            if (select_current && cbo.ValidValues.Count > 0)
            {
                cbo.Select(0, SAPbouiCOM.BoSearchKey.psk_Index);
            }
        }

        /// <summary>
        /// 初始化下拉框
        /// </summary>
        private void Combobox_Initialize()
        {
            // The cargo combos come from the lazily built Cargo_ComboBoxUID_Field. Reading it here
            // first parses the form XML.
            Recordset rst = (Recordset)SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            Utils.ComboBox_Cargo_Initial(rst, CurrentForm, Cargo_ComboBoxUID_Field);
            Utils.ComboBox_InitialItem(rst, CurrentForm.Items.Item("321"), "Code", "Name", "@PELVIVIO_FF_BAMD");
            Utils.InitialMatrixComboBox(SBOCompany, (Matrix)CurrentForm.Items.Item("mtx_1").Specific, "cargo_cty", "Code", "Name", "@PELVIVIO_FF_CATY");
            Utils.InitialMatrixComboBox(SBOCompany, (Matrix)CurrentForm.Items.Item("mtx_5").Specific, "cargo_cty", "Code", "Name", "@PELVIVIO_FF_CATY");
            // The currency columns of both fee matrices, mtx_2 and mtx_6, list codes from OCRN.
            Utils.InitialMatrixComboBox(SBOCompany, (Matrix)CurrentForm.Items.Item("mtx_6").Specific, "col_17", "DocCurrCod", "CurrName", "OCRN");
            Utils.InitialMatrixComboBox(SBOCompany, (Matrix)CurrentForm.Items.Item("mtx_2").Specific, "col_17", "DocCurrCod", "CurrName", "OCRN");
            //根据不同类型显示不同的选择列表
            string type = string.Empty;

            // The type is taken from markers in TypeEx, and later checks overwrite earlier ones. A
            // TypeEx containing both _FF_ and _LN_ ends up as "Land", yet col_23 is still filled.
            if (CurrentForm.TypeEx.Contains("_FF_"))
            {
                type = "Air";
                Utils.InitialMatrixComboBox(SBOCompany, (Matrix)CurrentForm.Items.Item("mtx_4").Specific, "col_23", "Code", "Name", "@PELVIVIO_FF_OASC");
            }

            if (CurrentForm.TypeEx.Contains("_SE_"))
            {
                type = "Sea";
            }

            if (CurrentForm.TypeEx.Contains("_LN_"))
            {
                type = "Land";
            }
            // When no marker matched, the transport-mode list for col_9 is loaded unfiltered.
            // Otherwise it keeps rows whose U_Type matches the type or is NULL. The route type
            // list in 326 is then loaded with the expression CAST(Code AS INT), which needs each
            // Code to be numeric text.
            Utils.InitialMatrixComboBox(SBOCompany, (Matrix)CurrentForm.Items.Item("mtx_4").Specific, "col_9", "Code", "Name", "@PELVIVIO_FF_OMOT", null, null,
                string.IsNullOrEmpty(type) ? null : string.Format("U_Type='{0}' or U_Type IS NULL", type));
            //航线类型
            Utils.InitialItemComboBox(SBOCompany, CurrentForm.Items.Item("326"), "Code", "Name", "@PELVIVIO_FF_DTYP", "CAST(Code AS INT)");
        }

        /// <summary>
        /// 选中下拉框默认值
        /// </summary>
        private void ComboBox_SelectDefault()
        {
            string code = string.Empty;
            DBDataSource OQOT = CurrentForm.DataSources.DBDataSources.Item(PELVIVIO_OQOT);
            // The form is frozen while defaults are set. The finally block unfreezes it even when
            // a call throws, so the form is never left frozen.
            CurrentForm.Freeze(true);
            try
            {
                // The cargo defaults are written into QOT3. The U_Bargain default is the code
                // returned for @PELVIVIO_FF_BAMD, stored at the header's current offset.
                Utils.ComboBox_Cargo_SelectDefault(CurrentForm, Cargo_ComboBoxUID_Field, PELVIVIO_QOT3);
                code = Utils.ComboBox_SelectDefault("Code", "Name", "@PELVIVIO_FF_BAMD", "");
                OQOT.SetValue("U_Bargain", OQOT.Offset, code);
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



        /// <summary>
        /// 添加配置行
        /// </summary>
        private void Add()
        {
            // Dispatches on the CurrentMatrix field rather than on the event's item. When
            // CurrentMatrix is empty or unknown, nothing is added.
            string MatrixValue = string.Empty; //弹出消息框时传入的文本字符串
            try
            {
                // Checks the active application form, which need not be CurrentForm. Only add,
                // update and OK modes continue.
                Form currentForm = SBOApp.Forms.ActiveForm;
                if (currentForm.Mode != BoFormMode.fm_ADD_MODE && currentForm.Mode != BoFormMode.fm_UPDATE_MODE && currentForm.Mode != BoFormMode.fm_OK_MODE)
                {
                    return;//查找模式下不允许行操作
                }
                // An empty ActiveItem means no control has focus, so the user is asked to pick a
                // matrix first.
                if (currentForm.ActiveItem == "") //alert Message
                {
                    SBOApp.MessageBox("请选择要添加行的表格。");
                    return;
                }

                switch (CurrentMatrix)  //目前采用这种简陋方式，主要原因是Framework嵌套，参数传递及返回机制不良
                {
                    case "mtx_4":
                        Matrix mtx4 = CurrentForm.Items.Item("mtx_4").Specific;
                        // Here mtx_4 uses col_10 as the check column, matching the AutoLineKeyCol
                        // registered for it in FormInfoSetting.
                        SAPBoAddon.B1Assistant.Matrix.AutoAddNewLine(CurrentForm, "mtx_4", "col_f", PELVIVIO_QOT4, -1, "Lineid", "VisOrder", true, "col_10");
                        break;
                    case "mtx_1":
                        AddRow("mtx_4", "mtx_1", PELVIVIO_QOT1, "col_14", "港口"); //AddRow
                        break;
                    case "mtx_2":
                        AddRow("mtx_1", "mtx_2", PELVIVIO_QOT2, "col_15","费用项");
                        break;
                    case "mtx_5":
                        AddRow("mtx_4", "mtx_5", PELVIVIO_QOT5, "col_10", "港口");
                        break;
                    case "mtx_6":
                        AddRow("mtx_5", "mtx_6", PELVIVIO_QOT6, "col_15", "底价费用项");
                        break;
                    default:
                        break;
                }

            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
    }
}
