/*
 * Helpers for SAP Business One forms. They put a business partner's salesperson on a document
 * header and load a per-form configuration dictionary that is cached in a "Config" user data
 * source. They also prune or check DBDataSource lines, enable and move between matrix cells, bring
 * open child forms to the front through a "ChildUID" user data source, and open a record by
 * DocEntry in find mode. Others map the login user to an employee row and colour bound fields
 * whose values fail a type-based emptiness check, with ValidItems calling ValidItem, which calls
 * ValidTypeValue. All methods are static and work on the objects passed in, except GetSalesPerson,
 * which reads the company connection from B1Addon.b.
 */
using SAPbouiCOM;
using System;
using System.Data;
using System.Collections.Generic;
using System.Linq;
using SAPbobsCOM;
using SAPBoAddon;
using System.Windows.Forms;

namespace BoAddonBiz_FreightForwarder
{
    partial class Utils
    {
        public static void GetSalesPerson(DBDataSource dbds, string CardCode)
        {
            // Runs against the company connection held by B1Addon.b, not one passed in by the
            // caller.
            SAPbobsCOM.Recordset rs = (SAPbobsCOM.Recordset)((SAPbobsCOM.ICompany)B1Addon.b.SBOCompany).GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset);
            // A null code becomes an empty string, and each single quote is doubled so the value
            // stays inside the SQL string literal.
            string safeCardCode = (CardCode ?? string.Empty).Replace("'", "''");
            rs.DoQuery($@"SELECT T1.SlpCode,T1.SlpName
                                                    FROM OCRD T0
	                                                    INNER JOIN OSLP T1 ON T0.SlpCode = T1.SlpCode
                                                    Where CardCode = '{safeCardCode}'");
            // Only an exact single match writes anything; no row or several rows leave the data
            // source unchanged.
            if (rs.RecordCount == 1)
            {
                string SlpName = rs.Fields.Item("SlpName").Value;
                string handlingarea = rs.Fields.Item("SlpCode").Value.ToString();

                // Tables whose name ends in OQOT keep the salesperson name in U_SlpCode, while
                // other tables use U_BusinessMan; the code always goes to U_BnsManCode. All values
                // are written at dbds.Offset, the current record.
                if (dbds.TableName.EndsWith("OQOT"))
                {
                    dbds.SetValue("U_SlpCode", dbds.Offset, SlpName);
                }
                else
                {
                    dbds.SetValue("U_BusinessMan", dbds.Offset, SlpName);
                }
                dbds.SetValue("U_BnsManCode", dbds.Offset, handlingarea);
            }
        }
        public static Dictionary<string, string> InitialConfig(SAPbouiCOM.Application app, SAPBoAddon.B1Form b1form)
        {
            Dictionary<string, string> FormResourceItemConfig = null;
            if (FormResourceItemConfig == null)
            {

                //优先尝试加载DataSource中的客户端快照配置
                if (b1form.CurrentForm != null)
                {

                    // Needs a user data source with UID "Config" on the form; a non-empty value is
                    // a serialized dictionary from an earlier call on the same form.
                    string config = b1form.CurrentForm.DataSources.UserDataSources.Item("Config").Value;
                    if (config.Length > 0)
                    {
                        FormResourceItemConfig = B1ResourceManager.GetInstance().DeserializeDictionary(config); ;
                    }
                }

                if (FormResourceItemConfig == null)
                {


                    // Falls back to resource entries keyed by the form's class name, for example
                    // the entries under the name of b1form's runtime type.
                    Dictionary<string, string> Mappping = B1ResourceManager.GetInstance().GetResourceKeyValues(b1form.GetType().Name);
                    if (Mappping.Count == 0)
                    {
                        // An empty mapping only raises a warning; the empty dictionary is still
                        // returned and cached.
                        app.StatusBar.SetText($"configuration loading failed，the current form may not work properly，please check resource file", BoMessageTime.bmt_Medium, BoStatusBarMessageType.smt_Warning);
                    }

                    FormResourceItemConfig = Mappping;

                    if (b1form.CurrentForm != null)
                    {
                        // Caching the serialized mapping lets later calls on this form take the
                        // Config branch and skip the resource lookup.
                        b1form.CurrentForm.DataSources.UserDataSources.Item("Config").Value = B1ResourceManager.GetInstance().SerializeDictionary(FormResourceItemConfig);
                    }
                }
            }
            return FormResourceItemConfig;
        }


