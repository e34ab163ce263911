using System;
using System.IO;
using System.Text;
using Npgsql;

namespace CLDBCommon
{
    /// <summary>
    /// Makes the accessors. A server accessor went through the DB proxy at server:port, which
    /// connected with the [database] settings of its server.ini; here the accessor reads those
    /// settings itself (dbServer, dbPort, dbUid, dbPwd, database) from server.ini in the program's
    /// folder, or from the serverIniInfo string a caller passes (dbServer||~||dbPort||~||dbmsType
    /// ||~||dbUid||~||dbPwd||~||dbName…), and connects to PostgreSQL, where each ES database is a
    /// schema of ESMasterDB (see Target); names are folded to lower case, as PostgreSQL folds them. A pooled connection keeps
    /// its session (lastval(), temporary tables) between the statements of an accessor. A local
    /// accessor is a SQLite file: fileName, or key.db in the temp folder.
    /// </summary>
    public class cDBAccessorCreator
    {
        public IDBAccessor CreateAccessor(string server, int port, object proxy, string db, string token, DBMSTypes dbmsType,
            EnumDriverType driverType, bool isLocal, bool isWeb, string sesId, string ini = null)
        {
            return new IDBAccessor(ConnString(server, port, db, ini), true, dbmsType, db ?? "");
        }

        public IDBAccessor CreateAccessor(string server, int port, object proxy, string db, string token, DBMSTypes dbmsType,
            bool isLocal, bool isWeb, string sesId, string ini)
        {
            return CreateAccessor(server, port, proxy, db, token, dbmsType, EnumDriverType.MSSQL, isLocal, isWeb, sesId, ini);
        }

        public IDBAccessor CreateAccessor(string server, int port, string db, string token, DBMSTypes dbmsType,
            EnumDriverType driverType, bool isLocal, bool isWeb, string sesId)
        {
            return CreateAccessor(server, port, null, db, token, dbmsType, driverType, isLocal, isWeb, sesId, null);
        }

        public IDBAccessor CreateAccessor(string server, int port, string db, string token, DBMSTypes dbmsType,
            bool isLocal, bool isWeb, string sesId, string ini)
        {
            return CreateAccessor(server, port, null, db, token, dbmsType, EnumDriverType.MSSQL, isLocal, isWeb, sesId, ini);
        }

        /// <summary>The DBMS type is the one in the settings.</summary>
        public IDBAccessor CreateAccessor(string server, int port, string db, string token, bool isLocal, bool isWeb, string sesId)
        {
            return CreateAccessor(server, port, null, db, token, (DBMSTypes)Convert.ToInt32(Setting("dbmsType", "0")),
                EnumDriverType.MSSQL, isLocal, isWeb, sesId, null);
        }

        public IDBAccessor CreateAccessor_Local(string key, string fileName = null)
        {
            if (string.IsNullOrEmpty(fileName))
            {
                foreach (char c in Path.GetInvalidFileNameChars()) key = key.Replace(c, '_');
                fileName = Path.Combine(Path.GetTempPath(), key + ".db");
            }
            return new IDBAccessor("Data Source=" + fileName + ";Version=3", false, DBMSTypes.SQLite, key);
        }

        /// <summary>The proxy kept an accessor per session; these hold none, so nothing is left to remove.</summary>
        public void RemoveAccessor(string server, int port, string db, string sesId) { }

        /// <summary>Closes the pooled server connections, as before a database is dropped.</summary>
        public void ClearSqlServerConns() { Npgsql.NpgsqlConnection.ClearAllPools(); }

