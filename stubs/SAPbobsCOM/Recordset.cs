// Stand-in for the ERP's data API (DI API): Recordset and its Fields over the company database.
// Values come back as real string, int, double or DateTime values (null as "" or 0), as the callers use them.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Text;
using System.Xml;

namespace SAPbobsCOM
{
    public class Recordset
    {
        private readonly Company company;
        private DataTable table = new DataTable();
        private int position;

        internal Recordset(Company company) { this.company = company; }

        internal Recordset(Company company, DataTable table)
        {
            this.company = company;
            this.table = table;
        }

        public void DoQuery(string QueryStr)
        {
            table = company.Query(QueryStr);
            position = 0;
        }

        public int RecordCount { get { return table.Rows.Count; } }
        public bool EoF { get { return position >= table.Rows.Count; } }
        public bool BoF { get { return position <= 0; } }
        public void MoveFirst() { position = 0; }
        public void MoveLast() { position = Math.Max(table.Rows.Count - 1, 0); }
        public void MoveNext() { if (position < table.Rows.Count) position++; }
        public void MovePrevious() { if (position > 0) position--; }
        /// <summary>
        /// Each read returns a new Command that has no members, so nothing can be set or run
        /// through it; in the DI API, Recordset.Command is a working command object.
        /// </summary>
        public Command Command { get { return new Command(); } }

        public Fields Fields
        {
            get
            {
                var list = new List<Field>();
                foreach (DataColumn col in table.Columns) list.Add(new Field(this, col));
                return new Fields(list);
            }
        }

        internal object CurrentValue(DataColumn col)
        {
            if (position >= table.Rows.Count) return Field.Plain(DBNull.Value, col.DataType);
            return Field.Plain(table.Rows[position][col], col.DataType);
        }

        internal void SetCurrentValue(DataColumn col, object value)
        {
            if (position < table.Rows.Count) table.Rows[position][col] = value ?? DBNull.Value;
        }

        /// <summary>The rows as XML: one row element a row, one element a field, dates as yyyyMMdd.</summary>
        public string GetAsXML()
        {
            var sb = new StringBuilder();
            using (var w = XmlWriter.Create(sb, new XmlWriterSettings { OmitXmlDeclaration = true }))
            {
                w.WriteStartElement("Recordset");
                w.WriteStartElement("Rows");
                foreach (DataRow row in table.Rows)
                {
                    w.WriteStartElement("row");
                    foreach (DataColumn col in table.Columns)
                        w.WriteElementString(XmlConvert.EncodeLocalName(col.ColumnName), Text(Field.Plain(row[col], col.DataType)));
                    w.WriteEndElement();
                }
                w.WriteEndElement();
                w.WriteEndElement();
            }
            return sb.ToString();
        }

        public string GetFixedXML(RecordsetXMLModeEnum xmlMode)
        {
            return xmlMode == RecordsetXMLModeEnum.rxmDataAndSchema ? "<BOM>" + GetFixedSchema() + GetAsXML() + "</BOM>" : GetAsXML();
        }

        public string GetFixedSchema()
        {
            var sb = new StringBuilder("<Columns>");
            foreach (DataColumn col in table.Columns)
                sb.Append("<Column Name=\"").Append(SecurityElementEscape(col.ColumnName)).Append("\" Type=\"").Append(Field.TypeOf(col.DataType)).Append("\"/>");
            return sb.Append("</Columns>").ToString();
        }

        public void SaveToFile(string FileName) { File.WriteAllText(FileName, GetFixedXML(RecordsetXMLModeEnum.rxmDataAndSchema)); }

        public void SaveXML(ref string FileName) { File.WriteAllText(FileName, GetAsXML()); }

        private static string Text(object value)
        {
            if (value is DateTime) return ((DateTime)value).ToString("yyyyMMdd", CultureInfo.InvariantCulture);
            return Convert.ToString(value, CultureInfo.InvariantCulture);
        }

        private static string SecurityElementEscape(string s) { return System.Security.SecurityElement.Escape(s); }
    }

    /// <summary>Declared by the callers as a type only.</summary>
    public class Command
    {
    }

