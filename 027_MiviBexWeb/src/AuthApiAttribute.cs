/*
 * Web API authorization filter that passes the raw URL and the QZToken, ObjId, TableId, CId and
 * srcCId request values to ES_SesLogBLL.CheckAuth. When the result is not Success, it
 * short-circuits the action with a RetInfo response.
 */
using MiviBex.BLL;
using MiviBex.Common;
using System;
using System.Net.Http;
using System.Web;
using System.Web.Http;
using System.Web.Http.Controllers;
using System.Web.Http.Filters;

namespace MiviBex.Web
{
    public class AuthApiAttribute : AuthorizationFilterAttribute
    {
        private bool NeedAuth = true;
        public AuthApiAttribute(bool needAuth = true)
        { NeedAuth = needAuth; }

        public override void OnAuthorization(HttpActionContext filterContext)
        {
            // With needAuth false the filter does nothing, so the action runs without a session
            // check.
            if (!NeedAuth) return;

            HttpRequest request = HttpContext.Current.Request;
            // RawUrl includes the query string, so CheckAuth sees the path and query together.
            String path = request.GetPath();
            String qzToken = request.Get("QZToken");
            Int32 ObjId = ConvertHelper.ToInt32(request.Get("ObjId"));
            Int32 TableId = ConvertHelper.ToInt32(request.Get("TableId"));
            Int32 CId = ConvertHelper.ToInt32(request.Get("CId"));
            Int32 srcCId = ConvertHelper.ToInt32(request.Get("srcCId"));

            ErrCode code = ES_SesLogBLL.CheckAuth(path, qzToken, ObjId, TableId, CId, srcCId);
            if (code != ErrCode.Success)
                filterContext.Response = new RetInfo(code).ToResMsg();
        }
    }
}
