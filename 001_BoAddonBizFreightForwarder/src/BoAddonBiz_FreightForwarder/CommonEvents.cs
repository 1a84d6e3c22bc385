/*
 * Handles menu events on the active Business One form, along with the combo box, approval and
 * required-field helpers that run from them. On add-on (non-system) forms, the before-action pass
 * asks the user to confirm a cancel or restore and writes U_Status straight to the header table.
 * The after-action pass then re-finds that document through the LastEntry user data source,
 * re-keys duplicated documents and runs the two approval entries. AddRightClickMenus adds those
 * entries under menu 1280 according to the header U_Status, and RemoveRightClickMenus removes them
 * at the end of every after-action menu event on an add-on form. A combo box choice of "new" opens
 * a configured list form that stores its parent link in user data sources, so
 * ComboBoxListFormClose can reload the parent's valid values. Required-field rules come from
 * @PELVIVIO_OCNT per object type and status, and ControlOrderEmpty and CheckChildFieldIsEmpty
 * check them.
 */
using SAPbouiCOM;
using System;
using System.Collections.Generic;
using SAPBoAddon.B1AddonBase;
using SAPBoAddon.B1Assistant;
using SAPbobsCOM;
using BoAddonBiz_FreightForwarder.BusinessBase;
using System.Text.RegularExpressions;
using System.Linq;
using Form = SAPbouiCOM.Form;
using DBDataSource = SAPbouiCOM.DBDataSource;
using Matrix = SAPbouiCOM.Matrix;

namespace BoAddonBiz_FreightForwarder
{
    public partial class CommonEvents : AddonBase
    {
        /// <summary>
        /// ControlOrderStatus puts the form back into this mode after it resets a disallowed status
        /// to P.
        /// </summary>
        private BoFormMode CurrentFormMode; //如果是批复或取消批复操作，保留当前窗体的状态
        private CommonEvents oCommon;
        /// <summary>
        /// TypeEx values of the forms that get the direct status write, the re-find after cancel or
        /// restore, and the approval menu entries. The list must be filled before menu events
        /// arrive, because every Contains call on it would throw on null.
        /// </summary>
        public IList<string> FormTypes;

        /// <summary>
        /// Dispatches on MenuUID and BeforeAction. Clearing BubbleEvent in the before-action pass
        /// stops Business One from running its own action for that menu.
        /// </summary>
        private void CommonEvents_B1MenuEvent(B1MenuEvent pVal, ref bool BubbleEvent)
        {
            try
            {

                #region 审计追踪

                #region 菜单事件

                //首先需要判断是否是系统窗体
                if (!SBOApp.Forms.ActiveForm.IsSystem)
                {
                    #region  菜单事件前一个过程
                    // The before-action pass runs ahead of the standard handling, so it can still
                    // veto the menu; the authority check runs first for every menu on an add-on
                    // form.
                    if (pVal.BeforeAction)
                    {
                        // Utils.MenuAuthority gets the active form and its business object type
                        // and may clear BubbleEvent; the menu checks below still run either way.
                        Utils.MenuAuthority(pVal, SBOApp.Forms.ActiveForm, SBOApp.Forms.ActiveForm.BusinessObject.Type, ref BubbleEvent);
                        #region 取消 关闭业务单据
                        if (pVal.MenuUID == "1284")
                        {
                            // Button 2 is the second caption, "否", so that answer vetoes the menu.
                            // "是" leaves BubbleEvent true, and the standard action runs after the
                            // status write below.
                            if (SBOApp.MessageBox("是否要取消此单据？", 2, "是", "否", "") == 2)
                            {
                                BubbleEvent = false;
                            }
                            else
                            {
                                // Forms outside FormTypes skip the direct write and only get the
                                // standard cancel.
                                if (FormTypes.Contains(SBOApp.Forms.ActiveForm.TypeEx))
                                {
                                    // CancelOrder sets U_Status to 'D' in the database and keeps
                                    // the entry in LastEntry for the after-action re-find.
                                    CancelOrder();
                                }
                            }

                        }

                        #endregion

                        #region 恢复操作

                        // Same flow for restore, except that RecoverOrder writes U_Status back to
                        // 'P'.
                        if (pVal.MenuUID == "1285")
                        {
                            if (SBOApp.MessageBox("是否要恢复已取消的单据？", 2, "是", "否", "") == 2)
                            {
                                BubbleEvent = false;
                            }
                            else
                            {

                                if (FormTypes.Contains(SBOApp.Forms.ActiveForm.TypeEx))
                                {
                                    RecoverOrder();
                                }
                            }
                        }
                        #endregion

                        // For this menu the add-on runs GetPrintTemplateFile and always blocks the
                        // standard action.
                        if (pVal.MenuUID == "519")
                        {
                            GetPrintTemplateFile();
                            BubbleEvent = false;
                        }
                    }
                    else
                    {
                        //记录指定数据
                        if (pVal.MenuUID == "1282")
                        {
                            // Runs after Business One has handled the menu and asks SerialNumber
                            // to fill the serial number on the active form.
                            SerialNumber.GetInstance().GetSerialNumberByProc(SBOApp.Forms.ActiveForm);
                        }

                        #region 取消 关闭业务单据
                        // After a confirmed cancel or restore has finished, FindForm reloads the
                        // document by LastEntry so the form shows the status written to the
                        // database.
                        if (pVal.MenuUID == "1285" || pVal.MenuUID == "1284")
                        {
                            if (FormTypes.Contains(SBOApp.Forms.ActiveForm.TypeEx))
                            {
                                FindForm();
                            }
                        }
                        #endregion

                        #region 复制

                        if (pVal.MenuUID == "1287")
                        {
                            Recordset oRecordset = (Recordset)GetRecordset();
                            // Reads AutoKey from ONNM for the form's business object type, and
                            // UPDLOCK asks for an update lock on that row. The copy gets this
                            // value as its DocEntry.
                            oRecordset.DoQuery($"select AutoKey from ONNM With(UPDLOCK) where ObjectCode = '{EscapeSql(SBOApp.Forms.ActiveForm.BusinessObject.Type)}'");
                            // When ONNM has no row for the object, nothing is changed and no
                            // message is shown.
                            if (oRecordset.RecordCount > 0)
                            {
                                string DocEntry = oRecordset.Fields.Item("AutoKey").Value.ToString().Trim();
                                // Every row of every DB data source gets the same DocEntry, so the
                                // header and its lines all carry the key the copy will be saved
                                // under; with AutoKey 57, each row gets "57".
                                foreach (DBDataSource dbds in SBOApp.Forms.ActiveForm.DataSources.DBDataSources)
                                {
                                    for (int i = 0; i < dbds.Size; i++)
                                    {
                                        dbds.SetValue("DocEntry", i, DocEntry);
                                    }

                                    // A table name with digits before a word boundary counts as a
                                    // line table and is skipped. "@PELVIVIO_FF_BNO4" matches,
                                    // while "@PELVIVIO_FF_OBNO" has no digit and is reset as a
                                    // header.
                                    if (!new Regex(@"\d+\b").Match(dbds.TableName).Success)//主表的匹配结果为失败
                                    {
                                        // Only the current offset of the header is reset: status
                                        // P, the current operator, today's date and the signature
                                        // of the user doing the copy.
                                        dbds.SetValue("U_Status", dbds.Offset, "P");
                                        string oper = Utils.GetCurrentUser().Operator;
                                        dbds.SetValue("U_Operator", dbds.Offset, oper);
                                        // Passes the header data source and the operator code to
                                        // Utils.SelectShowEmpId.
                                        Utils.SelectShowEmpId(dbds, oper, false);

                                        // Dates are written as eight digits, year then month then
                                        // day, which is the form SetValue is given here.
                                        dbds.SetValue("U_DocDate", dbds.Offset, DateTime.Now.ToString("yyyyMMdd"));
                                        dbds.SetValue("UserSign", dbds.Offset, SBOCompany.UserSignature.ToString());
                                    }
                                }
                                // The serial number is requested only after the header values
                                // above are set.
                                SerialNumber.GetInstance().GetSerialNumberByProc(SBOApp.Forms.ActiveForm);
                                SBOApp.MessageBox("单据复制成功，请继续！");
                            }

                        }

                        #endregion

                        #endregion

                        // An approval can be started only while the form is in OK mode, meaning it
                        // holds no unsaved changes; in any other mode this entry does nothing.
                        if (pVal.MenuUID == "1280001" && SBOApp.Forms.ActiveForm.Mode == BoFormMode.fm_OK_MODE)
                        {
                            OpenApprovalForm(ref BubbleEvent);
                        }

                        // Takes back an approval: ApprovalReturn sets the status to P and pushes
                        // the form's update.
                        if (pVal.MenuUID == "1280002")
                        {
                            ApprovalReturn();
                        }


                        // Both add-on entries are removed after every after-action menu event, so
                        // AddRightClickMenus has to add them again whenever they should be
                        // offered.
                        RemoveRightClickMenus();
                    }
                    #endregion



                }
                else
                {
                    #region 系统窗体 报表打印菜单
                    // On system forms, only the before-action of menu 520 is intercepted.
                    if (pVal.BeforeAction)
                    {
                        #region 报表打印
                        if (pVal.MenuUID == "520")
                        {
                            var oForm = SBOApp.Forms.ActiveForm;

                            Recordset oRec = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
                            // Matches the print configuration by file name, built as the form
                            // title plus ".rpt"; a form titled "Invoice" is looked up as
                            // "Invoice.rpt" with U_Print 'Y'.
                            oRec.DoQuery("SELECT U_IsServer FROM [@PELVIVIO_FORMTYPES] Where U_Print = 'Y' And U_FileName = '" + EscapeSql(oForm.Title) + ".rpt'");
                            if (oRec.RecordCount > 0)
                            {
                                // When U_IsServer is "Y", the standard print is blocked and the
                                // user is sent to the template form. Any other value, or no row at
                                // all, lets the standard print run.
                                if (oRec.Fields.Item("U_IsServer").Value == "Y")
                                {
                                    SBOApp.SetStatusBarMessage("[Add-On]请点击选择打印模板窗体的打印按钮进行打印。", BoMessageTime.bmt_Medium, true);
                                    BubbleEvent = false;
                                }
                            }
                        }
                        #endregion
                    }
                    #endregion
                }


                #endregion
            }
            catch (Exception exc)
            {

                throw exc;
            }
        }

