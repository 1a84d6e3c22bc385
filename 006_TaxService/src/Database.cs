using System;
using System.Configuration;
using System.Data;
using System.Data.Common;

namespace Database
{
    public enum TransactionOptions
    {
        Commit,
        Rollback
    }

    /// <summary>
    /// The company database as the tax service uses it: one connection, at most one transaction.
    /// </summary>
    public interface IDatabase
    {
        IDataReader ExceuteReader(string sql);
        int ExceuteNonQuery(string sql);
        object ExceuteScalar(string sql);
        void BeginTransaction();
        void EndTranscation(TransactionOptions option);
        void CloseConnection();
    }

    public static class DatabaseFactory
    {
        /// <summary>
        /// Opens the connection string "CompanyDatabase" of Web.config with the ADO.NET provider
        /// that its providerName names.
        /// </summary>
        public static IDatabase CreateDatabase()
        {
            ConnectionStringSettings settings = ConfigurationManager.ConnectionStrings["CompanyDatabase"];
            if (settings == null)
                throw new ConfigurationErrorsException("connectionStrings has no entry CompanyDatabase.");
            return new ProviderDatabase(DbProviderFactories.GetFactory(settings.ProviderName), settings.ConnectionString);
        }
    }

    internal sealed class ProviderDatabase : IDatabase
    {
        private readonly DbConnection connection;
        private DbTransaction transaction;

        public ProviderDatabase(DbProviderFactory factory, string connectionString)
        {
            connection = factory.CreateConnection();
            connection.ConnectionString = connectionString;
            connection.Open();
        }

        public IDataReader ExceuteReader(string sql)
        {
            return Command(sql).ExecuteReader();
        }

        public int ExceuteNonQuery(string sql)
        {
            using (DbCommand cmd = Command(sql))
                return cmd.ExecuteNonQuery();
        }

        public object ExceuteScalar(string sql)
        {
            using (DbCommand cmd = Command(sql))
                return cmd.ExecuteScalar();
        }

        public void BeginTransaction()
        {
            transaction = connection.BeginTransaction();
        }

        public void EndTranscation(TransactionOptions option)
        {
            if (transaction == null)
                return;
            if (option == TransactionOptions.Commit)
                transaction.Commit();
            else
                transaction.Rollback();
            transaction = null;
        }

        public void CloseConnection()
        {
            connection.Close();
        }

        private DbCommand Command(string sql)
        {
            DbCommand cmd = connection.CreateCommand();
            cmd.CommandText = sql;
            cmd.Transaction = transaction;
            return cmd;
        }
    }
}
