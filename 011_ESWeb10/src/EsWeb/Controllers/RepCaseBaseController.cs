using System.Web.Mvc;
using wxCrypt;

namespace EsWeb.Controllers
{
    [Auth]
    public class RepCaseBaseController : BaseApiController
    {

    }
}
