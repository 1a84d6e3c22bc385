// Stand-in for the ERP's data API (DI API): the company connection. It runs all its SQL on the company
// database (stubs/SqlServer: the file named by appSetting CompanyDatabase). A company connects only
// through the running client's login context (GetContextCookie -> client's GetConnectionContext ->
// SetSboLoginContext -> Connect). A direct Connect with user and password needs the licence server,
// which cannot be had: the licence-server stand-in refuses it, always.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.IO;
using System.Runtime.CompilerServices;
using SqlServer;

[assembly: InternalsVisibleTo("SAPbouiCOM")]

namespace SAPbobsCOM
{
    public class Company : ICompany
    {
        internal const int LicenceServerRefused = -4000;
        private string cookie;
        private string contextUser;
        private SqlServerConnection connection;
        private DbTransaction transaction;
        private int lastErrorCode;
        private string lastErrorDescription = string.Empty;
        private string newObjectKey = string.Empty;
        private int userSignature;

        public string Server { get; set; }
        public string CompanyDB { get; set; }
        public string DbUserName { get; set; }
        public string DbPassword { get; set; }
        public string UserName { get; set; }
        public string Password { get; set; }
        public string LicenseServer { get; set; }
        public bool UseTrusted { get; set; }
        public BoDataServerTypes DbServerType { get; set; }
        public BoSuppLangs language { get; set; }

        public bool Connected { get { return connection != null; } }
        public int UserSignature { get { return userSignature; } }
        /// <summary>
        /// The DI API gives the company's name here; this stub gives the database file's name
        /// without extension, the same value Connect puts in CompanyDB.
        /// </summary>
        public string CompanyName { get { return Connected ? Path.GetFileNameWithoutExtension(connection.DataSource) : string.Empty; } }
        /// <summary>The company database's file (the client's report logon).</summary>
        internal string DatabaseFile { get { return Open().DataSource; } }

        public string GetContextCookie()
        {
            cookie = LoginContexts.NewCookie();
            return cookie;
        }

        public int SetSboLoginContext(string strContext)
        {
            contextUser = LoginContexts.Redeem(strContext, cookie);
            if (contextUser == null) return SetError(-1, "Invalid login context: it was not issued by the client for this company's cookie.");
            return SetError(0, string.Empty);
        }

        public int Connect()
        {
            if (contextUser == null)
                return SetError(LicenceServerRefused, "Connection to the licence server '" + LicenseServer + "' failed: the licence server cannot be reached (licence-server stand-in), so a logon with user and password is refused.");
            if (connection != null) return SetError(0, string.Empty);
            try
            {
                var c = new SqlServerConnection(string.Empty);
                c.Open();
                connection = c;
                UserName = contextUser;
                CompanyDB = Path.GetFileNameWithoutExtension(c.DataSource);
                var rows = Query("SELECT USERID FROM OUSR WHERE USER_CODE = @p0", contextUser);
                userSignature = rows.Rows.Count > 0 ? Convert.ToInt32(rows.Rows[0][0]) : 0;
                return SetError(0, string.Empty);
            }
            catch (Exception ex)
            {
                connection = null;
                return SetError(-1, ex.Message);
            }
        }

        public void Disconnect()
        {
            if (connection != null) connection.Close();
            connection = null;
            transaction = null;
        }

        /// <summary>The databases the server holds: the stand-in's server holds the one company database.</summary>
        public Recordset GetCompanyList()
        {
            var table = new DataTable();
            table.Columns.Add("dbName", typeof(string));
            table.Columns.Add("cmpName", typeof(string));
            using (var c = new SqlServerConnection(string.Empty))
            {
                string name = Path.GetFileNameWithoutExtension(c.DataSource);
                // Both columns hold the file name, while the DI API's cmpName holds the company's
                // display name rather than its database name.
                table.Rows.Add(name, name);
            }
            SetError(0, string.Empty);
            return new Recordset(this, table);
        }

        public dynamic GetBusinessObject(BoObjectTypes Object)
        {
            switch (Object)
            {
                case BoObjectTypes.BoRecordset: return new Recordset(this);
                case BoObjectTypes.oUserTables: return new UserTablesMD(this);
                case BoObjectTypes.oUserFields: return new UserFieldsMD(this);
                case BoObjectTypes.oUserObjectsMD: return new UserObjectsMD(this);
                case BoObjectTypes.oOrders: return new Documents(this, "ORDR", "RDR1", 17);
                case BoObjectTypes.oPurchaseOrders: return new Documents(this, "OPOR", "POR1", 22);
                case BoObjectTypes.oDeliveryNotes: return new Documents(this, "ODLN", "DLN1", 15);
                case BoObjectTypes.oDrafts: return new Documents(this, "ODRF", "DRF1", 112);
                case BoObjectTypes.oMessages: return new Messages(this);
            }
            // Object types other than the nine above throw here, where the DI API returns the
            // matching business object.
            throw new NotSupportedException("Business object " + Object + " is not offered by the DI stand-in.");
        }

