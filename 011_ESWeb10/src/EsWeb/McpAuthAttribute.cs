/*
 * Authorizes a request from its "Authorization: Bearer <token>" header. It verifies the token into
 * an McpJwtUser, rejects tokens past their exp claim, and checks that the user exists with
 * AccState 0 in the database named by the token. Each rejection sets filterContext.Result to an
 * McpResult error tagged with a request id, which stops the action from running. On success the
 * decoded user is stored in HttpContext.Items under "McpJwtUser" for later code to read.
 */
using System;
using System.Web;
using System.Web.Mvc;
using System.Net.NetworkInformation;
using System.Net;
using System.Net.Http;
using EsWeb.Utility;

namespace EsWeb
{
    public class McpAuthAttribute : FilterAttribute, IAuthorizationFilter
    {
        public void OnAuthorization(AuthorizationContext filterContext)
        {
            HttpContextBase context = filterContext.HttpContext;
            // The "N" format gives 32 hex digits with no dashes; the first 16 are kept as a short
            // id that appears only in error results.
            string reqId = Guid.NewGuid().ToString("N").Substring(0, 16);

            string authHeader = context.Request.GetHeader("Authorization");
            if (string.IsNullOrEmpty(authHeader) || !authHeader.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase))
            {
                filterContext.Result = McpResult.Err(200, "缺少 token / 未登录", reqId);
                return;
            }
            // Trim drops extra spaces around the token, so "Bearer  abc " yields "abc".
            string token = authHeader.Substring("Bearer ".Length).Trim();

            EsWeb.Models.McpJwtUser user = JwtHelper.VefifyToken<EsWeb.Models.McpJwtUser>(token);
            if (user == null)
            {
                filterContext.Result = McpResult.Err(201, "token 无效", reqId);
                return;
            }
            // An exp of 0 or less is treated as no expiry; the comparison runs in local time
            // because FromUnixTime converts to local.
            if (user.exp > 0 && McpTime.FromUnixTime(user.exp) < DateTime.Now)
            {
                filterContext.Result = McpResult.Err(201, "token 已过期，请重新登录", reqId);
                return;
            }

            // 校验用户存在且可用（软校验）
            CESTypeConnState conn = EsWeb.Models.StateManager.StaticConn;
            // The lookup database comes from the token's es_db claim, so the user is checked in
            // the database the token was issued for.
            conn.db = user.es_db;
            ESUserRepo userRepo = new ESUserRepo(); userRepo.Connect(conn, "", "");
            ESUser u = userRepo.GetOne(user.es_uid);
            // Any nonzero AccState counts as disabled.
            if (u == null || u.AccState != 0)
            {
                filterContext.Result = McpResult.Err(201, "用户不存在或已停用，请重新登录", reqId);
                return;
            }

            // 把解出的 JWT 塞进 HttpContext.Items
            context.Items["McpJwtUser"] = user;
        }
    }

    // System.DateTime -> unix time (seconds since epoch) and back, for JWT exp claims.
    internal static class McpTime
    {
        private static readonly DateTime Epoch = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);

        /// <summary>
        /// The cast truncates fractional seconds, and a DateTime of Unspecified kind is treated as
        /// local by ToUniversalTime.
        /// </summary>
        public static long ToUnixTime(DateTime dt)
        {
            TimeSpan span = dt.ToUniversalTime() - Epoch;
            return (long)span.TotalSeconds;
        }

        public static DateTime FromUnixTime(long seconds)
        {
            return Epoch.AddSeconds(seconds).ToLocalTime();
        }
    }
}
