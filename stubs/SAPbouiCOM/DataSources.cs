// Stand-in for the ERP client's UI API: a form's data sources (database, user, data tables) and the
// matrix and grid items that show them. Declared with plain working bodies (values kept in memory);
// querying the company database into them comes with a later part of the stand-in.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace SAPbouiCOM
{
    public class DataSource
    {
        public DataSource()
        {
            DBDataSources = new DBDataSources();
            UserDataSources = new UserDataSources();
            DataTables = new DataTables();
        }

        public DBDataSources DBDataSources { get; private set; }
        public UserDataSources UserDataSources { get; private set; }
        public DataTables DataTables { get; private set; }
    }

    public class DBDataSources : IEnumerable
    {
        internal readonly Keyed<DBDataSource> Entries = new Keyed<DBDataSource>();
        public int Count { get { return Entries.Count; } }
        public DBDataSource Item(object Index) { return Entries.Find(Index); }
        public IEnumerator GetEnumerator() { return Entries.GetEnumerator(); }
    }

    /// <summary>Rows of one table, a value a field (by name or position) and row.</summary>
    public class DBDataSource : IDBDataSource
    {
        private readonly List<string[]> rows = new List<string[]>();

        public DBDataSource(string tableName, IEnumerable<Field> fields)
        {
            TableName = tableName;
            Fields = new Fields(fields.ToList());
        }

        public string TableName { get; private set; }
        public Fields Fields { get; private set; }
        public int Offset { get; set; }
        public int Size { get { return rows.Count; } }

        public void Query(Conditions Conds = null) { throw new NotSupportedException("Querying data sources is not offered by the client stand-in yet."); }
        public void Clear() { rows.Clear(); Offset = 0; }
        public void RemoveRecord(int RecordNumber) { rows.RemoveAt(RecordNumber); }
        public void InsertRecord(int Position) { rows.Insert(Math.Min(Math.Max(Position, 0), rows.Count), new string[Fields.Count].Select(v => string.Empty).ToArray()); }
        public void SetValue(object Index, int RecordNumber, string newVal) { rows[RecordNumber][Fields.IndexOf(Index)] = newVal ?? string.Empty; }
        public string GetValue(object Index, int RecordNumber) { return rows[RecordNumber][Fields.IndexOf(Index)]; }
    }

    public class Fields : IFields
    {
        private readonly List<Field> list;

        public Fields(List<Field> list) { this.list = list; }

        public int Count { get { return list.Count; } }
        public Field Item(object Index) { return list[IndexOf(Index)]; }
        public IEnumerator GetEnumerator() { return list.GetEnumerator(); }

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
        public BoFieldsType Type { get; private set; }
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
            return Entries.Put(UID, new UserDataSource { UID = UID, DataType = DataType, Length = Length, Value = string.Empty });
        }
    }

    public class UserDataSource
    {
        public string UID { get; internal set; }
        public BoDataType DataType { get; internal set; }
        internal int Length { get; set; }
        public string Value { get; set; }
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

        public dynamic GetValue(object Column, int rowIndex) { return Columns.Item(Column).Cells.Item(rowIndex).Value; }
        public void SetValue(object Column, int rowIndex, object Value) { Columns.Item(Column).Cells.Item(rowIndex).Value = Value; }

        public void ExecuteQuery(string QueryStr) { throw new NotSupportedException("Queries into data tables are not offered by the client stand-in yet."); }

        public string SerializeAsXML(BoDataTableXmlSelect XmlSelect)
        {
            var sb = new System.Text.StringBuilder("<DataTable Uid=\"" + UniqueID + "\"><Rows>");
            for (int r = 0; r < Rows.Count; r++)
            {
                sb.Append("<Row><Cells>");
                foreach (DataColumn c in Columns.List)
                    sb.Append("<Cell><ColumnUid>" + c.Name + "</ColumnUid><Value>" + System.Security.SecurityElement.Escape(Convert.ToString(c.Cells.Item(r).Value)) + "</Value></Cell>");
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

        public DataCell Item(object Index) { return new DataCell(this, Convert.ToInt32(Index)); }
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

        internal DataRows(DataTable table) { this.table = table; }

        public int Count { get { return table.Columns.List.Count == 0 ? count : table.Columns.List[0].Cells.Values.Count; } }
        private int count;
        public int Offset { get; set; }

        public void Add(int Count = 1)
        {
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
            foreach (var c in table.Columns.List) c.Cells.Values.Clear();
            count = 0;
        }
    }

    /// <summary>A matrix: columns of cells, rows of values bound to data sources.</summary>
    public class Matrix : IMatrix
    {
        private readonly List<int> selected = new List<int>();

        public Matrix()
        {
            Columns = new Columns();
            CommonSetting = new CommonSetting();
        }

        public Columns Columns { get; private set; }
        public int RowCount { get; private set; }
        public int VisualRowCount { get { return RowCount; } }
        public CommonSetting CommonSetting { get; private set; }

        public void AddRow(int RowCount = 1, int Position = -1) { this.RowCount += RowCount; }
        public void DeleteRow(int RowNum) { if (RowCount > 0) RowCount--; selected.Remove(RowNum); }
        public void Clear() { RowCount = 0; selected.Clear(); }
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

        public void GetLineData(int RowNum) { }
        public void SetLineData(int RowNum) { }
        public void LoadFromDataSource() { }
        public void LoadFromDataSourceEx(bool bRebuildMatrix = false) { }
        public void FlushToDataSource() { }
        public dynamic GetCellSpecific(object vClumnIndex, int lRowIndex) { return Columns.Item(vClumnIndex).Cells.Item(lRowIndex).Specific; }
        public void SetCellWithoutValidation(int RowNum, string strColUID, string Value) { Columns.Item(strColUID).Cells.Item(RowNum).Specific.Value = Value; }
        public CellPosition GetCellFocus() { return focus; }
        public void SetCellFocus(int rowIndex, int ColumnIndex) { focus = new CellPosition { rowIndex = rowIndex, ColumnIndex = ColumnIndex }; }
        private CellPosition focus = new CellPosition();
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
        internal readonly Keyed<Column> Entries = new Keyed<Column>();
        public int Count { get { return Entries.Count; } }
        public Column Item(object Index) { return Entries.Find(Index); }
        public IEnumerator GetEnumerator() { return Entries.GetEnumerator(); }
    }

    public class Column
    {
        public Column(string uid, BoFormItemTypes type)
        {
            UniqueID = uid;
            Type = type;
            Visible = Editable = true;
            DataBind = new DataBind();
            ValidValues = new ValidValues();
            Cells = new Cells(type);
        }

        public string UniqueID { get; private set; }
        public BoFormItemTypes Type { get; private set; }
        public string Title { get; set; }
        public bool Visible { get; set; }
        public bool Editable { get; set; }
        public string ChooseFromListAlias { get; set; }
        public DataBind DataBind { get; private set; }
        public ValidValues ValidValues { get; private set; }
        public Cells Cells { get; private set; }
        public dynamic ExtendedObject { get; set; }
    }

    public class Cells
    {
        private readonly BoFormItemTypes type;
        private readonly Dictionary<int, Cell> cells = new Dictionary<int, Cell>();

        internal Cells(BoFormItemTypes type) { this.type = type; }

        public Cell Item(object Index)
        {
            int row = Convert.ToInt32(Index);
            Cell c;
            if (!cells.TryGetValue(row, out c)) cells[row] = c = new Cell(new Item(string.Empty, type).Specific);
            return c;
        }
    }

    public class Cell
    {
        internal Cell(object specific) { Specific = specific; }

        public dynamic Specific { get; private set; }
        public void Click(BoCellClickType ClickType = BoCellClickType.ct_Regular, int Modifiers = 0) { }
    }

    public class Grid
    {
        public Grid()
        {
            Columns = new GridColumns();
            Rows = new GridRows();
        }

        public DataTable DataTable { get; set; }
        public GridColumns Columns { get; private set; }
        public GridRows Rows { get; private set; }
        public int CollapseLevel { get; set; }
        public BoMatrixSelect SelectionMode { get; set; }
        public void AutoResizeColumns() { }
        public int GetDataTableRowIndex(int RowIndex) { return RowIndex; }
    }

    public class GridColumns
    {
        internal readonly Keyed<GridColumn> Entries = new Keyed<GridColumn>();
        public int Count { get { return Entries.Count; } }
        public GridColumn Item(object Index) { return Entries.Find(Index); }
    }

    public class GridColumn
    {
        public GridColumn() { TitleObject = new ColumnTitle(); Visible = Editable = true; }

        public string UniqueID { get; internal set; }
        public BoGridColumnType Type { get; set; }
        public int Width { get; set; }
        public bool Visible { get; set; }
        public bool Editable { get; set; }
        public ColumnTitle TitleObject { get; private set; }
        public void Click(int Row = -1, bool DoubleClick = false, int Modifiers = 0) { }
    }

    public class ComboBoxColumn : GridColumn
    {
        public ComboBoxColumn() { ValidValues = new ValidValues(); }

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
        public GridRows() { SelectedRows = new SelectedRows(); }

        public int Count { get; internal set; }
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
