// Stand-in for the company database server (SQL Server) and its ADO.NET client: a connection to
// a SQLite file (Mono.Data.Sqlite over Debian's libsqlite3) that runs the code's T-SQL (see TSql.cs).
// Connection string: Data Source=<file> (environment variables expanded, a relative path taken from
// the program's folder); the other keys of a SQL Server connection string are ignored. With no Data
// Source, the file named by appSetting CompanyDatabase. A new (empty) file gets the ERP's own tables
// of ErpTables.sql.
using System;
using System.Configuration;
using System.Data;
using System.Data.Common;
using System.IO;
using Mono.Data.Sqlite;

namespace SqlServer
{
    public sealed class SqlServerFactory : DbProviderFactory
    {
        public static readonly SqlServerFactory Instance = new SqlServerFactory();

        public override DbConnection CreateConnection() { return new SqlServerConnection(); }
        public override DbCommand CreateCommand() { return new SqlServerCommand(); }
        /// <summary>
        /// SqlClientFactory gives SqlParameter and SqlConnectionStringBuilder; this factory gives
        /// SqliteParameter and a plain DbConnectionStringBuilder.
        /// </summary>
        public override DbParameter CreateParameter() { return new SqliteParameter(); }
        public override DbConnectionStringBuilder CreateConnectionStringBuilder() { return new DbConnectionStringBuilder(); }
    }

    public class SqlServerConnection : DbConnection
    {
        private SqliteConnection inner;
        private string file;

        static SqlServerConnection()
        {
            TSqlFunctions.Register();
        }

        public SqlServerConnection() { }

        public SqlServerConnection(string connectionString) { ConnectionString = connectionString; }

        public override string ConnectionString { get; set; }
        /// <summary>
        /// Database is the file's name without extension, where SqlConnection gives the server's
        /// current database.
        /// </summary>
        public override string Database { get { return Path.GetFileNameWithoutExtension(DataSource); } }
        public override string DataSource { get { return file ?? DatabaseFile(ConnectionString); } }
        public override string ServerVersion { get { return inner == null ? string.Empty : inner.ServerVersion; } }
        public override ConnectionState State { get { return inner == null ? ConnectionState.Closed : inner.State; } }

        internal SqliteConnection Inner { get { return inner; } }
        internal SqlServerTransaction Transaction { get; set; }

        public override void ChangeDatabase(string databaseName)
        {
            // SqlConnection switches to another database on the same server; here it always
            // throws.
            throw new NotSupportedException("The stand-in serves one database file.");
        }

        public override void Open()
        {
            file = DatabaseFile(ConnectionString);
            // WAL: a reader, or a transaction that only read, does not hold up a writer.
            inner = new SqliteConnection("Data Source=" + file + ";Journal Mode=Wal");
            inner.Open();
            Execute("PRAGMA busy_timeout = 30000");
            using (var cmd = new SqliteCommand("SELECT COUNT(*) FROM sqlite_master", inner))
            {
                if (Convert.ToInt32(cmd.ExecuteScalar()) > 0) return;
            }
            using (var sql = new StreamReader(typeof(SqlServerConnection).Assembly.GetManifestResourceStream("SqlServer.ErpTables.sql")))
                Execute(sql.ReadToEnd());
        }

        public override void Close()
        {
            if (Transaction != null) Transaction.Rollback();
            if (inner != null) inner.Dispose();
            inner = null;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing) Close();
            base.Dispose(disposing);
        }

        protected override DbTransaction BeginDbTransaction(IsolationLevel isolationLevel)
        {
            if (Transaction != null) throw new InvalidOperationException("SqlConnection does not support parallel transactions.");
            // The isolation level is only recorded; SqlConnection applies it to the transaction on
            // the server.
            Execute("BEGIN");
            return Transaction = new SqlServerTransaction(this, isolationLevel);
        }

        protected override DbCommand CreateDbCommand()
        {
            return new SqlServerCommand { Connection = this };
        }

        internal void Execute(string sql)
        {
            using (var cmd = new SqliteCommand(sql, inner)) cmd.ExecuteNonQuery();
        }

        private static string DatabaseFile(string connectionString)
        {
            var builder = new DbConnectionStringBuilder { ConnectionString = connectionString ?? string.Empty };
            object value;
            string name = builder.TryGetValue("Data Source", out value) ? Convert.ToString(value) : ConfigurationManager.AppSettings["CompanyDatabase"];
            if (string.IsNullOrEmpty(name)) throw new InvalidOperationException("No database file: give Data Source or appSetting CompanyDatabase.");
            name = Environment.ExpandEnvironmentVariables(name);
            return Path.IsPathRooted(name) ? name : Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name));
        }
    }

    public class SqlServerTransaction : DbTransaction
    {
        private readonly SqlServerConnection connection;
        private readonly IsolationLevel level;

        internal SqlServerTransaction(SqlServerConnection connection, IsolationLevel level)
        {
            this.connection = connection;
            this.level = level;
        }

        public override IsolationLevel IsolationLevel { get { return level; } }
        protected override DbConnection DbConnection { get { return connection; } }

        public override void Commit() { End("COMMIT"); }
        public override void Rollback() { End("ROLLBACK"); }

        protected override void Dispose(bool disposing)
        {
            if (disposing && connection.Transaction == this) Rollback();
            base.Dispose(disposing);
        }

        private void End(string sql)
        {
            if (connection.Transaction != this) throw new InvalidOperationException("This SqlTransaction has completed; it is no longer usable.");
            connection.Execute(sql);
            connection.Transaction = null;
        }
    }
}
