/*
 * Authenticates Web API calls before their actions run and turns every outcome into a logged JSON
 * reply. ExecuteAsync resolves the action and, for anything except GetToken, runs ValidCommon.
 * ValidCommon reads the AppKey, token, Timestamp and Sign headers, connects to the app's database,
 * and checks the timestamp, the enabled flag, the allowed action names, the token and its expiry,
 * and an MD5 signature. ValidForGetToken does the matching checks for token requests and adds a
 * call-rate limit. connect must run before the other helpers, because it fills the repositories
 * and settings they read. GetWhere turns condition lists into per-table SQL filter text.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using System.Web;
using System.Web.Http;
using CLDBCommon;
using EsWeb.Utility;
using Newtonsoft.Json;

namespace EsWeb.Controllers
{
   /// <summary>
   /// Framework authorization is switched off here, so access control rests on the header checks
   /// run from ExecuteAsync.
   /// </summary>
   [AllowAnonymous]
   public class WebApiBaseController : ApiController
   {
      /// <summary>
      /// Comma list of the operators GetWhere will pass into SQL; an operator not in this list
      /// becomes "=".
      /// </summary>
      protected const string cstParamOp = "=,>,<,>=,<=,<>,like,between";
      /// <summary>
      /// Maps each reply code to a message taken from resources, with built-in fallback text. Code
      /// 102 is also returned for an action missing from the allowed names, with the action name
      /// appended in brackets.
      /// </summary>
      public static Dictionary<int, string> errCodeDic = new Dictionary<int, string>()
      {
         {0,"ok"},
         {100,Util.GetString(Resources.res.ResourceManager,"R84708",@"时间戳无效或已过期")},
         {101,Util.GetString(Resources.res.ResourceManager,"R84709",@"AppKey不存在")},
         {102,Util.GetString(Resources.res.ResourceManager,"R84710",@"WebApi未启用")},
         {103,Util.GetString(Resources.res.ResourceManager,"R84711",@"Sign签名错误")},
         {104,Util.GetString(Resources.res.ResourceManager,"R84712",@"接口调用频繁，请稍后再试")},
         {105,Util.GetString(Resources.res.ResourceManager,"R84713",@"access_token无效或已过期")},
         {106,Util.GetString(Resources.res.ResourceManager,"R84714",@"必填参数未指定或无效")},
         {107,Util.GetString(Resources.res.ResourceManager,"R84715",@"此模板禁止访问")},
         {108,Util.GetString(Resources.res.ResourceManager,"R84716",@"pageSize的取值范围是1~100")},
         {109,Util.GetString(Resources.res.ResourceManager,"R84717",@"模板不存在")},
         {110,Util.GetString(Resources.res.ResourceManager,"R84729",@"未找到符合条件的表单")},
         {111,Util.GetString(Resources.res.ResourceManager,"R84733",@"自定义查询不存在")},
         {112,Util.GetString(Resources.res.ResourceManager,"R84734",@"此自定义查询禁止访问")},
         {999,Util.GetString(Resources.res.ResourceManager,"R84735",@"其他错误")}
      };

      /// <summary>
      /// Table and field names are pasted into the SQL text by GetWhere, so conditions whose names
      /// contain anything besides word characters are dropped.
      /// </summary>
      private static readonly Regex m_oNameRegex = new Regex(@"^\w+$");

      /// <summary>
      /// Taken from StateManager.StaticConn by connect and pointed at the database registered for
      /// the AppKey.
      /// </summary>
      private CESTypeConnState m_oStaticConn;
      private ESWebApiSettingRepo m_oApiSettingRepo;
      private ESWebApiRequestLogRepo m_oRequestLogRepo;
      /// <summary>
      /// Settings row for the AppKey, loaded by connect; ValidCommon, AllowCall and AddRequestLog
      /// all read it.
      /// </summary>
      protected ESWebApiSetting m_oApiSetting;

      /// <summary>
      /// Exposes the connection to derived controllers; GetWhere uses its dbmsType to pick the
      /// quote characters for names.
      /// </summary>
      protected CESTypeConnState st
      {
         get { return m_oStaticConn; }
      }

      /// <summary>
      /// Returns false when appKey is empty or when StateManager has no database for it. Otherwise
      /// it gives the connection a fresh GUID as webLocalDBKey, connects both repositories and
      /// loads the settings.
      /// </summary>
      protected bool connect(string appKey)
      {
         if (String.IsNullOrEmpty(appKey))
            return false;
         var db = EsWeb.Models.StateManager.GetWebApiDB(appKey);
         if (String.IsNullOrEmpty(db))
            return false;
         m_oStaticConn = EsWeb.Models.StateManager.StaticConn;
         m_oStaticConn.db = db;
         m_oStaticConn.webLocalDBKey = Guid.NewGuid().ToString();
         m_oApiSettingRepo = new ESWebApiSettingRepo();
         m_oApiSettingRepo.Connect(m_oStaticConn);
         m_oApiSetting = m_oApiSettingRepo.GetOne(appKey);
         m_oRequestLogRepo = new ESWebApiRequestLogRepo();
         m_oRequestLogRepo.Connect(m_oStaticConn);
         return true;
      }

      /// <summary>
      /// Returns "" on success, or the repository's error text when the update fails.
      /// </summary>
      protected string UpdateToken(string appKey, string token, DateTime expDate)
      {
         if (!m_oApiSettingRepo.UpdateToken(appKey, token, expDate))
         {
            return m_oApiSettingRepo.ErrDescription;
         }
         return "";
      }

      /// <summary>
      /// Looks up the text form of objId in the comma-separated AllowObjIds list of the loaded
      /// settings.
      /// </summary>
      protected bool AllowCall(int objId)
      {
         return Pubfunc.ItemExists(objId.ToString(), m_oApiSetting.AllowObjIds, ",");
      }

      /// <summary>
      /// Count is used only to visit every header; the lambda always returns true. Key matching is
      /// exact, the first value of a matching header is taken, and the result is "" when the header
      /// is absent. ValidCommon uses a request extension method instead.
      /// </summary>
      protected string GetHeader(string key)
      {
         string v = "";
         base.Request.Headers.Count(item =>
         {
            if (item.Key == key)
            {
               var vv = item.Value;
               v = vv.ToArray()[0];
            }
            return true;
         });
         return v;
      }

      /// <summary>
      /// Does nothing before connect has set up the log repository.
      /// </summary>
      protected void AddRequestLog(ResponeBase res, CESEnum_WebApiAction action)
      {
         if (m_oRequestLogRepo == null)
            return;
         var context = (HttpContextWrapper)Request.Properties["MS_HttpContext"];
         var ip = context != null ? context.Request.UserHostAddress : "";
         // A loopback caller is logged with all of this machine's non-link-local addresses, joined
         // by "|".
         if (ip == "127.0.0.1" || ip == "::1")
         {
            var ips = Dns.GetHostEntry(Environment.MachineName).AddressList;
            ip = string.Join("|", ips.Where(t => t.IsIPv6LinkLocal == false).Select(t => t.ToString()).ToArray());
         }
         DateTime op_date = DateTime.Now;
         m_oRequestLogRepo.AddLog(res.hint, res.errcode, res.errmsg, action, op_date, m_oApiSetting.AppKey, ip);
      }

      /// <summary>
      /// The checks run in a fixed order, so an unknown key reports 101 even if the timestamp is
      /// also bad. The signature is MD5 of AppKey + timestamp + AppSecret. The client's value is
      /// upper-cased before comparing, so only an upper-case MD5_Str result can match. More than
      /// 100 logged getToken calls in the last two hours gives 104.
      /// </summary>
      protected ResponeBase ValidForGetToken(string appKey, string timestamp, string sign)
      {
         if (!connect(appKey))
            return new ResponeBase(101, errCodeDic[101]);
         if (!Valid_Timestamp(timestamp))
            return new ResponeBase(100, errCodeDic[100]);
         if (!m_oApiSetting.Enable)
            return new ResponeBase(102, errCodeDic[102]);
         var str = m_oApiSetting.AppKey + timestamp + m_oApiSetting.AppSecret;
         var s = Pubfunc.MD5_Str(str);
         if (sign.ToUpper() != s)
            return new ResponeBase(103, errCodeDic[103]);

         var tm = DateTime.Now;
         var callTimes = m_oRequestLogRepo.GetLogCnt(m_oApiSetting.AppKey, CESEnum_WebApiAction.getToken, tm.AddHours(-2), tm);
         if (callTimes > 100)
            return new ResponeBase(104, errCodeDic[104]);
         return new ResponeBase(0, errCodeDic[0]);
      }

      /// <summary>
      /// Expects a 10-character Unix time in seconds, and a value of 0 is rejected. It is converted
      /// to local time, and a difference of 10 minutes or more either way fails: 9.5 minutes
      /// passes, exactly 10 does not.
      /// </summary>
      private bool Valid_Timestamp(string timestamp)
      {
         if (string.IsNullOrEmpty(timestamp) || timestamp.Length != 10)
            return false;
         var num = ConvertHelper.ToInt64(timestamp);
         if (num == 0)
            return false;
         var now = DateTime.Now;
         System.DateTimeOffset startTime = new System.DateTimeOffset(1970, 1, 1, 0, 0, 0, TimeSpan.Zero);
         var tm = startTime.AddSeconds(num);
         var dt = tm.LocalDateTime;
         var span = now.Subtract(dt);
         if (Math.Abs(span.TotalMinutes) >= 10)
            return false;
         return true;
      }

      /// <summary>
      /// Uses the same order of checks as ValidForGetToken, then adds the action-name and token
      /// checks.
      /// </summary>
      protected ResponeBase ValidCommon(System.Net.Http.HttpRequestMessage request, string actionName)
      {
         string appKey = request.GetHeader("AppKey");

         string ESServer_access_token = request.GetHeader("ESServer_access_token");
         string timestamp = request.GetHeader("Timestamp");
         string sign = request.GetHeader("Sign");
         if (!connect(appKey))
            return new ResponeBase(101, errCodeDic[101]);
         if (!Valid_Timestamp(timestamp))
            return new ResponeBase(100, errCodeDic[100]);
         if (!m_oApiSetting.Enable)
            return new ResponeBase(102, errCodeDic[102]);

         // Both sides are lower-cased, so Names "GetList,GetForm" accepts the action "getform".
         string names = m_oApiSetting.Names.ToLower();
         if (!names.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries).Contains(actionName.ToLower()))
         {
            return new ResponeBase(102, string.Format("{0}[{1}]", errCodeDic[102],actionName));
         }
         
         var now = DateTime.Now;
         // The token must match exactly, and it counts as expired once the current time passes
         // TokenExpDate.
         if (ESServer_access_token != m_oApiSetting.Token || now > m_oApiSetting.TokenExpDate)
         {
            return new ResponeBase(105, errCodeDic[105]);
         }
         var dic = new Dictionary<string, string>() {
            {"AppKey",m_oApiSetting.AppKey},
            {"ESServer_access_token",m_oApiSetting.Token},
            {"Timestamp",timestamp},
            {"AppSecret",m_oApiSetting.AppSecret}
         };
         // Sorting by key gives AppKey, AppSecret, ESServer_access_token, Timestamp, so the signed
         // text is key + secret + token + timestamp with no separators.
         var dicV = dic.OrderBy(o => o.Key).ToDictionary(o => o.Key, o => o.Value);
         var signStr = string.Join("", dicV.Values.ToList());
         var s = Pubfunc.MD5_Str(signStr);
         if (sign.ToUpper() != s)
         {
            return new ResponeBase(103, errCodeDic[103]);
         }
         return new ResponeBase(0, errCodeDic[0]);
      }

      /// <summary>
      /// Parses the current action name into the enum, ignoring case; Enum.Parse throws when no
      /// member matches.
      /// </summary>
      protected HttpResponseMessage Api(ResponeBase res, HttpStatusCode code = HttpStatusCode.OK)
      {
         string action = base.ControllerContext.GetActionName();
         CESEnum_WebApiAction actionEnum = (CESEnum_WebApiAction)Enum.Parse(typeof(CESEnum_WebApiAction), action, true);
         return Api(actionEnum, res, code);
      }

      /// <summary>
      /// Every reply is logged before it is serialized. Errors also go out with status 200 by
      /// default, so clients must read errcode.
      /// </summary>
      protected HttpResponseMessage Api(CESEnum_WebApiAction action, ResponeBase res, HttpStatusCode code = HttpStatusCode.OK)
      {
         AddRequestLog(res, action);
         HttpResponseMessage result = new HttpResponseMessage(code)
         {
            Content = new StringContent(JsonConvert.SerializeObject(res))
         };
         return result;
      }

      /// <summary>
      /// Turns a value into text by type. A null becomes "" for strings and dates, or "0" for
      /// numbers. Non-numeric text becomes "0" for numbers. Parseable dates are rewritten as
      /// "yyyy-MM-dd HH:mm:ss", unparseable date text is returned unchanged, and a failed date
      /// conversion gives "".
      /// </summary>
      protected string GetV(object v,ESDataTypes dataType)
      {
         switch (dataType)
         {
            case ESDataTypes.esdtString:
               if (v == null)
                  v = "";
               break;
            case ESDataTypes.esdtInt:
               if (v == null || (v is string && !Pubfunc.IsNumeric(v.ToString())))
               {
                  v = 0;
               }
               else
               {
                  // Convert.ToInt32 rounds a non-string number, so 2.6 becomes 3.
                  v = Convert.ToInt32(v);
               }
               break;
            case ESDataTypes.esdtDouble:
               if (v == null || (v is string && !Pubfunc.IsNumeric(v.ToString())))
               {
                  v = 0;
               }
               else
               {
                  v = Convert.ToDouble(v);
               }
               break;
            case ESDataTypes.esdtDate:
               if (v == null || string.IsNullOrEmpty(v.ToString()))
               {
                  v = "";
               }
               else
               {
                  if (Pubfunc.IsDate(v.ToString()))
                  {
                     try
                     {
                        var dd = Convert.ToDateTime(v);
                        v = dd.ToString("yyyy-MM-dd HH:mm:ss");
                     }
                     catch
                     {
                        v = "";
                     }
                  }
                  else
                  {
                     v = v.ToString();
                  }
               }
               break;
            default:
               if (v == null)
                  v = "";
               else
               {
                  v = v.ToString();
               }
               break;
         }
         return v.ToString();
      }

      /// <summary>
      /// rcWhere collects every condition per table, while dataWhere keeps only those with
      /// filterData 1. Each table seen gets an entry in both, even if it stays empty. Existing text
      /// in the dictionaries is extended, not replaced.
      /// </summary>
      protected void GetWhere(List<_cond> conds, ref Dictionary<string, string> rcWhere, ref Dictionary<string, string> dataWhere)
      {
         if (conds == null || conds.Count == 0)
            return;

         string op;
         string s;
         string where = "";
         foreach (var cond in conds)
         {
            if (cond.dtName == null || cond.fldName == null || !m_oNameRegex.IsMatch(cond.dtName) || !m_oNameRegex.IsMatch(cond.fldName))
               continue;

            op = cond.op;
            if (!Pubfunc.f_itemExists(op, cstParamOp, ","))
               op = "=";

            if (!rcWhere.ContainsKey(cond.dtName))
               rcWhere.Add(cond.dtName, "");
            if (!dataWhere.ContainsKey(cond.dtName))
               dataWhere.Add(cond.dtName, "");

            // Only "between" uses value1, as the upper bound.
            if (op.ToLower() == "between")
            {
               s = string.Format("{4}{0}{5}.{4}{1}{5} between N'{2}' and N'{3}'", cond.dtName, cond.fldName, Pubfunc.Instead(cond.value, 1), Pubfunc.Instead(cond.value1, 1), SqlHelper.LeftSquareBrackets(st.dbmsType), SqlHelper.RightSquareBrackets(st.dbmsType));
            }
            else
            {
               // For table T, field F, op "like" and value ab, this gives T.F like N'%ab%', with
               // each name wrapped in SqlHelper's quote characters. Other operators get no percent
               // signs.
               s = string.Format("{5}{0}{6}.{5}{1}{6} {2} N'{3}{4}{3}'", cond.dtName, cond.fldName, op, (op.ToLower() == "like") ? "%" : "", Pubfunc.Instead(cond.value, 1), SqlHelper.LeftSquareBrackets(st.dbmsType), SqlHelper.RightSquareBrackets(st.dbmsType));
            }

            where = rcWhere[cond.dtName];
            // Appends the new condition to the table's text, joined with " and ".
            Pubfunc.f_appItemToList(s, ref where, " and ");
            rcWhere[cond.dtName] = where;

            if (cond.filterData == 1)
            {
               where = dataWhere[cond.dtName];
               Pubfunc.f_appItemToList(s, ref where, " and ");
               dataWhere[cond.dtName] = where;
            }
         }

      }

      /// <summary>
      /// The action is resolved before it runs, so a request that fails validation never reaches
      /// the action. The name is compared case-sensitively with "GetToken", which skips these
      /// checks because callers have no token yet.
      /// </summary>
      public override Task<HttpResponseMessage> ExecuteAsync(System.Web.Http.Controllers.HttpControllerContext controllerContext, CancellationToken cancellationToken)
      {
         var selector = controllerContext.Configuration.Services.GetActionSelector();
         var actionDescriptor = selector.SelectAction(controllerContext);
         string actionName = actionDescriptor.ActionName;
         if (actionName != "GetToken")
         {
            var v = ValidCommon(controllerContext.Request, actionName);
            if (v.errcode != 0)
            {
               CESEnum_WebApiAction actionEnum = (CESEnum_WebApiAction)Enum.Parse(typeof(CESEnum_WebApiAction), actionName, true);
               base.Initialize(controllerContext); //这里不设置的话ControllerContext可能会为空
               if (base.Request != null)
               {
                  // base.ExecuteAsync is skipped on this path, so the controller is tied to the
                  // request for disposal.
                  base.Request.RegisterForDispose(this);
               }
               var result = Api(actionEnum, v, System.Net.HttpStatusCode.OK);
               // Hands back the error reply as an already completed task.
               var source = new TaskCompletionSource<HttpResponseMessage>();
               source.SetResult(result);
               return source.Task;
            }
         }

         return base.ExecuteAsync(controllerContext, cancellationToken);

      }

   }
}