        /// <summary>
        /// SQL 字符串值中的单引号转义
        /// </summary>
        private static string EscapeSql(string value)
        {
            // Doubles each single quote so the value can sit inside a quoted SQL literal, e.g.
            // ab'c becomes ab''c. Null goes out as null, which string concatenation and
            // string.Format both render as empty.
            return value == null ? null : value.Replace("'", "''");
        }

        /// <summary>
        /// 定义数据类型的列表按钮操作
        /// </summary>
        /// <param name="FormType">主窗体类型</param>
        /// <param name="FormUID">主窗体UID</param>
        /// <param name="ItemUID">鼠标在窗体上的单击的数据的ID</param>
        /// <param name="ColUID">矩阵的UID</param>
        /// <param name="Row">矩阵上的行数</param>
        private void ComboBoxHandle(string FormType, string FormUID, string ItemUID, string ColUID, int Row)
        {
            // An empty ColUID means ItemUID is a standalone combo box; otherwise the combo is the
            // cell at Row in column ColUID of the matrix ItemUID.
            ComboBox Cmb = string.IsNullOrEmpty(ColUID) ? ((ComboBox)SBOApp.Forms.Item(FormUID).Items.Item(ItemUID).Specific) : ((ComboBox)((Matrix)SBOApp.Forms.Item(FormUID).Items.Item(ItemUID).Specific).Columns.Item(ColUID).Cells.Item(Row).Specific);
            // Only a selected value of "new", compared case-insensitively, goes on; no selection
            // or any other value returns at once.
            if (Cmb.Selected == null)
            {
                return;
            }
            else if (Cmb.Selected.Value.ToLower() != "new")
            {
                return;
            }
            Recordset oRec = (Recordset)SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            string sql = string.Empty;
            // Rules are keyed by form type, item and column. ISNULL turns a null U_ColUID into '',
            // so a standalone combo with an empty ColUID matches rows that have no column.
            sql = "SELECT U_FormType,U_MenuUID,U_ItemUID,U_ColUID,U_ObjectName,U_Value,U_Desc,U_DefaultValue,U_Where FROM [@PELVIVIO_CmbNewValue] Where U_FormType = '{0}' And U_ItemUID = '{1}' And ISNULL(U_ColUID,'') = '{2}'";
            oRec.DoQuery(string.Format(sql, EscapeSql(FormType), EscapeSql(ItemUID), EscapeSql(ColUID)));
            // Only the first matching rule is used, and its menu and list settings are passed on
            // to the child form.
            if (oRec.RecordCount > 0)
            {
                //弹出窗体
                OpenListFormHandle(FormUID, ItemUID, ColUID, Row, oRec.Fields.Item("U_MenuUID").Value, oRec.Fields.Item("U_ObjectName").Value, oRec.Fields.Item("U_Value").Value, oRec.Fields.Item("U_Desc").Value, oRec.Fields.Item("U_DefaultValue").Value, oRec.Fields.Item("U_Where").Value);
            }
            else
            {
                // With no rule, the "new" choice is undone by selecting the empty value.
                Cmb.Select("", BoSearchKey.psk_ByValue);
            }
        }