        public CompanyService GetCompanyService() { return new CompanyService(this); }

        public UserTables UserTables { get { return new UserTables(this); } }

        public void StartTransaction()
        {
            if (transaction != null) throw new InvalidOperationException("A transaction is already open.");
            transaction = Open().BeginTransaction();
        }

        public void EndTransaction(BoWfTransOpt endType)
        {
            if (transaction == null) throw new InvalidOperationException("No transaction is open.");
            var t = transaction;
            transaction = null;
            if (endType == BoWfTransOpt.wf_Commit) t.Commit(); else t.Rollback();
        }

        public bool InTransaction { get { return transaction != null; } }

        public void GetLastError(out int errCode, out string errMsg)
        {
            errCode = lastErrorCode;
            errMsg = lastErrorDescription;
        }

        public string GetLastErrorDescription() { return lastErrorDescription; }
        public int GetLastErrorCode() { return lastErrorCode; }
        public string GetNewObjectKey() { return newObjectKey; }

        internal int SetError(int code, string description)
        {
            lastErrorCode = code;
            lastErrorDescription = description;
            return code;
        }

        internal void SetNewObjectKey(string key) { newObjectKey = key; }

        private SqlServerConnection Open()
        {
            if (connection == null) throw new InvalidOperationException("The company is not connected.");
            return connection;
        }

        /// <summary>Runs one statement with @p0, @p1... bound to args; the rows of its first result set.</summary>
        internal DataTable Query(string sql, params object[] args)
        {
            using (var cmd = Command(sql, args))
            using (var reader = cmd.ExecuteReader())
            {
                var table = new DataTable();
                table.Load(reader);
                return table;
            }
        }

        internal int Execute(string sql, params object[] args)
        {
            using (var cmd = Command(sql, args)) return cmd.ExecuteNonQuery();
        }

        private DbCommand Command(string sql, object[] args)
        {
            var cmd = Open().CreateCommand();
            cmd.CommandText = sql;
            cmd.Transaction = transaction;
            for (int i = 0; i < args.Length; i++)
            {
                var p = cmd.CreateParameter();
                p.ParameterName = "@p" + i;
                p.Value = args[i] ?? DBNull.Value;
                cmd.Parameters.Add(p);
            }
            return cmd;
        }

        /// <summary>Runs a group of statements at once: in the open transaction, or in one of its own.</summary>
        internal void Atomically(Action work)
        {
            if (transaction != null) { work(); return; }
            transaction = Open().BeginTransaction();
            try
            {
                work();
                transaction.Commit();
            }
            catch
            {
                transaction.Rollback();
                throw;
            }
            finally
            {
                transaction = null;
            }
        }
    }

    public class CompanyClass : Company
    {
    }

    /// <summary>
    /// The client's side of the login handshake: cookies handed out by companies, and the contexts the
    /// running client issues for them (SAPbouiCOM.Company.GetConnectionContext).
    /// </summary>
    internal static class LoginContexts
    {
        private static readonly HashSet<string> cookies = new HashSet<string>();
        private static readonly Dictionary<string, KeyValuePair<string, string>> contexts = new Dictionary<string, KeyValuePair<string, string>>();

        internal static string NewCookie()
        {
            lock (cookies)
            {
                string c = Guid.NewGuid().ToString("N");
                cookies.Add(c);
                return c;
            }
        }

        /// <summary>Issued by the client for a cookie a company handed out; null for an unknown cookie.</summary>
        internal static string Issue(string cookie, string user)
        {
            lock (cookies)
            {
                if (cookie == null || !cookies.Contains(cookie)) return null;
                string context = Guid.NewGuid().ToString("N");
                contexts[context] = new KeyValuePair<string, string>(cookie, user);
                return context;
            }
        }

        /// <summary>The client's user when the context was issued for this cookie, else null.</summary>
        internal static string Redeem(string context, string cookie)
        {
            lock (cookies)
            {
                KeyValuePair<string, string> entry;
                if (context == null || !contexts.TryGetValue(context, out entry) || entry.Key != cookie) return null;
                return entry.Value;
            }
        }
    }
}
