// Stand-in for the GSM modem (SMS cat) library: the device can't be had here. Init finds no modem on the
// configured port and fails with that reason; nothing is sent or received.
namespace ESSms
{
    public class ESSms
    {
        public CESEnum_ModemType ModemType { get; set; }
        public int CommPort { get; set; }
        public string Settings { get; set; }
        public int Handshaking { get; set; }
        public string SMSCCode { get; set; }
        public int MaxLen { get; set; }
        public string RegionCode { get; set; }
        public int ErrNumber { get; private set; }
        public string ErrDesc { get; private set; } = "";

        public bool Init()
        {
            return Fail();
        }

        public bool SendMsgToCom(string mobile, string text)
        {
            return Fail();
        }

        public bool RecvMsg(ref string result)
        {
            return Fail();
        }

        public void Terminate()
        {
        }

        private bool Fail()
        {
            ErrNumber = -1;
            ErrDesc = "No SMS modem on port COM" + CommPort + ".";
            return false;
        }
    }
}
