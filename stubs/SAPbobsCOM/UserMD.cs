// Stand-in for the ERP's data API (DI API): the metadata objects that create user tables, user fields
// and user-defined objects (UDOs) in the company database and register them in OUTB (tables), CUFD
// and UFD1 (fields and their valid values), OUDO and UDO1 (objects and their child tables) and ONNM
// (an object's numbering). Also UserTables, which reads a user table's fields back from CUFD/UFD1.
using System;
using System.Collections.Generic;
using System.Data;

namespace SAPbobsCOM
{
    public class UserTablesMD
    {
        private readonly Company company;

        internal UserTablesMD(Company company)
        {
            this.company = company;
            TableDescription = string.Empty;
        }

        public string TableName { get; set; }
        public string TableDescription { get; set; }
        public BoUTBTableType TableType { get; set; }

        public bool GetByKey(string TableName)
        {
            var rows = company.Query("SELECT TableName, Descr, ObjectType FROM OUTB WHERE TableName = @p0", TableName);
            if (rows.Rows.Count == 0) return false;
            this.TableName = Convert.ToString(rows.Rows[0][0]);
            TableDescription = Convert.ToString(rows.Rows[0][1]);
            TableType = (BoUTBTableType)Convert.ToInt32(rows.Rows[0][2]);
            return true;
        }

        public int Add()
        {
            try
            {
                if (string.IsNullOrEmpty(TableName) || TableName.Length > 30 || TableName.Contains("]") || TableName.Contains("@"))
                    return company.SetError(-1, "Invalid table name '" + TableName + "'.");
                if (company.Query("SELECT TableName FROM OUTB WHERE TableName = @p0", TableName).Rows.Count > 0)
                    return company.SetError(-10, "Table '" + TableName + "' already exists.");
                company.Atomically(() =>
                {
                    company.Execute("CREATE TABLE [@" + TableName + "] (" + SystemColumns(TableType) + ")");
                    company.Execute("INSERT INTO OUTB (TableName, Descr, ObjectType) VALUES (@p0, @p1, @p2)", TableName, TableDescription, (int)TableType);
                });
                company.SetNewObjectKey(TableName);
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
                if (company.Execute("UPDATE OUTB SET Descr = @p1, ObjectType = @p2 WHERE TableName = @p0", TableName, TableDescription, (int)TableType) == 0)
                    return company.SetError(-20, "Table '" + TableName + "' not found.");
                return company.SetError(0, string.Empty);
            }
            catch (Exception ex)
            {
                return company.SetError(-1, ex.Message);
            }
        }

        /// <summary>The columns every user table of a type has.</summary>
        private static string SystemColumns(BoUTBTableType type)
        {
            const string objectColumns = "Object NVARCHAR(20), LogInst INT, UserSign INT, CreateDate DATETIME, CreateTime INT, UpdateDate DATETIME, UpdateTime INT";
            switch (type)
            {
                case BoUTBTableType.bott_Document:
                    return "DocEntry INT NOT NULL PRIMARY KEY, DocNum INT, Period INT, Instance INT, Series INT, Handwrtten CHAR(1) DEFAULT 'N', Canceled CHAR(1) DEFAULT 'N', Status CHAR(1) DEFAULT 'O', Transfered CHAR(1) DEFAULT 'N', DataSource CHAR(1), Creator NVARCHAR(8), Remark NTEXT, " + objectColumns;
                case BoUTBTableType.bott_DocumentLines:
                    return "DocEntry INT NOT NULL, LineId INT NOT NULL, VisOrder INT, " + objectColumns + ", PRIMARY KEY (DocEntry, LineId)";
                case BoUTBTableType.bott_MasterData:
                    return "Code NVARCHAR(50) NOT NULL PRIMARY KEY, Name NVARCHAR(100), DocEntry INT, Canceled CHAR(1) DEFAULT 'N', Transfered CHAR(1) DEFAULT 'N', DataSource CHAR(1), " + objectColumns;
                case BoUTBTableType.bott_MasterDataLines:
                    return "Code NVARCHAR(50) NOT NULL, LineId INT NOT NULL, VisOrder INT, " + objectColumns + ", PRIMARY KEY (Code, LineId)";
                default:
                    return "Code NVARCHAR(50) NOT NULL PRIMARY KEY, Name NVARCHAR(100)";
            }
        }
    }

    public class UserFieldsMD
    {
        private readonly Company company;

        internal UserFieldsMD(Company company)
        {
            this.company = company;
            ValidValues = new ValidValuesMD();
            Description = string.Empty;
            DefaultValue = string.Empty;
            LinkedTable = string.Empty;
            EditSize = 10;
        }

