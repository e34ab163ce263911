/*
 * Resolves which application database a request works against, and seeds per-application state.
 * GetDBName falls back from an explicit id to the session's application id, then looks that id up
 * in the list ES_ApplicationDAL returns. InitBI walks every application, saves a system session
 * for it and runs ES_BITableBLL.Sync, then discards the web session before moving on to the next
 * application.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using MiviBex.DAL;
using MiviBex.Model;
using MiviBex.Common;

namespace MiviBex.BLL
{
    public class ES_ApplicationBLL
    {
         

        public static List<ES_ApplicationModel> GetList(ref string errMsg)
        {
            return ES_ApplicationDAL.GetList(ref errMsg);
        }
         

        /// <summary>
        /// 通过客户端ID取指定数据库
        /// </summary>
        /// <param name="appId"></param>
        /// <returns></returns>
        public static string GetDBName(int appId =0 )
        {
           // Zero means no id was given, so the id is taken from the current session record; it
           // stays 0 if there is none.
           if(appId ==0)
            {
                ES_SesLogModel sessionModel = ES_SesLogBLL.GetBySesId();
                if(sessionModel!=null)
                {
                    appId = sessionModel.AppId;
                }
            } 
            if(appId >0)
            {
                var errMsg = "";
                // The full application list is read on each call and searched by id; an id with no
                // match, or a non-positive id, yields an empty string.
                var app = ES_ApplicationDAL.GetList(ref errMsg).FirstOrDefault(o => o.AppId == appId);
                if (app == null) return "";
                return app.Db;
            }
            return "";
            
        }



        public static void InitBI(ref string errMsg)
        {
            var apps = ES_ApplicationBLL.GetList(ref errMsg);
            if (apps != null)
            {
                foreach (var app in apps)
                {
                    try
                    {
                        var sessionModel = new ES_SesLogModel();
                        sessionModel.AppId = app.AppId;
                        sessionModel.AppName = app.Db;
                        sessionModel.UserId = 1;
                        sessionModel.UserName = "系统";
                        sessionModel.AuthTokenExpire = DateTime.Now.AddMinutes(1);
                        ES_SesLogBLL.SaveDict(sessionModel);
                        var user = new ES_SesLogModel();
                        user.UserName = "系统";
                        user.UserId = 1;
                        ES_BITableBLL.Sync(user);
                    }
                    catch (Exception ex)
                    {
                        LogHelper.Error("登录失败", ex);
                    }
                    finally
                    {
                        // Runs whether the sync succeeds or fails, clearing UserId and abandoning
                        // the session so the next application starts without the previous login.
                        System.Web.HttpContext.Current.Session["UserId"] = null;
                        System.Web.HttpContext.Current.Session.Abandon();
                    }
                }
            }
        }

    }
}
