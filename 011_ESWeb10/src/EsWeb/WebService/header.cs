/*
 * SOAP header carrying a user name and password, checked against the shared ServiceConfig rules.
 */
using System.Web.Services.Protocols;

namespace EsWeb.WebService
{
    public class header : SoapHeader
    {
        public string User { get; set; }
        public string Password { get; set; }

        public bool IsValid()
        {
            return ServiceConfig.Config.Valid(User, Password);
        }
    }
}