        /// <summary>
        /// 清除无值行
        /// </summary>
        /// <param name="dbds"></param>
        public static void RemoveDbdsNoValueLines(DBDataSource dbds, List<string> check)
        {
            GetDbdsFields(dbds, false);
            // Walking from the last index down keeps unvisited indexes stable as rows are removed;
            // with size 3 and rows 0 and 2 blank, row 2 goes, row 1 stays, then row 0 goes.
            for (int i = dbds.Size - 1; i >= 0; i--)
            {
                // A row is removed only when every field in check is blank after trimming, so an
                // empty check list removes all rows.
                bool remove = true;
                foreach (string ck in check)
                {
                    if (dbds.GetValue(ck, i).Trim() != "")
                    {
                        remove = false;
                        break;
                    }
                }
                if (remove)
                {
                    dbds.RemoveRecord(i);
                }
            }
        }


        public static List<string> CheckDbdsLine(DBDataSource dbds, int line, List<string> checkFields)
        {
            List<string> noValueFields = new List<string>();
            List<string> fields = GetDbdsFields(dbds, true);
            foreach (string field in checkFields)
            {
                // Names not in the field list from GetDbdsFields are skipped instead of being
                // read, so they never appear in the result.
                if (fields.Contains(field) && dbds.GetValue(field, line).Trim() == "")
                {
                    noValueFields.Add(field);
                }
            }
            return noValueFields;
        }

        /// <summary>
        /// Row Enable
        /// </summary>
        /// <param name="oForm"></param>
        /// <param name="MtxUID"></param>
        public static void SetMatrixRowEnable(SAPbouiCOM.Form oForm, string MtxUID)
        {
            SAPbouiCOM.Matrix oMatrix = oForm.Items.Item(MtxUID).Specific;
            // Matrix rows are 1-based while columns are indexed from 0, hence the different loop
            // bounds.
            for (int iRow = 1; iRow <= oMatrix.RowCount; iRow++)
            {
                for (int iCol = 0; iCol < oMatrix.Columns.Count; iCol++)
                {
                    // Only columns that are editable as a whole get their cells set editable;
                    // other columns keep their cell state.
                    if (oMatrix.Columns.Item(iCol).Editable)
                    {
                        oMatrix.CommonSetting.SetCellEditable(iRow, iCol, true);
                    }
                }
            }
        }


        /// <summary>
        /// 按键盘切换Matrix栏位
        /// </summary>
        /// <param name="oForm"></param>
        /// <param name="ItemUID"></param>
        /// <param name="ColUID"></param>
        /// <param name="Row"></param>
        /// <param name="BoKeyValue"></param>
        public static void KeyboardShortcuts(SAPbouiCOM.Form oForm, string ItemUID, string ColUID, int Row, BoKeyboardValue BoKeyValue)
        {
            // Events on items other than matrices are ignored.
            if (oForm.Items.Item(ItemUID).Type != SAPbouiCOM.BoFormItemTypes.it_MATRIX)
            {
                return;
            }

            SAPbouiCOM.Matrix oMatrix = oForm.Items.Item(ItemUID).Specific;
            switch (BoKeyValue)
            {
                case BoKeyboardValue.Down:
                    {
                        // Down on the last visible row and UP on row 1 do nothing; keys other than
                        // Down and UP fall through the switch unchanged.
                        if (Row + 1 > oMatrix.VisualRowCount)
                        {
                            return;
                        }

                        oMatrix.GetCellSpecific(ColUID, Row + 1).Active = true;
                        break;
                    }
                case BoKeyboardValue.UP:
                    {
                        if (Row - 1 <= 0)
                        {
                            return;
                        }

                        oMatrix.GetCellSpecific(ColUID, Row - 1).Active = true;
                        break;
                    }
            }
        }

