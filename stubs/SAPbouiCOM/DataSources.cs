// Stand-in for the ERP client's UI API: a form's data sources and the matrix and grid items that show
// them. A DBDataSource holds rows of one table of the company database (Query reads them through the
// client's DI company, stubs/SAPbobsCOM), values as the client gives them: text, numbers in invariant
// form, dates as yyyyMMdd. A DataTable holds the typed rows of a query or of columns added to it. A
// matrix keeps its own cells; LoadFromDataSource/FlushToDataSource and GetLineData/SetLineData copy
// them from and to the data sources its columns are bound to.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace SAPbouiCOM
{
    /// <summary>The company database as the client reaches it: its own DI company.</summary>
    internal static class Db
    {
        internal static SAPbobsCOM.Company Company { get { return Application.Instance.Company.GetDICompany(); } }
        internal static System.Data.DataTable Query(string sql, params object[] args) { return Company.Query(sql, args); }
        internal static int Execute(string sql, params object[] args) { return Company.Execute(sql, args); }
        internal static string Quote(string table) { return "[" + table.Replace("]", "]]") + "]"; }

        /// <summary>A database value as a data source shows it.</summary>
        internal static string Text(object v)
        {
            if (v == null || v is DBNull) return string.Empty;
            if (v is DateTime) return ((DateTime)v).ToString("yyyyMMdd", CultureInfo.InvariantCulture);
            if (v is byte[]) return System.Text.Encoding.UTF8.GetString((byte[])v);
            return Convert.ToString(v, CultureInfo.InvariantCulture);
        }

        /// <summary>A data source's text as a value of a field's type; empty as NULL.</summary>
        internal static object Value(string s, BoFieldsType type)
        {
            s = (s ?? string.Empty).Trim();
            if (s.Length == 0) return DBNull.Value;
            switch (type)
            {
                case BoFieldsType.ft_Date:
                    DateTime d;
                    if (DateTime.TryParseExact(s, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, out d)) return d;
                    return DateTime.Parse(s, CultureInfo.InvariantCulture);
                case BoFieldsType.ft_Integer:
                case BoFieldsType.ft_ShortNumber:
                    return Convert.ToInt64(Convert.ToDouble(s, CultureInfo.InvariantCulture));
                case BoFieldsType.ft_Float:
                case BoFieldsType.ft_Quantity:
                case BoFieldsType.ft_Price:
                case BoFieldsType.ft_Rate:
                case BoFieldsType.ft_Measure:
                case BoFieldsType.ft_Sum:
                case BoFieldsType.ft_Percent:
                    return Convert.ToDouble(s, CultureInfo.InvariantCulture);
            }
            return s;
        }

        internal static BoFieldsType TypeOf(Type t)
        {
            if (t == typeof(int) || t == typeof(long) || t == typeof(short) || t == typeof(byte)) return BoFieldsType.ft_Integer;
            if (t == typeof(double) || t == typeof(decimal) || t == typeof(float)) return BoFieldsType.ft_Float;
            if (t == typeof(DateTime)) return BoFieldsType.ft_Date;
            return BoFieldsType.ft_AlphaNumeric;
        }
    }

    public class DataSource
    {
        internal DataSource(Form form)
        {
            DBDataSources = new DBDataSources(form);
            UserDataSources = new UserDataSources();
            DataTables = new DataTables();
        }

        public DBDataSources DBDataSources { get; private set; }
        public UserDataSources UserDataSources { get; private set; }
        public DataTables DataTables { get; private set; }
    }

    public class DBDataSources : IEnumerable
    {
        private readonly Form form;
        internal readonly Keyed<DBDataSource> Entries = new Keyed<DBDataSource>();

        internal DBDataSources(Form form) { this.form = form; }

        public int Count { get { return Entries.Count; } }
        public DBDataSource Item(object Index) { return Entries.Find(Index); }
        public IEnumerator GetEnumerator() { return Entries.GetEnumerator(); }

        /// <summary>A data source over a table of the company database, with one empty record.</summary>
        public DBDataSource Add(string TableName)
        {
            var ds = Entries.Put(TableName, new DBDataSource(TableName));
            ds.InsertRecord(0);
            return ds;
        }
    }

    /// <summary>Rows of one table, a value a field (by name or position) and row.</summary>
    public class DBDataSource : IDBDataSource
    {
        private readonly List<string[]> rows = new List<string[]>();
        /// <summary>A new record's values: a user field's default (CUFD.Dflt), "0" for a numeric user field without one.</summary>
        private readonly string[] blank;

        internal DBDataSource(string tableName)
        {
            TableName = tableName;
            var schema = Db.Query("SELECT * FROM " + Db.Quote(tableName) + " WHERE 1 = 0");
            Fields = new Fields(schema.Columns.Cast<System.Data.DataColumn>()
                .Select(c => new Field(c.ColumnName, Db.TypeOf(c.DataType), c.MaxLength > 0 ? c.MaxLength : 254)).ToList());
            blank = Enumerable.Repeat(string.Empty, Fields.Count).ToArray();
            foreach (System.Data.DataRow u in Db.Query("SELECT AliasID, TypeID, Dflt FROM CUFD WHERE TableID = @p0", tableName).Rows)
            {
                string name = "U_" + Db.Text(u[0]);
                if (!Fields.Has(name)) continue;
                bool number = Db.Text(u[1]) == "N" || Db.Text(u[1]) == "B";
                blank[Fields.IndexOf(name)] = Db.Text(u[2]) != "" ? Db.Text(u[2]) : number ? "0" : string.Empty;
                if (number) numbers.Add(Fields.IndexOf(name));
                // a numeric user field is typed by its definition (CUFD), as the client types it
                if (number) Fields.Item(name).Type = Db.Text(u[1]) == "N" ? BoFieldsType.ft_Integer : BoFieldsType.ft_Float;
            }
        }

        private readonly HashSet<int> numbers = new HashSet<int>();

        public string TableName { get; private set; }
        public Fields Fields { get; private set; }
        public int Offset { get; set; }
        public int Size { get { return rows.Count; } }

        /// <summary>Reads the rows that meet the conditions (all rows without), in the order of their lines or keys.</summary>
        public void Query(Conditions Conds = null)
        {
            var args = new List<object>();
            string where = Conds == null ? string.Empty : Conds.Where(args);
            string order = new[] { "LineId", "DocEntry", "Code" }.FirstOrDefault(f => Fields.Has(f));
            var table = Db.Query("SELECT * FROM " + Db.Quote(TableName) + (where.Length > 0 ? " WHERE " + where : string.Empty)
                + (order != null ? " ORDER BY " + order : string.Empty), args.ToArray());
            rows.Clear();
            finding = false;
            foreach (System.Data.DataRow r in table.Rows)
                rows.Add(Enumerable.Range(0, Fields.Count).Select(i => table.Columns.Contains(Fields.Item(i).Name) ? Db.Text(r[Fields.Item(i).Name]) : string.Empty)
                    .Select((v, i) => v == "" && numbers.Contains(i) ? "0" : v).ToArray());
            Offset = 0;
        }

        public void Clear() { rows.Clear(); Offset = 0; finding = false; }
        public void RemoveRecord(int RecordNumber) { rows.RemoveAt(RecordNumber); if (Offset >= rows.Count) Offset = Math.Max(rows.Count - 1, 0); }
        public void InsertRecord(int Position) { rows.Insert(Math.Min(Math.Max(Position, 0), rows.Count), (string[])blank.Clone()); finding = false; }
        /// <summary>Empties a record (a record to find by holds no defaults).</summary>
        internal void Blank(int record) { rows[record] = Enumerable.Repeat(string.Empty, Fields.Count).ToArray(); finding = true; }
        /// <summary>The source holds a record to find by, whose numeric fields may be empty.</summary>
        private bool finding;

        /// <summary>As the client holds it: "" in a numeric user field is 0.</summary>
        public void SetValue(object Index, int RecordNumber, string newVal) { int i = Fields.IndexOf(Index); Row(RecordNumber)[i] = string.IsNullOrEmpty(newVal) && numbers.Contains(i) && !finding ? "0" : newVal ?? string.Empty; }
        /// <summary>Any other value (a recordset field's) as the client's COM call coerces it: its text (numbers invariant, dates yyyyMMdd).</summary>
        public string GetValue(object Index, int RecordNumber) { return Row(RecordNumber)[Fields.IndexOf(Index)]; }

        private string[] Row(int record)
        {
            if (record < 0 || record >= rows.Count) throw new ArgumentOutOfRangeException("RecordNumber", "Record " + record + " of " + TableName + " is out of range (size " + rows.Count + ").");
            return rows[record];
        }
    }

    public class Fields : IFields
    {
        private readonly List<Field> list;

        public Fields(List<Field> list) { this.list = list; }

        public int Count { get { return list.Count; } }
        public Field Item(object Index) { return list[IndexOf(Index)]; }
        public IEnumerator GetEnumerator() { return list.GetEnumerator(); }
        internal bool Has(string name) { return list.Any(f => string.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase)); }

        internal int IndexOf(object Index)
        {
            if (!(Index is string)) return Convert.ToInt32(Index);
            int i = list.FindIndex(f => string.Equals(f.Name, (string)Index, StringComparison.OrdinalIgnoreCase));
            if (i < 0) throw new ArgumentException("Field '" + Index + "' not found.");
            return i;
        }
    }

    public class Field : IField
    {
        public Field(string name, BoFieldsType type, int size)
        {
            Name = name;
            Type = type;
            Size = size;
        }

        public string Name { get; private set; }
        public BoFieldsType Type { get; internal set; }
        public int Size { get; private set; }
    }

    public class UserDataSources : IEnumerable
    {
        internal readonly Keyed<UserDataSource> Entries = new Keyed<UserDataSource>();
        public int Count { get { return Entries.Count; } }
        public UserDataSource Item(object Index) { return Entries.Find(Index); }
        public IEnumerator GetEnumerator() { return Entries.GetEnumerator(); }

        public UserDataSource Add(string UID, BoDataType DataType, int Length = 10)
        {
            return Entries.Put(UID, new UserDataSource { UID = UID, DataType = DataType, Length = Length });
        }
    }

    public class UserDataSource
    {
        private string value = string.Empty;

        public string UID { get; internal set; }
        public BoDataType DataType { get; internal set; }
        internal int Length { get; set; }
        public string Value { get { return value; } set { this.value = value ?? string.Empty; } }
        public string ValueEx { get { return Value; } set { Value = value; } }
    }

    public class DataTables
    {
        internal readonly Keyed<DataTable> Entries = new Keyed<DataTable>();
        public int Count { get { return Entries.Count; } }
        public DataTable Item(object Index) { return Entries.Find(Index); }
        public DataTable Add(string UID) { return Entries.Put(UID, new DataTable { UniqueID = UID }); }
    }

    /// <summary>A table of values in memory: columns by UID or position, rows by index.</summary>
    public class DataTable
    {
        public DataTable()
        {
            Columns = new DataColumns(this);
            Rows = new DataRows(this);
        }

        public string UniqueID { get; internal set; }
        public DataColumns Columns { get; private set; }
        public DataRows Rows { get; private set; }

        public void Clear()
        {
            Rows.Clear();
            Columns.List.Clear();
        }

        /// <summary>True while the table holds only the empty row a query without rows leaves.</summary>
        public bool IsEmpty { get; internal set; }

        public dynamic GetValue(object Column, int rowIndex) { return Columns.Item(Column).Cells.Item(rowIndex).Value; }
        public void SetValue(object Column, int rowIndex, object Value) { Columns.Item(Column).Cells.Item(rowIndex).Value = Value; IsEmpty = false; }

        /// <summary>Runs the query on the company database: its columns and rows replace the table's.</summary>
        public void ExecuteQuery(string QueryStr)
        {
            var result = Db.Query(QueryStr);
            Clear();
            foreach (System.Data.DataColumn c in result.Columns)
                Columns.Add(c.ColumnName, Db.TypeOf(c.DataType), c.MaxLength > 0 ? c.MaxLength : 254);
            if (result.Rows.Count == 0)
            {
                // As the client does: a query without rows leaves one row of empty values (0 in number columns),
                // which counts as empty until a row is added or a value set.
                Rows.Add();
                foreach (DataColumn c in Columns.List)
                    c.Cells.Values[0] = c.Type == BoFieldsType.ft_Date || c.Type == BoFieldsType.ft_AlphaNumeric || c.Type == BoFieldsType.ft_Text || c.Type == BoFieldsType.ft_NotDefined ? (object)string.Empty : Db.Value("0", c.Type);
                IsEmpty = true;
                return;
            }
            foreach (System.Data.DataRow r in result.Rows)
            {
                Rows.Add();
                for (int i = 0; i < result.Columns.Count; i++)
                    SetValue(i, Rows.Count - 1, SAPbobsCOM.Field.Plain(r[i], result.Columns[i].DataType));
            }
        }

        public string SerializeAsXML(BoDataTableXmlSelect XmlSelect)
        {
            var sb = new System.Text.StringBuilder("<DataTable Uid=\"" + UniqueID + "\"><Rows>");
            for (int r = 0; r < Rows.Count; r++)
            {
                sb.Append("<Row><Cells>");
                foreach (DataColumn c in Columns.List)
                    sb.Append("<Cell><ColumnUid>" + c.Name + "</ColumnUid><Value>" + System.Security.SecurityElement.Escape(Convert.ToString(c.Cells.Item(r).Value, CultureInfo.InvariantCulture)) + "</Value></Cell>");
                sb.Append("</Cells></Row>");
            }
            return sb.Append("</Rows></DataTable>").ToString();
        }

        public void LoadSerializedXML(BoDataTableXmlSelect XmlSelect, string XmlStr)
        {
            var doc = new System.Xml.XmlDocument();
            doc.LoadXml(XmlStr);
            Rows.Clear();
            foreach (System.Xml.XmlNode row in doc.SelectNodes("//Rows/Row"))
            {
                Rows.Add();
                foreach (System.Xml.XmlNode cell in row.SelectNodes("Cells/Cell"))
                    SetValue(cell.SelectSingleNode("ColumnUid").InnerText, Rows.Count - 1, cell.SelectSingleNode("Value").InnerText);
            }
        }
    }

    public class DataColumns : IDataColumns
    {
        private readonly DataTable table;
        internal readonly List<DataColumn> List = new List<DataColumn>();

        internal DataColumns(DataTable table) { this.table = table; }

        public int Count { get { return List.Count; } }
        public IEnumerator GetEnumerator() { return List.GetEnumerator(); }

        public DataColumn Item(object Index)
        {
            if (!(Index is string)) return List[Convert.ToInt32(Index)];
            var c = List.FirstOrDefault(x => x.Name == (string)Index);
            if (c == null) throw new ArgumentException("Column '" + Index + "' not found.");
            return c;
        }

        public DataColumn Add(string UID, BoFieldsType ColFieldType, int DataSize = 254)
        {
            if (List.Any(x => x.Name == UID)) throw new ArgumentException("Column '" + UID + "' already exists.");
            var c = new DataColumn(UID, ColFieldType, DataSize);
            for (int r = 0; r < table.Rows.Count; r++) c.Cells.Values.Add(null);
            List.Add(c);
            return c;
        }
    }

    public class DataColumn
    {
        internal DataColumn(string name, BoFieldsType type, int maxLength)
        {
            Name = name;
            Type = type;
            MaxLength = maxLength;
            Cells = new DataCells();
        }

        public string Name { get; private set; }
        public BoFieldsType Type { get; private set; }
        public int MaxLength { get; private set; }
        public DataCells Cells { get; private set; }
    }

    public class DataCells
    {
        internal readonly List<object> Values = new List<object>();

        public DataCell Item(object Index)
        {
            int row = Convert.ToInt32(Index);
            if (row < 0 || row >= Values.Count) throw new ArgumentOutOfRangeException("Index", "Row " + row + " is out of range.");
            return new DataCell(this, row);
        }
    }

    public class DataCell
    {
        private readonly DataCells cells;
        private readonly int row;

        internal DataCell(DataCells cells, int row)
        {
            this.cells = cells;
            this.row = row;
        }

        public dynamic Value { get { return cells.Values[row] ?? string.Empty; } set { cells.Values[row] = value; } }
    }

    public class DataRows : IDataRows
    {
        private readonly DataTable table;
        private int count;

        internal DataRows(DataTable table) { this.table = table; }

        public int Count { get { return table.Columns.List.Count == 0 ? count : table.Columns.List[0].Cells.Values.Count; } }
        public int Offset { get; set; }

        public void Add(int Count = 1)
        {
            table.IsEmpty = false;
            for (int i = 0; i < Count; i++) foreach (var c in table.Columns.List) c.Cells.Values.Add(null);
            count += Count;
        }

        public void Remove(int Index)
        {
            foreach (var c in table.Columns.List) c.Cells.Values.RemoveAt(Index);
            count--;
        }

        public void Clear()
        {
            table.IsEmpty = false;
            foreach (var c in table.Columns.List) c.Cells.Values.Clear();
            count = 0;
            Offset = 0;
        }
    }

    /// <summary>A matrix: columns of cells, rows 1-based, each row its own values a column.</summary>
    public class Matrix : IMatrix
    {
        private readonly List<int> selected = new List<int>();
        internal readonly List<Dictionary<string, string>> Rows = new List<Dictionary<string, string>>();
        private CellPosition focus = new CellPosition();

        internal Matrix(Item item)
        {
            Item = item;
            Columns = new Columns(this);
            CommonSetting = new CommonSetting();
        }

        internal Item Item { get; private set; }
        internal Form Form { get { return Item.Form; } }
        public Columns Columns { get; private set; }
        public int RowCount { get { return Rows.Count; } }
        public int VisualRowCount { get { return Rows.Count; } }
        public CommonSetting CommonSetting { get; private set; }

        /// <summary>Adds rows after row Position (at the end when Position is -1 or past the last row), holding
        /// the values of the bound data sources (DB sources at their Offset).</summary>
        public void AddRow(int RowCount = 1, int Position = -1)
        {
            int at = Position < 0 || Position > Rows.Count ? Rows.Count : Position;
            for (int i = 0; i < RowCount; i++)
            {
                Rows.Insert(at, new Dictionary<string, string>());
                foreach (Column c in Columns)
                    if (c.Bound && (c.DataBind.TableName == "" || c.Size > 0)) c.SetCell(at + 1, c.DataBind.TableName == "" ? Form.DataSources.UserDataSources.Item(c.DataBind.Alias).Value : c.Read(c.Offset));
            }
        }

        public void DeleteRow(int RowNum)
        {
            Rows.RemoveAt(RowIndex(RowNum));
            selected.Remove(RowNum);
            for (int i = 0; i < selected.Count; i++) if (selected[i] > RowNum) selected[i]--;
        }

        public void Clear() { Rows.Clear(); selected.Clear(); }
        public void AutoResizeColumns() { }

        public void SelectRow(int RowNum, bool Select, bool MultiSelect)
        {
            if (!MultiSelect) selected.Clear();
            selected.Remove(RowNum);
            if (Select) selected.Add(RowNum);
        }

        public bool IsRowSelected(int RowNum) { return selected.Contains(RowNum); }

        public int GetNextSelectedRow(int FirstRow = 0, BoOrderType OrderType = BoOrderType.ot_SelectionOrder)
        {
            var rows = OrderType == BoOrderType.ot_RowOrder ? selected.OrderBy(r => r).ToList() : selected;
            foreach (var r in rows) if (r > FirstRow) return r;
            return -1;
        }

        /// <summary>Copies a row's cells into its data sources: columns bound to a DB data source or a DataTable at
        /// its Offset, user-bound ones to the source.</summary>
        public void GetLineData(int RowNum)
        {
            RowIndex(RowNum);
            foreach (Column c in Columns)
            {
                if (!c.Bound) continue;
                if (c.DataBind.TableName == "") Form.DataSources.UserDataSources.Item(c.DataBind.Alias).Value = c.Cell(RowNum);
                else c.Write(c.Offset, c.Cell(RowNum));
            }
        }

        /// <summary>Copies the data sources' values (DB data sources and DataTables at their Offset) into a row's cells.</summary>
        public void SetLineData(int RowNum)
        {
            RowIndex(RowNum);
            foreach (Column c in Columns)
            {
                if (!c.Bound) continue;
                c.SetCell(RowNum, c.DataBind.TableName == "" ? Form.DataSources.UserDataSources.Item(c.DataBind.Alias).Value : c.Read(c.Offset));
            }
        }

        /// <summary>Shows the records of the DB data source (or the rows of the DataTable) the columns are bound to, one row a record.</summary>
        public void LoadFromDataSource()
        {
            var first = Bound;
            if (first == null) return;
            while (Rows.Count > first.Size) Rows.RemoveAt(Rows.Count - 1);
            while (Rows.Count < first.Size) Rows.Add(new Dictionary<string, string>());
            selected.RemoveAll(r => r > Rows.Count);
            for (int r = 1; r <= Rows.Count; r++)
                foreach (Column c in Columns)
                    if (c.Bound) c.SetCell(r, c.DataBind.TableName == "" ? Form.DataSources.UserDataSources.Item(c.DataBind.Alias).Value : c.Read(r - 1));
        }

        public void LoadFromDataSourceEx(bool bRebuildMatrix = false) { LoadFromDataSource(); }

        /// <summary>Writes the rows back: into the DB data source one record a row, the records after the last row
        /// dropped; into a DataTable row r-1 for row r, rows added as needed.</summary>
        public void FlushToDataSource()
        {
            var first = Bound;
            if (first == null) return;
            var ds = first.Source;
            var dt = first.Table;
            if (ds != null)
            {
                while (ds.Size > Rows.Count) ds.RemoveRecord(ds.Size - 1);
                while (ds.Size < Rows.Count) ds.InsertRecord(ds.Size);
            }
            else while (dt.Rows.Count < Rows.Count) dt.Rows.Add();
            for (int r = 1; r <= Rows.Count; r++)
                foreach (Column c in Columns)
                    if (c.Bound && c.DataBind.TableName == first.DataBind.TableName) c.Write(r - 1, c.Cell(r));
        }

        /// <summary>The first column bound to a DB data source or a DataTable.</summary>
        private Column Bound { get { return Columns.Cast<Column>().FirstOrDefault(x => x.Bound && x.DataBind.TableName != ""); } }

        /// <summary>The DB data source the matrix shows: that of its first DB-bound column.</summary>
        internal DBDataSource Source
        {
            get
            {
                var c = Bound;
                return c == null ? null : c.Source;
            }
        }

        public dynamic GetCellSpecific(object vClumnIndex, int lRowIndex) { return Columns.Item(vClumnIndex).Cells.Item(lRowIndex).Specific; }
        public void SetCellWithoutValidation(int RowNum, string strColUID, string Value) { Columns.Item(strColUID).SetCell(RowNum, Value); }
        public CellPosition GetCellFocus() { return focus; }
        public void SetCellFocus(int rowIndex, int ColumnIndex) { focus = new CellPosition { rowIndex = rowIndex, ColumnIndex = ColumnIndex }; }

        internal int RowIndex(int row)
        {
            if (row < 1 || row > Rows.Count) throw new ArgumentOutOfRangeException("RowNum", "Row " + row + " is out of range (" + Rows.Count + " rows).");
            return row - 1;
        }
    }

    public class CellPosition
    {
        public int rowIndex { get; internal set; }
        internal int ColumnIndex { get; set; }
    }

    public class CommonSetting
    {
        public void SetCellEditable(int Row, int Col, bool Editable) { }
        public void SetCellBackColor(int Row, int Col, int Color) { }
    }

    public class Columns : IEnumerable
    {
        private readonly Matrix matrix;
        internal readonly Keyed<Column> Entries = new Keyed<Column>();

        internal Columns(Matrix matrix) { this.matrix = matrix; }

        public int Count { get { return Entries.Count; } }
        public Column Item(object Index) { return Entries.Find(Index); }
        public IEnumerator GetEnumerator() { return Entries.GetEnumerator(); }
        internal Column Add(string uid, BoFormItemTypes type) { return Entries.Put(uid, new Column(matrix, uid, type)); }
    }

    public class Column
    {
        private readonly Matrix matrix;

        internal Column(Matrix matrix, string uid, BoFormItemTypes type)
        {
            this.matrix = matrix;
            UniqueID = uid;
            Type = type;
            Title = ChooseFromListUID = ChooseFromListAlias = string.Empty;
            Visible = Editable = true;
            DataBind = new DataBind();
            ValidValues = new ValidValues();
            Cells = new Cells(this);
            ValOn = "Y";
            ValOff = "N";
            if (type == BoFormItemTypes.it_LINKED_BUTTON) ExtendedObject = new LinkedButton();
        }

        internal Matrix Matrix { get { return matrix; } }
        public string UniqueID { get; private set; }
        public BoFormItemTypes Type { get; private set; }
        public string Title { get; set; }
        public bool Visible { get; set; }
        public bool Editable { get; set; }
        public string ChooseFromListAlias { get; set; }
        internal string ChooseFromListUID { get; set; }
        internal string ValOn { get; set; }
        internal string ValOff { get; set; }
        public DataBind DataBind { get; private set; }
        public ValidValues ValidValues { get; private set; }
        public Cells Cells { get; private set; }
        public dynamic ExtendedObject { get; set; }

        internal bool Bound { get { return DataBind.DataBound && DataBind.Alias != ""; } }
        private bool OnTable { get { return DataBind.TableName != "" && !matrix.Form.DataSources.DBDataSources.Entries.Has(DataBind.TableName); } }
        /// <summary>The DB data source the column is bound to (none when bound to a DataTable).</summary>
        internal DBDataSource Source { get { return DataBind.TableName == "" || OnTable ? null : matrix.Form.DataSources.DBDataSources.Item(DataBind.TableName); } }
        /// <summary>The form's DataTable the column is bound to (TableName = its UID).</summary>
        internal DataTable Table { get { return OnTable ? matrix.Form.DataSources.DataTables.Item(DataBind.TableName) : null; } }
        internal int Offset { get { return Table != null ? Table.Rows.Offset : Source.Offset; } }
        internal int Size { get { return Table != null ? (Table.IsEmpty ? 0 : Table.Rows.Count) : Source.Size; } }

        /// <summary>The bound record's (or DataTable row's) value as text: numbers invariant, dates yyyyMMdd.</summary>
        internal string Read(int record) { return Table != null ? Db.Text(Table.GetValue(DataBind.Alias, record)) : Source.GetValue(DataBind.Alias, record); }

        internal void Write(int record, string text)
        {
            var t = Table;
            if (t == null) { Source.SetValue(DataBind.Alias, record, text); return; }
            var type = t.Columns.Item(DataBind.Alias).Type;
            object old = record < t.Rows.Count ? t.GetValue(DataBind.Alias, record) : null;
            // A column of no known type (a query expression) keeps the type of the number it holds.
            if ((type == BoFieldsType.ft_AlphaNumeric || type == BoFieldsType.ft_Text) && (old is int || old is long)) type = BoFieldsType.ft_Integer;
            if ((type == BoFieldsType.ft_AlphaNumeric || type == BoFieldsType.ft_Text) && old is double) type = BoFieldsType.ft_Float;
            object v = Db.Value(text, type);
            if (v is long && old is int) v = Convert.ToInt32(v);
            t.SetValue(DataBind.Alias, record, v is DBNull ? null : v);
        }

        internal string Cell(int row)
        {
            string v;
            return matrix.Rows[matrix.RowIndex(row)].TryGetValue(UniqueID, out v) ? v : string.Empty;
        }

        internal void SetCell(int row, string value) { matrix.Rows[matrix.RowIndex(row)][UniqueID] = value ?? string.Empty; }
    }

    public class Cells
    {
        private readonly Column column;

        internal Cells(Column column) { this.column = column; }

        public Cell Item(object Index) { return new Cell(column, Convert.ToInt32(Index)); }
    }

    public class Cell
    {
        private readonly Column column;
        private readonly int row;

        internal Cell(Column column, int row)
        {
            this.column = column;
            this.row = row;
            column.Matrix.RowIndex(row);
        }

        /// <summary>The cell's control, of its column's type, keeping its value in the matrix row.</summary>
        public dynamic Specific
        {
            get
            {
                var slot = new Slot(null, column.DataBind) { Getter = () => column.Cell(row), Setter = v => column.SetCell(row, v) };
                dynamic s = Item.NewSpecific(column.Type, slot, null, column.ValidValues);
                var v2 = s as ValueSpecific;
                if (v2 != null) { v2.ValOn = column.ValOn; v2.ValOff = column.ValOff; }
                var e = s as EditText;
                if (e != null) { e.ChooseFromListUID = column.ChooseFromListUID; e.ChooseFromListAlias = column.ChooseFromListAlias; }
                return s;
            }
        }

        /// <summary>Clicks the cell as the user does (et_CLICK on the matrix, this column and row).</summary>
        public void Click(BoCellClickType ClickType = BoCellClickType.ct_Regular, int Modifiers = 0)
        {
            ClientActions.ClickItem(column.Matrix.Form, column.Matrix.Item, column.UniqueID, row, Modifiers);
        }
    }

    /// <summary>A grid: shows its DataTable, a column a data table column, rows 0-based.</summary>
    public class Grid
    {
        private DataTable dataTable;

        internal Grid(Item item)
        {
            Item = item;
            Columns = new GridColumns(this);
            Rows = new GridRows(this);
        }

        internal Item Item { get; private set; }

        public DataTable DataTable
        {
            get { return dataTable; }
            set { dataTable = value; Rows.SelectedRows.Clear(); }
        }

        public GridColumns Columns { get; private set; }
        public GridRows Rows { get; private set; }
        public int CollapseLevel { get; set; }
        public BoMatrixSelect SelectionMode { get; set; }
        public void AutoResizeColumns() { }
        public int GetDataTableRowIndex(int RowIndex) { return RowIndex; }
    }

    public class GridColumns
    {
        private readonly Grid grid;
        private readonly Dictionary<string, GridColumn> columns = new Dictionary<string, GridColumn>();

        internal GridColumns(Grid grid) { this.grid = grid; }

        public int Count { get { return grid.DataTable == null ? 0 : grid.DataTable.Columns.Count; } }

        /// <summary>The column of a data table column (by name or position), or the row header column "RowsHeader".</summary>
        public GridColumn Item(object Index)
        {
            string name = Index is string ? (string)Index : grid.DataTable.Columns.Item(Index).Name;
            if (name != "RowsHeader" && (grid.DataTable == null || !grid.DataTable.Columns.List.Any(c => c.Name == name)))
                throw new ArgumentException("Grid column '" + Index + "' not found.");
            GridColumn c2;
            // a column's title is its data table column's name until the code sets another
            if (!columns.TryGetValue(name, out c2)) { columns[name] = c2 = new ComboBoxColumn(grid) { UniqueID = name }; c2.TitleObject.Caption = name; }
            return c2;
        }
    }

    public class GridColumn
    {
        private readonly Grid grid;

        internal GridColumn(Grid grid)
        {
            this.grid = grid;
            TitleObject = new ColumnTitle();
            Visible = Editable = true;
            Type = BoGridColumnType.gct_EditText;
        }

        public string UniqueID { get; internal set; }
        public BoGridColumnType Type { get; set; }
        public int Width { get; set; }
        public bool Visible { get; set; }
        public bool Editable { get; set; }
        public ColumnTitle TitleObject { get; private set; }

        /// <summary>Clicks a cell of the column as the user does (et_CLICK or et_DOUBLE_CLICK on the grid).</summary>
        public void Click(int Row = -1, bool DoubleClick = false, int Modifiers = 0)
        {
            if (DoubleClick) ClientActions.DoubleClickItem(grid.Item.Form, grid.Item, UniqueID, Row);
            else ClientActions.ClickItem(grid.Item.Form, grid.Item, UniqueID, Row, Modifiers);
        }
    }

    /// <summary>Every grid column can show its cells as a combo box (Type gct_ComboBox).</summary>
    public class ComboBoxColumn : GridColumn
    {
        internal ComboBoxColumn(Grid grid) : base(grid) { ValidValues = new ValidValues(); }

        public BoComboDisplayType DisplayType { get; set; }
        public ValidValues ValidValues { get; private set; }
    }

    public class ColumnTitle
    {
        public string Caption { get; set; }
        public bool Sortable { get; set; }
        public void Sort(BoGridSortType SortType) { }
    }

    public class GridRows
    {
        private readonly Grid grid;

        internal GridRows(Grid grid)
        {
            this.grid = grid;
            SelectedRows = new SelectedRows();
        }

        public int Count { get { return grid.DataTable == null ? 0 : grid.DataTable.Rows.Count; } }
        public SelectedRows SelectedRows { get; private set; }
        public bool IsSelected(int RowIndex) { return SelectedRows.Rows.Contains(RowIndex); }
    }

    public class SelectedRows
    {
        internal readonly List<int> Rows = new List<int>();

        public int Count { get { return Rows.Count; } }
        public void Add(int RowIndex) { if (!Rows.Contains(RowIndex)) Rows.Add(RowIndex); }
        public void Remove(int RowIndex) { Rows.Remove(RowIndex); }
        public void Clear() { Rows.Clear(); }

        public int Item(object Index, BoOrderType OrderType = BoOrderType.ot_SelectionOrder)
        {
            var list = OrderType == BoOrderType.ot_RowOrder ? Rows.OrderBy(r => r).ToList() : Rows;
            return list[Convert.ToInt32(Index)];
        }
    }
}
