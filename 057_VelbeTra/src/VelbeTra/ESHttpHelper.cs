/*
 * Declares ESHttpHelper as a static class with no members here; being static, it can never be
 * instantiated or inherited.
 */
using CLEncrypt;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Xml.Serialization;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;
using System.Web.Hosting;
using Interop.CoESDBWrapperLib;
using DorroVio.WK.Common;
using System.Net.NetworkInformation;
using System.Net.Security;
using System.Web;

namespace VelbeTra
{
    public static class ESHttpHelper
    {
    }
}
