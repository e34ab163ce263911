/*
 * Base for authenticated Web API controllers, where the AuthApi filter guards every action. Before
 * the pipeline runs, the session behind the request's QZToken is loaded into BaseInfo, and UserID
 * and Token are read from it.
 */
using MiviBex.BLL;
using MiviBex.Common;
using MiviBex.Model;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using System.Web;
using System.Web.Http.Controllers;

namespace MiviBex.Web
{
    [AuthApiAttribute()]
    public class BaseApiController : _ApiController
    {
        public BaseModel BaseInfo { get; private set;}

        public int UserID { get { return BaseInfo == null ? 0 : BaseInfo.UID; } }
        public string Token { get { return BaseInfo == null ? "" : BaseInfo.Token; } }

        /// <summary>
        /// 初始化访问令牌基础参数
        /// </summary>
        /// <param name="req"></param>
        public void InitBaseParam(HttpRequest req)
        {
            HttpHelper.GetRefer(true, req);
            LogHelper.Debug("QZToken:" + (string.IsNullOrEmpty(req.Get("QZToken")) ? "" : "***"));
            // The cached session is tried first; the token lookup runs only when the cache yields
            // nothing and a QZToken was sent.
            ES_SesLogModel model = ES_SesLogBLL.GetByCache();
            if (model == null && req.Get("QZToken") != null)
            {
                model = ES_SesLogBLL.GetByAuthToken(req.Get("QZToken").ToString());
            }
            // Without a session, UID is 0 and Token is the QZToken value as sent.
            BaseInfo = new BaseModel { UID = model == null ? 0 : model.UserId,
                Token = model == null ? ConvertHelper.ToString(req.Get("QZToken")) : model.AuthToken.SafeToString(),
                Platform = ConvertHelper.ToInt32(req.Get("Platform")),
                UserModel = model };
            LogHelper.Debug(BaseInfo);
        }

        /// <summary>
        /// 初始化访问令牌基础参数
        /// </summary>
        public override Task<HttpResponseMessage> ExecuteAsync(HttpControllerContext controllerContext, CancellationToken token)
        {
            // Runs before base.ExecuteAsync, which runs the filter pipeline, so BaseInfo is filled
            // even before AuthApi decides.
            InitBaseParam(HttpContext.Current.Request);
            return base.ExecuteAsync(controllerContext, token);
        }
    }
}
