/*
 * Builds a SQL find query from a list of ObjectFindLine rows. Add hooks each line's change events,
 * and the two handlers keep three side collections in step with each line's flags: display fields,
 * where fields and tables. They remove a line's entries for its old values before a change and
 * re-add them from the new values after it. The string properties then assemble the query from
 * those collections. TableSQL joins the tables onto the master by DocEntry, FieldsSQL lists the
 * display columns, WhereSQL turns each where field's from/to values into a condition, and SQL adds
 * a user filter from Authioity and sorts by the master's DocEntry.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using SAPbobsCOM;
using SAPbouiCOM;
namespace BoAddonBiz_FreightForwarder.ObjectFind
{
    class ObjectFindLines : List<ObjectFindLine>
    {
        private string _ObjectType;
        /// <summary>
        /// These hold the strings most recently built by their getters; each getter rebuilds its
        /// string on every read.
        /// </summary>
        private string _SQL, _WhereSQL, _FieldsSQL, _TableSQL;
        private Displayfields _fields;
        /// <summary>
        /// _field, _table and _Wherefield hold only the item most recently added by
        /// oLine_PropertyChanged.
        /// </summary>
        private Displayfield _field;
        private tables _tables;
        private table _table;
        private wherefields _Wherefields;
        private wherefield _Wherefield;
        public string ObjectType
        {
            get { return _ObjectType; }
            // Written into SQL as the literal N'...' of the Object column.
            set { _ObjectType = value; }
        }
        public string WhereSQL
        {

            get
            {
                // Clauses are joined by " And ". Each pass adds that joiner first when the text is
                // not empty, and a pass that yields no condition strips the joiner again.
                _WhereSQL = "";

                foreach (wherefield field in _Wherefields)
                {
                    _WhereSQL = (string.IsNullOrEmpty(_WhereSQL) ? "" : _WhereSQL + " And ");
                    string _Field = field.table + "." + field.field;
                    string _FValue = string.Empty;
                    string _TValue = string.Empty;
                    // An empty from/to value becomes the placeholder {table.field}. A given value
                    // has its single quotes doubled so that it can sit inside a quoted SQL
                    // literal.
                    if (string.IsNullOrEmpty(field.FValue))
                    {
                        _FValue = "{" + _Field + "}";
                    }
                    else
                    {
                        _FValue = field.FValue.Replace("'", "''");
                    }
                    if (string.IsNullOrEmpty(field.TValue))
                    {
                        _TValue = "{" + _Field + "}";
                    }
                    else
                    {
                        _TValue = field.TValue.Replace("'", "''");
                    }
                    switch (field.DataType)
                    {
                        case FieldDataType.Int:
                            if (!string.IsNullOrEmpty(field.FValue))
                            {
                                // Numbers typed in the user's culture are rewritten in invariant
                                // form, so they reach SQL with '.' as the decimal point.
                                _FValue = NumericValue(field.FValue);
                            }
                            if (!string.IsNullOrEmpty(field.TValue))
                            {
                                _TValue = NumericValue(field.TValue);
                            }
                            switch (field.DeleteValue)
                            {
                                // left keeps only the upper bound and right keeps only the lower
                                // bound. all drops the condition for this field.
                                case WhereValue.left:
                                    _WhereSQL += " ( " + _Field + " <= " + _TValue + " ) ";
                                    break;
                                case WhereValue.right:
                                    _WhereSQL += " ( " + _Field + " >= " + _FValue + " ) ";
                                    break;
                                case WhereValue.all:
                                    if (_WhereSQL.EndsWith(" And "))
                                    {
                                        _WhereSQL = _WhereSQL.Substring(0, _WhereSQL.Length - " And ".Length);
                                    }
                                    break;
                                default:
                                    // A full range is written only when the to value is above
                                    // zero; otherwise this field's joiner is removed. For example,
                                    // table [@T], field U_Qty, from 5 and to 10 give " (
                                    // [@T].U_Qty >= 5  And [@T].U_Qty <= 10 ) ".
                                    if (Convert.ToDecimal(_TValue, CultureInfo.InvariantCulture) > 0)
                                    {
                                        _WhereSQL += " ( " + _Field + " >= " + _FValue + "  And " + _Field + " <= " + _TValue + " ) ";
                                    }
                                    else
                                    {
                                        // The length test skips the first field, where no joiner
                                        // was added. Any longer text ends with the five-character
                                        // " And " at this point.
                                        if (_WhereSQL.Length > 5)
                                        {
                                            _WhereSQL = _WhereSQL.Remove(_WhereSQL.Length - " And ".Length);
                                        }
                                    }
                                    break;
                            }
                            break;
                        case FieldDataType.DateTime:
                            switch (field.DeleteValue)
                            {
                                case WhereValue.left:
                                    // Dates follow the same left/right/all rules as numbers, but
                                    // their values are quoted and the default case always writes
                                    // both bounds.
                                    _WhereSQL += " ( " + _Field + " <= '" + _TValue + "' ) ";
                                    break;
                                case WhereValue.right:
                                    _WhereSQL += " ( " + _Field + " >= '" + _FValue + "' ) ";
                                    break;
                                case WhereValue.all:
                                    if (_WhereSQL.EndsWith(" And "))
                                    {
                                        _WhereSQL = _WhereSQL.Substring(0, _WhereSQL.Length - " And ".Length);
                                    }
                                    break;
                                default:
                                    _WhereSQL += " ( " + _Field + " >= '" + _FValue + "' And " + _Field + " <= '" + _TValue + "' ) ";
                                    break;
                            }
                            break;
                        case FieldDataType.String:
                            switch (field.DeleteValue)
                            {
                                case WhereValue.left:
                                    // For text and enum fields, left drops the condition. Any
                                    // other DeleteValue filters text by substring with LIKE
                                    // '%value%' and filters enums by equality.
                                    if (_WhereSQL.EndsWith(" And "))
                                    {
                                        _WhereSQL = _WhereSQL.Substring(0, _WhereSQL.Length - " And ".Length);
                                    }
                                    break;
                                default:
                                    _WhereSQL += " ( " + _Field + " Like '%" + _FValue + "%' ) ";
                                    break;
                            }
                            break;
                        case FieldDataType.Enum:
                            switch (field.DeleteValue)
                            {
                                case WhereValue.left:
                                    if (_WhereSQL.EndsWith(" And "))
                                    {
                                        _WhereSQL = _WhereSQL.Substring(0, _WhereSQL.Length - " And ".Length);
                                    }
                                    break;
                                default:
                                    _WhereSQL += " ( " + _Field + " = '" + _FValue + "' ) ";
                                    break;
                            }
                            break;
                    }
                }
                return _WhereSQL;
            }
        }

        private static string NumericValue(string value)
        {
            // NumberStyles.Number allows grouping and sign, and the method throws FormatException
            // on non-numeric text. Under a German culture, "1.234,5" becomes "1234.5".
            return decimal.Parse(value.Trim(), NumberStyles.Number, CultureInfo.CurrentCulture).ToString(CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// 查询结果
        /// </summary>
        public string FieldsSQL
        {
            get
            {
                _FieldsSQL = "";
                foreach (Displayfield field in _fields)
                {
                    // The DocEntry column is left out because SQL already opens with the master
                    // table's DocEntry. Only ".DocEntry" is upper-cased here, not the table name.
                    if (field.field.ToUpper() != field.table.ToString() + ".DocEntry".ToUpper())
                    {
                        // Each column is written as "qualified field" and alias, for example
                        // "[@T].U_No [No]", with the columns joined by commas.
                        _FieldsSQL = (string.IsNullOrEmpty(_FieldsSQL) ? "" : _FieldsSQL + ",") + field.field + " " + field.fieldName;
                    }
                }
                return _FieldsSQL;
            }
        }

        /// <summary>
        /// 表
        /// </summary>
        public string TableSQL
        {
            get
            {
                _TableSQL = "";
                if (_tables != null)
                {
                    _TableSQL = _tables.GetMasterTable().TableName;
                    foreach (table tables in _tables)
                    {
                        if (!tables.Master)
                        {
                            // Each non-master table is left-joined on equal DocEntry keys. Master
                            // [@A] and child [@B] give "[@A] LEFT JOIN [@B] ON [@A].DocEntry =
                            // [@B].DocEntry".
                            _TableSQL = _TableSQL + " LEFT JOIN " + tables.TableName + " ON ";
                            var temp = _tables.GetMasterTable();
                            _TableSQL = _TableSQL + temp.PrimaryKey + " = " + tables.PrimaryKey;
                        }
                    }
                }
                return _TableSQL;
            }
        }

        public string SQL
        {
            get
            {
                //查询条件
                table _Table = _tables.GetMasterTable();
                if (_Table != null)
                {
                    // The first two columns are the object type and the master DocEntry. FieldsSQL
                    // follows, and its trailing comma is trimmed when it adds nothing.
                    _SQL = "SELECT N'" + this.ObjectType + "' Object," + _Table.TableName + ".DocEntry,";
                }
                else
                {
                    _SQL = "SELECT '' Object," + _tables[0].TableName + ".DocEntry,";
                }
                if (WhereSQL.Trim() == "")
                {
                    _SQL += FieldsSQL;
                    if (_SQL.EndsWith(","))
                    {
                        _SQL = _SQL.Substring(0, _SQL.Length - 1);
                    }
                    _SQL = _SQL + " FROM " + TableSQL + Authioity();
                }
                else
                {
                    _SQL += FieldsSQL;
                    if (_SQL.EndsWith(","))
                    {
                        _SQL = _SQL.Substring(0, _SQL.Length - 1);
                    }
                    // Authioity always returns text that begins with WHERE, so the where
                    // conditions can be attached with " And ".
                    _SQL += " FROM " + TableSQL + Authioity() + " And " + WhereSQL;
                }
                _SQL = _SQL + " Order By " + Tables.GetMasterTable().TableName + ".DocEntry Asc";
                return _SQL;
            }
        }
        /// <summary>
        /// 权限
        /// </summary>
        /// <returns></returns>
        private string Authioity()
        {
            // When Utils.IsManager() returns true, " WHERE 1=1 " adds no restriction and still
            // leaves a WHERE clause for later " And " clauses.
            if (Utils.IsManager())
                return " WHERE 1=1 ";
            string _sql = string.Empty;
            string _values = string.Empty;
            var masterTable = this.Tables.GetMasterTable();
            // For these two master tables, a finance user is limited to rows whose UserSign is in
            // the finance id list. Everyone else falls through to the person list below.
            if (masterTable.TableName == "[@PELVIVIO_OOIR]" || masterTable.TableName == "[@PELVIVIO_OOIP]")
            {
                if (Utils.IsFinanceUserID())
                {
                    foreach (int fuid in Utils.GetFinanceID())
                    {
                        _values = _values + fuid.ToString() + ",";
                    }
                    if (!string.IsNullOrEmpty(_values))
                    {
                        _values = _values.Substring(0, _values.Length - 1);
                    }
                    else
                    {
                        // -2 keeps the IN list from being empty, which would not be valid SQL.
                        _values = "-2";
                    }
                    _sql = " WHERE " + masterTable.TableName + ".UserSign IN (" + _values + ")";
                    return _sql;
                }
            }
            foreach (int uid in Utils.GetPersons())
            {
                _values = _values + uid.ToString() + ",";
            }
            if (!string.IsNullOrEmpty(_values))
            {
                _values = _values.Substring(0, _values.Length - 1);
            }
            else
            {
                _values = "-2";
            }
            // For ids 3 and 7 this gives " WHERE [@T].UserSign IN (3,7)".
            _sql = " WHERE " + masterTable.TableName + ".UserSign IN (" + _values + ")";
            return _sql;
        }

        /// <summary>
        /// 查询结果
        /// </summary>
        public Displayfields fields
        {
            get { return this._fields; }
        }
        /// <summary>
        /// 表格
        /// </summary>
        public tables Tables
        {
            get { return this._tables; }
        }
        /// <summary>
        /// 查询条件
        /// </summary>
        public wherefields Wherefields
        {
            get { return _Wherefields; }
        }

        public ObjectFindLines()
        {
            _fields = new Displayfields();
            _tables = new tables();
            _Wherefields = new wherefields();
        }

        public ObjectFindLine Add()
        {
            ObjectFindLine oLine = new ObjectFindLine();
            // These handlers tie the new line to this list's display, where and table collections.
            oLine.PropertyChanging += oLine_PropertyChanging;
            oLine.PropertyChanged += oLine_PropertyChanged;
            base.Add(oLine);
            return oLine;
        }

        /// <summary>
        /// This runs while the line still holds its old values. It removes the line's old display
        /// and where entries, and then drops the table once no remaining field refers to it, so
        /// that oLine_PropertyChanged can rebuild the entries from the new values.
        /// </summary>
        private void oLine_PropertyChanging(object sender, System.ComponentModel.PropertyChangingEventArgs e)
        {
            string _Field = string.Empty;
            ObjectFindLine oLine = sender as ObjectFindLine;
            _Field = oLine.TableName + "." + oLine.Field;
            if (oLine.IsDisplay && _fields.Exists(_Field))
            {
                _fields.Remove(_Field);
            }
            if (oLine.IsFind && _Wherefields.Exists(oLine.TableName, oLine.Field))
            {
                _Wherefields.Remove(oLine.TableName, oLine.Field);
            }
            if (oLine.IsFind || oLine.IsDisplay)
            {
                // The field removals come first, so the line's own entries do not keep its table
                // alive.
                if (_tables.Exists(oLine.TableName) && !_fields.ExistsTable(oLine.TableName) && !_Wherefields.ExistsTable(oLine.TableName))
                {
                    _tables.Remove(oLine.TableName);
                }
            }
        }

        private void oLine_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            ObjectFindLine oLine = sender as ObjectFindLine;
            if (oLine.IsFind)
            {
                // Skipping an existing where field keeps its key and any from/to values already
                // entered.
                if (_Wherefields.Exists(oLine.TableName, oLine.Field))
                {
                    return;
                }
                _Wherefield = _Wherefields.Add();
                _Wherefield.table = oLine.TableName;
                _Wherefield.field = oLine.Field;
                _Wherefield.DataType = oLine.DataType;
                _Wherefield.alias = oLine.FieldName;
                _Wherefield.size = oLine.SizeId;
                _Wherefield.alternates = oLine.Alternates;
                switch (oLine.DataType)
                {
                    case FieldDataType.Int:
                    case FieldDataType.DateTime:
                        // Numbers and dates get a from/to pair in WhereSQL, while text and enums
                        // use one value.
                        _Wherefield.count = 2;
                        break;
                    case FieldDataType.String:
                    case FieldDataType.Enum:
                        _Wherefield.count = 1;
                        break;
                }
            }
            if (oLine.IsDisplay)
            {
                // No duplicate check is made here; oLine_PropertyChanging removed the old entry
                // before the change.
                _field = _fields.Add();
                _field.table = oLine.TableName;
                _field.field = oLine.TableName + "." + oLine.Field;
                _field.fieldName = string.Format("[{0}]", oLine.FieldName);
            }
            // The master table always stands in the query, which starts from its DocEntry.
            if (oLine.IsDisplay || oLine.IsFind || oLine.Master)
            {
                if (!_tables.Exists(oLine.TableName))
                {
                    _table = _tables.Add();
                    _table.TableName = oLine.TableName;
                    // The primary key is always TableName.DocEntry, which is the column that
                    // TableSQL joins on. The Master flag comes from the line that first adds the
                    // table.
                    _table.PrimaryKey = _table.TableName + ".DocEntry";
                    _table.Master = oLine.Master;
                }
            }
        }

        internal class table
        {
            public string TableName { get; set; }
            public string PrimaryKey { get; set; }
            public bool Master { get; set; }
        }
        internal class tables : List<table>
        {
            public table Add()
            {
                table _table = new table();
                this.Add(_table);
                return _table;
            }
            public bool Exists(string TableName)
            {
                foreach (table _table in this)
                {
                    if (_table.TableName == TableName)
                    {
                        return true;
                    }
                }
                return false;
            }
            public bool Remove(string TableName)
            {
                foreach (table _table in this)
                {
                    if (_table.TableName == TableName)
                    {
                        // The method returns straight after removing, which keeps the foreach from
                        // advancing over a list that has changed.
                        Remove(_table);
                        return true;
                    }
                }
                return false;
            }
            /// <summary>
            /// Returns the first table flagged Master, or null when none is flagged.
            /// </summary>
            public table GetMasterTable()
            {
                foreach (table _table in this)
                {
                    if (_table.Master)
                    {
                        return _table;
                    }
                }
                return null;
            }
        }
        /// <summary>
        /// 查询条件
        /// </summary>
        internal class wherefield
        {
            /// <summary>
            /// Set only by wherefields.Add; Getfield and Remove(key, DeleteValue) find the field by
            /// this key.
            /// </summary>
            internal string _Key;
            public string table, field;
            public FieldDataType DataType;
            public int size;
            public FieldAlternates alternates;
            public string alias;
            /// <summary>
            /// Set by oLine_PropertyChanged to 2 for Int and DateTime and to 1 for String and Enum.
            /// </summary>
            public int count;
            public string FValue, TValue;
            public string Key
            {
                get { return _Key; }
            }
            /// <summary>
            /// 删除值
            /// </summary>
            public WhereValue DeleteValue = WhereValue.no;
        }
        internal class wherefields : List<wherefield>
        {
            /// <summary>
            /// Keys come from this counter, which only grows, so a key is not reused after a field
            /// is removed. Fields added in turn get keys "0", "1" and "2".
            /// </summary>
            private int count;
            public wherefield Add()
            {
                wherefield _field = new wherefield();
                _field._Key = count.ToString();
                count += 1;
                this.Add(_field);
                return _field;
            }
            public bool Exists(string TableName, string Field)
            {
                foreach (wherefield _field in this)
                {
                    if (_field.table == TableName && _field.field == Field)
                    {
                        return true;
                    }
                }
                return false;
            }
            public bool ExistsTable(string TableName)
            {
                foreach (wherefield _field in this)
                {
                    if (_field.table == TableName)
                    {
                        return true;
                    }
                }
                return false;
            }
            public bool Remove(string TableName, string Field)
            {
                foreach (wherefield _field in this)
                {
                    if (_field.table == TableName && _field.field == Field)
                    {
                        Remove(_field);
                        return true;
                    }
                }
                return false;
            }
            public wherefield Getfield(string key)
            {
                foreach (wherefield _field in this)
                {
                    if (_field.Key == key)
                    {
                        return _field;
                    }
                }
                return null;
            }
            /// <summary>
            /// Despite its name, this leaves the field in the list and only sets DeleteValue, which
            /// WhereSQL then uses to drop one bound or the whole condition.
            /// </summary>
            public bool Remove(string key, WhereValue DeleteValue)
            {
                foreach (wherefield _field in this)
                {
                    if (_field.Key == key)
                    {
                        _field.DeleteValue = DeleteValue;
                        return true;
                    }
                }
                return false;
            }

        }
        /// <summary>
        /// 查询结果
        /// </summary>
        internal class Displayfield
        {
            public string table, field, fieldName;
        }
        internal class Displayfields : List<Displayfield>
        {
            public Displayfield Add()
            {
                Displayfield _field = new Displayfield();
                this.Add(_field);
                return _field;
            }
            /// <summary>
            /// Field is the qualified "table.field" text that oLine_PropertyChanged stores.
            /// </summary>
            public bool Exists(string Field)
            {
                foreach (Displayfield _field in this)
                {
                    if (_field.field == Field)
                    {
                        return true;
                    }
                }
                return false;
            }
            public bool ExistsTable(string TableName)
            {
                foreach (Displayfield _field in this)
                {
                    if (_field.table == TableName)
                    {
                        return true;
                    }
                }
                return false;
            }
            public bool Remove(string Field)
            {
                foreach (Displayfield _field in this)
                {
                    if (_field.field == Field)
                    {
                        this.Remove(_field);
                        return true;
                    }
                }
                return false;
            }
        }
    }
}
