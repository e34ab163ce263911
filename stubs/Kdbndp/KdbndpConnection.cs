// Stand-in for the Kingbase driver's KdbndpConnection (Kdbndp is not served): the same connection
// string goes to an NpgsqlConnection, and every command runs on PostgreSQL.
using System.Data;
using System.Data.Common;
using Npgsql;

namespace Kdbndp
{
    public class KdbndpConnection : DbConnection
    {
        readonly NpgsqlConnection inner;

        public KdbndpConnection() : this("") { }

        public KdbndpConnection(string connectionString)
        {
            inner = new NpgsqlConnection(connectionString);
        }

        public override string ConnectionString
        {
            get { return inner.ConnectionString; }
            set { inner.ConnectionString = value; }
        }
        public override string Database { get { return inner.Database; } }
        public override string DataSource { get { return inner.DataSource; } }
        public override string ServerVersion { get { return inner.ServerVersion; } }
        public override ConnectionState State { get { return inner.State; } }
        public override void ChangeDatabase(string databaseName) { inner.ChangeDatabase(databaseName); }
        public override void Open() { inner.Open(); }
        public override void Close() { inner.Close(); }
        protected override DbTransaction BeginDbTransaction(IsolationLevel isolationLevel) { return inner.BeginTransaction(isolationLevel); }
        protected override DbCommand CreateDbCommand() { return inner.CreateCommand(); }

        protected override void Dispose(bool disposing)
        {
            if (disposing) inner.Dispose();
            base.Dispose(disposing);
        }
    }
}