        public string TableName { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        public BoFieldTypes Type { get; set; }
        public BoFldSubTypes SubType { get; set; }
        public int EditSize { get; set; }
        public string DefaultValue { get; set; }
        public string LinkedTable { get; set; }
        public ValidValuesMD ValidValues { get; private set; }

        /// <summary>Finds the field by its table and field number in CUFD.</summary>
        public bool GetByKey(string TableName, int FieldID)
        {
            var rows = company.Query("SELECT AliasID, Descr, TypeID, SizeID, EditType, Dflt, RTable FROM CUFD WHERE TableID = @p0 AND FieldID = @p1", TableName, FieldID);
            if (rows.Rows.Count == 0) return false;
            var r = rows.Rows[0];
            this.TableName = TableName;
            Name = Convert.ToString(r[0]);
            Description = Convert.ToString(r[1]);
            Type = UserTables.FieldType(Convert.ToString(r[2]));
            EditSize = r[3] is DBNull ? 0 : Convert.ToInt32(r[3]);
            SubType = r[4] is DBNull ? BoFldSubTypes.st_None : (BoFldSubTypes)Convert.ToInt32(r[4]);
            DefaultValue = Convert.ToString(r[5]);
            LinkedTable = Convert.ToString(r[6]);
            return true;
        }

        /// <summary>Adds the column U_Name to the table and registers it in CUFD, its valid values in UFD1.</summary>
        public int Add()
        {
            try
            {
                if (string.IsNullOrEmpty(TableName) || string.IsNullOrEmpty(Name) || Name.Length > 18 || Name.Contains("]"))
                    return company.SetError(-1, "Invalid field '" + Name + "' of table '" + TableName + "'.");
                if (TableName.StartsWith("@") && company.Query("SELECT TableName FROM OUTB WHERE TableName = @p0", TableName.Substring(1)).Rows.Count == 0)
                    return company.SetError(-20, "Table '" + TableName + "' not found.");
                if (company.Query("SELECT FieldID FROM CUFD WHERE TableID = @p0 AND AliasID = @p1", TableName, Name).Rows.Count > 0)
                    return company.SetError(-10, "Field '" + Name + "' of table '" + TableName + "' already exists.");
                company.Atomically(() =>
                {
                    var max = company.Query("SELECT MAX(FieldID) FROM CUFD WHERE TableID = @p0", TableName);
                    int fieldId = max.Rows.Count == 0 || max.Rows[0][0] is DBNull ? 0 : Convert.ToInt32(max.Rows[0][0]) + 1;
                    company.Execute("ALTER TABLE [" + TableName + "] ADD [U_" + Name + "] " + ColumnType());
                    company.Execute("INSERT INTO CUFD (TableID, FieldID, AliasID, Descr, TypeID, SizeID, EditType, Dflt, RTable) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)",
                        TableName, fieldId, Name, Description, UserTables.TypeID(Type), EditSize, (int)SubType, DefaultValue, LinkedTable);
                    int index = 0;
                    foreach (var v in ValidValues.Lines)
                        company.Execute("INSERT INTO UFD1 (TableID, FieldID, IndexID, FldValue, Descr) VALUES (@p0, @p1, @p2, @p3, @p4)", TableName, fieldId, index++, v.Key, v.Value);
                });
                company.SetNewObjectKey(TableName + "\t" + Name);
                return company.SetError(0, string.Empty);
            }
            catch (Exception ex)
            {
                return company.SetError(-1, ex.Message);
            }
        }

        private string ColumnType()
        {
            switch (Type)
            {
                case BoFieldTypes.db_Memo: return "NTEXT";
                case BoFieldTypes.db_Numeric: return "INT";
                case BoFieldTypes.db_Float: return "NUMERIC(19,6)";
                case BoFieldTypes.db_Date: return SubType == BoFldSubTypes.st_Time ? "INT" : "DATETIME";
                default: return "NVARCHAR(" + Math.Max(EditSize, 1) + ")";
            }
        }
    }

    /// <summary>The valid values of a new field: set Value and Description, then Add for each.</summary>
    public class ValidValuesMD
    {
        internal readonly List<KeyValuePair<string, string>> Lines = new List<KeyValuePair<string, string>>();

        public string Value { get; set; }
        public string Description { get; set; }

        public void Add()
        {
            Lines.Add(new KeyValuePair<string, string>(Value, Description));
            Value = null;
            Description = null;
        }
    }