        internal static string ConnString(string server, int port, string db, string ini)
        {
            string[] si = string.IsNullOrEmpty(ini) ? null : ini.Split(new[] { "||~||" }, StringSplitOptions.None);
            bool given = si != null && si.Length >= 6;
            string host = given ? si[0] : Setting("dbServer", server);
            string dbPort = given ? si[1] : Setting("dbPort", "5432");
            if (string.IsNullOrEmpty(db)) db = given ? si[5] : Setting("database", Setting("mainDatabase", "postgres"));
            NpgsqlConnectionStringBuilder b = new NpgsqlConnectionStringBuilder(string.Format(
                "Host={0};Port={1};Username={2};Password={3};Timeout=15;No Reset On Close=true",
                host, dbPort == "0" ? "5432" : dbPort, given ? si[3] : Setting("dbUid", "postgres"),
                DbPwd(given ? si[4] : Setting("dbPwd", ""))));
            return Target(b, db);
        }

        /// <summary>
        /// The PostgreSQL database that holds the ES databases, each as a schema of its name, as the
        /// code's openGauss branch lays them out (IDBMOpenGauss: CreateDB makes a schema in ESMasterDB).
        /// </summary>
        internal const string MasterDb = "esmasterdb";

        /// <summary>
        /// Points b at the ES database db: the schema db of ESMasterDB first on the search path
        /// (so SQL Server's db..table reaches db.table), or ESMasterDB itself, or the server's
        /// maintenance database postgres, in which ESMasterDB is created.
        /// </summary>
        internal static string Target(NpgsqlConnectionStringBuilder b, string db)
        {
            string name = (db ?? "").ToLowerInvariant();
            b.Database = name == "postgres" ? name : MasterDb;
            b.SearchPath = name == "postgres" || name == MasterDb ? "public" : name + ",public";
            return b.ConnectionString;
        }

        /// <summary>
        /// The database password as the proxy read it from server.ini: the database tools store it
        /// SM4-encrypted under the server.ini key (ES DBHelper.EncryptDbPwd_: key from SM3, Base64);
        /// a value that is no such cipher text is the plain password.
        /// </summary>
        internal static string DbPwd(string pwd)
        {
            try
            {
                byte[] data = Convert.FromBase64String(pwd ?? "");
                Org.BouncyCastle.Crypto.Digests.SM3Digest d = new Org.BouncyCastle.Crypto.Digests.SM3Digest();
                byte[] k = Encoding.UTF8.GetBytes("<KEY_INI_>"), h = new byte[d.GetDigestSize()];
                d.BlockUpdate(k, 0, k.Length);
                d.DoFinal(h, 0);
                Org.BouncyCastle.Crypto.Paddings.PaddedBufferedBlockCipher c = new Org.BouncyCastle.Crypto.Paddings.PaddedBufferedBlockCipher(
                    new Org.BouncyCastle.Crypto.Engines.SM4Engine(), new Org.BouncyCastle.Crypto.Paddings.Pkcs7Padding());
                c.Init(false, new Org.BouncyCastle.Crypto.Parameters.KeyParameter(h, 0, 16));
                return Encoding.UTF8.GetString(c.DoFinal(data));
            }
            catch (Exception)
            {
                return pwd;
            }
        }

        /// <summary>A key of the [database] section of server.ini in the program's folder (a web application's bin).</summary>
        internal static string Setting(string key, string defVal)
        {
            string file = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "server.ini");
            if (!File.Exists(file)) file = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, AppDomain.CurrentDomain.RelativeSearchPath ?? "", "server.ini");
            if (!File.Exists(file)) return defVal;
            bool inSection = false;
            foreach (string line in File.ReadAllLines(file, Encoding.UTF8))
            {
                string t = line.Trim();
                if (t.StartsWith("[")) { inSection = t.Equals("[database]", StringComparison.OrdinalIgnoreCase); continue; }
                int eq = t.IndexOf('=');
                if (inSection && eq > 0 && t.Substring(0, eq).Trim().Equals(key, StringComparison.OrdinalIgnoreCase))
                {
                    string v = t.Substring(eq + 1).Trim();
                    return v.Length == 0 ? defVal : v;
                }
            }
            return defVal;
        }
    }
}