        /// <summary>
        /// 激活已打开的窗口
        /// 方法一 content 双击content为选中之前焦点页码
        /// </summary>
        /// <param name="pVal"></param>
        /// <param name="CurrentForm"></param>
        public static void ActiveChildForms(Forms oForms, ItemEvent pVal, SAPbouiCOM.Form CurrentForm, ref bool BubbleEvent)
        {
            // Reacts only to form activation, clicks and item presses; other events leave
            // BubbleEvent as it was.
            if (pVal.EventType == BoEventTypes.et_FORM_ACTIVATE || pVal.EventType == BoEventTypes.et_CLICK || pVal.EventType == BoEventTypes.et_ITEM_PRESSED)
            {
                // Scans by index to confirm a user data source with UID "ChildUID" exists before
                // reading it by name.
                for (int i = 0; i < CurrentForm.DataSources.UserDataSources.Count; i++)
                {
                    if (CurrentForm.DataSources.UserDataSources.Item(i).UID == "ChildUID")
                    {
                        if (CurrentForm.DataSources.UserDataSources.Item("ChildUID").Value != "")
                        {
                            foreach (SAPbouiCOM.Form frm in oForms)
                            {
                                // ChildUID holds form UniqueIDs separated by semicolons; the first
                                // open form in oForms whose ID is in that list is selected.
                                if (CurrentForm.DataSources.UserDataSources.Item("ChildUID").Value.Split(';').Contains(frm.UniqueID))
                                {
                                    SAPbouiCOM.Form form = oForms.Item(frm.UniqueID);
                                    form.Select(); //激活窗口

                                    // The event is cancelled only when the clicked item is a
                                    // button, so its action is suppressed while a child form is
                                    // open; other clicks still proceed.
                                    if (pVal.ItemUID != "" && CurrentForm.Items.Item(pVal.ItemUID).Type == BoFormItemTypes.it_BUTTON)
                                    {
                                        BubbleEvent = false;
                                    }

                                    break;
                                }
                            }
                        }
                        // Stops scanning once the ChildUID source has been handled, whether or not
                        // a child form was found.
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// 激活已打开的窗口
        /// 方法二 当前单据存放 所属子窗口ID 双击内容跳转
        /// </summary>
        /// <param name="oForms"></param>
        /// <param name="pVal"></param>
        /// <param name="CurrentForm"></param>
        /// <param name="BubbleEvent"></param>
        public static void ActiveChildForm(Forms oForms, ItemEvent pVal, SAPbouiCOM.Form CurrentForm, ref bool BubbleEvent)
        {
            // Unlike ActiveChildForms, this checks no event type, expects ChildUID to hold one
            // UniqueID that must match exactly, and cancels the event whenever that form is found
            // open.
            for (int i = 0; i < CurrentForm.DataSources.UserDataSources.Count; i++)
            {
                if (CurrentForm.DataSources.UserDataSources.Item(i).UID == "ChildUID")
                {
                    if (CurrentForm.DataSources.UserDataSources.Item("ChildUID").Value != "")
                    {
                        foreach (SAPbouiCOM.Form frm in oForms)
                        {
                            if (frm.UniqueID == CurrentForm.DataSources.UserDataSources.Item("ChildUID").Value)
                            {
                                SAPbouiCOM.Form form = oForms.Item(CurrentForm.DataSources.UserDataSources.Item("ChildUID").Value);
                                form.Select(); //激活窗口
                                BubbleEvent = false;
                                break;
                            }
                        }
                    }
                    break;
                }
            }
        }

        /// <summary>
        /// 定位到某单据
        /// </summary>
        /// <param name="oForm"></param>
        /// <param name="DocEntry"></param>
        public static void FindForm(SAPbouiCOM.Form oForm, string DocEntry)
        {
            // Find mode is set before the value is entered so that clicking item "1" runs a search
            // for the typed DocEntry.
            if (oForm.Mode != SAPbouiCOM.BoFormMode.fm_FIND_MODE)
            {
                oForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE;
            }
            // The DocEntry field is enabled first so its value can be set in find mode.
            oForm.Items.Item("3").Enabled = true; //DocEntry Field
            ((SAPbouiCOM.EditText)oForm.Items.Item("3").Specific).Value = DocEntry;
            oForm.Items.Item("1").Click();
        }

        /// <summary>
        /// 根据所登录的UserCode來判断何人登入 B1 Login user --> OHEM -->Employee
        /// </summary>
        /// <param name="SBOCompany"></param>
        /// <param name="UserID"></param>
        public static object GetUserToEmployee(SAPbobsCOM.Company SBOCompany, Int32 UserID)
        {
            SAPbobsCOM.Recordset rs = (SAPbobsCOM.Recordset)(SBOCompany).GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset);
            // UserID is an integer, so it is placed directly into the query; the returned Name is
            // the jobTitle column, not a person's name.
            rs.DoQuery($@"SELECT Top 1 EmpID,jobTitle AS Name FROM OHEM Where UserID = {UserID}");
            if(rs.RecordCount > 0)
            {
                int EmpId = rs.Fields.Item("EmpID").Value;
                string Name = rs.Fields.Item("Name").Value;
                // The result is an anonymous type, so callers must read EmpId and Name through
                // dynamic or reflection.
                return new {EmpId = EmpId, Name = Name};
            }
            // With no matching employee the result is EmpId -1 and an empty Name.
            return new { EmpId = -1, Name = string.Empty };
        }


        /// <summary>
        /// 仅仅检查Item栏位
        /// </summary>
        /// <param name="form"></param>
        /// <param name="dbds"></param>
        /// <param name="mapping"></param>
        /// <param name="uid"></param>
        /// <param name="regular_color"></param>
        /// <param name="warning_color"></param>
        /// <returns> KeyValuePair<ItemUID, ItemName> </returns>
        internal static KeyValuePair<string, string> ValidItem(SAPbouiCOM.Form form,SAPbouiCOM.DBDataSource dbds, Dictionary<string, string> mapping, string uid, int regular_color, int warning_color)
        {
            // The default pair has a null Key, and callers treat that as "no problem".
            KeyValuePair<string, string> mapping_item = new KeyValuePair<string, string>();

            if (mapping.ContainsKey(uid))
            {
                SAPbouiCOM.Item item = form.Items.Item(uid);
                // Only combo boxes and edit texts bound to a data source are checked; other item
                // types and unbound items return the default pair with their colour untouched.
                if (item.Type == SAPbouiCOM.BoFormItemTypes.it_COMBO_BOX || item.Type == SAPbouiCOM.BoFormItemTypes.it_EDIT)
                {
                    string value = ((string)item.Specific.Value).Trim();

                    if ((bool)item.Specific.DataBind.DataBound)
                    {
                        // The field type comes from dbds using the item's bound alias, so the item
                        // must be bound to a field of this data source.
                        SAPbouiCOM.BoFieldsType UFType = (SAPbouiCOM.BoFieldsType)dbds.Fields.Item(item.Specific.DataBind.Alias).Type;
                        bool valid = ValidTypeValue(UFType, value);
                        // Each checked item has its colour reset on every call, so a corrected
                        // field returns to regular_color.
                        item.BackColor = valid ? regular_color : warning_color;
                        if (!valid)
                        {
                            mapping_item = new KeyValuePair<string, string>(uid, mapping[uid]);
                        }
                    }
                }
            }

            return mapping_item;
        }

        /// <summary>
        /// Every item in the mapping is checked, and all failures are collected by UID; keys come
        /// from the mapping itself, so Add never meets a duplicate.
        /// </summary>
        internal static Dictionary<string, string> ValidItems(SAPbouiCOM.Form form, SAPbouiCOM.DBDataSource dbds, Dictionary<string, string> mapping, int regular_color, int warning_color)
        {

            Dictionary<string, string> list = new Dictionary<string, string>();

            foreach (var itm in mapping)
            {
                var mapping_item = ValidItem(form, dbds, mapping, itm.Key, regular_color, warning_color);
                if (!string.IsNullOrEmpty(mapping_item.Key))
                {
                    list.Add(mapping_item.Key, mapping_item.Value);
                }
            }

            return list;
        }


        /// <summary>
        /// Returns false when a value counts as empty for its field type; types not listed are
        /// always valid.
        /// </summary>
        private static bool ValidTypeValue(BoFieldsType type, string value)
        {
            bool valid = true;
            switch (type)
            {
                case BoFieldsType.ft_AlphaNumeric:
                case BoFieldsType.ft_Date:
                    valid = !string.IsNullOrEmpty(value);
                    break;
                case BoFieldsType.ft_Integer:
                    // "0" and blank are invalid and "5" is valid; text that is not an integer
                    // makes Convert.ToInt32 throw a FormatException.
                    valid = !string.IsNullOrEmpty(value) && Convert.ToInt32(value) != 0;
                    break;
                case BoFieldsType.ft_Float:
                    // Parsing uses the current culture, and a zero such as "0.0" is invalid while
                    // "1.5" is valid.
                    valid = !string.IsNullOrEmpty(value) && Convert.ToSingle(value) != default(float);
                    break;
            }
            return valid;
        }

    }
}