        /// <summary>
        /// 显示定义了的列表菜单
        /// </summary>
        private void OpenListFormHandle(string FormUID, string ItemUID, string ColUID, int Row, string MenuUID, string ObjectName, string Value, string Desc, string DefaultValue, string Where)
        {
            Form oParentForm, oChildForm;
            // The parent is taken before the menu is activated, because the menu's form becomes
            // the active form.
            oParentForm = SBOApp.Forms.Item(FormUID); //父窗体

            SBOApp.ActivateMenuItem(MenuUID);

            // This relies on ActivateMenuItem leaving its newly opened form active; that form
            // receives the context below.
            oChildForm = SBOApp.Forms.ActiveForm; //子窗体

            CreateChildFormValue(oParentForm, oChildForm, ItemUID, ColUID, Row, ObjectName, Value, Desc, DefaultValue, Where);
        }

        /// <summary>
        /// 子窗体中创建用户数据源，用于下拉框设置
        /// </summary>
        /// <param name="ParentForm"></param>
        /// <param name="ChildForm"></param>
        private void CreateChildFormValue(Form ParentForm, Form ChildForm, string ItemUID, string ColUID, int Row, string ObjectName, string Value, string Description, string DefaultValue, string Where)
        {
            // Freezing the form while the eleven user data sources are added and filled avoids a
            // redraw for each change.
            ChildForm.Freeze(true);
            // IsCmbForm "Y" is the marker that ComboBoxListFormClose checks; the other sources
            // carry everything needed to find and reload the parent control.
            ChildForm.DataSources.UserDataSources.Add("IsCmbForm", BoDataType.dt_SHORT_TEXT, 1);
            ChildForm.DataSources.UserDataSources.Add("ParentID", BoDataType.dt_SHORT_TEXT, 30);
            ChildForm.DataSources.UserDataSources.Add("ItemType", BoDataType.dt_SHORT_TEXT, 30);
            ChildForm.DataSources.UserDataSources.Add("ItemUID", BoDataType.dt_SHORT_TEXT, 30);
            ChildForm.DataSources.UserDataSources.Add("ColUID", BoDataType.dt_SHORT_TEXT, 30);
            // Row is kept as text and turned back into a number with int.Parse when the child
            // closes.
            ChildForm.DataSources.UserDataSources.Add("Row", BoDataType.dt_SHORT_TEXT, 8);
            ChildForm.DataSources.UserDataSources.Add("ObjectName", BoDataType.dt_SHORT_TEXT, 30);
            ChildForm.DataSources.UserDataSources.Add("Value", BoDataType.dt_SHORT_TEXT, 30);
            ChildForm.DataSources.UserDataSources.Add("Desc", BoDataType.dt_SHORT_TEXT, 30);
            ChildForm.DataSources.UserDataSources.Add("Default", BoDataType.dt_SHORT_TEXT, 30);
            ChildForm.DataSources.UserDataSources.Add("Where", BoDataType.dt_SHORT_TEXT, 100);
            ChildForm.DataSources.UserDataSources.Item("IsCmbForm").ValueEx = "Y";
            ChildForm.DataSources.UserDataSources.Item("ParentID").ValueEx = ParentForm.UniqueID;
            // The item type is stored as its enum name, so the close handler can compare it with
            // it_COMBO_BOX.ToString().
            ChildForm.DataSources.UserDataSources.Item("ItemType").ValueEx = ParentForm.Items.Item(ItemUID).Type.ToString();
            ChildForm.DataSources.UserDataSources.Item("ItemUID").ValueEx = ItemUID;
            ChildForm.DataSources.UserDataSources.Item("ColUID").ValueEx = ColUID;
            ChildForm.DataSources.UserDataSources.Item("Row").ValueEx = Row.ToString();
            ChildForm.DataSources.UserDataSources.Item("ObjectName").ValueEx = ObjectName;
            ChildForm.DataSources.UserDataSources.Item("Value").ValueEx = Value;
            ChildForm.DataSources.UserDataSources.Item("Desc").ValueEx = Description;
            ChildForm.DataSources.UserDataSources.Item("Default").ValueEx = DefaultValue;
            ChildForm.DataSources.UserDataSources.Item("Where").ValueEx = Where;
            ChildForm.Freeze(false);

        }