    public class UserObjectsMD
    {
        private readonly Company company;

        internal UserObjectsMD(Company company)
        {
            this.company = company;
            ChildTables = new UserObjectMD_ChildTables();
            FindColumns = new UserObjectMD_FindColumns();
            FormColumns = new UserObjectMD_FormColumns();
        }

        public string Code { get; set; }
        public string Name { get; set; }
        public string TableName { get; set; }
        public string LogTableName { get; set; }
        public BoUDOObjType ObjectType { get; set; }
        public BoYesNoEnum ManageSeries { get; set; }
        public BoYesNoEnum CanCancel { get; set; }
        public BoYesNoEnum CanClose { get; set; }
        public BoYesNoEnum CanCreateDefaultForm { get; set; }
        public BoYesNoEnum CanDelete { get; set; }
        public BoYesNoEnum CanFind { get; set; }
        public BoYesNoEnum CanLog { get; set; }
        public BoYesNoEnum CanYearTransfer { get; set; }
        public UserObjectMD_ChildTables ChildTables { get; private set; }
        public UserObjectMD_FindColumns FindColumns { get; private set; }
        public UserObjectMD_FormColumns FormColumns { get; private set; }

        /// <summary>
        /// Only the code, name, main table, type and child table names are read back; child log
        /// table names come back empty and every other property keeps what it held before, whereas
        /// the DI API's GetByKey loads the whole stored definition.
        /// </summary>
        public bool GetByKey(string Code)
        {
            var rows = company.Query("SELECT Code, Name, TableName, TYPE FROM OUDO WHERE Code = @p0", Code);
            if (rows.Rows.Count == 0) return false;
            this.Code = Convert.ToString(rows.Rows[0][0]);
            Name = Convert.ToString(rows.Rows[0][1]);
            TableName = Convert.ToString(rows.Rows[0][2]);
            ObjectType = (BoUDOObjType)Convert.ToInt32(rows.Rows[0][3]);
            ChildTables = new UserObjectMD_ChildTables();
            foreach (DataRow r in company.Query("SELECT TableName FROM UDO1 WHERE Code = @p0", Code).Rows)
                ChildTables.Lines.Add(new KeyValuePair<string, string>(Convert.ToString(r[0]), string.Empty));
            return true;
        }

        /// <summary>Registers the object in OUDO, its child tables in UDO1 and its numbering in ONNM.</summary>
        public int Add()
        {
            try
            {
                if (string.IsNullOrEmpty(Code)) return company.SetError(-1, "The object has no code.");
                if (company.Query("SELECT Code FROM OUDO WHERE Code = @p0", Code).Rows.Count > 0)
                    return company.SetError(-10, "Object '" + Code + "' already exists.");
                var tables = new List<string> { TableName };
                foreach (var child in ChildTables.Lines) tables.Add(child.Key);
                foreach (var table in tables)
                    if (company.Query("SELECT TableName FROM OUTB WHERE TableName = @p0", table).Rows.Count == 0)
                        return company.SetError(-20, "Table '" + table + "' of object '" + Code + "' not found.");
                company.Atomically(() =>
                {
                    // Only the code, name, main table, type and child table names are stored;
                    // LogTableName, ManageSeries, the Can flags, the child log tables and the find
                    // and form columns reach no table here, whereas the DI API registers them with
                    // the object.
                    company.Execute("INSERT INTO OUDO (Code, Name, TableName, TYPE) VALUES (@p0, @p1, @p2, @p3)", Code, Name, TableName, ((int)ObjectType).ToString());
                    foreach (var child in ChildTables.Lines)
                        company.Execute("INSERT INTO UDO1 (Code, TableName) VALUES (@p0, @p1)", Code, child.Key);
                    if (company.Query("SELECT ObjectCode FROM ONNM WHERE ObjectCode = @p0", Code).Rows.Count == 0)
                        company.Execute("INSERT INTO ONNM (ObjectCode, AutoKey) VALUES (@p0, 1)", Code);
                });
                company.SetNewObjectKey(Code);
                return company.SetError(0, string.Empty);
            }
            catch (Exception ex)
            {
                return company.SetError(-1, ex.Message);
            }
        }
    }

    /// <summary>Lines of a new object's definition: set the fields, then Add for each; or read with SetCurrentLine.</summary>
    public class UserObjectMD_ChildTables
    {
        internal readonly List<KeyValuePair<string, string>> Lines = new List<KeyValuePair<string, string>>();
        private int current = -1;
        private string tableName, logTableName;

