// Stand-in for the ERP's data API (DI API): marketing documents (sales orders ORDR/RDR1, purchase orders
// OPOR/POR1, deliveries ODLN/DLN1, drafts ODRF/DRF1 of the document DocObjectCode names) with their lines.
// A line based on another document's line (BaseType, BaseEntry, BaseLine) takes its item, quantity, price,
// currency and rate from it and closes it (a draft's line does not close it). A line's total is quantity x
// price x rate (no rate: 1); the document's total is the sum of its lines'.
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace SAPbobsCOM
{
    public class Documents
    {
        private readonly Company company;
        private readonly string header, lineTable;
        private readonly int objType;
        private int docEntry;

        internal Documents(Company company, string header, string lineTable, int objType)
        {
            this.company = company;
            this.header = header;
            this.lineTable = lineTable;
            this.objType = objType;
            Lines = new Document_Lines(company, lineTable);
            CardCode = DocCurrency = ShipToCode = string.Empty;
            DocObjectCode = (BoObjectTypes)objType;
        }

        private bool Draft { get { return objType == (int)BoObjectTypes.oDrafts; } }

        public string CardCode { get; set; }
        public DateTime DocDate { get; set; }
        public DateTime DocDueDate { get; set; }
        public string DocCurrency { get; set; }
        public string ShipToCode { get; set; }
        public double DocRate { get; set; }
        /// <summary>The kind of document (a draft: the document it will become).</summary>
        public BoObjectTypes DocObjectCode { get; set; }
        public Document_Lines Lines { get; private set; }

        public bool GetByKey(int DocEntry)
        {
            var rows = company.Query("SELECT * FROM " + header + " WHERE DocEntry = @p0", DocEntry);
            if (rows.Rows.Count == 0) return false;
            var r = rows.Rows[0];
            Func<string, object> get = c => rows.Columns.Contains(c) && !(r[c] is DBNull) ? r[c] : null;
            docEntry = DocEntry;
            CardCode = Convert.ToString(get("CardCode"));
            DocDate = get("DocDate") == null ? default(DateTime) : Convert.ToDateTime(get("DocDate"));
            DocDueDate = get("DocDueDate") == null ? default(DateTime) : Convert.ToDateTime(get("DocDueDate"));
            DocCurrency = Convert.ToString(get("DocCur"));
            ShipToCode = Convert.ToString(get("ShipToCode"));
            DocRate = get("DocRate") == null ? 0 : Convert.ToDouble(get("DocRate"));
            if (get("ObjType") != null) DocObjectCode = (BoObjectTypes)Convert.ToInt32(get("ObjType"));
            Lines = new Document_Lines(company, lineTable);
            Lines.Load(company.Query("SELECT * FROM " + lineTable + " WHERE DocEntry = @p0 ORDER BY LineNum", DocEntry));
            return true;
        }

        public int Add()
        {
            try
            {
                var card = company.Query("SELECT CardName FROM OCRD WHERE CardCode = @p0", CardCode);
                if (card.Rows.Count == 0) return company.SetError(-5002, "Invalid BP code '" + CardCode + "'.");
                var lines = Lines.Filled().ToList();
                if (lines.Count == 0) return company.SetError(-5002, "The document has no lines.");
                int entry = 0;
                company.Atomically(() =>
                {
                    var max = company.Query("SELECT MAX(DocEntry) FROM " + header);
                    entry = max.Rows[0][0] is DBNull ? 1 : Convert.ToInt32(max.Rows[0][0]) + 1;
                    var values = HeaderValues();
                    // DocNum is set equal to DocEntry; the DI API takes DocNum from the document's
                    // numbering series, so the two can differ there.
                    values["DocEntry"] = values["DocNum"] = entry;
                    values["CardName"] = card.Rows[0][0];
                    values["CreateDate"] = DateTime.Today;
                    values["ObjType"] = ((int)DocObjectCode).ToString();
                    values["CurSource"] = "L";
                    var names = values.Keys.Where(Columns(header).Contains).ToList();
                    company.Execute("INSERT INTO " + header + " (" + string.Join(", ", names) + ") VALUES (" + string.Join(", ", names.Select((n, i) => "@p" + i)) + ")", names.Select(n => values[n]).ToArray());
                    int lineNum = 0;
                    foreach (var line in lines) Lines.Insert(line, entry, lineNum++, (int)DocObjectCode, !Draft);
                    Total(entry);
                });
                docEntry = entry;
                company.SetNewObjectKey(entry.ToString());
                return company.SetError(0, string.Empty);
            }
            catch (Exception ex)
            {
                return company.SetError(-1, ex.Message);
            }
        }

        public int Update()
        {
            try
            {
                if (docEntry == 0) return company.SetError(-1, "No document loaded.");
                company.Atomically(() =>
                {
                    var values = HeaderValues();
                    var names = values.Keys.Where(Columns(header).Contains).ToList();
                    company.Execute("UPDATE " + header + " SET " + string.Join(", ", names.Select((n, i) => n + " = @p" + (i + 1))) + " WHERE DocEntry = @p0",
                        new object[] { docEntry }.Concat(names.Select(n => values[n])).ToArray());
                    company.Execute("DELETE FROM " + lineTable + " WHERE DocEntry = @p0", docEntry);
                    foreach (var line in Lines.Filled().ToList()) Lines.Insert(line, docEntry, line.LineNum >= 0 ? line.LineNum : NextLineNum(), (int)DocObjectCode, !Draft);
                    Total(docEntry);
                });
                return company.SetError(0, string.Empty);
            }
            catch (Exception ex)
            {
                return company.SetError(-1, ex.Message);
            }
        }

        public int Cancel()
        {
            try
            {
                if (docEntry == 0) return company.SetError(-1, "No document loaded.");
                company.Execute("UPDATE " + header + " SET CANCELED = 'Y', DocStatus = 'C' WHERE DocEntry = @p0", docEntry);
                return company.SetError(0, string.Empty);
            }
            catch (Exception ex)
            {
                return company.SetError(-1, ex.Message);
            }
        }

        private int NextLineNum()
        {
            return Lines.Filled().Select(l => l.LineNum).DefaultIfEmpty(-1).Max() + 1;
        }

        private static object Date(DateTime d) { return d == default(DateTime) ? (object)null : d; }

        /// <summary>The header's fields the caller sets (a rate of 0: none).</summary>
        private Dictionary<string, object> HeaderValues()
        {
            return new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase)
            {
                { "CardCode", CardCode }, { "DocDate", Date(DocDate) }, { "DocDueDate", Date(DocDueDate) }, { "DocCur", DocCurrency },
                { "DocRate", DocRate == 0 ? (object)null : DocRate }, { "ShipToCode", ShipToCode },
            };
        }

        private HashSet<string> Columns(string table)
        {
            return new HashSet<string>(company.Query("SELECT * FROM " + table + " WHERE 1 = 0").Columns.Cast<DataColumn>().Select(c => c.ColumnName), StringComparer.OrdinalIgnoreCase);
        }

        /// <summary>The document's total: the sum of its lines' totals.</summary>
        private void Total(int entry)
        {
            // DocTotal is the plain sum of line totals, with no tax added, whereas the DI API's
            // DocTotal includes tax.
            company.Execute("UPDATE " + header + " SET DocTotal = (SELECT ISNULL(SUM(LineTotal), 0) FROM " + lineTable + " WHERE DocEntry = @p0) WHERE DocEntry = @p0", entry);
        }
    }

    public class Document_Lines
    {
        private readonly Company company;
        private readonly string table;
        private readonly List<Line> lines = new List<Line>();
        private int current;

        internal class Line
        {
            internal int LineNum = -1;
            internal readonly Dictionary<string, object> Values = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            internal readonly Dictionary<string, Field> UserFields = new Dictionary<string, Field>(StringComparer.OrdinalIgnoreCase);
            internal bool Deleted;
        }

        internal Document_Lines(Company company, string table)
        {
            this.company = company;
            this.table = table;
            lines.Add(new Line());
        }

        internal void Load(DataTable rows)
        {
            lines.Clear();
            foreach (DataRow r in rows.Rows)
            {
                var line = new Line { LineNum = Convert.ToInt32(r["LineNum"]) };
                foreach (DataColumn c in rows.Columns)
                    if (c.ColumnName.StartsWith("U_")) line.UserFields[c.ColumnName] = NewUserField(c.ColumnName, r[c]);
                    else line.Values[c.ColumnName] = r[c] is DBNull ? null : r[c];
                lines.Add(line);
            }
            if (lines.Count == 0) lines.Add(new Line());
            current = 0;
        }

        internal IEnumerable<Line> Filled()
        {
            return lines.Where(l => !l.Deleted && (Get(l, "ItemCode") != null && Convert.ToString(Get(l, "ItemCode")) != "" || Get(l, "BaseEntry") != null));
        }

        public int Count { get { return lines.Count(l => !l.Deleted); } }

        public void SetCurrentLine(int LineNum)
        {
            var visible = lines.Where(l => !l.Deleted).ToList();
            if (LineNum < 0 || LineNum >= visible.Count) throw new ArgumentOutOfRangeException("LineNum");
            current = lines.IndexOf(visible[LineNum]);
        }

        public void Add()
        {
            lines.Add(new Line());
            current = lines.Count - 1;
        }

        public void Delete()
        {
            lines[current].Deleted = true;
            if (Count == 0) lines.Add(new Line());
            current = lines.FindIndex(l => !l.Deleted);
        }

        public string ItemCode { get { return Text("ItemCode"); } set { Set("ItemCode", value); } }
        public double Quantity { get { return Number("Quantity"); } set { Set("Quantity", value); } }
        public string BarCode { get { return Text("CodeBars"); } set { Set("CodeBars", value); } }
        public double UnitPrice { get { return Number("Price"); } set { Set("Price", value); } }
        public double DiscountPercent { get { return Number("DiscPrcnt"); } set { Set("DiscPrcnt", value); } }
        public string Currency { get { return Text("Currency"); } set { Set("Currency", value); } }
        public double Rate { get { return Number("Rate"); } set { Set("Rate", value); } }
        public string FreeText { get { return Text("FreeTxt"); } set { Set("FreeTxt", value); } }
        public string TaxCode { get { return Text("TaxCode"); } set { Set("TaxCode", value); } }
        public string VatGroup { get { return Text("VatGroup"); } set { Set("VatGroup", value); } }
        public string ShipToCode { get { return Text("ShipToCode"); } set { Set("ShipToCode", value); } }
        public DateTime ShipDate { get { var v = Get(lines[current], "ShipDate"); return v == null ? default(DateTime) : Convert.ToDateTime(v); } set { Set("ShipDate", value); } }
        public int BaseType { get { return (int)Number("BaseType"); } set { Set("BaseType", value); } }
        public int BaseEntry { get { return (int)Number("BaseEntry"); } set { Set("BaseEntry", value); } }
        public int BaseLine { get { return (int)Number("BaseLine"); } set { Set("BaseLine", value); } }

        /// <summary>The user fields (U_*) of the current line, as the line table defines them.</summary>
        public UserFields UserFields
        {
            get
            {
                var line = lines[current];
                var list = new List<Field>();
                foreach (Field def in UserTables.Definitions(company, table))
                {
                    Field f;
                    if (!line.UserFields.TryGetValue(def.Name, out f)) line.UserFields[def.Name] = f = NewUserField(def.Name, null);
                    list.Add(f);
                }
                return new UserFields(new Fields(list));
            }
        }

        private Field NewUserField(string name, object value)
        {
            // Every user field reports db_Alpha and no valid values here, whatever type the table
            // defines it with, unlike the DI API.
            return new Field(name, name, BoFieldTypes.db_Alpha, BoFldSubTypes.st_None, string.Empty, new ValidValues(new List<ValidValue>()), value is DBNull ? null : value);
        }

        private static object Get(Line l, string name)
        {
            object v;
            return l.Values.TryGetValue(name, out v) ? v : null;
        }

        private string Text(string name) { return Convert.ToString(Get(lines[current], name)); }
        private double Number(string name) { var v = Get(lines[current], name); return v == null ? 0 : Convert.ToDouble(v); }
        private void Set(string name, object value) { lines[current].Values[name] = value; }

        /// <summary>Writes one line; a line based on another document's line copies it and closes it.</summary>
        internal void Insert(Line line, int docEntry, int lineNum, int objType, bool closeBase)
        {
            var values = new Dictionary<string, object>(line.Values, StringComparer.OrdinalIgnoreCase);
            object baseType = Get(line, "BaseType"), baseEntry = Get(line, "BaseEntry"), baseLine = Get(line, "BaseLine");
            if (baseEntry != null)
            {
                string baseTable = BaseLineTable(Convert.ToInt32(baseType ?? 0));
                var b = company.Query("SELECT ItemCode, Quantity, Price, Currency, Rate FROM " + baseTable + " WHERE DocEntry = @p0 AND LineNum = @p1", baseEntry, baseLine ?? 0);
                if (b.Rows.Count == 0) throw new InvalidOperationException("Base document line " + baseEntry + "/" + (baseLine ?? 0) + " not found.");
                foreach (var col in new[] { "ItemCode", "Quantity", "Price", "Currency", "Rate" })
                    if (!values.ContainsKey(col) || values[col] == null) values[col] = b.Rows[0][col] is DBNull ? null : b.Rows[0][col];
                // The base line is closed whatever quantity is copied; in the DI API a partial
                // copy leaves the base line open for the remaining quantity.
                if (closeBase) company.Execute("UPDATE " + baseTable + " SET LinManClsd = 'Y', TargetType = @p2 WHERE DocEntry = @p0 AND LineNum = @p1", baseEntry, baseLine ?? 0, objType);
            }
            object q, price, rate;
            // DiscountPercent is stored but does not lower the total, while the DI API computes
            // the line total from the price after discount: quantity 2, price 10, rate 0 (taken as
            // 1) and discount 50 give 20 here.
            if (values.TryGetValue("Quantity", out q) && q != null && values.TryGetValue("Price", out price) && price != null)
                values["LineTotal"] = Convert.ToDouble(q) * Convert.ToDouble(price) * (values.TryGetValue("Rate", out rate) && rate != null && Convert.ToDouble(rate) != 0 ? Convert.ToDouble(rate) : 1);
            var columns = new HashSet<string>(company.Query("SELECT * FROM " + table + " WHERE 1 = 0").Columns.Cast<DataColumn>().Select(c => c.ColumnName), StringComparer.OrdinalIgnoreCase);
            values["DocEntry"] = docEntry;
            values["LineNum"] = lineNum;
            if (columns.Contains("VisOrder")) values["VisOrder"] = lineNum;
            if (columns.Contains("ObjType")) values["ObjType"] = objType.ToString();
            // "" in a date user field stores no date
            var dates = new HashSet<string>(UserTables.Definitions(company, table).Cast<Field>().Where(d => d.Type == BoFieldTypes.db_Date).Select(d => d.Name), StringComparer.OrdinalIgnoreCase);
            foreach (var uf in line.UserFields.Values.Where(f => f.Value != null)) { object v = uf.Value; values[uf.Name] = dates.Contains(uf.Name) && v as string == "" ? null : v; }
            var names = values.Keys.Where(columns.Contains).ToList();
            var sql = "INSERT INTO " + table + " (" + string.Join(", ", names) + ") VALUES (" + string.Join(", ", names.Select((n, i) => "@p" + i)) + ")";
            company.Execute(sql, names.Select(n => values[n]).ToArray());
            line.LineNum = lineNum;
        }

        private static string BaseLineTable(int baseType)
        {
            switch (baseType)
            {
                case 17: return "RDR1";
                case 22: return "POR1";
                case 15: return "DLN1";
                case 20: return "PDN1";
            }
            throw new InvalidOperationException("Base type " + baseType + " is not offered by the DI stand-in.");
        }
    }
}
