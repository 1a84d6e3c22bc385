/*
 * Helpers for SAP Business One add-on forms that step through the records of a form's DB data
 * source one at a time. Previous, Next, Add, Delete and Survey each throw when the form is in OK
 * mode. The first four change the data source's current offset and return it. ShowDBDSNum then
 * writes a 1-based position and the total into two user data sources as a counter, and MoveLine
 * chains these for line buttons and reports errors on the status bar. Survey opens a separate list
 * form whose grid shows all records of the table at once, and SendDocument opens a message form
 * and tells it which form it came from.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.ServiceModel.Channels;
using System.Data.OleDb;
using System.Data.SqlClient;
using SAPbobsCOM;
using SAPbouiCOM;
namespace BoAddonBiz_FreightForwarder
{
    internal partial class Utils
    {
        /// <summary>
        /// Shared recordset, created from the add-on's company connection when the class is first
        /// used, so that connection must already exist at that point.
        /// </summary>
        private static SAPbobsCOM.Recordset oRst = SAPBoAddon.B1Addon.b.SBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset);

        /// <summary>
        /// Previous
        /// </summary>
        /// <param name="SBOApp"></param>
        /// <param name="FormUID"></param>
        /// <param name="DataTable"></param>
        /// <returns></returns>
        public static int Previous(SAPbouiCOM.Application SBOApp, string FormUID, string DataTable)
        {
            SAPbouiCOM.Form oForm = SBOApp.Forms.Item(FormUID);
            // OK mode is refused with an exception, which MoveLine turns into a status-bar
            // warning.
            if (oForm.Mode == SAPbouiCOM.BoFormMode.fm_OK_MODE)
            {
                throw new Exception("查询状态下不可用。");
            }
            DBDataSource oDBDS = oForm.DataSources.DBDataSources.Item(DataTable);
            // Offset is zero-based, so at 0 there is no earlier record: the offset stays and only
            // a message is shown. Example: Offset 2 becomes 1, while Offset 0 stays 0.
            if (oDBDS.Offset - 1 >= 0)
            {
                oDBDS.Offset--;
            }
            else
            {
                SBOApp.SetStatusBarMessage("第一条", SAPbouiCOM.BoMessageTime.bmt_Short, false);
            }
            // The offset is returned even when it did not move, so callers can always pass it on
            // to ShowDBDSNum.
            return oDBDS.Offset;
        }
        /// <summary>
        /// Next
        /// </summary>
        /// <param name="SBOApp"></param>
        /// <param name="FormUID"></param>
        /// <param name="DataTable"></param>
        /// <returns></returns>
        public static int Next(SAPbouiCOM.Application SBOApp, string FormUID, string DataTable)
        {
            SAPbouiCOM.Form oForm = SBOApp.Forms.Item(FormUID);
            if (oForm.Mode == SAPbouiCOM.BoFormMode.fm_OK_MODE)
            {
                throw new Exception("查询状态下不可用。");
            }
            DBDataSource oDBDS = oForm.DataSources.DBDataSources.Item(DataTable);
            // Stops at the last record. With Size 3 the offsets run 0 to 2, so Offset 2 stays put
            // and the last-record message appears.
            if (oDBDS.Offset + 1 < oDBDS.Size)
            {
                oDBDS.Offset++;
            }
            else
            {
                SBOApp.SetStatusBarMessage("最后一条", SAPbouiCOM.BoMessageTime.bmt_Short, false);
            }
            return oDBDS.Offset;
        }

        /// <summary>
        /// Makes CurrentOffset the current record and shows the counter in two user data sources,
        /// CargoLine and CargoTal unless others are given. The line value is 1-based: offset 0 of 5
        /// records shows 1 and 5.
        /// </summary>
        internal static void ShowDBDSNum(SAPbouiCOM.Form oForm, string DataTableName, int CurrentOffset, string Uds_CargoLine = "CargoLine", string Uds_CargoTotalLine = "CargoTal")
        {
            DBDataSource oDBDS = oForm.DataSources.DBDataSources.Item(DataTableName);
            oDBDS.Offset = CurrentOffset;
            oForm.DataSources.UserDataSources.Item(Uds_CargoLine).Value = (oDBDS.Offset + 1).ToString();
            oForm.DataSources.UserDataSources.Item(Uds_CargoTotalLine).Value = oDBDS.Size.ToString();
        }
        /// <summary>
        /// add
        /// </summary>
        public static int Add(SAPbouiCOM.Application SBOApp, string FormUID, string DataTable)
        {
            SAPbouiCOM.Form oForm = SBOApp.Forms.Item(FormUID);
            if (oForm.Mode == SAPbouiCOM.BoFormMode.fm_OK_MODE)
            {
                throw new Exception("查询状态下不可用。");
            }
            oForm.Items.Item("Down").Visible = false;
            DBDataSource oDBDS = oForm.DataSources.DBDataSources.Item(DataTable);
            // Appends an empty record after the last one and makes it current. With Size 3 the new
            // record sits at index 3, and Offset becomes 3.
            oDBDS.InsertRecord(oDBDS.Size);
            oDBDS.Offset = oDBDS.Size - 1;
            return oDBDS.Offset;
        }
        /// <summary>
        /// delete
        /// </summary>
        public static int Delete(SAPbouiCOM.Application SBOApp, string FormUID, string DataTable, int Offset)
        {
            SAPbouiCOM.Form oForm = SBOApp.Forms.Item(FormUID);
            if (oForm.Mode == SAPbouiCOM.BoFormMode.fm_OK_MODE)
            {
                throw new Exception("查询状态下不可用。");
            }
            if (oForm.Mode == BoFormMode.fm_OK_MODE)
            {
                oForm.Mode = BoFormMode.fm_UPDATE_MODE;
            }
            DBDataSource oDBDS = oForm.DataSources.DBDataSources.Item(DataTable);
            // Removes the record at the given offset, which need not be the data source's current
            // one.
            oDBDS.RemoveRecord(Offset);
            // Keeps at least one record: if the removal emptied the source, a blank record is
            // inserted so that offset 0 stays valid.
            if ((oDBDS.Size - 1) < 0)
            {
                oDBDS.InsertRecord(oDBDS.Size);
            }
            // After every delete the current record becomes the last one, whatever was removed.
            // Example: removing index 0 of 3 leaves Size 2 and Offset 1.
            oDBDS.Offset = oDBDS.Size - 1;
            return oDBDS.Offset;
        }
        /// <summary>
        /// 数据清单
        /// </summary>
        public static void Survey(SAPbouiCOM.Application SBOApp, SAPbobsCOM.Company SBOCompany, string FormUID, string DataTable)
        {
            SAPbouiCOM.Form oForm = SBOApp.Forms.Item(FormUID);
            if (oForm.Mode == SAPbouiCOM.BoFormMode.fm_OK_MODE)
            {
                throw new Exception("查询状态下不可用。");
            }
            DBDataSource oDBDS = oForm.DataSources.DBDataSources.Item(DataTable);
            // Loads the list form from the Form folder under the application's startup path. Its
            // grid gets a DataTable named dt, which is filled below.
            SAPbouiCOM.Form cForm = SAPBoAddon.B1Assistant.Form.LoadToSBOApplciation(System.Windows.Forms.Application.StartupPath + "\\Form\\PELVIVIO_FF_SurveyForm.srf", string.Empty, true, -1);
            SAPbouiCOM.DataTable ossDT = cForm.DataSources.DataTables.Add("dt");
            SAPbobsCOM.Recordset oReorder = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
            // Cross-links the two forms. The parent stores the list form's UID, and the list form
            // stores the parent's UID and the table name, so each form can look up the other by
            // UID.
            oForm.DataSources.UserDataSources.Item("ChildUID").Value = cForm.UniqueID;
            cForm.DataSources.UserDataSources.Item("ParentUID").Value = oForm.UniqueID;
            cForm.DataSources.UserDataSources.Item("DataTable").Value = DataTable;
            // The form stays frozen while columns and rows are built and is thawed at the end of
            // the method.
            cForm.Freeze(true);
            SBOApp.StatusBar.SetText("正在加载数据...", BoMessageTime.bmt_Long, BoStatusBarMessageType.smt_Warning);
            string strSQL = string.Empty;
            string strValue = string.Empty;
            string DescTemp = string.Empty;
            string strUseValue = string.Empty;
            string TypeTemp = "A";
            int SizeTemp = 8;
            BoFieldsType FieldType = BoFieldsType.ft_NotDefined;
            // Builds one DataTable column per form item bound to DataTable. GetItemDataTable reads
            // each item's bound table and returns null for item types it does not handle, so those
            // items are skipped.
            foreach (SAPbouiCOM.Item oItem in oForm.Items) //  添加数据列
            {
                strValue = GetItemDataTable(oItem);
                if (!string.IsNullOrEmpty(strValue) && strValue.Equals(DataTable)) //  根据输入的表来取
                {
                    strUseValue = oItem.Specific.DataBind.Alias;
                    // Non-user fields are not in CUFD, so their type and size come from the data source.
                    if (!strUseValue.StartsWith("U_"))
                    {
                        SAPbouiCOM.Field oSysField = oDBDS.Fields.Item(strUseValue);
                        ossDT.Columns.Add(strUseValue, oSysField.Type, oSysField.Size);
                        continue;
                    }
                    // CUFD stores user field aliases without the U_ prefix, so the prefix is
                    // stripped for the query and added back afterwards. Example: U_CargoType is
                    // looked up as CargoType in the row whose TableID equals DataTable, and the
                    // column is named U_CargoType. Quotes are doubled inside the literals.
                    strUseValue = strUseValue.Substring(2, strUseValue.Length - 2);
                    strSQL = "SELECT AliasID,Descr,TypeID,SizeID FROM CUFD WHERE TABLEID='" + DataTable.Replace("'", "''") + "' And AliasID = '" + strUseValue.Replace("'", "''") + "'";
                    oReorder.DoQuery(strSQL);
                    strUseValue = oReorder.Fields.Item("AliasID").Value; //  获取数据继续匹配
                    strUseValue = "U_" + strUseValue;
                    DescTemp = oReorder.Fields.Item("Descr").Value; // 显示名称
                    TypeTemp = oReorder.Fields.Item("TypeID").Value; //  字段类型
                    SizeTemp = oReorder.Fields.Item("SizeID").Value; //  字段大小
                    // Maps the CUFD type letter to a grid field type. A letter not listed here
                    // leaves FieldType as the previous user field set it, or ft_NotDefined for the
                    // first.
                    switch (TypeTemp)
                    {
                        case "A":
                            FieldType = BoFieldsType.ft_AlphaNumeric;
                            break;
                        case "B":
                            FieldType = BoFieldsType.ft_Quantity;
                            break;
                        case "D":
                            FieldType = BoFieldsType.ft_Date;
                            break;
                        case "N":
                            FieldType = BoFieldsType.ft_Integer;
                            break;
                        case "M":
                            FieldType = BoFieldsType.ft_Text;
                            break;
                        default:
                            break;
                    }
                    ossDT.Columns.Add(strUseValue, FieldType, SizeTemp); //  添加列
                }
            }

            // Copies every record into the DataTable: record i becomes row i. Each column is read
            // from the data source field of the same name and trimmed.
            for (int i = 0; i < oDBDS.Size; i++)
            {
                if (ossDT.Rows.Count >= 0)
                {
                    ossDT.Rows.Add(1);
                }
                for (int j = 0; j < ossDT.Columns.Count; j++)
                {
                    DataColumn dc = ossDT.Columns.Item(j);
                    string useValue = string.Empty;  //  数据列的值
                    switch (dc.Type)
                    {
                        case BoFieldsType.ft_Integer:   //  特殊的一种情况
                            // A blank integer field is written as "0", so integer cells never
                            // receive an empty string.
                            if (string.IsNullOrEmpty(oDBDS.GetValue(dc.Name, i).Trim()))
                            {
                                useValue = "0";
                            }
                            else
                            {
                                useValue = oDBDS.GetValue(dc.Name, i).Trim();
                            }
                            break;
                        default:
                            useValue = oDBDS.GetValue(dc.Name, i).Trim();
                            break;
                    }
                    ossDT.SetValue(dc.Name, i, useValue);
                }
            }
            // Assigning the DataTable makes the grid show one column per DataTable column, in the
            // order the columns were added.
            SAPbouiCOM.Grid oGrid = cForm.Items.Item("Grid").Specific as SAPbouiCOM.Grid;
            oGrid.DataTable = ossDT;
            // 数据列值的设置
            Dictionary<string, string> Fields = GetFields(SBOCompany, DataTable.Replace("@", ""));
            for (int i = 0; i < oGrid.Columns.Count; i++)
            {
                // Every column is read-only, so the list only displays data.
                oGrid.Columns.Item(i).Editable = false;
                SAPbobsCOM.Recordset oReorderCbx = SBOCompany.GetBusinessObject(BoObjectTypes.BoRecordset);
                string strComboBoxSQL = string.Empty;
                // The title is compared here while it still holds the column name, because the
                // retitle happens later in this same pass. A match picks the table that supplies
                // code and description pairs for that column.
                switch (oGrid.Columns.Item(i).TitleObject.Caption)
                {
                    case "U_TransportType":
                    case "U_TransportMode":
                        strComboBoxSQL = "[@PELVIVIO_FF_OMOT]";
                        break;
                    case "U_TrandeMethod":
                        strComboBoxSQL = "[@PELVIVIO_FF_OTRM]";
                        break;
                    case "U_Bargain":
                        strComboBoxSQL = "[@PELVIVIO_FF_BAMD]";
                        break;
                    case "UserSign":
                        strComboBoxSQL = "[OUSR]";
                        break;
                    case "U_CargoType":
                        strComboBoxSQL = "[@PELVIVIO_FF_CATY]";
                        break;
                    case "U_Currency":
                    case "U_TraCurrency":
                    case "U_ConCurrency":
                    case "U_InvoiceCurrency":
                        strComboBoxSQL = "[OCRN]";
                        break;
                    case "U_QuantityUnit":
                        strComboBoxSQL = "[@PELVIVIO_FF_OPRI]";
                        break;
                    case "U_SuttleWeightUnit":
                    case "U_GrossWeightUnit":
                    case "U_BillingWeightUnit":
                    case "U_SingleWeightUnit":
                        strComboBoxSQL = "[@PELVIVIO_FF_OPRI]";
                        break;
                    case "U_VolumeUnit":
                        strComboBoxSQL = "[@PELVIVIO_FF_OPRI]";
                        break;
                    case "U_SizeUnit":
                        strComboBoxSQL = "[@PELVIVIO_FF_OPRI]";
                        break;
                    case "U_PackForm":
                        strComboBoxSQL = "[@PELVIVIO_FF_OPCT]";
                        break;
                    default:
                        strComboBoxSQL = string.Empty;
                        break;
                }
                if (!string.IsNullOrEmpty(strComboBoxSQL))
                {
                    // OUSR and OCRN are queried with their own key and name columns; every other
                    // table chosen above is read through its Code and Name columns.
                    if (strComboBoxSQL.Equals("[OUSR]"))
                    {
                        oGrid.Columns.Item(i).Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox;
                        SAPbouiCOM.ComboBoxColumn CbC = (oGrid.Columns.Item(i)) as ComboBoxColumn;
                        // cdt_Description shows the description of each stored key; for example, a
                        // UserSign cell holding a USERID shows that user's name.
                        CbC.DisplayType = BoComboDisplayType.cdt_Description;
                        // Only users with Locked = 'N' become valid values.
                        oReorderCbx.DoQuery("select USERID,U_NAME,USER_CODE from OUSR Where Locked = 'N'");
                        for (int j = 0; j < oReorderCbx.RecordCount; j++)
                        {
                            CbC.ValidValues.Add(oReorderCbx.Fields.Item("USERID").Value, oReorderCbx.Fields.Item("U_Name").Value);
                            oReorderCbx.MoveNext();
                        }
                    }
                    else if (strComboBoxSQL.Equals("[OCRN]"))    //  1-- 币种刷新
                    {
                        oGrid.Columns.Item(i).Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox;
                        SAPbouiCOM.ComboBoxColumn CbC = (oGrid.Columns.Item(i)) as ComboBoxColumn;
                        CbC.DisplayType = BoComboDisplayType.cdt_Description;
                        oReorderCbx.DoQuery("select DocCurrCod,CurrName from [OCRN] Where Locked = 'N'");
                        for (int j = 0; j < oReorderCbx.RecordCount; j++)
                        {
                            // A U_Currency cell holding a currency code is shown with the CurrName
                            // of that code.
                            CbC.ValidValues.Add(oReorderCbx.Fields.Item("DocCurrCod").Value, oReorderCbx.Fields.Item("CurrName").Value);
                            oReorderCbx.MoveNext();
                        }
                    }
                    else
                    {
                        oGrid.Columns.Item(i).Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox;
                        SAPbouiCOM.ComboBoxColumn CbC = (oGrid.Columns.Item(i)) as ComboBoxColumn;
                        CbC.DisplayType = BoComboDisplayType.cdt_Description;
                        oReorderCbx.DoQuery("select Code,Name from " + strComboBoxSQL);
                        // Valid values are added one record at a time, advancing with MoveNext
                        // through RecordCount records.
                        for (int j = 0; j < oReorderCbx.RecordCount; j++)
                        {
                            CbC.ValidValues.Add(oReorderCbx.Fields.Item("Code").Value, oReorderCbx.Fields.Item("Name").Value);
                            oReorderCbx.MoveNext();
                        }
                    }
                }
                // The column is retitled with the mapped text when its title is a key in Fields;
                // otherwise the field name stays as the title.
                if (Fields.ContainsKey(oGrid.Columns.Item(i).TitleObject.Caption))
                {
                    oGrid.Columns.Item(i).TitleObject.Caption = Fields[oGrid.Columns.Item(i).TitleObject.Caption];
                }
            }
            SBOApp.StatusBar.SetText("数据加载完成！", BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Success);
            // The list form is thawed only after all columns are typed and titled, so it redraws
            // once with the final layout.
            cForm.Freeze(false);
        }
        /// <summary>
        /// GetItemDataTable
        /// </summary>
        /// <param name="oItem"></param>
        /// <returns></returns>
        private static string GetItemDataTable(SAPbouiCOM.Item oItem)
        {
            // Returns the bound table name for item types whose Specific has a DataBind. Any other
            // type, such as a button or a matrix, returns null, which Survey treats as not bound
            // to the table.
            switch (oItem.Type)
            {
                case SAPbouiCOM.BoFormItemTypes.it_EDIT:
                    SAPbouiCOM.EditText oSAPEdit = (SAPbouiCOM.EditText)oItem.Specific;
                    return oSAPEdit.DataBind.TableName;
                case SAPbouiCOM.BoFormItemTypes.it_EXTEDIT:
                    SAPbouiCOM.EditText oSAPEXTEdit = (SAPbouiCOM.EditText)oItem.Specific;
                    return oSAPEXTEdit.DataBind.TableName;
                case SAPbouiCOM.BoFormItemTypes.it_COMBO_BOX:
                    SAPbouiCOM.ComboBox oSAPCombo = (SAPbouiCOM.ComboBox)oItem.Specific;
                    return oSAPCombo.DataBind.TableName;
                case SAPbouiCOM.BoFormItemTypes.it_CHECK_BOX:
                    SAPbouiCOM.CheckBox oSAPCheck = (SAPbouiCOM.CheckBox)oItem.Specific;
                    return oSAPCheck.DataBind.TableName;
                case SAPbouiCOM.BoFormItemTypes.it_OPTION_BUTTON:
                    SAPbouiCOM.OptionBtn oSAPOpt = (SAPbouiCOM.OptionBtn)oItem.Specific;
                    return oSAPOpt.DataBind.TableName;
                case SAPbouiCOM.BoFormItemTypes.it_PANE_COMBO_BOX:
                    SAPbouiCOM.PaneComboBox oSAPPane = (SAPbouiCOM.PaneComboBox)oItem.Specific;
                    return oSAPPane.DataBind.TableName;
                case SAPbouiCOM.BoFormItemTypes.it_PICTURE:
                    SAPbouiCOM.PictureBox oSAPPicture = (SAPbouiCOM.PictureBox)oItem.Specific;
                    return oSAPPicture.DataBind.TableName;
                default:
                    return null;
            }
        }
    

        /// <summary>
        /// 上一条、下一条、清单: a document's line buttons (…Previous, …Next, …Survey) move its current line
        /// of the table and show the counter; returns the new offset.
        /// </summary>
        public static int MoveLine(SAPbouiCOM.Form form, string itemUID, string table, int offset, string lineUds, string totalUds)
        {
            SAPbouiCOM.Application SBOApp = SAPBoAddon.B1Addon.b.SBOApp;
            try
            {
                // The action is picked by the item UID's suffix. A UID ending in Survey opens the
                // list and keeps the offset, one ending in Previous steps back, and any other UID
                // steps forward.
                if (itemUID.EndsWith("Survey"))
                {
                    Survey(SBOApp, SAPBoAddon.B1Addon.b.SBOCompany, form.UniqueID, table);
                    return offset;
                }
                offset = itemUID.EndsWith("Previous") ? Previous(SBOApp, form.UniqueID, table) : Next(SBOApp, form.UniqueID, table);
                // Updates the counter only after a successful move, using the offset that Previous
                // or Next returned.
                ShowDBDSNum(form, table, offset, lineUds, totalUds);
            }
            catch (Exception ex)
            {
                // Errors such as the OK-mode exception go to the status bar instead of
                // propagating. If Previous or Next threw, the offset passed in is returned
                // unchanged.
                SBOApp.StatusBar.SetText(ex.Message, BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Warning);
            }
            return offset;
        }

        /// <summary>
        /// 打开消息窗体，把当前单据转发给员工
        /// </summary>
        public static void SendDocument(SAPbouiCOM.Form form)
        {
            SAPBoAddon.B1FormInitializePar par = new SAPBoAddon.B1FormInitializePar();
            par.FatherFormUID = form.UniqueID;
            par.KeyValue = string.Empty;
            par.CallType = SAPBoAddon.B1FormCallType.ct_FormItemCall;
            // Opens the message form as an item call, with this form set as its father and no key
            // value.
            SAPBoAddon.B1Addon.b.ShowForm("PELVIVIO_FF_Message", par);
            // The active form is taken to be the one just shown. Its TypeEx is checked first, so
            // nothing is written when some other form is active.
            SAPbouiCOM.Form message = SAPBoAddon.B1Addon.b.SBOApp.Forms.ActiveForm;
            if (message != null && message.TypeEx == "PELVIVIO_FF_Message")
                message.DataSources.UserDataSources.Item("ParentUID").Value = form.UniqueID;
        }
    }
}
