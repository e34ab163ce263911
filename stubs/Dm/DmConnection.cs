// Plain stand-in for the Dameng driver's DmConnection (not served): no DM server can be reached
// here, so opening the connection fails with a clear message.
using System;
using System.Data;
using System.Data.Common;

namespace Dm
{
    public class DmConnection : DbConnection
    {
        public DmConnection(string connectionString) { ConnectionString = connectionString; }

        public override string ConnectionString { get; set; }
        public override string Database { get { return ""; } }
        public override string DataSource { get { return ""; } }
        public override string ServerVersion { get { return ""; } }
        public override ConnectionState State { get { return ConnectionState.Closed; } }
        public override void ChangeDatabase(string databaseName) { }
        public override void Open() { throw new NotSupportedException("The DM database driver is not available on this machine."); }
        public override void Close() { }
        protected override DbTransaction BeginDbTransaction(IsolationLevel isolationLevel) { throw new NotSupportedException(); }
        protected override DbCommand CreateDbCommand() { throw new NotSupportedException(); }
    }
}
