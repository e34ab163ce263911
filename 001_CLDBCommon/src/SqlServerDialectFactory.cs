using System;
using System.Data;
using System.Data.Common;
using Npgsql;

namespace CLDBCommon
{
    /// <summary>
    /// The ADO.NET provider "CLDBCommon.SqlServerDialect", for code that opens its SQL Server connections through
    /// DbProviderFactories (a connectionStrings entry whose providerName names it, the factory registered under
    /// system.data/DbProviderFactories). The connection string's Initial Catalog (or Database) names the ES
    /// database, reached as a server accessor reaches it (cDBAccessorCreator: the PostgreSQL of server.ini, the
    /// database a schema of ESMasterDB); each command's text passes SqlServerDialect.ToPostgreSql, and a scalar
    /// that PostgreSQL returns as bigint comes back as int when it fits, as SQL Server's count(*) does.
    /// </summary>
    public sealed class SqlServerDialectFactory : DbProviderFactory
    {
        public const string InvariantName = "CLDBCommon.SqlServerDialect";
        public static readonly SqlServerDialectFactory Instance = new SqlServerDialectFactory();

        public override DbConnection CreateConnection() { return new Connection(); }
        public override DbCommand CreateCommand() { return new Command(new NpgsqlCommand()); }
        public override DbParameter CreateParameter() { return new NpgsqlParameter(); }
        public override DbDataAdapter CreateDataAdapter() { return new Adapter(); }

        private sealed class Adapter : DbDataAdapter { }

        private sealed class Connection : DbConnection
        {
            internal readonly NpgsqlConnection Inner = new NpgsqlConnection();
            private string m_connStr = "";

            public override string ConnectionString
            {
                get { return m_connStr; }
                set
                {
                    m_connStr = value ?? "";
                    DbConnectionStringBuilder b = new DbConnectionStringBuilder { ConnectionString = m_connStr };
                    object db, server;
                    if (!b.TryGetValue("Initial Catalog", out db)) b.TryGetValue("Database", out db);
                    b.TryGetValue("Data Source", out server);
                    Inner.ConnectionString = cDBAccessorCreator.ConnString(Convert.ToString(server), 0, Convert.ToString(db), null);
                }
            }
            public override string Database { get { return Inner.Database; } }
            public override string DataSource { get { return Inner.DataSource; } }
            public override string ServerVersion { get { return Inner.ServerVersion; } }
            public override ConnectionState State { get { return Inner.State; } }
            public override void ChangeDatabase(string databaseName) { Inner.ChangeDatabase(databaseName); }
            public override void Open() { Inner.Open(); SqlServerDialect.Install(Inner); }
            public override void Close() { Inner.Close(); }
            protected override DbTransaction BeginDbTransaction(IsolationLevel isolationLevel) { return Inner.BeginTransaction(isolationLevel); }
            protected override DbCommand CreateDbCommand() { return new Command(Inner.CreateCommand()) { Connection = this }; }
            protected override void Dispose(bool disposing) { if (disposing) Inner.Dispose(); base.Dispose(disposing); }
        }

        private sealed class Command : DbCommand
        {
            private readonly NpgsqlCommand m_cmd;
            private DbConnection m_conn;
            private string m_text;

            internal Command(NpgsqlCommand cmd) { m_cmd = cmd; }

            public override string CommandText
            {
                get { return m_text; }
                set { m_text = value; m_cmd.CommandText = value == null ? null : SqlServerDialect.ToPostgreSql(value); }
            }
            public override int CommandTimeout { get { return m_cmd.CommandTimeout; } set { m_cmd.CommandTimeout = value; } }
            public override CommandType CommandType { get { return m_cmd.CommandType; } set { m_cmd.CommandType = value; } }
            public override bool DesignTimeVisible { get { return m_cmd.DesignTimeVisible; } set { m_cmd.DesignTimeVisible = value; } }
            public override UpdateRowSource UpdatedRowSource { get { return m_cmd.UpdatedRowSource; } set { m_cmd.UpdatedRowSource = value; } }
            protected override DbConnection DbConnection
            {
                get { return m_conn; }
                set { m_conn = value; m_cmd.Connection = value == null ? null : ((Connection)value).Inner; }
            }
            protected override DbParameterCollection DbParameterCollection { get { return m_cmd.Parameters; } }
            protected override DbTransaction DbTransaction { get { return m_cmd.Transaction; } set { m_cmd.Transaction = (NpgsqlTransaction)value; } }
            public override void Cancel() { m_cmd.Cancel(); }
            public override void Prepare() { m_cmd.Prepare(); }
            protected override DbParameter CreateDbParameter() { return m_cmd.CreateParameter(); }
            protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior) { return m_cmd.ExecuteReader(behavior); }
            public override int ExecuteNonQuery() { return m_cmd.ExecuteNonQuery(); }
            public override object ExecuteScalar()
            {
                object v = m_cmd.ExecuteScalar();
                return v is long && (long)v >= int.MinValue && (long)v <= int.MaxValue ? (object)(int)(long)v : v;
            }
        }
    }
}
