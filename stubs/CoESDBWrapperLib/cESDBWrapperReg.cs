// Stand-in for the COM licence and edition library CoESDBWrapperLib (x64 build), which is not in
// the repo. Its checks stay in force: the version/licence login check and the licensed session
// count refuse, and the licence date is never given, with the reason in errNumber and
// errDescription.
namespace CoESDBWrapperLib_x64
{
    public interface cESDBWrapperReg
    {
        int errNumber { get; }
        string errDescription { get; }
        bool RegVerLogin(string serverIniInfo, string db, string clnVersion, out string serverVersion);
        string ESAddSession(string sessionInfo);
        bool D6D7BD26(out int year, out int month, out int day);
        bool Connect(string server, int port, string proxy, string db, string token, int dbmsType, int driverType, int isLocal, int isWeb, string culture);
        bool Connect(string server, int port, string db, string token, int dbmsType, int driverType, int isLocal, int isWeb, string sesId, string clnVersion, out int feature, out int edition, out int mainJlh);
        bool A1F34FD();
        bool B2F8176(string server, int port, string db, string token, int dbmsType, int driverType, int isLocal, int isWeb,
            string sesId, string clnVersion);
        bool A1F34FD4(string server, int port, string db, string token, int dbmsType, int driverType, int isLocal,
            int isWeb, string sesId, string clnVersion, out int feature, out int un, out int licType);
        bool SetupConnect(string server, int port, object proxy, string db, string token, int dbmsType, int driverType,
            int isLocal, int isWeb, string language);
    }

    public class cESDBWrapperRegClass : cESDBWrapperReg
    {
        public int errNumber { get; private set; }
        public string errDescription { get; private set; } = "";

        private void Refuse()
        {
            errNumber = -1;
            errDescription = "CoESDBWrapperLib stand-in: no licence is registered on this machine.";
        }

        /// <summary>The server's version and licence check at login: refuses.</summary>
        public bool RegVerLogin(string serverIniInfo, string db, string clnVersion, out string serverVersion)
        {
            serverVersion = "";
            Refuse();
            return false;
        }

        /// <summary>Adds a session under the licensed session count: refuses with "".</summary>
        public string ESAddSession(string sessionInfo)
        {
            Refuse();
            return "";
        }

        /// <summary>The licence and edition check of a web login (MiviBex): refuses.</summary>
        public bool Connect(string server, int port, string proxy, string db, string token, int dbmsType, int driverType, int isLocal, int isWeb, string culture)
        {
            Refuse();
            return false;
        }

        /// <summary>The same check giving the licensed feature level and edition: refuses, with none.</summary>
        public bool Connect(string server, int port, string db, string token, int dbmsType, int driverType, int isLocal, int isWeb, string sesId, string clnVersion, out int feature, out int edition, out int mainJlh)
        {
            feature = edition = mainJlh = 0;
            Refuse();
            return false;
        }

        /// <summary>The licence date: never given.</summary>
        public bool D6D7BD26(out int year, out int month, out int day)
        {
            year = month = day = 0;
            Refuse();
            return false;
        }

        /// <summary>The licence check of the ES server's scheduler (which then reads the licensed features): refuses.</summary>
        public bool B2F8176(string server, int port, string db, string token, int dbmsType, int driverType, int isLocal, int isWeb,
            string sesId, string clnVersion)
        {
            Refuse();
            return false;
        }

        /// <summary>The licence check before a new application database is initialised: refuses.</summary>
        public bool A1F34FD()
        {
            Refuse();
            return false;
        }

        /// <summary>The edition of the database (its features, licensed users and licence type): refuses.</summary>
        public bool A1F34FD4(string server, int port, string db, string token, int dbmsType, int driverType, int isLocal,
            int isWeb, string sesId, string clnVersion, out int feature, out int un, out int licType)
        {
            feature = 0;
            un = 0;
            licType = -1;
            Refuse();
            return false;
        }

        /// <summary>A bare connect through the wrapper, for its error text: refuses.</summary>
        public bool SetupConnect(string server, int port, object proxy, string db, string token, int dbmsType, int driverType,
            int isLocal, int isWeb, string language)
        {
            Refuse();
            return false;
        }
    }
}