        /// <summary>
        /// 把子窗口选择值返回到主窗体并关闭子窗体
        /// </summary>
        private void ComboBoxListFormClose(string FormUID)
        {
            // Runs on close for any form. Forms without an IsCmbForm source throw on the first
            // read, and the empty catch turns that into a no-op.
            Form oChildForm = SBOApp.Forms.Item(FormUID);
            try
            {
                string IsCmbForm = oChildForm.DataSources.UserDataSources.Item("IsCmbForm").ValueEx;
                if (IsCmbForm == "Y")
                {
                    string ParentID = oChildForm.DataSources.UserDataSources.Item("ParentID").ValueEx;
                    string ItemType = oChildForm.DataSources.UserDataSources.Item("ItemType").ValueEx;
                    string ItemUID = oChildForm.DataSources.UserDataSources.Item("ItemUID").ValueEx;
                    string ColUID = oChildForm.DataSources.UserDataSources.Item("ColUID").ValueEx;
                    string rRow = oChildForm.DataSources.UserDataSources.Item("Row").ValueEx;
                    string ObjectName = oChildForm.DataSources.UserDataSources.Item("ObjectName").ValueEx;
                    string Value = oChildForm.DataSources.UserDataSources.Item("Value").ValueEx;
                    string Desc = oChildForm.DataSources.UserDataSources.Item("Desc").ValueEx;
                    string Default = oChildForm.DataSources.UserDataSources.Item("Default").ValueEx;
                    string Where = oChildForm.DataSources.UserDataSources.Item("Where").ValueEx;
                    // The parent is found by the UniqueID saved at open; if that form is gone,
                    // Item throws and the catch ends quietly.
                    Form oParentForm = SBOApp.Forms.Item(ParentID);
                    if (ItemType == BoFormItemTypes.it_COMBO_BOX.ToString())
                    {
                        ComboBox Cmb = ((ComboBox)oParentForm.Items.Item(ItemUID).Specific);
                        // Clears the "new" selection first, then reloads the valid values so an
                        // item the child just created can be chosen.
                        Cmb.SelectExclusive("", BoSearchKey.psk_ByValue);
                        // Utils.InitialItemComboBox gets the object name, the value and
                        // description columns, the default and the where filter that were saved in
                        // the child.
                        Utils.InitialItemComboBox(SBOCompany, oParentForm.Items.Item(ItemUID), Value, Desc, ObjectName, null,
                            Default, Where, true, true, true);
                    }
                    else
                    {
                        ((ComboBox)((Matrix)oParentForm.Items.Item(ItemUID).Specific).Columns.Item(ColUID).Cells.Item(int.Parse(rRow)).Specific).SelectExclusive("", BoSearchKey.psk_ByValue);
                        // For a matrix column, a default of "Field" in any case, e.g. "FIELD", is
                        // passed as an empty string, while any other default is passed as stored.
                        Utils.InitialMatrixComboBox(SBOCompany, oParentForm.Items.Item(ItemUID).Specific, ColUID,
                            Value, Desc, ObjectName
                            , null,
                            Default.ToUpper() == "Field".ToUpper() ? string.Empty : Default, Where);
                    }
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// 单击窗体的关闭按钮
        /// </summary>
        private void ClickOkButton(ref bool BubbleEvent)
        {
            Form oForm = SBOApp.Forms.ActiveForm;
            // The close prompt is only for add-on forms, and the approval step form is left out
            // next.
            if (oForm.IsSystem) return; //如果是系统窗体就返回
            if (oForm.TypeEx == "PELVIVIO_ApprovalStep") return;
            // Asks only in OK or view mode; in add, update or find mode the close goes ahead
            // without this prompt.
            if (oForm.Mode == BoFormMode.fm_OK_MODE || oForm.Mode == BoFormMode.fm_VIEW_MODE)
            {
                // "否" is button 2 and keeps the form open by vetoing the event.
                if (SBOApp.MessageBox("是否关闭当前窗体？", 2, "是", "否", "") == 2)
                {
                    BubbleEvent = false;
                }
            }
        }

        /// <summary>
        /// 取消单据，直接修改单据状态为取消
        /// </summary>
        private void CancelOrder()
        {
            #region 直接修改单据关闭状态

            Form oForm = SBOApp.Forms.ActiveForm;
            Recordset oRecordset = (Recordset)SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            // The BrowseBy item is bound to the header table; its table name and current value
            // name the row that the UPDATE changes.
            var comboBoxItem = oForm.Items.Item(oForm.DataBrowser.BrowseBy);
            string tableName = comboBoxItem.Specific.DataBind.TableName;
            string selectedVal = comboBoxItem.Specific.Value;

            // The status is written straight to the database rather than through the form, so the
            // form shows it only after FindForm reloads the document.
            oRecordset.DoQuery("UPDATE [" + tableName + "] SET U_Status = 'D' Where DocEntry = '" + EscapeSql(selectedVal) + "'");

            // For multi form state change without CurrentCommand MessageBox
            oForm.DataSources.UserDataSources.Item("LastEntry").Value = selectedVal;
            #endregion
        }

        /// <summary>
        /// 在已取消的单据界面上，恢复单据
        /// </summary>
        private void RecoverOrder()
        {
            #region 动态获取表名及相应数据并修改
            Form oForm = SBOApp.Forms.ActiveForm;
            Recordset oRecordset = (Recordset)SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            // The document is found the same way as in CancelOrder: the BrowseBy item gives the
            // table and DocEntry, and LastEntry keeps the entry for the re-find.
            var comboBoxItem = oForm.Items.Item(oForm.DataBrowser.BrowseBy);
            string tableName = comboBoxItem.Specific.DataBind.TableName;
            string selectedVal = comboBoxItem.Specific.Value;

            // Setting the status back to 'P' puts the restored document back into the planned
            // state, which the approval menus and checks look for.
            oRecordset.DoQuery("UPDATE [" + tableName + "] SET U_Status = 'P' Where DocEntry = '" + EscapeSql(selectedVal) + "'");

            // For multi form state change without CurrentCommand MessageBox
            oForm.DataSources.UserDataSources.Item("LastEntry").Value = selectedVal;
            #endregion
        }

        /// <summary>
        /// 查询窗体及 取消、恢复单据窗体
        /// </summary>
        private void FindForm()
        {
            // Needs an item "3", an item "1" and a LastEntry user data source on the form. It
            // switches to find mode, puts LastEntry into item 3 and clicks item 1, so the form
            // shows the document that cancel or restore just changed.
            Form oForm = SBOApp.Forms.ActiveForm;
            if (oForm.Mode != BoFormMode.fm_FIND_MODE) { oForm.Mode = BoFormMode.fm_FIND_MODE; }
            oForm.Items.Item("3").Enabled = true;
            oForm.Items.Item("3").Specific.Value = oForm.DataSources.UserDataSources.Item("LastEntry").Value;
            oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Collapsed);
        }

        /// <summary>
        /// 添加右键菜单
        /// </summary>
        private void AddRightClickMenus()
        {
            // Builds the approval entries for the current form; system forms and types outside
            // FormTypes get none.
            Form oForm = SBOApp.Forms.ActiveForm;
            if (oForm.IsSystem) return;
            SAPbouiCOM.MenuItem oMenuItem = null;
            SAPbouiCOM.Menus oMenus = null;
            MenuCreationParams oCreationPackage = null;
            string currentStatus = string.Empty;
            try
            {
                if (FormTypes.Contains(oForm.TypeEx))
                {
                    // Reads the header's U_Status through GetCurrentFormStatus, which returns ""
                    // when the form has no browse key or binding.
                    currentStatus = GetCurrentFormStatus(oForm);
                    // "P" with an approval template for this form type gets "发起审批", and "R" gets
                    // "取消批准". Every other status, e.g. "D", gets no entry.
                    if (GetExistsAppravol(oForm.TypeEx) && currentStatus == "P")
                    {
                        oCreationPackage = (MenuCreationParams)SBOApp.CreateObject(BoCreatableObjectType.cot_MenuCreationParams);
                        oCreationPackage.Type = BoMenuType.mt_STRING;
                        oCreationPackage.UniqueID = "1280001";
                        oCreationPackage.String = "发起审批";
                        oCreationPackage.Enabled = true;
                        oMenuItem = SBOApp.Menus.Item("1280");
                        oMenus = oMenuItem.SubMenus;
                        // The Exists check keeps a second add from colliding with an entry that
                        // has not yet been removed.
                        if (!oMenus.Exists("1280001"))
                        {
                            oMenus.AddEx(oCreationPackage);
                        }
                    }
                    if (currentStatus == "R")
                    {
                        oCreationPackage = (MenuCreationParams)SBOApp.CreateObject(BoCreatableObjectType.cot_MenuCreationParams);
                        oCreationPackage.Type = BoMenuType.mt_STRING;
                        oCreationPackage.UniqueID = "1280002";
                        oCreationPackage.String = "取消批准";
                        oCreationPackage.Enabled = true;
                        oMenuItem = SBOApp.Menus.Item("1280");
                        oMenus = oMenuItem.SubMenus;
                        if (!oMenus.Exists("1280002"))
                        {
                            oMenus.AddEx(oCreationPackage);
                        }
                    }
                }

            }
            catch (Exception exc)
            {
                throw exc;
            }
        }

        /// <summary>
        /// 判断单据是否存在审批模板
        /// </summary>
        /// <param name="FormType"></param>
        /// <returns></returns>
        private bool GetExistsAppravol(string FormType)
        {
            string sql = string.Empty;
            try
            {
                Recordset oRecordset = (Recordset)SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
                // Counts @PELVIVIO_WTM3 rows whose U_TransType equals the form type; any count
                // above zero means a template exists.
                sql = "select COUNT(U_TransType) from [@PELVIVIO_WTM3] Where U_TransType = '{0}'";
                oRecordset.DoQuery(string.Format(sql, EscapeSql(FormType)));
                if (oRecordset.Fields.Item(0).Value > 0)
                {
                    return true;
                }
                return false;
            }
            catch (Exception exc)
            {
                throw exc;
            }
        }

        /// <summary>
        /// 获取当前窗体的状态，表示 Open,Planed,P,Send back
        /// </summary>
        /// <param name="oForm"></param>
        /// <returns></returns>
        private string GetCurrentFormStatus(Form oForm)
        {
            IItem currentForm;
            string tableName = string.Empty;
            DBDataSource currentDBTable;
            try
            {
                // BrowseBy holds an item ID, not a table name; the variable is reused for the
                // bound table on the next step.
                tableName = oForm.DataBrowser.BrowseBy;
                if (string.IsNullOrEmpty(tableName))
                {
                    return string.Empty;
                }

                currentForm = oForm.Items.Item(tableName);
                tableName = currentForm.Specific.DataBind.TableName;
                if (string.IsNullOrEmpty(tableName))
                {
                    return string.Empty;
                }
                currentDBTable = oForm.DataSources.DBDataSources.Item(tableName);
                // Reads the status at the current offset and trims it, so a stored "P " compares
                // equal to "P".
                return currentDBTable.GetValue("U_Status", currentDBTable.Offset).Trim();
            }
            catch (Exception exc)
            {

                throw exc;
            }

        }

        /// <summary>
        /// 移除右键菜单
        /// </summary>
        private void RemoveRightClickMenus()
        {
            try
            {
                // Removes both entries whatever form is active; the Exists checks make the call
                // harmless when they are absent.
                if (SBOApp.Menus.Exists("1280001"))
                {
                    SBOApp.Menus.RemoveEx("1280001");
                }
                if (SBOApp.Menus.Exists("1280002"))
                {
                    SBOApp.Menus.RemoveEx("1280002");

                }
            }
            catch (Exception exc)
            {
                throw exc;
            }
        }

        /// <summary>
        /// 启动审批窗体
        /// </summary>
        /// <param name="BubbleEvent"></param>
        private void OpenApprovalForm(ref bool BubbleEvent)
        {
            string sql = string.Empty;
            Form activeForm = SBOApp.Forms.ActiveForm;
            // childForm holds the BrowseBy item's control, not a form; its DataBind names the
            // header table of the document being approved.
            var childForm = activeForm.Items.Item(activeForm.DataBrowser.BrowseBy).Specific;
            DBDataSource parentDs = activeForm.DataSources.DBDataSources.Item(childForm.DataBind.TableName);
            Recordset oRecordset = (Recordset)SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            // The required-field rules for status "R" must pass first. On a shortfall
            // ControlOrderEmpty has already shown its message and cleared BubbleEvent; on a system
            // form it returns false without a message.
            if (!ControlOrderEmpty(SBOApp.Forms.ActiveForm, ref BubbleEvent, "R"))
                return;

            // Picks the newest template, by numeric Code, for this form type whose user list holds
            // the current user's code. The cast needs Code values that convert to int.
            sql = @"select top 1 T2.U_AppCode Code,T2.U_AppName,T2.U_AppCode,T1.U_WstCode,T1.U_WstName
                            from [@PELVIVIO_WTM3] T0
                                INNER JOIN [@PELVIVIO_WTM2] T1 ON T0.Code = T1.Code
                                INNER JOIN [@PELVIVIO_OWTM] T2 ON T0.Code = T2.Code
                                LEFT JOIN [@PELVIVIO_WTM1] T3 ON T2.Code = T3. Code
                                INNER JOIN [OUSR] T4 ON T3.U_UserID = T4.USERID
                            Where U_TransType = '{0}' And T4.USER_CODE = '{1}' 
                            order by cast(T0.code as int) desc";
            oRecordset.DoQuery(string.Format(sql, EscapeSql(activeForm.TypeEx), EscapeSql(SBOCompany.UserName)));
            // With no matching template, the user is told no approval is needed and nothing opens.
            if (oRecordset.RecordCount <= 0)
            {
                SBOApp.MessageBox("此账户或是单据没有配置审批模板，此单据不需要审批。");
                return;
            }
            // Only a document whose header status is P can be sent for approval.
            if (parentDs.GetValue("U_Status", parentDs.Offset).Trim() != "P")
            {
                SBOApp.MessageBox("此单据不是计划状态的，不需要进行审批。");
                return;
            }
            //启动审批窗体
            Form oForm = SAPBoAddon.B1Assistant.Form.LoadToSBOApplciation(System.Windows.Forms.Application.StartupPath + @"\Form\PELVIVIO_ApprovalStepForm.srf", "", true, -1);
            // ParentUID links the approval form back to the document form that launched it.
            oForm.DataSources.UserDataSources.Item("ParentUID").Value = activeForm.UniqueID;
            oForm.Mode = BoFormMode.fm_ADD_MODE;
            DBDataSource oHeaderDS = oForm.DataSources.DBDataSources.Item("@PELVIVIO_OWDD");
            // The approval header's DocEntry is taken from ONNM's AutoKey for the approval step
            // object.
            oRecordset.DoQuery("SELECT Autokey FROM ONNM  Where ObjectCode = 'PELVIVIO_ApprovalStep'");
            oHeaderDS.SetValue("DocEntry", oHeaderDS.Offset, oRecordset.Fields.Item("Autokey").Value.ToString());
            //默认选中当前用户
            ComboBox cmbSelUserCode = (ComboBox)oForm.Items.Item("9").Specific;
            // The owner combo gets the current user as a valid value, and the header stores that
            // user's signature as U_OwnerID.
            cmbSelUserCode.ValidValues.Add(SBOCompany.UserSignature.ToString(), SBOCompany.UserName);
            oHeaderDS.SetValue("U_OwnerID", oHeaderDS.Offset, SBOCompany.UserSignature.ToString());
            oHeaderDS.SetValue("U_DocDate", oHeaderDS.Offset, DateTime.Now.ToString("yyyyMMdd"));
            oHeaderDS.SetValue("U_Status", oHeaderDS.Offset, "P");

            //选中当前窗体
            ComboBox comboBox = ((ComboBox)oForm.Items.Item("11").Specific);
            oRecordset.DoQuery("select Name from OUDO Where Code = '" + EscapeSql(activeForm.TypeEx) + "'");
            // The order type combo gets the form type with its name from OUDO; the parent's date,
            // DocEntry and serial number are then copied into the approval header.
            comboBox.ValidValues.Add(activeForm.TypeEx, oRecordset.Fields.Item("Name").Value.ToString());
            oHeaderDS.SetValue("U_OrderType", oHeaderDS.Offset, activeForm.TypeEx);
            oHeaderDS.SetValue("U_OrderDate", oHeaderDS.Offset, parentDs.GetValue("U_DocDate", parentDs.Offset).Trim());
            oHeaderDS.SetValue("U_DocEntry", oHeaderDS.Offset, parentDs.GetValue("DocEntry", parentDs.Offset).Trim());
            oHeaderDS.SetValue("U_SerialNum", oHeaderDS.Offset, parentDs.GetValue("U_SerialNum", parentDs.Offset).Trim());


            //注意，审批模板匹配审批的时候，
            //审批模板中存在一个样子
            //1  类型   相同     相同， 只是修改的数据，与用户相关的可能就是受影响程度较小
            //2   类型 相同      不相同  需要修改所有可能受影响的用户获取用户进行修改
            //3  类型   不相同   相同   ==》审批模板不存在的情况下。
            //只是一个需要注意事项
            //考虑到审批模板与实物状态之间的关系，直接就是进行第
            // 二阶段的工作。只是用户的选择受到隐藏的。

            sql = @"select top 1 T2.U_AppCode Code,T2.U_AppName,T2.U_AppCode,T1.U_WstCode,T1.U_WstName
                                from [@PELVIVIO_WTM3] T0
	                                INNER JOIN [@PELVIVIO_WTM2] T1 ON T0.Code = T1.Code
	                                INNER JOIN [@PELVIVIO_OWTM] T2 ON T0.Code = T2.Code
                                LEFT JOIN [@PELVIVIO_WTM1] T3 ON T2.Code = T3. Code
                                INNER JOIN [OUSR] T4 ON T3.U_UserID = T4.USERID
                                Where U_TransType = '{0}' And T4.USER_CODE = '{1}' order by cast(T0.code as int) desc";
            // The template query runs again because the recordset was reused for ONNM and OUDO;
            // its first row gives the template for combo 7 and the step for combo 21.
            oRecordset.DoQuery(string.Format(sql, EscapeSql(activeForm.TypeEx), EscapeSql(SBOCompany.UserName)));
            comboBox = ((ComboBox)oForm.Items.Item("7").Specific);
            comboBox.ValidValues.Add(oRecordset.Fields.Item("Code").Value.ToString(), oRecordset.Fields.Item("U_AppName").Value.ToString());
            // U_WtmCode and U_WstCode carry the chosen template and step codes into the approval
            // header.
            oHeaderDS.SetValue("U_WtmCode", oHeaderDS.Offset, oRecordset.Fields.Item("Code").Value.ToString());
            comboBox = ((ComboBox)oForm.Items.Item("21").Specific);
            comboBox.ValidValues.Add(oRecordset.Fields.Item("U_WstCode").Value.ToString(), oRecordset.Fields.Item("U_WstName").Value.ToString());
            oHeaderDS.SetValue("U_WstCode", oHeaderDS.Offset, oRecordset.Fields.Item("U_WstCode").Value.ToString());
        }

        /// <summary>
        /// 添加、修改、 或者同步的时候，控制状态的
        /// 处于创建以及修改页面的时候，单据状态只允许
        /// 在已推迟和已完成当中才能选中
        /// 20180828
        /// V90761
        /// </summary>
        private void ControlOrderStatus()
        {
            Form oForm = SBOApp.Forms.ActiveForm;
            // Find mode is skipped because its field values are search criteria, not document
            // data.
            if (oForm.Mode == BoFormMode.fm_FIND_MODE)
            {
                return;//查找模式下立即返回，不需要操作
            }
            ComboBox oC = (ComboBox)oForm.Items.Item("7").Specific;
            // The status is read from whichever table combo "7" is bound to.
            DBDataSource oDS = oForm.DataSources.DBDataSources.Item(oC.DataBind.TableName);
            string status = oDS.GetValue("U_Status", oDS.Offset).Trim();
            // Only R, D and A are accepted. Anything else, e.g. "O" or an empty value, is set back
            // to P with a status bar message, and the form returns to CurrentFormMode.
            if (status != "R" && status != "D" && status != "A")
            {
                oDS.SetValue("U_Status", oDS.Offset, "P");
                SBOApp.SetStatusBarMessage("在操作状态下，只能选择已审核、已批准或作废状态。", BoMessageTime.bmt_Short, false);
                oForm.Mode = this.CurrentFormMode;
            }
        }

        /// <summary>
        /// 控制当前的数据是否存在空
        /// 如果存在空的数据，插入一个默认选项
        /// 在用户没有选择或是保存的时候
        /// </summary>
        /// <param name="oForm"></param>
        private bool ControlOrderEmpty(Form oForm, ref bool BubbleEvent, string Status = null)
        {
            // Returns false for system forms without touching BubbleEvent or showing a message.
            if (SBOApp.Forms.ActiveForm.IsSystem) return false;
            Recordset oRec = (Recordset)SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            string Sql = string.Empty;
            string ObjectType = oForm.TypeEx;
            Sql = "SELECT count(*) FROM [@PELVIVIO_OCNT] Where U_ObjectType='{0}'";
            oRec.DoQuery(string.Format(Sql, EscapeSql(ObjectType)));
            // With no rules for this object type, every document passes.
            if (oRec.Fields.Item(0).Value < 1) { return true; }
            string Key = oForm.DataBrowser.BrowseBy;
            string tableName = oForm.Items.Item(Key).Specific.DataBind.TableName;
            DBDataSource oHeaderDS = oForm.DataSources.DBDataSources.Item(tableName);
            // A Status argument overrides the header value; OpenApprovalForm passes "R", so the
            // rules for the approved state are checked before the approval starts.
            if (string.IsNullOrEmpty(Status)) Status = oHeaderDS.GetValue("U_Status", oHeaderDS.Offset).Trim();



            //PELVIVIO_FF_OBNO -- PELVIVIO_OR_OBNO 添加修改数据
            //针对三个单据中添加经营号和不经营号的信息
            bool IsDBL = false;
            // IsDBL is read only for these two form types. When it is "Y", the rules on that
            // form's BNO4 table are left out of the query.
            if (oForm.TypeEx == "PELVIVIO_FF_BusinessOpera"
                || oForm.TypeEx == "PELVIVIO_SE_BusinessOpera")
            {
                IsDBL = oHeaderDS.GetValue("U_IsDBL", oHeaderDS.Offset).Trim() == "Y";
            }
            if (IsDBL)
            {
                if (oForm.TypeEx == "PELVIVIO_SE_BusinessOpera")
                {
                    Sql = @"SELECT U_TableName,U_Status,U_Field,U_FieldName,U_IsEmpty,U_IsCheckChild,U_ChildObjectType 
                        FROM [@PELVIVIO_OCNT] 
                        Where U_ObjectType = '{0}' And U_Status = '{1}'
                            And U_TableName <> '@PELVIVIO_SE_BNO4'
                        ";
                }
                if (oForm.TypeEx == "PELVIVIO_FF_BusinessOpera")
                {
                    Sql = @"SELECT U_TableName,U_Status,U_Field,U_FieldName,U_IsEmpty,U_IsCheckChild,U_ChildObjectType 
                        FROM [@PELVIVIO_OCNT] 
                        Where U_ObjectType = '{0}' And U_Status = '{1}'
                            And U_TableName <> '@PELVIVIO_FF_BNO4'
                        ";
                }
            }
            else
            {
                Sql = "SELECT U_TableName,U_Status,U_Field,U_FieldName,U_IsEmpty,U_IsCheckChild,U_ChildObjectType FROM [@PELVIVIO_OCNT] Where U_ObjectType = '{0}' And U_Status = '{1}'";
            }
            oRec.DoQuery(string.Format(Sql, EscapeSql(ObjectType), EscapeSql(Status)));
            string Field = string.Empty;
            string FieldName = string.Empty;
            string IsEmpty = string.Empty;
            string IsCheckChild = string.Empty;
            string ChildObjectType = string.Empty;
            // Each rule names a table, a field, a display name, U_IsEmpty, U_IsCheckChild and the
            // child object type whose rules apply to linked documents.
            for (int i = 0; i < oRec.RecordCount; i++)
            {
                tableName = oRec.Fields.Item("U_TableName").Value;
                oHeaderDS = oForm.DataSources.DBDataSources.Item(tableName);
                Field = oRec.Fields.Item("U_Field").Value;
                FieldName = oRec.Fields.Item("U_FieldName").Value;
                IsEmpty = oRec.Fields.Item("U_IsEmpty").Value;
                IsCheckChild = oRec.Fields.Item("U_IsCheckChild").Value;
                ChildObjectType = oRec.Fields.Item("U_ChildObjectType").Value;
                // A data source with more than one row is checked row by row. A blank or "N" value
                // fails unless IsCheckChild is "Y", and U_IsEmpty is not consulted here. A "Y"
                // value with IsCheckChild "Y" checks the child documents for that row's DocEntry.
                if (oHeaderDS.Size > 1)//矩阵
                {
                    for (int j = 0; j < oHeaderDS.Size; j++)
                    {

                        if (string.IsNullOrEmpty(oHeaderDS.GetValue(Field, j).Trim()) || oHeaderDS.GetValue(Field, j).Trim() == "N")
                        {
                            if (IsCheckChild == "N" || string.IsNullOrEmpty(IsCheckChild))
                            {
                                BubbleEvent = false;
                                SBOApp.MessageBox(FieldName + " 数据项不允许为空，请检查！");
                                return false;
                            }
                        }
                        else if (IsCheckChild == "Y" && oHeaderDS.GetValue(Field, j).Trim() == "Y")
                        {
                            if (!CheckChildFieldIsEmpty(ref BubbleEvent, Status, FieldName, ChildObjectType, oHeaderDS.GetValue("DocEntry", j).Trim()))
                                return false;

                        }
                    }
                }
                else
                {
                    // A single-row source that turns out to be empty fails at once, whatever the
                    // rule's flags say.
                    if (oHeaderDS.Size == 0)
                    {
                        BubbleEvent = false;
                        SBOApp.MessageBox(FieldName + " 数据项不允许为空，请检查！");
                        return false;
                    }
                    if (string.IsNullOrEmpty(oHeaderDS.GetValue(Field, oHeaderDS.Offset).Trim()) || oHeaderDS.GetValue(Field, oHeaderDS.Offset).Trim() == "N")
                    {
                        // On a single row a blank or "N" value fails, and only when the rule has
                        // IsEmpty = "N".
                        if (IsEmpty == "N")
                        {
                            BubbleEvent = false;
                            SBOApp.MessageBox(FieldName + " 数据项不允许为空，请检查！");
                            return false;
                        }
                    }
                    else if (IsCheckChild == "Y" && oHeaderDS.GetValue(Field, oHeaderDS.Offset).Trim() == "Y")
                    {
                        // A failed child check shows its message, clears BubbleEvent and stops
                        // the checking.
                        if (!CheckChildFieldIsEmpty(ref BubbleEvent, Status, FieldName, ChildObjectType, oHeaderDS.GetValue("DocEntry", oHeaderDS.Offset).Trim()))
                            return false;

                        //如果不存在明细，执行明细是否存在 
                    }
                }
                // The loop counts by index while Fields reads the current row, so MoveNext must
                // run at the end of each pass.
                oRec.MoveNext();
            }
            return true;
        }

        /// <summary>
        /// 验证子项是个明细是否为空
        /// </summary>
        /// <returns></returns>
        private bool CheckChildFieldIsEmpty(ref bool BubbleEvent, string Status, string ObjectTypeName, string ObjectType, string BaseEntry)
        {
            string strSql = string.Empty;
            string Field = string.Empty;
            string FieldName = string.Empty;
            string tableName = string.Empty;
            Recordset oRec = (Recordset)SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            Recordset oDetailRec = (Recordset)SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            // Only child rules whose U_IsEmpty is not 'Y' are loaded, for the child object type
            // and the same status as the parent check.
            strSql = "SELECT U_TableName,U_Status,U_Field,U_FieldName,U_IsEmpty FROM [@PELVIVIO_OCNT] Where U_IsEmpty <> 'Y' And U_ObjectType = '{0}' And U_Status = '{1}'";
            oRec.DoQuery(string.Format(strSql, EscapeSql(ObjectType), EscapeSql(Status)));
            for (int i = 0; i < oRec.RecordCount; i++)
            {
                tableName = oRec.Fields.Item("U_TableName").Value;
                Field = oRec.Fields.Item("U_Field").Value;
                FieldName = oRec.Fields.Item("U_FieldName").Value;
                // The field and table come from the rule row and are inserted as written; the
                // child rows are those whose U_BaseEntry equals the parent DocEntry.
                strSql = @"SELECT {0} FROM [{1}] Where U_BaseEntry = '{2}'";
                strSql = string.Format(strSql, Field, tableName, EscapeSql(BaseEntry));
                oDetailRec.DoQuery(strSql);
                // A parent marked "Y" with no child rows fails, naming the parent block.
                if (oDetailRec.RecordCount <= 0)//不存在明细
                {
                    BubbleEvent = false;
                    SBOApp.MessageBox(ObjectTypeName + " 方块里的数据项不允许为空，请检查！");
                    return false;
                }
                else
                {
                    // Only the first child row is checked.
                    string TmpValue = oDetailRec.Fields.Item(Field).Value.ToString().Trim();
                    decimal Qty = 0;
                    // A numeric value of zero fails, e.g. "0.00". A non-numeric value fails only
                    // when it is blank, so "abc" passes.
                    if (decimal.TryParse(TmpValue, out Qty))
                    {
                        if (Qty == 0)
                        {
                            BubbleEvent = false;
                            SBOApp.MessageBox(ObjectTypeName + " 页签下 " + FieldName + " 数据项不允许为空，请检查！");
                            return false;
                        }
                    }
                    else
                    {
                        if (string.IsNullOrEmpty(TmpValue))
                        {
                            BubbleEvent = false;
                            SBOApp.MessageBox(ObjectTypeName + " 页签下 " + FieldName + " 数据项不允许为空，请检查！");
                            return false;
                        }
                    }
                }
                oRec.MoveNext();
            }
            return true;
        }

        /// <summary>
        /// 撤回审批的流程
        /// 流程：
        /// 1、通过根据菜单 1280002   判断是否有 取消批准菜单
        /// 2、通过提示信息，判断是否取消操作
        /// 3、修改订单状态
        /// 4、修改审批流程，修改当前人审批状态，修改为 撤回审批
        /// 20181111
        /// </summary>
        private void ApprovalReturn()
        {
            Form oForm;
            DBDataSource oHeaderDS;
            string Key = string.Empty;
            string tableName = string.Empty;
            try
            {
                oForm = SBOApp.Forms.ActiveForm;
                // The BrowseBy item's binding gives the header table whose status is rolled back.
                Key = oForm.DataBrowser.BrowseBy;
                tableName = oForm.Items.Item(Key).Specific.DataBind.TableName;
                oHeaderDS = oForm.DataSources.DBDataSources.Item(tableName);
                // The form is put into update mode and the status goes back to P in the data
                // source, so clicking item "1" acts on the changed header.
                oForm.Mode = BoFormMode.fm_UPDATE_MODE;
                oHeaderDS.SetValue("U_Status", oHeaderDS.Offset, "P");
                // For the four OBNO header tables, U_ReceApproved and U_PayApproved are also reset
                // to "N".
                string[] FilterTableName = { "@PELVIVIO_FF_OBNO", "@PELVIVIO_SE_OBNO", "@PELVIVIO_LN_OBNO", "@PELVIVIO_OR_OBNO" };
                if (FilterTableName.Contains(tableName))
                {
                    oHeaderDS.SetValue("U_ReceApproved", oHeaderDS.Offset, "N");
                    oHeaderDS.SetValue("U_PayApproved", oHeaderDS.Offset, "N");
                }
                oForm.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Collapsed);
            }
            catch (Exception exc)
            {
                throw exc;
            }
        }

    }
}
