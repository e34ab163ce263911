using System.Web;
using CLDBCommon;
using EsWeb.Utility;
namespace EsWeb.Schedule
{
}
