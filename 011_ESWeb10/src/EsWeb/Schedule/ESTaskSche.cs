using System.Web;
using CLDBCommon;
using EsWeb.Utility;
using System.DirectoryServices.Protocols;
namespace EsWeb.Schedule
{
}
