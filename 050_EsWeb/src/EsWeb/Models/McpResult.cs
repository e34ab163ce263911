using System.Collections.Generic;
using System.Web.Mvc;
using EsWeb.Controllers;
using Newtonsoft.Json;

namespace EsWeb.Models
{
    /// <summary>
    /// The JSON answer of the MCP endpoints, in the open API's shape: errcode (0 ok), errmsg, hint (the request's id),
    /// and the values added with Set.
    /// </summary>
    public class McpResult : ActionResult
    {
        private readonly Dictionary<string, object> m_values = new Dictionary<string, object>();

        public static McpResult Ok(string hint)
        {
            return Err(0, "ok", hint);
        }

        public static McpResult Err(int errcode, string errmsg, string hint)
        {
            var r = new McpResult();
            r.m_values["errcode"] = errcode;
            r.m_values["errmsg"] = errmsg;
            r.m_values["hint"] = hint;
            return r;
        }

        /// <summary>The open API's text for an error code.</summary>
        public static string Text(int errcode)
        {
            return WebApiBaseController.errCodeDic.TryGetValue(errcode, out var s) ? s : WebApiBaseController.errCodeDic[999];
        }

        public McpResult Set(string key, object value)
        {
            m_values[key] = value;
            return this;
        }

        public override void ExecuteResult(ControllerContext context)
        {
            context.HttpContext.Response.ContentType = "application/json";
            context.HttpContext.Response.Write(JsonConvert.SerializeObject(m_values, Util._jsonSerializerSettings));
        }
    }

    /// <summary>The claims of an MCP access token (a JWT made by JwtHelper).</summary>
    public class McpJwtUser
    {
        public string iss;
        public string aud;
        public string sub;
        public int es_uid;
        public string es_db;
        public string es_name;
        public string[] es_roles;
        public string scope;
        public long iat;
        public long exp;
        public string jti;
        public string dotnetSesId;
        public string client_id;
        public string client_name;
    }

    /// <summary>A file kept in the cache for a later download (FileController.DownloadFile): its bytes or its path,
    /// and, while it is being made, its progress (0–100, -1 failed) and error.</summary>
    public class CacheFile
    {
        public string Name;
        public string ContentType;
        public byte[] Content;
        public string Path;
        public int Progress;
        public string Message;
        public string Error;
    }
}