        public string TableName
        {
            get { return current >= 0 ? Lines[current].Key : tableName ?? string.Empty; }
            set { tableName = value; }
        }

        public string LogTableName
        {
            get { return current >= 0 ? Lines[current].Value : logTableName ?? string.Empty; }
            set { logTableName = value; }
        }

        public int Count { get { return Lines.Count; } }

        public void SetCurrentLine(int LineNum)
        {
            if (LineNum < 0 || LineNum >= Lines.Count) throw new ArgumentOutOfRangeException("LineNum");
            current = LineNum;
        }

        public void Add()
        {
            Lines.Add(new KeyValuePair<string, string>(tableName, logTableName));
            tableName = logTableName = null;
            current = -1;
        }
    }

    public class UserObjectMD_FindColumns
    {
        internal readonly List<KeyValuePair<string, string>> Lines = new List<KeyValuePair<string, string>>();

        public string ColumnAlias { get; set; }
        public string ColumnDescription { get; set; }

        public void Add()
        {
            Lines.Add(new KeyValuePair<string, string>(ColumnAlias, ColumnDescription));
            ColumnAlias = ColumnDescription = null;
        }
    }

    public class UserObjectMD_FormColumns
    {
        internal readonly List<KeyValuePair<string, string>> Lines = new List<KeyValuePair<string, string>>();

        public string FormColumnAlias { get; set; }
        public string FormColumnDescription { get; set; }

        public void Add()
        {
            Lines.Add(new KeyValuePair<string, string>(FormColumnAlias, FormColumnDescription));
            FormColumnAlias = FormColumnDescription = null;
        }
    }

    /// <summary>The company's user tables by name (without "@").</summary>
    public class UserTables
    {
        private readonly Company company;

        internal UserTables(Company company) { this.company = company; }

        public UserTable Item(object Index)
        {
            string name = Convert.ToString(Index);
            if (company.Query("SELECT TableName FROM OUTB WHERE TableName = @p0", name).Rows.Count == 0)
                throw new ArgumentException("User table '" + name + "' not found.");
            return new UserTable(new UserFields(Definitions(company, "@" + name)));
        }

        /// <summary>The user fields of a table as CUFD and UFD1 define them, in field order.</summary>
        internal static Fields Definitions(Company company, string tableId)
        {
            var list = new List<Field>();
            foreach (DataRow r in company.Query("SELECT FieldID, AliasID, Descr, TypeID, EditType, Dflt FROM CUFD WHERE TableID = @p0 ORDER BY FieldID", tableId).Rows)
            {
                var values = new List<ValidValue>();
                foreach (DataRow v in company.Query("SELECT FldValue, Descr FROM UFD1 WHERE TableID = @p0 AND FieldID = @p1 ORDER BY IndexID", tableId, r[0]).Rows)
                    values.Add(new ValidValue(Convert.ToString(v[0]), Convert.ToString(v[1])));
                var subType = r[4] is DBNull ? BoFldSubTypes.st_None : (BoFldSubTypes)Convert.ToInt32(r[4]);
                list.Add(new Field("U_" + r[1], Convert.ToString(r[2]), FieldType(Convert.ToString(r[3])), subType, Convert.ToString(r[5]), new ValidValues(values), null));
            }
            return new Fields(list);
        }

        internal static string TypeID(BoFieldTypes type)
        {
            switch (type)
            {
                case BoFieldTypes.db_Memo: return "M";
                case BoFieldTypes.db_Numeric: return "N";
                case BoFieldTypes.db_Date: return "D";
                case BoFieldTypes.db_Float: return "B";
                default: return "A";
            }
        }

        internal static BoFieldTypes FieldType(string typeId)
        {
            switch (typeId)
            {
                case "M": return BoFieldTypes.db_Memo;
                case "N": return BoFieldTypes.db_Numeric;
                case "D": return BoFieldTypes.db_Date;
                case "B": return BoFieldTypes.db_Float;
                default: return BoFieldTypes.db_Alpha;
            }
        }
    }

    /// <summary>
    /// This UserTable only gives the table's field definitions, with every value null, whereas the
    /// DI API's UserTable is also a record cursor over the table (Code, Name, GetByKey, Add,
    /// Update, Remove) whose fields hold the current record's values.
    /// </summary>
    public class UserTable
    {
        internal UserTable(UserFields userFields) { UserFields = userFields; }

        public UserFields UserFields { get; private set; }
    }

    public class UserFields
    {
        internal UserFields(Fields fields) { Fields = fields; }

        public Fields Fields { get; private set; }
    }
}