    public class Fields : IFields
    {
        private readonly List<Field> fields;

        internal Fields(List<Field> fields) { this.fields = fields; }

        public int Count { get { return fields.Count; } }

        public Field Item(object Index)
        {
            if (Index is string)
            {
                foreach (var f in fields)
                    if (string.Equals(f.Name, (string)Index, StringComparison.OrdinalIgnoreCase)) return f;
                throw new ArgumentException("Field '" + Index + "' not found.");
            }
            int i = Convert.ToInt32(Index);
            if (i < 0 || i >= fields.Count) throw new ArgumentOutOfRangeException("Index", "Field index " + i + " out of range.");
            return fields[i];
        }

        public IEnumerator GetEnumerator() { return fields.GetEnumerator(); }
    }

    /// <summary>
    /// One field: of a recordset's current row, of a user table's definition (CUFD), or of a document
    /// line's user fields.
    /// </summary>
    public class Field : IField
    {
        private readonly Recordset recordset;
        private readonly DataColumn column;
        private object value;

        internal Field(Recordset recordset, DataColumn column)
        {
            this.recordset = recordset;
            this.column = column;
            Name = column.ColumnName;
            Description = column.ColumnName;
            Type = TypeOf(column.DataType);
            DefaultValue = string.Empty;
            ValidValues = new ValidValues(new List<ValidValue>());
        }

        internal Field(string name, string description, BoFieldTypes type, BoFldSubTypes subType, string defaultValue, ValidValues validValues, object value)
        {
            Name = name;
            Description = description;
            Type = type;
            SubType = subType;
            DefaultValue = defaultValue;
            ValidValues = validValues;
            this.value = value;
        }

        public string Name { get; private set; }
        public string Description { get; private set; }
        public BoFieldTypes Type { get; private set; }
        public BoFldSubTypes SubType { get; private set; }
        public string DefaultValue { get; private set; }
        public ValidValues ValidValues { get; private set; }
        internal bool Changed { get; private set; }

        public dynamic Value
        {
            get { return recordset != null ? recordset.CurrentValue(column) : value; }
            set
            {
                if (recordset != null) recordset.SetCurrentValue(column, value);
                this.value = value;
                Changed = true;
            }
        }

        internal static BoFieldTypes TypeOf(Type t)
        {
            if (t == typeof(int) || t == typeof(long) || t == typeof(short) || t == typeof(byte)) return BoFieldTypes.db_Numeric;
            if (t == typeof(double) || t == typeof(decimal) || t == typeof(float)) return BoFieldTypes.db_Float;
            if (t == typeof(DateTime)) return BoFieldTypes.db_Date;
            return BoFieldTypes.db_Alpha;
        }

        /// <summary>A database value as the DI API hands it out: int, double, DateTime or string; null as 0 or "".</summary>
        internal static object Plain(object v, Type columnType)
        {
            if (v == null || v is DBNull)
            {
                switch (TypeOf(columnType))
                {
                    case BoFieldTypes.db_Numeric: return 0;
                    case BoFieldTypes.db_Float: return 0.0;
                    case BoFieldTypes.db_Date: return new DateTime(1899, 12, 30);
                    default: return string.Empty;
                }
            }
            if (v is long)
            {
                long l = (long)v;
                return l >= int.MinValue && l <= int.MaxValue ? (object)(int)l : (double)l;
            }
            if (v is short || v is byte) return Convert.ToInt32(v);
            if (v is decimal || v is float) return Convert.ToDouble(v);
            if (v is byte[]) return Encoding.UTF8.GetString((byte[])v);
            return v;
        }
    }

    public class ValidValues
    {
        private readonly List<ValidValue> values;

        internal ValidValues(List<ValidValue> values) { this.values = values; }

        public int Count { get { return values.Count; } }
        public ValidValue Item(object Index) { return values[Convert.ToInt32(Index)]; }
    }

    public class ValidValue
    {
        internal ValidValue(string value, string description)
        {
            Value = value;
            Description = description;
        }

        public string Value { get; private set; }
        public string Description { get; private set; }
    }
}
