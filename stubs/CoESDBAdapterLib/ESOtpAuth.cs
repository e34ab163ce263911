// Stand-in for ESOtpAuth of the COM library CoESDBAdapterLib: the one-time-password sign-in service it talks
// to is not here, so each call refuses with a non-zero result, as the callers read a failure.
namespace CoESDBAdapterLib
{
    public class ESOtpAuth
    {
        /// <summary>Ties a user's login to an OTP token: refused, no OTP service.</summary>
        public int OtpBindUser(string server, int port, string loginName, string tokenId, string cfgPath)
        {
            return -1;
        }

        /// <summary>Releases a user's OTP token: refused, no OTP service.</summary>
        public int OtpUnbindUser(string server, int port, string loginName, string tokenId, string cfgPath)
        {
            return -1;
        }
    }
}
