/*
 * Auth-protected controller with no actions of its own, based on `BaseApiController`.
 */
using System.Web.Mvc;

namespace EsWeb.Controllers
{
    [Auth]
    public class RepCaseBaseController : BaseApiController
    {

    }
}
