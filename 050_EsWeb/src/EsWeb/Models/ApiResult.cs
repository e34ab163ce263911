using System.Web.Mvc;
using Newtonsoft.Json;

namespace EsWeb.Models
{
    /// <summary>
    /// The JSON answer of the site's MVC actions: ret 0 is success, a negative ret an error with msg; data is the payload.
    /// code is the HTTP status (0 means 200).
    /// </summary>
    public class ApiResult : ActionResult
    {
        public int ret;
        public string msg;
        public object data;
        public int code;

        public override void ExecuteResult(ControllerContext context)
        {
            var response = context.HttpContext.Response;
            response.ContentType = "application/json";
            response.StatusCode = code == 0 ? 200 : code;
            response.Write(JsonConvert.SerializeObject(new { ret, msg, data }, Util._jsonSerializerSettings));
        }
    }

    /// <summary>An error the mobile form sends back as JSON text, with the same ret and msg as ApiResult.</summary>
    public class MoAjaxResult_Err<TRet, TMsg>
    {
        public TRet ret;
        public TMsg msg;

        public MoAjaxResult_Err(TRet ret, TMsg msg)
        {
            this.ret = ret;
            this.msg = msg;
        }
    }
}
