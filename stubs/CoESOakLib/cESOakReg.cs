// Stand-in for the COM licence library CoESOakLib, which is not in the repo. Its registration
// check stays in force: s1() (and s4, the web login's) always refuses, with the reason in errNumber and errDescription.
namespace CoESOakLib
{
    public class cESOakReg
    {
        public int errNumber { get; private set; }
        public string errDescription { get; private set; } = "";

        /// <summary>The registration check: refuses, since no licence can be had here.</summary>
        public bool s1()
        {
            errNumber = -1;
            errDescription = "CoESOakLib stand-in: no licence is registered on this machine.";
            return false;
        }

        /// <summary>The session's licence check at a web login (server, port, db, token, local flag, seat, session,
        /// client version, features, user count): refuses like s1, leaving features and user count as they are.</summary>
        public bool s4(string server, int port, string db, string token, int isLocal, int seat, int sesId,
                       string clnVersion, ref int feature, ref int un)
        {
            return s1();
        }

        /// <summary>s4 as ObmeNix's login calls it (the session id as text, features and user count out): refuses,
        /// with no features and no users.</summary>
        public bool s4(string server, int port, string db, string token, int isLocal, int seat, string sesId,
                       string clnVersion, out int feature, out int un)
        {
            feature = 0;
            un = 0;
            return s1();
        }
    }
}
