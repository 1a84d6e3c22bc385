/*
 * Helpers for SAP Business One add-on forms that check required edit fields and fill matrix combo
 * box columns from user tables through DI API recordsets. CheckFormNullable pairs a config string
 * with the form's bound edit fields and reports the first configured field left empty, together
 * with its label text. InitialMatrixComboBox rebuilds a column's valid values from a query.
 * SetMatrixColumnComboBoxDefaultValue picks a value for one matrix row from values the cell
 * already holds, so it depends on those values being loaded first, for example by
 * InitialMatrixComboBox. The methods share no state.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace BoAddonBiz_FreightForwarder
{
    partial class Utils
    {
        /// <summary>
        /// 检查当前对象是否允许为空
        /// </summary>
        /// <param name="B1Form">SAPbouiCOM.Form</param>
        public static bool CheckFormNullable(SAPbouiCOM.Form B1Form, string config, out KeyValuePair<string, string> uid_description)
        {
            // A null or empty config means nothing is required, so the check passes and the out
            // pair is left at its default.
            if (string.IsNullOrEmpty(config))
            {
                uid_description = new KeyValuePair<string, string>();
                return true;
            }

            Dictionary<string, string> dic = new Dictionary<string, string>();
            // Config is "alias:labelUid;alias:labelUid", for example
            // "U_Port:lblPort;U_Ship:lblShip". A repeated alias makes Dictionary.Add throw, and an
            // entry without ':' (including an empty one from a trailing ';') fails on index [1].
            foreach (var item in config.Split(';'))
            {
                dic.Add(item.Split(':')[0], item.Split(':')[1]);
            }

            SAPbouiCOM.EditText mField;
            string alias;
            // Items are scanned in form order, and the method returns at the first match, so only
            // one missing field is reported per call.
            foreach (SAPbouiCOM.Item item in B1Form.Items)
            {
                if (item.Type != SAPbouiCOM.BoFormItemTypes.it_EDIT)
                    continue;

                mField = item.Specific as SAPbouiCOM.EditText;
                alias = mField.DataBind.Alias;
                // A field counts as missing only if its bound alias is configured, it is actually
                // data bound, and its value is empty.
                if (dic.ContainsKey(alias) && mField.DataBind.DataBound && string.IsNullOrEmpty(mField.Value))
                {
                    // The config value is the UID of the label item, and its caption becomes the
                    // user-facing field name returned with the edit item's UID.
                    string description = B1Form.Items.Item(dic[alias]).Specific.Caption;
                    uid_description = new KeyValuePair<string, string>(item.UniqueID, description);
                    return false;
                }                
            }

            // Reached when no configured field is empty; the default pair has null key and value.
            uid_description = new KeyValuePair<string, string>();
            return true;
        }

        /// <summary>
        /// 初始化矩阵列的ComboBox值
        /// </summary>
        /// <param name="mtx">SAPbouiCOM.Matrix</param>
        /// <param name="column">矩阵列唯一码</param>
        /// <param name="value">用于ValidValues的Value的值的列名</param>
        /// <param name="description">用于ValidValues的Description的值的列名</param>
        /// <param name="table">表名</param>
        /// <param name="order">排序规则</param>
        /// <param name="default_value">默认值</param>
        /// <param name="where">条件</param>
        /// <param name="add_empty">首行添加空白行</param>
        /// <param name="IsNew">尾行添加新行（新建）</param>
        public static void InitialMatrixComboBox(SAPbobsCOM.Company company, SAPbouiCOM.Matrix mtx, string column, string value, string description, string table, string order = null, string default_value = null, string where = null, bool add_empty = true, bool IsNew = true)
        {
            // Any exception from the query or the column is caught and discarded, leaving the
            // column in whatever state it had reached.
            try
            {
                SAPbobsCOM.Recordset rs = company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)as SAPbobsCOM.Recordset;
                // The column names, table, where text and order text are inserted verbatim into
                // the SQL. U_DefaultValue is selected only when a default_value is passed.
                string SQL = string.Format("select {0},{1},U_DefaultValue from [{2}]", value, description, table);
                if(string.IsNullOrEmpty(default_value))
                {
                    SQL = string.Format("select {0},{1} from [{2}]", value, description, table); 
                }
                if (!string.IsNullOrEmpty(where))
                {
                    SQL += string.Format(" where {0} ", where);
                }
                if (!string.IsNullOrEmpty(order))
                {
                    SQL += string.Format(" order by {0}", order);
                }

                rs.DoQuery(SQL);

                int selectIndex = -1;//默认选中的下标

                // For a column that is not a combo box the query still runs, but nothing is
                // changed.
                if (mtx.Columns.Item(column).Type == SAPbouiCOM.BoFormItemTypes.it_COMBO_BOX)
                {
                    //需要将数据源清空
                    for (int i = mtx.Columns.Item(column).ValidValues.Count - 1; i >= 0; i--)
                    {
                        // Removing from the last index down keeps the remaining indices valid
                        // while the list shrinks.
                        mtx.Columns.Item(column).ValidValues.Remove(i, SAPbouiCOM.BoSearchKey.psk_Index);
                    }

                    if (add_empty)
                    {
                        mtx.Columns.Item(column).ValidValues.Add("", "");
                    }                    

                    // The recordset is walked by count and MoveNext, so each record adds one
                    // value/description pair in query order.
                    for (int i = 0; i < rs.RecordCount; i++)
                    {
                        if (default_value != null && default_value != "")
                        {
                            //当需要加载默认值时，如果默认值为空，则代表加载自定义字段为Y的值为默认值
                            if (default_value == string.Empty)
                            {
                                if (rs.Fields.Item("U_DefaultValue").Value == "Y")
                                {
                                    selectIndex = i;
                                }
                            }
                            else
                            {
                                // The match ignores case, so "usd" matches a record value of
                                // "USD". With no break, the last matching record's index is kept.
                                if (rs.Fields.Item(value).Value.ToString().ToUpper() == default_value.ToUpper())
                                {
                                    selectIndex = i;
                                }
                            }
                        }

                        mtx.Columns.Item(column).ValidValues.Add(rs.Fields.Item(value).Value.ToString(), rs.Fields.Item(description).Value.ToString());
                        rs.MoveNext();
                    }
                    if (IsNew)
                    {
                        // Appended after the queried values, so "New" is always the final entry
                        // when IsNew is true.
                        mtx.Columns.Item(column).ValidValues.Add("New", "新建");
                    }
                }
            }
            catch (Exception ex)
            {

            }
        }

        /// <summary>
        /// Each ColUID_Table_Where entry is "ColumnUID:Table" or "ColumnUID:Table:Where". Because
        /// entries are split on ':', a where clause cannot itself contain ':'.
        /// </summary>
        public static void SetMatrixColumnComboBoxDefaultValue(SAPbobsCOM.Company oCompany, SAPbouiCOM.Form oForm, string MtxUID, int Row, string[] ColUID_Table_Where)
        {
            SAPbobsCOM.Recordset Rs = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset) as SAPbobsCOM.Recordset;
            SAPbouiCOM.Matrix Mtx = oForm.Items.Item(MtxUID).Specific as SAPbouiCOM.Matrix;
            if (ColUID_Table_Where == null || ColUID_Table_Where.Length == 0) return;
            string Col = ColUID_Table_Where[0].Split(':')[0]; string TableName = ColUID_Table_Where[0].Split(':')[1]; string Where = ColUID_Table_Where[0].Split(':').Length > 2 ? ColUID_Table_Where[0].Split(':')[2] : null;
            // {0} is the table, {1} the optional " and ..." filter, and {2} the column UID. Each
            // row is tagged with its table and column so that results from the union can be routed
            // back to their column.
            string SQL = "SELECT Top 1 Code,Name,U_DefaultValue,'{0}' as TableName,'{2}' as Col FROM [{0}] Where U_DefaultValue = 'Y' {1}";
            string SQL_Format = string.Format(SQL, ColUID_Table_Where[0].Split(':')[1], string.IsNullOrEmpty(Where) ? "" : string.Format(" and {0}", Where),Col);
            // Builds one TOP 1 select per entry, joined by union all. For example, ["C1:@CUR",
            // "C2:@UNIT:U_Active='Y'"] yields two selects and at most two rows.
            for (int i = 1; i < ColUID_Table_Where.Length; i++)
            {
                Col = ColUID_Table_Where[i].Split(':')[0]; TableName = ColUID_Table_Where[i].Split(':')[1]; Where = ColUID_Table_Where[i].Split(':').Length > 2 ? ColUID_Table_Where[i].Split(':')[2] : null;
                SQL_Format =SQL_Format + " union all " + string.Format(SQL, ColUID_Table_Where[i].Split(':')[1], string.IsNullOrEmpty(Where) ? "" : string.Format(" and {0}", Where), Col);
            }

            
            Rs.DoQuery(SQL_Format);
            for (int i = 0; i < Rs.RecordCount; i++)
            {
                string Col_ = Rs.Fields.Item("Col").Value.ToString(); string TableName_ = Rs.Fields.Item("TableName").Value.ToString();string code= Rs.Fields.Item("Code").Value.ToString();
                // SingleOrDefault throws if two entries start with the same column UID.
                string idx = ColUID_Table_Where.SingleOrDefault(s => s.StartsWith(Col_ + ":"));
                if (!string.IsNullOrEmpty(idx))
                {
                    string col = idx.Split(':')[0]; string tableName = idx.Split(':')[1];
                    // The cell is taken at the given Row. If it is not a combo box, the cast gives
                    // null and the row is skipped.
                    SAPbouiCOM.ComboBox Columns = Mtx.Columns.Item(col).Cells.Item(Row).Specific as SAPbouiCOM.ComboBox;
                    if (Columns != null)
                    {
                        var enumerator = Columns.ValidValues.GetEnumerator();
                        if (enumerator != null)
                        {
                            int j = 0;
                            //循环组合框的值
                            while (enumerator.MoveNext())
                            {
                                // Compares the stored value with the table's Code. The position j
                                // of the first match is selected by index, and if no value
                                // matches, the cell is left unchanged.
                                if ((enumerator.Current as SAPbouiCOM.ValidValue).Value == code)
                                {
                                    //如果值和默认值匹配则跳出循环
                                    Columns.Select(j, SAPbouiCOM.BoSearchKey.psk_Index);
                                    break;
                                }
                                else
                                {
                                    //如果不匹配继续匹配，下标1位
                                    j++;
                                }
                            }
                        }
                    }
                }
                // Advances to the next column's default row from the union.
                Rs.MoveNext();
            }

        }
    }
}
