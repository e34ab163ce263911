/*
 * Implements an OAuth 2.1 authorization server for MCP clients, covering discovery metadata,
 * dynamic client registration, an authorization endpoint that requires PKCE, and a token endpoint.
 * Authorize validates the request and sends users who are not logged in to the login page with a
 * return URL. Once the user is logged in, it snapshots the login identity into an
 * AuthRequestContext and stores it in the static in-memory Codes dictionary under a random
 * one-time code. Exchange consumes either that code (ExchangeCode) or a refresh token whose
 * context was serialized into the token repository (ExchangeRefreshToken). Both paths end in
 * IssueRefreshToken, which persists a new refresh record, and then TokenResponse, which builds the
 * JWT access token from the same context. SweepExpired runs lazily from Authorize and Exchange to
 * prune stale codes and stored tokens.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Web;
using System.Web.Mvc;
using EsWeb.Models;
using EsWeb.Utility;
using ESCore3.Public;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace EsWeb.Controllers
{
    #region MCP 的 OAuth 2.1 授权服务器（给 WorkBuddy 的 Streamable HTTP 传输用）
    /// <summary>
    /// <para>
    /// 为 WorkBuddy 等支持 OAuth 授权码流程（authorizationCode） 的 MCP 客户端提供符合规范的 /authorize 和 /token 端点。 
    /// 这是"正式版"的做法，不使用 encodedHeaders 这种非标准预置请求头的方式。
    /// </para>
    /// 流程：
    /// 1. WorkBuddy 经 PWA 代理把用户浏览器带到 /Authorize（请求里携带 PKCE 的 code_challenge）
    /// 2. 若未登录，重定向到 ESWeb 登录页，登录后回到 /Authorize
    /// 3. 创建一次性授权码（记录 client_id、redirect_uri、登录上下文与 PKCE），重定向回 WorkBuddy 的回调地址 + code
    /// 4. WorkBuddy 在服务端把 code（带 code_verifier）POST 到 /token 兑换 access_token
    /// 5. 随后所有 /mcp 请求都带 Authorization: Bearer access_token
    ///
    /// 独立部署：/register 动态客户端注册（RFC 7591）、/.well-known/oauth-authorization-server 元数据、
    /// /token 支持 refresh_token 续期、/authorize 支持 resource 并在 access_token 中写入 aud。
    /// </summary>
    [AllowAnonymous]
    public class McpOAuth2Controller : BaseApiController
    {
        // ---------- 内存存储（一次性 code） ----------

        // code -> 授权请求上下文（一次性，兑换后即删除）
        private static readonly ConcurrentDictionary<string, AuthRequestContext> Codes = new ConcurrentDictionary<string, AuthRequestContext>(StringComparer.Ordinal);

        // 过期清理计数器（约每 200 次请求扫一遍，避免每次请求都全量遍历）
        private static int sweepTicker = 0;

        /// <summary>
        /// Authorize sets ExpiresAt to UtcNow plus these 300 seconds; ExchangeCode and SweepExpired
        /// both compare against that stamp.
        /// </summary>
        private const int CodeSeconds = 5 * 60;          // 授权码 5 分钟有效
        /// <summary>
        /// Passed to GetSetting as the fallback value (7200 seconds), and the result is then
        /// clamped by GetAccessTokenSeconds.
        /// </summary>
        private const int DefaultAccessTokenSeconds = 2 * 60 * 60;  // access_token 默认 2 小时
        /// <summary>
        /// IssueRefreshToken resets the context's ExpiresAt to now plus this many days on every
        /// issue, so each successful refresh pushes expiry another 30 days out.
        /// </summary>
        private const int RefreshTokenDays = 30;         // refresh_token 30 天；每次续期顺延（滑动窗口）
        private const string JsonContentType = "application/json; charset=utf-8";
        /// <summary>
        /// Together with sweepTicker, only the 200th, 400th, and later multiples of 200 calls to
        /// SweepExpired perform a real scan.
        /// </summary>
        private const int SweepEvery = 200;              // 约每 200 次请求扫描一遍过期的 code

        // ---------- 注册 / 清理 ----------

        /// <summary>
        /// 惰性清理：由请求入口调用，每 SweepEvery 次才真正扫一遍。
        /// 清掉过期 code，并对仓储端过期 token 做一次批量清理。
        /// </summary>
        private static void SweepExpired()
        {
            // Interlocked.Increment keeps the counter correct under concurrent requests. Even
            // after the int wraps negative, a negative multiple of 200 still gives a remainder of
            // 0, so sweeping continues.
            if (Interlocked.Increment(ref sweepTicker) % SweepEvery != 0) return;

            // Taken once so that every entry in this pass is compared against the same instant.
            DateTime now = DateTime.UtcNow;

            // 过期 code：兑换后已被 ExchangeCode 删除，这里只兜底清理"发出后从未被兑换"的
            foreach (KeyValuePair<string, AuthRequestContext> kv in Codes)
            {
                // Enumerating a ConcurrentDictionary while other requests add or remove codes does
                // not throw. If ExchangeCode already consumed the key, TryRemove simply returns
                // false.
                if (kv.Value.ExpiresAt <= now) { AuthRequestContext ignore; Codes.TryRemove(kv.Key, out ignore); }
            }

            // 仓储端过期 token 批量删除
            var repo = new ESOAuthTokenRepo();
            // The same three steps (StaticConn, db set to ESSystem, Connect) precede every
            // repository use in this class, namely here, in ExchangeRefreshToken and in
            // IssueRefreshToken.
            CESTypeConnState cs = EsWeb.Models.StateManager.StaticConn;
            cs.db = "ESSystem";
            repo.Connect(cs, "", "");
            // Expired refresh-token rows are removed by the repository itself, using whatever
            // criteria it applies.
            repo.SweepExpiredTokens();
        }

        /// <summary>
        /// POST /register —— 动态客户端注册（RFC 7591）。
        /// 内网部署：只接受 redirect_uri 符合 IsAllowedRedirectUri（loopback 或 McpRedirectUris 配置）的请求。
        /// token 端点认证方式固定为 none（public client + PKCE）。
        /// </summary>
        [HttpPost]
        public ActionResult Register()
        {
            // MVC does not bind a raw JSON body, so the text is read manually. An empty body
            // yields a 400 invalid_client_metadata response.
            string body = ReadJsonRequestBody();
            if (string.IsNullOrEmpty(body)) return OAuthError("invalid_client_metadata", "请求体为空；RFC 7591 要求 application/json。");

            JObject meta;
            // JObject.Parse throws a JsonReaderException (a JsonException) both for malformed text
            // and for valid JSON that is not an object, such as an array, so both cases land in
            // the catch.
            try { meta = JObject.Parse(body); }
            catch (JsonException)
            {
                return OAuthError("invalid_client_metadata", "请求体不是合法的 JSON 对象。");
            }

            // ---- redirect_uris 必填，且逐条通过安全校验 ----
            JArray uriArr = meta["redirect_uris"] as JArray;
            // Because of the `as JArray` cast, a redirect_uris value given as a single string
            // instead of an array becomes null and is rejected here.
            if (uriArr == null || uriArr.Count == 0) return OAuthError("invalid_redirect_uri", "缺少 redirect_uris。");
            List<string> uris = new List<string>();
            // All URIs must pass. The first one that fails aborts the whole registration, and the
            // error echoes that URI.
            for (int i = 0; i < uriArr.Count; i++)
            {
                string u = Convert.ToString(uriArr[i]);
                if (!IsAllowedRedirectUri(u)) return OAuthError("invalid_redirect_uri", "redirect_uri 不在允许范围内（配置项 McpRedirectUris；留空时只允许 loopback）：" + u);
                uris.Add(u);
            }

            // token_endpoint_auth_method：只支持 none
            JToken authMethod = meta["token_endpoint_auth_method"];
            // A missing or empty auth method defaults to none. Any other value, including
            // differently cased variants such as "None", is rejected because the comparison is
            // ordinal.
            string tm = authMethod != null ? Convert.ToString(authMethod) : "none";
            if (tm.Length == 0) tm = "none";
            if (!string.Equals(tm, "none", StringComparison.Ordinal))
            {
                return OAuthError("invalid_client_metadata", "只支持 token_endpoint_auth_method=none（public client + PKCE）。");
            }

            JToken clientName = meta["client_name"];
            JToken reqScope = meta["scope"];

            RegisteredClient rc = new RegisteredClient();
            // The id is 32 random bytes in Base64Url form, which is 43 characters.
            rc.ClientId = NewTicketId();                       // 复用唯一不可猜测 ID 生成器
            // The client name is clipped to 128 characters; a missing name becomes an empty
            // string.
            rc.ClientName = clientName != null ? Truncate(Convert.ToString(clientName), 128) : "";
            rc.RedirectUris = uris.ToArray();
            // grant_types and response_types fall back to the listed defaults when absent, not an
            // array, or empty.
            rc.GrantTypes = ReadStringArray(meta["grant_types"], new[] { "authorization_code", "refresh_token" });
            rc.ResponseTypes = ReadStringArray(meta["response_types"], new[] { "code" });
            rc.Scope = reqScope != null ? Convert.ToString(reqScope) : "";
            // Unix seconds computed from local time by McpTime.ToUnixTime, used for
            // client_id_issued_at.
            rc.IssuedAt = McpTime.ToUnixTime(DateTime.Now);

            // RFC 7591 响应
            var resp = new Dictionary<string, object>();
            // The response mirrors rc. client_name and scope are emitted only when they are
            // non-empty.
            resp["client_id"] = rc.ClientId;
            resp["client_id_issued_at"] = rc.IssuedAt;
            resp["redirect_uris"] = rc.RedirectUris;
            if (rc.ClientName.Length > 0) resp["client_name"] = rc.ClientName;
            resp["token_endpoint_auth_method"] = "none";
            resp["grant_types"] = rc.GrantTypes;
            resp["response_types"] = rc.ResponseTypes;
            if (rc.Scope.Length > 0) resp["scope"] = rc.Scope;

            // 201 Created is the status RFC 7591 specifies for a successful registration.
            Response.StatusCode = 201;
            return Content(JsonConvert.SerializeObject(resp), JsonContentType);
        }

        /// <summary>读取请求体（JSON 不会自动绑定，需要手动读）。</summary>
        private string ReadJsonRequestBody()
        {
            // The framework may already have read the input stream, so it is rewound to 0 when
            // seekable; otherwise ReadToEnd could return an empty or partial body.
            Stream stream = Request.InputStream;
            if (stream == null) return "";
            if (stream.CanSeek) stream.Position = 0;
            // Falls back to UTF-8 when the request declares no content encoding.
            Encoding enc = Request.ContentEncoding != null ? Request.ContentEncoding : Encoding.UTF8;
            using (StreamReader reader = new StreamReader(stream, enc)) { return reader.ReadToEnd(); }
        }

        /// <summary>把 JSON 数组读成字符串数组；为空/缺失时返回默认值。OAuth 元数据里的枚举值都是纯 ASCII，直接 ToString 即可。</summary>
        private static string[] ReadStringArray(JToken token, string[] fallback)
        {
            // A token that is missing, not an array, or an empty array returns the fallback array
            // instance itself.
            JArray arr = token as JArray;
            if (arr == null || arr.Count == 0) return fallback;
            List<string> list = new List<string>();
            for (int i = 0; i < arr.Count; i++) list.Add(Convert.ToString(arr[i]));
            return list.ToArray();
        }

        /// <summary>
        /// Null or empty input becomes an empty string. For example, a 200-character value with max
        /// 128 returns its first 128 characters.
        /// </summary>
        private static string Truncate(string value, int max)
        {
            if (string.IsNullOrEmpty(value)) return "";
            return value.Length <= max ? value : value.Substring(0, max);
        }

        /// <summary>
        /// GET /Authorize —— 授权码发放端点。已登录则签发一次性 code 并重定向回 WorkBuddy 回调地址，否则先登录。
        /// </summary>
        public ActionResult Authorize()
        {
            // The sweep counter advances before any validation, so rejected requests also count
            // toward the next sweep.
            SweepExpired();

            // Get trims values and returns an empty string for missing parameters, so the Length
            // checks below never see null.
            string clientId = Get("client_id");
            string clientName = Get("client_name");
            // client_id and client_name are clipped to 64 characters before they go into the code
            // context and, later, the access token.
            if (clientId.Length > 64) clientId = clientId.Substring(0, 64);
            if (clientName.Length > 64) clientName = clientName.Substring(0, 64);
            string redirectUri = Get("redirect_uri");
            string responseType = Get("response_type");
            string scope = Get("scope");
            string state = Get("state");
            string codeChallenge = Get("code_challenge");
            string codeChallengeMethod = Get("code_challenge_method");

            // ---- 参数校验（OAuth 2.1 要求 PKCE）----
            if (!IsAllowedRedirectUri(redirectUri))
            {
                return OAuthError("invalid_request", "redirect_uri 缺失或不在允许范围内（配置项 McpRedirectUris）。");
            }

            // ---- resource（RFC 8707）：MCP 客户端把当前服务地址以 resource 参数发来，按 aud 写入 access_token ----
            string reqResource = Get("resource");
            if (reqResource.Length > 0)
            {
                string matched = MatchResource(reqResource);
                if (matched.Length == 0) return RedirectError(redirectUri, "invalid_target", "resource 不在允许范围内（配置项 McpResource）：" + reqResource, state);
                reqResource = matched;
            }

            // The comparison is ordinal, so "CODE" or an empty response_type is rejected.
            if (!string.Equals(responseType, "code", StringComparison.Ordinal))
            {
                return RedirectError(redirectUri, "unsupported_response_type", "只支持 response_type=code。", state);
            }
            if (string.IsNullOrEmpty(codeChallenge))
            {
                return RedirectError(redirectUri, "invalid_request", "缺少 code_challenge —— OAuth 2.1 强制 PKCE。", state);
            }
            // Only S256 is accepted; "plain" or a missing method is refused.
            if (!string.Equals(codeChallengeMethod, "S256", StringComparison.Ordinal))
            {
                return RedirectError(redirectUri, "invalid_request", "只支持 code_challenge_method=S256。", state);
            }

            // ---- 未登录 → 先去登录页，登录后会带着原始 URL 回到 /Authorize ----
            if (!IsLogin)
            {
                return Redirect(BuildLoginUrl());
            }

            // ---- 已登录 → 签发授权码 ----
            string resolvedScope = ResolveScope(scope);
            if (resolvedScope.Length == 0)
            {
                return RedirectError(redirectUri, "invalid_scope", "请求的 scope 不在本账号的授权范围内。", state);
            }

            // The context snapshots the current login (app, user, database, roles, session id) so
            // that the code, and any refresh token derived from it, can issue tokens without the
            // session. The context expires CodeSeconds from now.
            AuthRequestContext ctx = new AuthRequestContext();
            ctx.ClientId = clientId;
            ctx.ClientName = clientName;
            ctx.RedirectUri = redirectUri;
            ctx.Resource = reqResource;
            ctx.Scope = resolvedScope;
            ctx.CodeChallenge = codeChallenge;
            ctx.AppId = st.loginInfo.appId;
            ctx.UserLogin = st.loginInfo.userLogin;
            ctx.UserId = st.loginInfo.userId;
            ctx.UserName = st.loginInfo.userName;
            ctx.Db = st.db;
            ctx.Roles = GetRoles(st.loginInfo).ToArray();
            ctx.DotnetSesId = Session.Id();
            ctx.ExpiresAt = DateTime.UtcNow.AddSeconds(CodeSeconds);

            // The code is a fresh 43-character random id that keys the context in Codes until it
            // is exchanged or swept.
            string code = NewTicketId();
            Codes[code] = ctx;

            // 重定向回 WorkBuddy 的回调地址
            StringBuilder sb = new StringBuilder(redirectUri);
            sb.Append(redirectUri.IndexOf('?') < 0 ? "?" : "&");
            sb.Append("code=").Append(HttpUtility.UrlEncode(code));
            if (!string.IsNullOrEmpty(state))
            {
                sb.Append("&state=").Append(HttpUtility.UrlEncode(state));
            }

            // Called only after every login field has been copied into ctx, so the stored code
            // still carries the identity.
            BaseLogOut();

            // workbuddy:// 回调：让系统协议接管并拉起应用。
            // 302 跳转容易被浏览器拦截、导致 WorkBuddy 卡住，这里返回一个用 JS 立即跳转 + 按钮兜底的中转页
            if (redirectUri.StartsWith("workbuddy://", StringComparison.OrdinalIgnoreCase))
            {
                return OAuthSuccessPage(sb.ToString());
            }
            return Redirect(sb.ToString());
        }

        // ---------- /token ----------

        /// <summary>
        /// POST /token —— 按 grant_type 分发：授权码流程(PKCE) 或 refresh_token 续期。
        /// </summary>
        [HttpPost]
        public ActionResult Exchange()
        {
            // Token requests also advance the shared sweep counter.
            SweepExpired();

            // grant_type is matched ordinally. An unknown or missing value returns
            // unsupported_grant_type and echoes the value received.
            string grantType = Get("grant_type");
            if (string.Equals(grantType, "authorization_code", StringComparison.Ordinal))
            {
                return ExchangeCode();
            }
            if (string.Equals(grantType, "refresh_token", StringComparison.Ordinal))
            {
                return ExchangeRefreshToken();
            }
            return OAuthError("unsupported_grant_type", "不支持的 grant_type：" + grantType);
        }

        /// <summary>
        /// 授权码兑换 access_token（首次下发同时签发 refresh_token）。
        /// code 必须一次性消耗、带过期时间，并与发放时的 client_id / redirect_uri 一致，
        /// 再由 code 上下文中的登录身份签发短期 access_token。PKCE 在此校验。
        /// </summary>
        private ActionResult ExchangeCode()
        {
            string code = Get("code");
            string codeVerifier = Get("code_verifier");
            string clientId = Get("client_id");
            string redirectUri = Get("redirect_uri");

            AuthRequestContext ctx;
            // TryRemove consumes the code before any other check, so a code is single-use even
            // when a later check fails. Of two concurrent exchanges, only one obtains ctx.
            if (string.IsNullOrEmpty(code) || !Codes.TryRemove(code, out ctx))
            {
                return OAuthError("invalid_grant", "授权码无效或已被使用。");
            }
            // The expired code has already been removed above, so the client must run the
            // authorization flow again.
            if (ctx.ExpiresAt <= DateTime.UtcNow)
            {
                return OAuthError("invalid_grant", "授权码已过期，请重新登录。");
            }
            // client_id and redirect_uri are compared with the stored values only when the request
            // supplies them; an empty parameter skips that comparison.
            if (!string.IsNullOrEmpty(clientId) && !string.Equals(clientId, ctx.ClientId, StringComparison.Ordinal))
            {
                return OAuthError("invalid_grant", "client_id 与授权时不一致。");
            }
            if (!string.IsNullOrEmpty(redirectUri) && !string.Equals(redirectUri, ctx.RedirectUri, StringComparison.Ordinal))
            {
                return OAuthError("invalid_grant", "redirect_uri 与授权时不一致。");
            }
            if (string.IsNullOrEmpty(codeVerifier))
            {
                return OAuthError("invalid_grant", "缺少 code_verifier。");
            }
            // PKCE check: Base64Url(SHA-256(ASCII(verifier))) must equal the stored challenge
            // exactly, with an ordinal comparison.
            if (!string.Equals(Sha256Base64Url(codeVerifier), ctx.CodeChallenge, StringComparison.Ordinal))
            {
                return OAuthError("invalid_grant", "code_verifier 与 code_challenge 不匹配。");
            }

            // IssueRefreshToken runs first. It sets ctx.ExpiresAt to the refresh expiry and
            // persists ctx, and then TokenResponse builds the access token from the same ctx.
            return TokenResponse(ctx, IssueRefreshToken(ctx));
        }

        /// <summary>
        /// refresh_token 续期：用 refresh_token 换新的 access_token（旧的作废 = 滚动续期）。
        /// 新 access_token 沿用与授权码一致的 aud / iat / exp / jti 和登录身份透传字段。
        /// </summary>
        private ActionResult ExchangeRefreshToken()
        {
            string rt = Get("refresh_token");
            // A missing parameter and an unknown token return the same invalid_grant message.
            if (string.IsNullOrEmpty(rt))
            {
                return OAuthError("invalid_grant", "RefreshToken 无效，请重新登录。");
            }

            var repo = new ESOAuthTokenRepo();
            CESTypeConnState cs = EsWeb.Models.StateManager.StaticConn;
            cs.db = "ESSystem";
            repo.Connect(cs, "", "");
            ESOAuthToken stored = repo.GetOne(rt);                  // 存在且未到 AuthTokenExpireTime
            if (stored == null)
            {
                return OAuthError("invalid_grant", "RefreshToken 无效，请重新登录。");
            }

            // Restores the context serialized by IssueRefreshToken. Its ExpiresAt is the refresh
            // expiry set at that time, not the five-minute code expiry. An expired context has its
            // row deleted before the request is rejected.
            AuthRequestContext ctx = JsonConvert.DeserializeObject<AuthRequestContext>(stored.AuthRequestContext);
            if (ctx.ExpiresAt <= DateTime.UtcNow)
            {
                repo.Delete(rt);
                return OAuthError("invalid_grant", "RefreshToken 已过期，请重新登录。");
            }

            // 会话维系：刷新 Session 上下文，使 IsLogin 恢复 true（后续 _ESWebLogin 等逻辑才能正常工作）。
            // ① 优先复用当前 Session —— 同一用户的当前 Session 通常还在有效期，
            //    这时 IsLogin 本就为 true，直接复用，无需重登录（最常见情况）。
            if (IsLogin && st.loginInfo.userId == ctx.UserId)
            {
                ctx.DotnetSesId = Session.Id();
            }
            else
            {
                // ② Session 已失效 → 重新登录业务系统以恢复 loginInfo。
                //    这里无法信任当前 Session（它可能是另一个用户的，也可能已经没有了），必须重新建立。
                //    重新走 _ESWebLogin 即可恢复"当前 Session"上下文，
                //    拿到新的 DotnetSesId 写进本次下发的 access_token。
                CesDebug.UnitTest_DEBUG("a5.-ExchangeRefreshToken----------------", "ces_cax_log.txt", true, "");
                // Otherwise the stored login and database are used to log in again. A non-zero ret
                // turns the login's own msg into an invalid_grant error.
                ApiResult loginRet = _ESWebLogin(ctx.UserLogin, "", ctx.Db, 2, "", false, false, 3, true);
                if (loginRet.ret != 0) return OAuthError("invalid_grant", loginRet.msg);
                ctx.DotnetSesId = Session.Id();
            }

            // The old token row is deleted before a replacement is issued, so each refresh token
            // can be redeemed once; a later retry with it fails the GetOne lookup.
            repo.Delete(rt);                                        // 旧 refresh_token 作废（滚动续期）

            // Runs after Session.Id() has been captured into ctx, so the token still carries that
            // session id.
            BaseLogOut();                                           // 换完即退出（不依赖 Session 生命周期）

            // IssueRefreshToken resets ExpiresAt to 30 days from now, so every refresh slides the
            // window forward.
            return TokenResponse(ctx, IssueRefreshToken(ctx));
        }

        /// <summary>把一次授权上下文序列化成 McpJwtUser 并作为 access_token 返回（授权码首发与 refresh 共用）。</summary>
        private ActionResult TokenResponse(AuthRequestContext g, string refreshToken)
        {
            // expiresIn is clamped to the range 60 to 86400 seconds. With the default, iat = now
            // and exp = now + 7200, and expires_in in the response reports the same 7200.
            int expiresIn = GetAccessTokenSeconds();
            long now = McpTime.ToUnixTime(DateTime.Now);
            var m = new McpJwtUser
            {
                iss = GetIssuer(),
                aud = TokenAudience(g),          // 由客户端请求的 resource 决定；未请求则回退配置项 McpResource
                sub = g.UserLogin,
                es_uid = g.UserId,
                es_db = g.Db,
                scope = g.Scope,
                iat = now,
                exp = now + expiresIn,
                jti = Guid.NewGuid().ToString("N"),
                // 其余身份字段随 access_token 透传
                dotnetSesId = g.DotnetSesId,
                es_name = g.UserName,
                es_roles = g.Roles,
                client_id = g.ClientId,
                client_name = g.ClientName
            };

            // McpJwtUser carries both the standard claims and the ES identity fields that are
            // passed through; JwtHelper turns it into the token string.
            string accessToken = JwtHelper.CreateToken(m);

            var resp = new Dictionary<string, object>();
            resp["access_token"] = accessToken;
            resp["token_type"] = "Bearer";
            resp["expires_in"] = expiresIn;
            // Every successful response includes the newly issued refresh_token, for both grant
            // types.
            resp["refresh_token"] = refreshToken;   // 首发与 refresh 都要返回（续期后下发新 refresh）
            resp["scope"] = g.Scope;
            return Content(JsonConvert.SerializeObject(resp), JsonContentType);
        }

        // ---------- /.well-known/oauth-authorization-server ----------

        /// <summary>
        /// OAuth 2.0 授权服务器元数据（RFC 8414）。
        /// MCP 客户端（WorkBuddy 等）在连接时先拉这个文档来自动发现 authorization_endpoint / token_endpoint / 支持的 scope 与 PKCE 方式。
        /// 约定的发现路径是 /.well-known/oauth-authorization-server。
        /// 所有端点 URL 都由 issuer 衍生，不在返回值里写死任何主机名/端口。
        /// </summary>
        public ActionResult Metadata()
        {
            string issuer = GetIssuer();

            var meta = new Dictionary<string, object>();
            meta["issuer"] = issuer;
            meta["authorization_endpoint"] = issuer + "/authorize";
            meta["token_endpoint"] = issuer + "/token";
            meta["registration_endpoint"] = issuer + "/register";
            meta["response_types_supported"] = new[] { "code" };
            meta["grant_types_supported"] = new[] { "authorization_code", "refresh_token" };
            meta["code_challenge_methods_supported"] = new[] { "S256" };
            meta["token_endpoint_auth_methods_supported"] = new[] { "none" };   // 纯协议实现 = public client + PKCE
            // An advertised list only. The scopes actually granted come from ResolveScope and the
            // per-account GetScopes.
            meta["scopes_supported"] = new[] { "es:form:read", "es:template:read", "es:query:read", "es:form:write", "es:template:write", "es:formula:read", "es:formula:write" };
            meta["jwks_uri"] = issuer + "/.well-known/jwks.json";
            meta["subject_types_supported"] = new[] { "public" };
            meta["id_token_signing_alg_values_supported"] = new[] { "HS256" };

            return Content(JsonConvert.SerializeObject(meta), JsonContentType);
        }

        // ---------- 辅助：scope / redirect_uri 白名单 ----------

        /// <summary>
        /// 收紧 scope：请求里的项与本账号基础授权（GetScopes）的逐项交集，按请求顺序返回。
        /// 前端传来什么就信什么会让 MCP 越过权限约束，
        /// 因此 scope 以基础授权为准、请求侧只用于缩窄。
        /// </summary>
        private string ResolveScope(string asked)
        {
            // An empty request grants every allowed scope, joined by spaces. For example, allowed
            // [a,b,c] with request "c,x a" splits into [c,x,a] and keeps "c a", in request order.
            // Matching is case-sensitive, and repeated items are kept as repeated.
            List<string> allowed = GetScopes(st.loginInfo);
            if (string.IsNullOrEmpty(asked)) return string.Join(" ", allowed.ToArray());

            List<string> kept = new List<string>();
            string[] items = asked.Split(new char[] { ' ', ',' }, StringSplitOptions.RemoveEmptyEntries);
            for (int i = 0; i < items.Length; i++) { if (allowed.Contains(items[i])) kept.Add(items[i]); }
            return string.Join(" ", kept.ToArray());
        }

        /// <summary>
        /// redirect_uri 白名单校验（OAuth 2.1 安全要求：不能随便把授权码打回任意地址）。
        /// 规则：
        ///    1. 必须是绝对 URI
        ///    2. WorkBuddy 允许：所有 workbuddy:// URL Scheme 路径（如 `workbuddy://workbuddy/mcp/xxx/oauth/callback`，xxx 可任意变化，但 Path 必须在 workbuddy 域下）
        ///       注意：此处不考虑配置项 `McpRedirectUris` 中的值是否包含 `/oauth/callback`，原因：在workbuddy中部署时这些值存放"访问地址",不是 workbuddy 的回调地址
        ///    3. 显式配置了 McpRedirectUris 时，只允许其中精确匹配的地址
        ///    4. 未配置时只允许 http/https 的 loopback（IsLoopback，覆盖 localhost/127.0.0.1/IPv6），拒绝任何外部主机
        /// </summary>
        private static bool IsAllowedRedirectUri(string uri)
        {
            // Checks run in order: empty or non-absolute URIs are rejected; app-scheme callbacks
            // are accepted without consulting configuration; any other non-http(s) scheme is
            // rejected; a configured list demands an exact match; otherwise only loopback hosts
            // pass.
            if (string.IsNullOrEmpty(uri)) return false;

            Uri u;
            if (!Uri.TryCreate(uri, UriKind.Absolute, out u))
            {
                CesDebug.UnitTest_DEBUG("b1，----", "ces_cax_log.txt", true, "");
                return false;
            }

            // Tested on the raw string, case-insensitively. The URI must both start with the
            // app-scheme prefix and end with the callback suffix.
            bool isWorkBuddyScheme = uri.StartsWith("workbuddy://workbuddy/mcp/", StringComparison.OrdinalIgnoreCase)
                && uri.EndsWith("/oauth/callback", StringComparison.OrdinalIgnoreCase);
            if (!isWorkBuddyScheme && u.Scheme != Uri.UriSchemeHttp && u.Scheme != Uri.UriSchemeHttps)
            {
                CesDebug.UnitTest_DEBUG("IsAllowedRedirectUri false，----,uri=" + uri + "u.Scheme=" + u.Scheme, "ces_cax_log.txt", true, "");
                return false;
            }

            if (isWorkBuddyScheme) return true;  // WorkBuddy scheme 允许，直接返回 true

            // 显式配置的白名单优先
            string configured = Util.GetSetting("McpRedirectUris", "");
            if (!string.IsNullOrEmpty(configured))
            {
                // Entries are split on "," or ";", trimmed, and compared to the whole URI
                // case-insensitively. Once the list is set, loopback addresses pass only if they
                // are listed.
                string[] items = configured.Split(new char[] { ',', ';' }, StringSplitOptions.RemoveEmptyEntries);
                for (int i = 0; i < items.Length; i++)
                {
                    if (string.Equals(items[i].Trim(), uri, StringComparison.OrdinalIgnoreCase)) return true;
                }
                return false;
            }

            // 默认只放行 loopback（含 IPv6 [::1]），拒绝 http/https 的任何外部主机
            return u.IsLoopback;
        }

        // ---------- 辅助 ----------

        /// <summary>
        /// 构造登录页地址：把当前完整 URL（/Authorize 带全参数）作为 redirect 参数，
        /// 登录成功会回到这里继续授权。
        /// </summary>
        private string BuildLoginUrl()
        {
            // A null or blank setting falls back to the built-in login route.
            string loginUrl = (Util.GetSetting("McpLoginUrl", "") ?? "").Trim();
            if (string.IsNullOrEmpty(loginUrl))
            {
                loginUrl = "/index.html#/login2";
            }

            // McpLoginUrl 若是纯路径（以 / 开头）且 EsWeb 部署在子应用路径下（而非站点根），
            //    需要拼上应用路径前缀。例如部署在 http://host/EsWeb/ 下时，ApplicationPath 为 "/EsWeb"，
            //    此时 McpLoginUrl="/index.html#/login2" 必须解析为 "/EsWeb/index.html#/login2"。
            //    部署在站点根（ApplicationPath 为空）时保持原样。
            string appRoot = (Request.ApplicationPath ?? "").TrimEnd('/');
            bool isAbsoluteUrl = loginUrl.StartsWith("http://", StringComparison.OrdinalIgnoreCase)
                              || loginUrl.StartsWith("https://", StringComparison.OrdinalIgnoreCase);
            // The check that loginUrl does not already start with appRoot + "/" stops a path that
            // already includes the application prefix from being prefixed twice.
            if (!isAbsoluteUrl && appRoot.Length > 0 && loginUrl.StartsWith("/") && !loginUrl.StartsWith(appRoot + "/", StringComparison.Ordinal))
            {
                loginUrl = appRoot + loginUrl;
            }

            // 登录地址必须带上 redirect 参数，登录成功后才能回到 /Authorize 继续授权
            string raw = Request.Url.AbsolutePath + Request.Url.Query;
            string sep = loginUrl.IndexOf('?') < 0 ? "?" : "&";
            string url = loginUrl + sep + "redirect=" + HttpUtility.UrlEncode(raw);

            // 把 MCP 客户端发来的 client_id 与 client_name 原样下发，登录页可据此做提示
            string cid = Get("client_id");
            // These are re-read from the request, without the 64-character clipping that Authorize
            // applies to its own copies, and are appended only when non-empty.
            string cname = Get("client_name");
            if (cid.Length > 0) url += "&client_id=" + HttpUtility.UrlEncode(cid);
            if (cname.Length > 0) url += "&client_name=" + HttpUtility.UrlEncode(cname);
            return url;
        }

        /// <summary>
        /// 服务端点对外根地址（issuer）：WorkBuddy 等 MCP 客户端会把它当作 base URL 来拼各端点
        /// （/mcp、/authorize、/token）。
        /// 优先使用配置项 McpIssuer（完整 https 根地址，末尾不带 /）；未配置时回退为
        /// 当前请求的根地址（scheme://host[:port] + ApplicationPath）。
        /// </summary>
        private string GetIssuer()
        {
            string configured = (Util.GetSetting("McpIssuer", "") ?? "").Trim();
            if (!string.IsNullOrEmpty(configured)) return configured.TrimEnd('/');

            string root = Request.Url.GetLeftPart(UriPartial.Authority) + (Request.ApplicationPath ?? "").TrimEnd('/');
            return root.TrimEnd('/');
        }

        /// <summary>
        /// 默认 aud：配置项 McpResource 中的第一项（逗号/分号分隔）；未配置时为空。
        /// </summary>
        private static string GetAudience()
        {
            string resouce = Util.GetSetting("McpResource", "");
            string configured = (resouce ?? "").Trim();
            int sep = configured.IndexOfAny(new char[] { ',', ';' });
            return sep < 0 ? configured : configured.Substring(0, sep).Trim();
        }

        /// <summary>按授权上下文取 aud：授权请求带了 resource 就写入，否则回退 GetAudience。</summary>
        private static string TokenAudience(AuthRequestContext g)
        {
            // g.Resource was already normalized by MatchResource during Authorize, so the aud
            // claim uses the configured spelling.
            return !string.IsNullOrEmpty(g.Resource) ? g.Resource : GetAudience();
        }

        /// <summary>在配置项 McpResource（逗号/分号分隔）中查找请求的 resource，返回匹配项；未配置或不匹配时返回空。</summary>
        private static string MatchResource(string resource)
        {
            // With McpResource unset, every non-empty resource returns an empty string, so
            // Authorize rejects any request that sends resource.
            if (string.IsNullOrEmpty(resource)) return "";
            string configured = (Util.GetSetting("McpResource", "") ?? "").Trim();
            if (string.IsNullOrEmpty(configured)) return "";
            string[] items = configured.Split(new char[] { ',', ';' }, StringSplitOptions.RemoveEmptyEntries);
            for (int i = 0; i < items.Length; i++)
            {
                if (string.Equals(items[i].Trim(), resource, StringComparison.OrdinalIgnoreCase)) return items[i].Trim();
            }
            return "";
        }

        /// <summary>access_token 有效期（秒，配置项 McpTokenExpiresIn，区间 [60, 86400]）。</summary>
        private static int GetAccessTokenSeconds()
        {
            // Out-of-range settings are pulled to the bounds. For example, 30 becomes 60 and
            // 100000 becomes 86400.
            int v = Util.GetSetting("McpTokenExpiresIn", DefaultAccessTokenSeconds);
            if (v < 60) v = 60;
            if (v > 24 * 60 * 60) v = 24 * 60 * 60;
            return v;
        }

        /// <summary>
        /// 签发 refresh_token：复用仓储做"一次性 token + 登录上下文"的存取（AuthToken 做 key，
        /// 删除即一次性消耗；顺带获得仓储 SweepExpiredTokens 的自动清理），token 解析后再反序列化回来。
        /// 滑动过期：AuthTokenExpireTime / ExpiresAt 都刷新到 30 天后。
        /// </summary>
        private string IssueRefreshToken(AuthRequestContext g)
        {
            // This mutates the caller's context. ExpiresAt is set before serialization so the
            // stored JSON and AuthTokenExpireTime agree on the same 30-day UTC expiry.
            g.ExpiresAt = DateTime.UtcNow.AddDays(RefreshTokenDays);
            string rt = NewTicketId();

            var repo = new ESOAuthTokenRepo();
            CESTypeConnState cs = EsWeb.Models.StateManager.StaticConn;
            cs.db = "ESSystem";
            repo.Connect(cs, "", "");
            // The refresh token itself is the record key, and the whole context travels as JSON in
            // AuthRequestContext for ExchangeRefreshToken to restore.
            ESOAuthToken stored = new ESOAuthToken
            {
                AppId = g.AppId,
                Computer = "",                               // 本端点无此信息，留空
                Ip = "",
                ClientId = g.ClientId,
                UserLogin = g.UserLogin,
                UserId = g.UserId,
                UserName = g.UserName,
                AuthToken = rt,
                AuthTokenIssueTime = DateTime.Now,
                AuthTokenExpireTime = g.ExpiresAt,           // 滑动过期：续期时顺延
                AuthRequestContext = JsonConvert.SerializeObject(g)
            };
            // The record is persisted before the token is returned to the client.
            repo.Save(stored);

            return rt;
        }

        /// <summary>读取请求参数（form 或 query）。</summary>
        private string Get(string name)
        {
            // Request[name] in System.Web searches the query string, form, cookies and server
            // variables. A null result becomes an empty string, and other values are trimmed.
            string v = Request[name];
            return v != null ? v.Trim() : "";
        }

        /// <summary>OAuth 标准错误响应：HTTP 400 + JSON { error, error_description }（/token 端点用，RFC 6749 §5.2 要求 400）。</summary>
        private ActionResult OAuthError(string error, string description)
        {
            // 生成一次性 hint（16 位 hex），随响应头与响应体一起返回，便于用户反馈时定位。
            Guid newHint = Guid.NewGuid();
            // The hint is the first 16 hex characters of a fresh GUID. It is returned in both the
            // header and the body so that a user's report can be matched to server logs.
            string hint = newHint.ToString("N").Substring(0, 16);

            // 响应头补一份，方便代理层/日志采集
            Response.Headers["X-EsWeb-Hint"] = hint;

            // 响应体给 WorkBuddy：标准字段 error_description + 自定义字段 hint
            var resp = new Dictionary<string, string>();
            resp["error"] = error;
            resp["error_description"] = description;
            resp["hint"] = hint;

            // Always 400. Register and the pre-redirect branch of Authorize use this helper as
            // well as /token.
            Response.StatusCode = 400;
            return Content(JsonConvert.SerializeObject(resp), JsonContentType);
        }

        /// <summary>把授权错误也回写到回调地址（RFC 6749 §4.1.2.1；RFC 8707：无效 resource 返回 invalid_target）。</summary>
        private ActionResult RedirectError(string redirectUri, string error, string description, string state)
        {
            // Parameters are appended with "?" or "&" using the same rule as the success redirect.
            // Each value is URL-encoded, and state is echoed only when the client sent one.
            StringBuilder sb = new StringBuilder(redirectUri);
            sb.Append(redirectUri.IndexOf('?') < 0 ? "?" : "&");
            sb.Append("error=").Append(HttpUtility.UrlEncode(error));
            sb.Append("&error_description=").Append(HttpUtility.UrlEncode(description));
            if (!string.IsNullOrEmpty(state))
            {
                sb.Append("&state=").Append(HttpUtility.UrlEncode(state));
            }
            return Redirect(sb.ToString());
        }

        /// <summary>
        /// 授权成功后的中转页：300 毫秒后用 JS 跳转回调地址，
        /// 并提供"重新打开"按钮兜底。
        /// </summary>
        private ActionResult OAuthSuccessPage(string callbackUrl)
        {
            // 回调 URL 带 code，禁止缓存
            Response.Headers["Cache-Control"] = "no-store";
            // The page's URL carries the authorization code, so both modern and HTTP/1.0 caches
            // are told not to store it.
            Response.Headers["Pragma"] = "no-cache";

            // 用 JSON 做 JS 字符串字面量转义（可防止回调 URL 中的引号/分号破坏脚本），
            // </ 替换为 <\/ 避免回调地址包含 </script> 截断脚本上下文
            string jsUrl = JsonConvert.SerializeObject(callbackUrl).Replace("</", "<\\/");

            // The placeholder __JSURL__ is replaced by the escaped, quoted URL literal. The script
            // navigates once after 300 ms, and the button repeats the same navigation.
            string html = @"<!DOCTYPE html>
<html lang='zh-CN'>
<head>
<meta charset='utf-8'>
<meta name='viewport' content='width=device-width,initial-scale=1'>
<title>连接成功 - WorkBuddy</title>
<style>
body{margin:0;padding:0;background:#f5f7fa;font-family:-apple-system,BlinkMacSystemFont,'Segoe UI','Microsoft YaHei',sans-serif;}
.box{max-width:520px;margin:12vh auto;background:#fff;border-radius:12px;box-shadow:0 8px 30px rgba(0,0,0,.08);padding:48px 40px;text-align:center;}
.icon{width:64px;height:64px;margin:0 auto 20px;border-radius:50%;background:#e8f7ee;color:#22a06b;font-size:36px;line-height:64px;}
h1{font-size:22px;color:#1f2329;margin:0 0 12px;}
p{font-size:15px;color:#646a73;margin:0 0 28px;line-height:1.7;}
button{background:#3370ff;color:#fff;border:0;border-radius:6px;padding:11px 24px;font-size:14px;cursor:pointer;}
button:hover{background:#245bdb;}
.hint{font-size:12px;color:#8f959e;margin-top:20px;}
</style>
</head>
<body>
<div class='box'>
  <div class='icon'>&#10003;</div>
  <h1>WorkBuddy 已连接成功</h1>
  <p>请返回 WorkBuddy 界面查看</p>
  <button id='btnOpen' type='button'>重新打开 WorkBuddy</button>
  <div class='hint'>如果 WorkBuddy 没有自动弹出，请点击上面的按钮</div>
</div>
<script>
(function(){
  var url = __JSURL__;
  function openApp(){ window.location.href = url; }
  document.getElementById('btnOpen').addEventListener('click', openApp);
  setTimeout(openApp, 300);
})();
</script>
</body>
</html>";

            return Content(html.Replace("__JSURL__", jsUrl), "text/html; charset=utf-8");
        }

        /// <summary>生成不可猜测的一次性 ID（Base64Url 编码的 32 字节随机数，256 bit 熵）。</summary>
        private static string NewTicketId()
        {
            // 32 bytes Base64-encode to 44 characters with one "=", which Base64Url trims, leaving
            // 43 characters.
            byte[] buff = new byte[32];
            using (RNGCryptoServiceProvider rng = new RNGCryptoServiceProvider()) { rng.GetBytes(buff); }
            return Base64Url(buff);
        }

        /// <summary>SHA256(ASCII(input)) → Base64Url（PKCE 用）。</summary>
        private static string Sha256Base64Url(string input)
        {
            using (SHA256 sha = SHA256.Create())
            {
                // Encoding.ASCII turns any non-ASCII character into "?", so only verifiers made of
                // ASCII characters hash as sent.
                return Base64Url(sha.ComputeHash(Encoding.ASCII.GetBytes(input)));
            }
        }

        private static string Base64Url(byte[] buff)
        {
            // Maps + to -, / to _ and strips the padding; for example, "ab+/cw==" becomes
            // "ab-_cw".
            return Convert.ToBase64String(buff).Replace("+", "-").Replace("/", "_").TrimEnd('=');
        }

        /// <summary>一次性授权请求上下文（保存在内存中，兑换或刷新时使用）。</summary>
        private sealed class AuthRequestContext
        {
            /// <summary>
            /// This context is serialized to JSON in refresh-token records, so renaming or retyping
            /// fields affects the deserialization of records that are already stored.
            /// </summary>
            public string ClientId = "";
            public string ClientName = "";
            public string RedirectUri = "";
            /// <summary>客户端请求的 resource（RFC 8707）；有值则 /token 以它回填 aud。</summary>
            public string Resource = "";
            public string Scope = "";
            public string CodeChallenge = "";
            /// <summary>
            /// AppId and UserId are copied from loginInfo. UserId is also used to decide whether
            /// the session can be reused on refresh.
            /// </summary>
            public int AppId;
            public string UserLogin = "";
            public int UserId;
            public string UserName = "";
            public string Db = "";
            public string[] Roles = new string[0];
            /// <summary>
            /// Set at code issue and replaced on every refresh with the session that was active or
            /// re-established at that point.
            /// </summary>
            public string DotnetSesId = "";
            /// <summary>
            /// Holds the five-minute code expiry while the context sits in Codes, then the 30-day
            /// refresh expiry once IssueRefreshToken has run.
            /// </summary>
            public DateTime ExpiresAt;
        }

        /// <summary>POST /register 动态注册的客户端记录（client_id 由服务端生成）。</summary>
        private sealed class RegisteredClient
        {
            /// <summary>
            /// Each field maps to one key of the RFC 7591 registration response built in Register.
            /// </summary>
            public string ClientId = "";
            public string ClientName = "";
            public string[] RedirectUris = new string[0];
            public string[] GrantTypes = new string[0];
            public string[] ResponseTypes = new string[0];
            public string Scope = "";
            /// <summary>RFC 7591 client_id_issued_at：注册时间（Unix 秒）。</summary>
            public long IssuedAt;
        }
    }
    #endregion
}
