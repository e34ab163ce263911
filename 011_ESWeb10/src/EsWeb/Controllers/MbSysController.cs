/*
 * Admin-only Web API actions that read, save and delete per-application integration settings: a
 * WeChat work app, a WeChat official-account/mini-program pair, DingTalk and Feishu apps, WeChat
 * official accounts with their reply rules and menus, and global URL and proxy settings. Most
 * actions scope their repository lookups to st.loginInfo.appId, and save actions create a blank
 * entity when none is stored, so one call serves both insert and update. A save writes the entity
 * first, then the WebUrl/IP settings through Util.WriteSetting, and then refreshes StateManager so
 * cached state sees the change. Failures come back as Api(-1, "number:description") from the
 * repository error fields or through EchoError. Reply rules and menu items are guarded by IsOwnMp
 * before they are read or written.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Web;
using System.Web.Http;
using System.Data;

using Newtonsoft.Json;
using EsWeb.Models;

namespace EsWeb.Controllers
{
    [Auth(new[] { "Admin" })]
    public class MbSysController : BaseApiController
    {
       #region WeChat
        // Looks up the type-0 app row for the current appId and returns its fields, merged with
        // the global WebUrl and IP settings.
        public ApiResult GetWxApp()
        {
            int s_appid = st.loginInfo.appId;

            WxAppRepository _repo = new WxAppRepository(st);
            WxApp_ it = _repo.GetOneByAppId(s_appid, 0);

            // A null result and a row whose Id is 0 are both treated as "not configured"; the same
            // test recurs in the actions below.
            if (it == null || it.Id == 0)
            {
                it = new WxApp_();
                it.EncodingAESKey = Pubfunc.RandomString(43);
                it.Token = Pubfunc.RandomString(10);
            }

            // domain and ip come from the global settings rather than from the app row, so every
            // integration page shows the same WebUrl/IP pair.
            return Api(new
            {
                id = it.Id,
                corpId = it.CorpId,
                agentId = it.AgentId,
                secret = it.Secret,
                url = it.Url,
                scanLogin = it.ScanLogin,

                domain = Util.GetSetting("WebUrl", ""),
                ip = Util.GetSetting("IP","")
            });
        }

        // Upserts the type-0 app row for the current appId, then stores domain and ip as global
        // settings.
        public ApiResult SaveWxApp(string corpId, int agentId, string secret,string domain, string ip,
           string url, bool scanLogin)
        {
            int s_appid = st.loginInfo.appId;

            WxAppRepository _repo = new WxAppRepository(st);
            WxApp_ it = _repo.GetOneByAppId(s_appid, 0);

            // The stored row is reused when present, so an edit keeps its Id; otherwise a new
            // entity is filled in from scratch.
            if (it == null || it.Id == 0)
            {
                it = new WxApp_();
            }

            it.CorpId = corpId;
            it.AgentId = agentId;
            it.Secret = secret;
            // domain is kept twice: as RedirectDomain on this row and as the global WebUrl setting
            // written below.
            it.RedirectDomain = domain;
            it.Url = url;
            it.UpdTime = DateTime.Now;
            // WxAppName is st.db with "_WxApp" appended.
            it.WxAppName = st.db + "_WxApp";
            it.AppId = s_appid;
            // CustomMenu and AppType are reset to 0 on every save; AppType 0 is the value
            // GetOneByAppId is queried with in this region.
            it.CustomMenu = 0;
            it.AppType = 0;
            it.ScanLogin = scanLogin;

            // When the row cannot be saved, the action returns before any setting is written or
            // state reloaded, so nothing global changes.
            if (!_repo.Save2DB(it))
            {
                return Api(-1, _repo.ErrNumber + ":" + _repo.ErrDescription);
            }

            Dictionary<string, string> d = new Dictionary<string, string>();
            d.Add("WebUrl", domain);
            d.Add("IP", ip);
            Util.WriteSetting(d);

            // Reload runs after both the row and the settings are written, so the refreshed state
            // sees both.
            EsWeb.Models.StateManager.Reload();

            return Api(it);

        }

        // Deleting when no row is stored counts as success and returns an empty result.
        public ApiResult DelWxApp()
        {
            int s_appid = st.loginInfo.appId;
            WxAppRepository _repo = new WxAppRepository(st);
            WxApp_ it = _repo.GetOneByAppId(s_appid, 0);

            if (it == null || it.Id == 0)
            {
                return Api();
            }

            if (!_repo.Delete(it.Id))
            {
                return Api(-1, _repo.ErrNumber + ":" + _repo.ErrDescription);
            }
            return Api();

        }

        // Builds the menu JSON for the given agent and pushes it through the helper registered for
        // that agent.
        public ApiResult CreateMenu(int agentId, string url)
        {
            string baseUrl = url.Substring(0, url.IndexOf("/WxLink/", StringComparison.InvariantCultureIgnoreCase) + 1);

            // The appId here is read through thisConn.m_stateForEsCore3.loginInfo.
            WxMenu m = new WxMenu(agentId, baseUrl, thisConn.m_stateForEsCore3.loginInfo.appId);
            string s_menu = m.ToJson();

            StateManager.log.log("create menu,url=" + s_menu);

            string errInfo = "";
            // When no helper exists for agentId, errInfo is filled through the ref parameter and
            // returned as the message.
            IWxHelper helper = StateManager.GetWxHelper(agentId, ref errInfo);
            if (helper == null)
            {
                return Api(-1, errInfo);
            }

            helper.CreateMenu(agentId, s_menu);
            // The helper's error is copied into m_err before it is tested.
            this.m_err.SetError(helper.ErrInfo);

            if (helper.ErrInfo.ErrNumber != 0)
            {
                EchoError(helper.ErrInfo.ErrNumber, helper.ErrInfo.ErrDescription);
            }

            return Api();
        }

        #endregion

		#region WxMiniApp
             
        // Returns the global WebUrl/IP settings, mixed with the official-account credentials and
        // the mini-program credentials when those rows exist.
        public ApiResult GetWxMiniApp()
        {
 
            object o = new
            {
                domain = Util.GetSetting("WebUrl", ""),
                ip = Util.GetSetting("IP", ""),
            };

            int s_appid = st.loginInfo.appId;

            WxAppRepository _repo = new WxAppRepository(st);
            // Both rows use AppType 1; the agent id constant is what tells the official-account
            // row (cstMpAgentId) from the mini-program row (cstMiniAgentId).
            WxApp_ it = _repo.GetOneByAppId(s_appid, 1, cstMpAgentId);

            // mpCorpId and mpSecret are added to the result only when a row comes back; otherwise
            // those keys are absent.
            if (it != null)
            {
                o = Util.Mixin(o, new
                {
                    mpCorpId = it.CorpId,
                    mpSecret = it.Secret
                });
            }

            it = _repo.GetOneByAppId(s_appid, 1, cstMiniAgentId);
            if (it != null)
            {
                o = Util.Mixin(o, new
                {
                    corpId = it.CorpId,
                    secret = it.Secret
                });

            }

            return Api(o);
        }

        // Saves two rows in order: the official-account row first, then the mini-program row.
        public ApiResult SaveWxMiniApp( string mpCorpId, string mpSecret,string corpId,string secret)
        {
            int s_appid = st.loginInfo.appId;

            WxAppRepository _repo = new WxAppRepository(st);
            WxApp_ it = _repo.GetOneByAppId(s_appid, 1, cstMpAgentId);

            if (it == null || it.Id == 0)
            {
                it = new WxApp_();
            }

            it.AgentId = cstMpAgentId;
            it.CorpId = mpCorpId;
            it.Secret = mpSecret;
            it.WxAppName = st.db + "_WxMpApp";
            it.AppId = s_appid;
            it.AppType = 1;
            // If the first save fails, the mini-program row is not touched; if the second fails,
            // the first is already stored.
            if (!_repo.Save2DB(it))
            {
                return Api(-1, _repo.ErrNumber + ":" + _repo.ErrDescription);
            }

            it = _repo.GetOneByAppId(s_appid, 1, cstMiniAgentId);

            if (it == null || it.Id == 0)
            {
                it = new WxApp_();
            }
            it.AgentId = cstMiniAgentId;
            it.CorpId = corpId;
            it.Secret = secret;
            it.WxAppName = st.db + "_WxMiniApp";
            it.AppId = s_appid;
            it.AppType = 1;
            if (!_repo.Save2DB(it))
            {
                return Api(-1, _repo.ErrNumber + ":" + _repo.ErrDescription);
            }

            // Reload is reached only after both saves succeed.
            EsWeb.Models.StateManager.Reload();

            return Api();

        }

        // Deletes each of the two rows independently, skipping any that are not stored.
        public ApiResult DelWxMiniApp()
        {
            int s_appid = st.loginInfo.appId;
            WxAppRepository _repo = new WxAppRepository(st);
            WxApp_ it = _repo.GetOneByAppId(s_appid, 1, cstMpAgentId);

            if (it != null && it.Id != 0)
            {
                if (!_repo.Delete(it.Id))
                {
                    // A failure on the official-account row returns before the mini-program row is
                    // tried.
                    return Api(-1, _repo.ErrNumber + ":" + _repo.ErrDescription);
                }
            }
            it = _repo.GetOneByAppId(s_appid, 1, cstMiniAgentId);

            if (it != null && it.Id != 0)
            {
                if (!_repo.Delete(it.Id))
                {
                    return Api(-1, _repo.ErrNumber + ":" + _repo.ErrDescription);
                }
            }
            return Api();

        }
       #endregion

        #region DingTalk
        // Same pattern as GetWxApp for the single DingTalk row of the current appId; the lookup
        // takes no type or agent argument.
        public ApiResult GetDingApp()
        {
            int s_appid = st.loginInfo.appId;
            DingAppRepository _repo = new DingAppRepository(st);
            DingApp_ it = _repo.GetOneByAppId(s_appid);

            if (it == null || it.Id == 0)
            {
                it = new DingApp_();
            }

            return Api(new
            {
                id = it.Id,
                corpId = it.CorpId,
                agentId = it.AgentId,
                appKey = it.AppKey,
                secret = it.Secret,
                token = it.Token,
                url = it.Url,
                scanLogin = it.ScanLogin,

                domain = Util.GetSetting("WebUrl", ""),
                ip = Util.GetSetting("IP", "")
            });
        }

        // Upserts the DingTalk row; agentId is a long here, unlike the int used for WeChat.
        public ApiResult SaveDingApp(string corpId, long agentId, string appKey, string appSecret,
             string domain, string ip, string url, bool scanLogin)
        {
            
            int s_appid = st.loginInfo.appId;
            DingAppRepository _repo = new DingAppRepository(st);

            DingApp_ it = _repo.GetOneByAppId(s_appid);

            if (it == null || it.Id == 0)
            {
                it = new DingApp_();
            }

            it.CorpId = corpId;
            it.AgentId = agentId;
            it.AppKey = appKey;
            it.Secret = appSecret;
            it.DingAppName = st.db + "_DingApp";
            it.AppId = s_appid;
            it.CustomMenu = 0;

            it.Url = url;
            it.ScanLogin = scanLogin;



            // As with the WeChat save, settings and reload follow only a successful row save.
            if (!_repo.Save2DB(it))
            {
                return Api(-1, _repo.ErrNumber + ":" + _repo.ErrDescription);
            }

            Dictionary<string, string> d = new Dictionary<string, string>();
            d.Add("WebUrl", domain);
            d.Add("IP", ip);
            Util.WriteSetting(d);

            StateManager.Reload();

            return Api(it);

        }

        public ApiResult DelDingApp()
        {
            int s_appid = st.loginInfo.appId;
            DingAppRepository _repo = new DingAppRepository(st);
            DingApp_ it = _repo.GetOneByAppId(s_appid);

            if (it == null || it.Id == 0)
            {
                return Api();
            }

            // This repository's Delete takes the entity rather than its Id.
            if (!_repo.Delete(it))
            {
                return Api(-1, _repo.ErrNumber + ":" + _repo.ErrDescription);
            }
            return Api();

        }


        #endregion

        #region Feishu

        // Returns the Feishu row for the current appId with the global WebUrl/IP settings.
        public ApiResult GetFsApp()
        {
            int s_appid = st.loginInfo.appId;
            FsAppRepository _repo = new FsAppRepository(st);
            FsApp_ it = _repo.GetOneByAppId(s_appid);
            if (it == null || it.Id == 0)
            {
                it = new FsApp_();
            }

            return Api(new
            {
                id = it.Id,
                fsAppId = it.FsAppId,
                fsAppSecret = it.FsAppSecret,
                url = it.Url,
                scanLogin = it.ScanLogin,

                domain = Util.GetSetting("WebUrl", ""),
                ip = Util.GetSetting("IP", "")
            });
        }

        // scanLogin defaults to false when the caller omits it.
        public ApiResult SaveFsApp(string fsAppId, string fsAppSecret,
           string domain, string ip, string url,bool scanLogin=false)
        {
            int s_appid = st.loginInfo.appId;
            FsAppRepository _repo = new FsAppRepository(st);

            FsApp_ it = _repo.GetOneByAppId(s_appid);

            if (it == null || it.Id == 0)
            {
                it = new FsApp_();
            }

            it.FsAppId = fsAppId;
            it.FsAppSecret = fsAppSecret;
            it.FsAppName = st.db + "_FsApp";
            it.AppId = s_appid;
            it.Url = url;
            it.ScanLogin = scanLogin;

            // Settings and reload follow only a successful row save.
            if (!_repo.Save2DB(it))
            {
                return Api(-1, _repo.ErrNumber + ":" + _repo.ErrDescription);
            }

            Dictionary<string, string> d = new Dictionary<string, string>();
            d.Add("WebUrl", domain);
            d.Add("IP", ip);
            Util.WriteSetting(d);

            StateManager.Reload();

            return Api(it);

        }

        // Deleting when nothing is stored counts as success.
        public ApiResult DelFsApp()
        {
            int s_appid = st.loginInfo.appId;
            FsAppRepository _repo = new FsAppRepository(st);
            FsApp_ it = _repo.GetOneByAppId(s_appid);

            if (it == null || it.Id == 0)
            {
                return Api();
            }

            if (!_repo.Delete(it))
            {
                return Api(-1, _repo.ErrNumber + ":" + _repo.ErrDescription);
            }
            return Api();
        }

        #endregion
		#region WxMp
        // Lists the official accounts of the current appId, exposing only id and name.
        public ApiResult GetMpList()
        {
            int s_appid = st.loginInfo.appId;
            WxMpRepository _repo = new WxMpRepository(st);
            var list = _repo.GetAll(s_appid);

            return Api(new
            {
                list = from t in list
                       select new
                       {
                           id = t.Id,
                           name = t.Name,
                       }
            });

        }

        // Returns one official account, or a blank one when the id is missing or belongs to
        // another appId, so another app's account is never returned.
        public ApiResult GetMpApp(int id)
        {
            int s_appid = st.loginInfo.appId;
            WxMpRepository _repo = new WxMpRepository(st);
            var it = _repo.GetOne(id);
            if( it==null ||  it.Id==0 || it.EsAppId != st.loginInfo.appId)
            {
                it = new WxMp();
                

            }
            // An unsaved entity is tied to the current appId and given a random 43-character
            // EncodingAESKey and 10-character Token as form defaults.
            if (it.Id == 0)
            {
                it.EsAppId = st.loginInfo.appId;
                if (string.IsNullOrEmpty(it.EncodingAESKey))
                {
                    it.EncodingAESKey = Pubfunc.RandomString(43);
                    it.Token = Pubfunc.RandomString(10);
                }
            }

            // Util.Mixin adds the global domain and ip onto the account object before it is
            // returned.
            return Api(Util.Mixin(it, new
            {
                domain = Util.GetSetting("WebUrl", ""),
                ip = Util.GetSetting("IP", ""),
            }));
        }

        // Upserts an official account; an id that belongs to another appId returns an empty result
        // without saving.
        public ApiResult SaveMpApp(int id,int mpType, string name,string wxAccount,  string wxAppId, string wxAppSecret, string token,
            string encodingAESKey, string url)
        {
            WxMpRepository _repo = new WxMpRepository(st);
            var it = _repo.GetOne(id);
            if (it != null && it.Id != 0 && it.EsAppId != st.loginInfo.appId)
            {
                return Api();
            }
            if (it == null || it.Id == 0)
            {
                 // A new account is tied to the current appId at creation.
                 it =new WxMp{ EsAppId = st.loginInfo.appId };
            }

            it.MpType = mpType;
            it.Name = name;
            it.WxAccount = wxAccount;
            it.WxAppId = wxAppId;
            it.WxAppSecret = wxAppSecret;
            it.Token = token;
            it.EncodingAESKey = encodingAESKey;
            it.Url = url;

            if (!_repo.Save(it))
            {
                return Api(-1, _repo.ErrNumber + ":" + _repo.ErrDescription);
            }

            // Only the official-account cache is reloaded here (LoadWxMps), not the full
            // StateManager.Reload.
            EsWeb.Models.StateManager.LoadWxMps();

            return Api(it);

        }

        public ApiResult DelMpApp(int id)
        {
            WxMpRepository _repo = new WxMpRepository(st);
            var it = _repo.GetOne(id);

            // The account is deleted only when its EsAppId matches the current appId; otherwise
            // the result is empty.
            if (it.EsAppId != st.loginInfo.appId)
            {
                return Api();
            }

            if (!_repo.Delete(id))
            {
                return Api(-1, _repo.ErrNumber + ":" + _repo.ErrDescription);
            }

            return Api(it);
        }

        // True only when the account exists (non-null, non-zero Id) and belongs to the current
        // appId. The reply-rule and menu actions use it as their guard.
        private bool IsOwnMp(int mpId)
        {
            WxMp mp = new WxMpRepository(st).GetOne(mpId);
            return mp != null && mp.Id != 0 && mp.EsAppId == st.loginInfo.appId;
        }

        // Lists the reply rules of an owned account; for any other account the result is empty.
        public ApiResult GetMpReplyList(int mpId)
        {
            if (!IsOwnMp(mpId))
            {
                return Api();
            }

            WxMpReplyRepository _repo = new WxMpReplyRepository(st);

            List<WxMpReply> list = _repo.GetAll(mpId);

            return Api(new
            {
                list = from it in list
                       select new
                       {
                           id = it.Id,
                           name = it.Name,
                           ruleKey = it.RuleKey,
                           canDel= (it.OtherCanUpd || st.loginInfo.userId == it.CreUId)
                       }
            });


        }

        public ApiResult GetMpReplyItem(int id)
        {
            WxMpReplyRepository _repo = new WxMpReplyRepository(st);
            WxMpReply it = _repo.GetOne(id);

            // Ownership is checked only for a stored rule; an Id of 0 skips the check.
            if (it != null && it.Id != 0 && !IsOwnMp(it.WxMpId))
            {
                return Api();
            }

            return Api(new
            {
                id = it.Id,
                name = it.Name,
                ruleKey=it.RuleKey,
                inputParams=it.InputParams,
                replyContent=it.ReplyContent,
                dts=it.Dts,
                filter=it.Filter,
                fills=it.Fills,
                otherCanUpd=it.OtherCanUpd,
                topN=it.TopN,
                canUpd= (!it.OtherCanUpd && st.loginInfo.userId != it.CreUId && id !=0 ? false :true )
            });

        }

        // Upserts a reply rule after two guards: edit permission on the stored rule, then
        // ownership of the accounts involved.
        public ApiResult SaveMpReplyItem(int id, int mpId, string name,string ruleKey, string inputParams,string replyContent, 
            string dts,string filter,bool otherCanUpd,int topN,List<WxMpReplyFill> fills)
        {
            WxMpReplyRepository _repo = new WxMpReplyRepository(st);
            WxMpReply it;
            if (id != 0)
            {
                it = _repo.GetOne(id);
            }
            else
            {
                it = new WxMpReply();
            }

            if (it.Id != 0 && !it.OtherCanUpd && st.loginInfo.userId != it.CreUId)
            {
                return Api();
            }

            // Both the target mpId and the stored rule's current account must be owned, so a rule
            // cannot be moved into or out of another app's account.
            if (!IsOwnMp(mpId) || (it.Id != 0 && !IsOwnMp(it.WxMpId)))
            {
                return Api();
            }

            it.WxMpId = mpId;
            it.Name = name;
            it.RuleKey = ruleKey;
            it.InputParams = inputParams;
            it.ReplyContent = replyContent;
            it.Dts = dts;
            it.Filter = filter;
            it.OtherCanUpd = otherCanUpd;
            it.TopN = topN;

            // Fills are replaced as a whole; a null or empty list leaves the rule with no fills.
            it.Fills.Clear();
            if (fills != null && fills.Count > 0)
            {
                it.Fills.AddRange(fills);
            }

            if (!_repo.Save(it))
            {
                EchoError(_repo);
            }

            return Api(it);
 
        }

        // Runs a rule that the caller supplies against sample input and returns both the input and
        // the output.
        public ApiResult TestMpReplyItem(WxMpReply it, string input)
        {

            // A rule with no fills returns ReplyContent unchanged as the output, and MakeSpec_ is
            // skipped.
            if (it.Fills.Count == 0)
            {
                return Api(new { input = input, output = it.ReplyContent });
             
            }

            //从ReplyContent变成Spec才能解析
            WxMpReplyRepository _repo = new WxMpReplyRepository(st);
            if (!_repo.MakeSpec_(it))
            {
                EchoError(_repo);
            }

            string v = _repo.Execute(it, input);
            return Api(new { input = input, output = v });

        }

        public ApiResult DelMpReplyItem(int id)
        {
            WxMpReplyRepository _repo = new WxMpReplyRepository(st);
            WxMpReply it = _repo.GetOne(id);
            // Uses the same permission rule as canDel, plus ownership of the rule's account; a
            // missing rule returns an empty result.
            if( it==null ||  (!it.OtherCanUpd && st.loginInfo.userId != it.CreUId) || !IsOwnMp(it.WxMpId) )
            {
                return Api();
            }

            if (!_repo.Delete(id))
            {
                EchoError(_repo);
            }

            return Api();
        }

        // Lists the queryable tables for the current user, projected to id, name, display name and
        // schema.
        public ApiResult GetDBTables()
        {
            ESDBTableRepo _repo = new ESDBTableRepo();
            // The repository is connected explicitly before the query, unlike the other
            // repositories, which take st in their constructor.
            _repo.Connect(st);
            ESDBTables list = _repo.GetAllForDesigner_Qry(st.loginInfo.userId, true);

            if (list == null)
            {
                EchoError(_repo);
            }

            return Api(from t in list
                       select new
                       {
                           id = t.Id,
                           name = t.Name,
                           nameCN = t.RealName,
                           schem = t.Schem
                       });
        }

        // Returns the menu items of an owned account as a flat list; superId 0 marks a top-level
        // item, as CreateMpMenu treats it.
        public ApiResult GetMpMenuList(int mpId)
        {
            if (!IsOwnMp(mpId))
            {
                return Api();
            }

            WxMpMenuRepository _repo = new WxMpMenuRepository(st);
            var list = _repo.GetAll(mpId);

            return Api(new
            {
                list = from it in list
                       select new
                       {
                           id = it.Id,
                           name = it.Name,
                           orderNo = it.OrderNo,
                           superId = it.SuperId
                       }
            });

        }

        public ApiResult GetMpMenuItem(int id)
        {
            WxMpMenuRepository _repo = new WxMpMenuRepository(st);
            WxMpMenu it = _repo.GetOne(id);

            // Ownership is checked only for a stored item.
            if (it != null && it.Id != 0 && !IsOwnMp(it.WxMpId))
            {
                return Api();
            }

            return Api(it);

        }


        // Upserts a menu item; wxMpId and superId are used only when creating one, and a stored
        // item keeps its account, parent, Level and OrderNo.
        public ApiResult SaveMpMenuItem(int id, int wxMpId, int superId,
            string name, int menuType, int linkObjId, string linkObjName, string linkUrl)
        {
            WxMpMenuRepository _repo = new WxMpMenuRepository(st);
            WxMpMenu it;
            if (id != 0)
            {
                it = _repo.GetOne(id);
            }
            else
            {
                // A new item gets Level 1 at top level (superId 0) and 2 otherwise, and is placed
                // after its siblings: with 2 items already under superId 4, OrderNo becomes 3.
                it = new WxMpMenu
                {
                    WxMpId = wxMpId,
                    SuperId = superId,
                    Level = (superId == 0 ? 1 : 2),
                    OrderNo = _repo.GetAll(wxMpId).Where(t => t.SuperId == superId).Count() + 1
                };
            }

            // Ownership is checked on the item's own account after it is loaded or created.
            if (!IsOwnMp(it.WxMpId))
            {
                return Api();
            }

            it.Name = name;
            it.LinkObjId = linkObjId;
            it.LinkObjName = linkObjName;
            it.LinkUrl = linkUrl;
            // menuType is cast directly from int to CESEnum_MpMenuType.
            it.MenuType =(CESEnum_MpMenuType)  menuType;

            if (!_repo.Save(it))
            {
                EchoError(_repo);
            }

            return Api(it);
        }

        public ApiResult DelMpMenuItem(int id)
        {
            WxMpMenuRepository _repo = new WxMpMenuRepository(st);
            WxMpMenu it = _repo.GetOne(id);
            // A missing item or one from another account returns an empty result without deleting.
            if (it == null || !IsOwnMp(it.WxMpId))
            {
                return Api();
            }
            if (!_repo.Delete(id))
            {
                EchoError(_repo);
            }

            return Api();
        }

        // Renumbers menu items so each one's position in ids becomes its OrderNo: ids [9,4,7] give
        // 9→1, 4→2, 7→3.
        public ApiResult UpdMpMenuOrds( int mpId,List<int> ids)
        {
            if (!IsOwnMp(mpId))
            {
                return Api();
            }

            WxMpMenuRepository _repo = new WxMpMenuRepository(st);
            var list = _repo.GetAll(mpId);

            for (int i = 0; i < ids.Count; i++)
            {
                // Ids not found in this account's menu list are skipped, so items of other
                // accounts are never renumbered; items left out of ids keep their old OrderNo.
                WxMpMenu it = list.Find(t => t.Id == ids[i]);
                if (it != null)
                {
                    it.OrderNo = i + 1;
                    if (!_repo.Save(it))
                    {
                        EchoError(_repo);
                    }
                }
            }
            return Api();
 
        }

        // Builds the official-account menu JSON from the stored items and sends it through the
        // caller registered for the account's WxAccount.
        public ApiResult CreateMpMenu( int mpId)
        {
            StateManager.log.log("CreateMpMenu():Begin");
            WxMpRepository _repo = new WxMpRepository(st);
            WxMp wx = _repo.GetOne(mpId);

            if (wx == null || wx.Id == 0 || wx.EsAppId != st.loginInfo.appId)
            {
                return Api();
            }

            string baseUrl = wx.Url.Substring(0, wx.Url.IndexOf("/MpWxlink/", StringComparison.CurrentCultureIgnoreCase));

            //组合菜单组
            WxMpMenuRepository _menuRepo = new WxMpMenuRepository(st);
            List<WxMpMenu> menus = _menuRepo.GetAll(mpId);

            StateManager.log.log("CreateMpMenu(): List.Count=" + menus.Count());

            foreach (var m in menus)
            {
                // List and form items get LinkUrl rebuilt in memory: a form item with WxAccount
                // "acc" and LinkObjId 12 becomes "{baseUrl}/WxApp/OpenTmp?wx=acc&id=12"; a list
                // item uses DoQry.
                if (m.MenuType == CESEnum_MpMenuType.list || m.MenuType == CESEnum_MpMenuType.form)
                {
                    m.LinkUrl = string.Format("{0}/WxApp/{1}?wx={2}&id={3}", baseUrl, (m.MenuType == CESEnum_MpMenuType.form ? "OpenTmp" : "DoQry"), wx.WxAccount, m.LinkObjId);
                }
            }

            List<object> btn = new List<object>();
            // Top-level items are taken in OrderNo order. Those without children become "view"
            // buttons keyed "V"+Id; the others carry sub_button entries built from their children
            // in the order GetAll returned them.
            foreach (var it in menus.Where(t => t.SuperId == 0).OrderBy(t => t.OrderNo))
            {
                if (!menus.Exists(s => s.SuperId == it.Id))
                {
                    btn.Add(new
                    {
                        type = "view",
                        name = it.Name,
                        key = "V" + it.Id,
                        url = it.LinkUrl
                    });
                }
                else
                {
                    btn.Add(new
                    {
                        name = it.Name,
                        sub_button = from s in menus.Where(s => s.SuperId == it.Id)
                                     select new
                                     {
                                         type = "view",
                                         name = s.Name,
                                         url = s.LinkUrl
                                     }
                    });
                }

            }

            string json = JsonConvert.SerializeObject(
                    new
                    {
                        button = btn
                    });

            StateManager.log.log("CreateMpMenu():Menu json: " + json);
            string ss = StateManager.GetWxMpCaller(wx.WxAccount).CreateMenu(json);

            // Success is detected by finding the text "errcode":0 in the raw response; any other
            // response is returned as the message.
            bool ok = ss.Contains("\"errcode\":0");
            return Api(new
            {
                code = (ok ? 0 : -1),
                msg = (ok ? "OK" : ss)
            });
        }

        #endregion

		#region Global Setting
        // Returns the stored global settings; Port is converted to an integer through
        // ConvertHelper.ToInt32.
        public ApiResult GetGlobalConfig(string app)
        {
            return Api(new
            {
                app = Util.GetSetting("App", ""),
                host = Util.GetSetting("Host", ""),
                ip = Util.GetSetting("IP", ""),
                domain = Util.GetSetting("WebUrl", ""),
                port = ConvertHelper.ToInt32(Util.GetSetting("Port", "")),

                proxyServer = Util.GetSetting("ProxyServer", ""),
                proxyPort = Util.GetSetting("ProxyPort", ""),
                proxyUser = Util.GetSetting("ProxyUser", ""),
                proxyPwd = Util.GetSetting("ProxyPwd", ""),
                proxyDomain = Util.GetSetting("ProxyDomain", ""),

            });
        }

        // Writes only the settings whose parameters are non-null, so omitted fields keep their
        // stored values while an empty string still overwrites.
        public ApiResult SaveGlobalConfig(string domain=null, string ip=null
            ,string proxyServer=null,string proxyPort=null, string proxyUser=null, string proxyPwd=null, string proxyDomain = null)
        {
            Dictionary<string, string> d = new Dictionary<string, string>();
            if (domain != null)
            {
                d.Add("WebUrl", domain);
            }
            if (ip != null)
            {
                d.Add("IP", ip);
            }
            if (proxyServer != null)
            {
                d.Add("ProxyServer", proxyServer);
            }
            if (proxyPort != null)
            {
                d.Add("ProxyPort", proxyPort);
            }
            if (proxyUser != null)
            {
                d.Add("ProxyUser", proxyUser);
            }
            if (proxyPwd != null)
            {
                d.Add("ProxyPwd", proxyPwd);
            }
            if (proxyDomain != null)
            {
                d.Add("ProxyDomain", proxyDomain);
            }

            // When no parameter was supplied, nothing is written.
            if (d.Count > 0)
            {
                Util.WriteSetting(d);
            }

            return Api();
        }
		#endregion

     
    }
}
