/*
 * Caching helpers over WebCache and UserCache that load application, home page, link, picture,
 * template name, dropdown and license data from the repositories only on a cache miss. Several
 * keys carry the session database name, and picture keys also the session id, so entries for
 * different databases or sessions do not mix. Repository failures become exceptions: an
 * ApiException through EchoError or a plain Exception carrying the error number and description.
 * Methods taking upd or update skip the cache read and store the fresh value.
 */
using CLDBCommon;
using CoESDBWrapperLib_x64;
using EsWeb.Models;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;

namespace EsWeb.Utility
{
    public class CacheHelper
    {
        /// <summary>
        /// Throws an ApiException with the repository's error number and description and never
        /// returns, so code after a call to it runs only on success.
        /// </summary>
        private static void EchoError(ESBaseObj obj)
        {
            throw new ApiException(obj.ErrNumber, obj.ErrDescription);
        }
       /// <summary>
       /// 获取应用项
       /// </summary>
       /// <param name="st">连接参数</param>
       /// <param name="upd">是否强制更新</param>
       /// <returns></returns>
        public static cESApplications GetApps(CESTypeConnState st, bool upd = false)
        {
            // Applications are cached with no key argument and no database prefix; upd forces a
            // reload.
            var apps = WebCache.Get<cESApplications>();
            if (apps == null || upd)
            {
                var rep = new ESApplicationRepo();
                rep.Connect(st);
                apps = rep.GetAll();
                if (apps == null)
                {
                    EchoError(rep);
                }
                foreach (var t in apps)
                {
                    if (!string.IsNullOrEmpty(t.Icon))
                    {
                        // An icon file whose path does not already end in a separator plus "icon"
                        // (case-insensitive) is moved to "app_icon_<AppId>" in the same folder.
                        // For example, AppId 7 with icon "D:\data\a.png" becomes
                        // "D:\data\app_icon_7". Icon is updated only after copy and delete both
                        // succeed; any IO error leaves it as it was.
                        if (!t.Icon.EndsWith(Path.DirectorySeparatorChar + "icon", StringComparison.OrdinalIgnoreCase))
                        {
                            try
                            {
                                string dst = Path.GetDirectoryName(t.Icon) + Path.DirectorySeparatorChar + "app_icon_" + t.AppId.ToString();
                                File.Copy(t.Icon,dst,true);
                                File.Delete(t.Icon);
                                t.Icon = dst;
                            }
                            catch
                            { }
                        }

                    }
                }
                WebCache.Set<cESApplications>(apps);
            }
            return apps;
        }

        public static Models.WebSetting GetWebSetting(CESTypeConnState st)
        {
            var home = GetESHome(st);
            // A blank WebSetting yields default settings; otherwise the stored JSON is
            // deserialized.
            if (string.IsNullOrWhiteSpace(home.WebSetting))
            {
                return new Models.WebSetting();
            }
            return Newtonsoft.Json.JsonConvert.DeserializeObject<Models.WebSetting>(home.WebSetting);
        }

        public static ESHome GetESHome(CESTypeConnState st, bool upd = false)
        {
            // Cached per database name for 5 minutes; upd skips the read and replaces the entry.
            var o = upd ? null : WebCache.Get<ESHome>(st.db);
            if (o == null)
            {
                var rep = new ESHomeRepo();
                rep.Connect(st);
                o = rep.GetOne(true, false);
                WebCache.Set<ESHome>(st.db, o,5);
            }

            return o;
        }




        /// <summary>
        /// 从缓存中取，如没有则执行委托，并保存
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="func"></param>
        /// <returns></returns>
        public static T Get<T>(Func<T> func, string key= "", int minutes = 20, bool upd = false)
        {
            // Cache-aside: read the key unless upd is set, and on a null value run func and store
            // its result for the given minutes (20 by default). A null from func is also passed to
            // Set.
            var o = upd? default(T): WebCache.Get<T>(key);
            if (o == null)
            {
                o = func();
                WebCache.Set<T>(key,o, minutes);
            }
            return o;
        }

        /// <summary>
        /// 从缓存中取
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <returns></returns>
        public static T Get<T>(string key = "")
        {
            // Read-only lookup: returns whatever WebCache holds for key, without loading anything.
            return WebCache.Get<T>(key);
        }


        /// <summary>
        /// 获取连接标题
        /// </summary>
        /// <param name="nos"></param>
        /// <returns></returns>
        public static Dictionary<string, string> GetLinks(CESTypeConnState st, List<string> nos)
        {
            // Duplicates in nos are looked up once. Cached numbers are answered from WebCache and
            // the rest are fetched in one call with a comma-joined list. Example: ["A","B","A"]
            // with only "A" cached fetches "B" alone. Numbers the database does not return are
            // absent from the result.
            string preFix = st.db + "_";
            var result = new Dictionary<string, string>();
            List<string> tmpNos = new List<string>();
            foreach (var no in nos.Distinct())
            {
                var s = WebCache.Get<string>(preFix + no);
                if (s != null)
                {
                    result.Add(no, s.ToString());
                }
                else
                {
                    tmpNos.Add(no);
                }
            }
            if (tmpNos.Count > 0)
            {
                var rep = new cRepCaseRepo();
                rep.Connect(st);
                CLDBCommon.IESRecordset ds = rep.GetCaseLinkByLinkNos(string.Join(",", tmpNos.ToArray()));
                if (rep.ErrNumber != 0)
                {
                    throw new Exception(rep.ErrNumber + rep.ErrDescription);
                }
                while (!ds.eof)
                {
                    string LinkNo = ds.get_fieldsText("LinkNo", "");
                    string disPlay = ds.get_fieldsText("display", "");
                    if (!result.ContainsKey(LinkNo))
                    {
                        result.Add(LinkNo, disPlay);
                    }
                    // Each fetched display text is cached for 5 minutes under the db-prefixed link
                    // number; ContainsKey guards against duplicate rows.
                    WebCache.Set<string>(preFix + LinkNo, disPlay,5);
                    ds.MoveNext();
                }
            }
            return result;
        }

        public static Dictionary<string, Tuple<string, string>> GetPics(CESTypeConnState st, List<string> nos, bool getOri)
        {
            // The session id is part of the prefix because the files are fetched into this
            // session's work directory, so one session's cached paths are not reused by another.
            string preFix = st.db + "_" + st.loginInfo.sesId + "_pic_";
            var result = new Dictionary<string, Tuple<string, string>>();
            List<string> tmpNos = new List<string>();
            foreach (var no in nos.Distinct())
            {
                var s = WebCache.Get<Tuple<string, string>>(preFix + no);
                if (s != null)
                {
                    result.Add(no, s);
                }
                else
                {
                    tmpNos.Add(no);
                }
            }
            if (tmpNos.Count > 0)
            {
                var rep = new ESCasePic();
                rep.Connect(st);
                var dic = rep.GetThumbAndOriToLocal(string.Join(",", tmpNos.ToArray()),st.SesWorkDir(), getOri);
                if (rep.ErrNumber != 0)
                {
                    throw new Exception(rep.ErrNumber + rep.ErrDescription);
                }
                foreach (var k in dic.Keys)
                {
                    if (!result.ContainsKey(k))
                    {
                        result.Add(k, dic[k]);
                    }
                    WebCache.Set<Tuple<string, string>>(preFix + k, dic[k],5);
                }
            }
            return result;

        }
        
        public static string GetPic(CESTypeConnState st, string no,string dbkey)
        {
            // A cached path is reused only while the file still exists; otherwise the picture is
            // fetched again and its path cached for 5 minutes under dbkey plus the number.
            var file = WebCache.Get<string>(dbkey + no);
            if (!string.IsNullOrEmpty(file)&&File.Exists(file))
            {
                return file;
            }

            var rep = new ESCasePic();
            rep.Connect(st);
            file = rep.GetPicFile(no);
            if (rep.ErrNumber != 0)
            {
                throw new Exception(rep.ErrNumber + rep.ErrDescription);
            }
            WebCache.Set<string>(dbkey + no, file,5);
            return file;
        }
        /// <summary>
        /// 查询情形流程的名称
        /// </summary>
        /// <param name="c"></param>
        /// <param name="st"></param>
        /// <param name="rtId"></param>
        /// <returns></returns>
        public static string GetRtName(UserCache c, CESTypeConnState st, string rtId)
        {
            // Names are kept in the per-user cache under "RTNAMES", built once from all templates
            // for the logged-in user; an unknown rtId returns an empty string rather than an
            // error.
            var rtNames = c.Get<Dictionary<string, string>>("RTNAMES");
            if (rtNames == null)
            {
                rtNames = new Dictionary<string, string>();
                var rep = new cTmpRepo();
                rep.Connect(st);
                var tmps = rep.GetAll(st.loginInfo.userId, 0, false, false, false);
                if (rep.ErrNumber != 0)
                {
                    EchoError(rep);
                }

                foreach (var t in tmps)
                {
                    rtNames.Add(t.RtId, t.RtName);
                }
                c.Set("RTNAMES", rtNames);
            }

            if (!rtNames.ContainsKey(rtId))
            {
                return string.Empty;
            }
            return rtNames[rtId];
        }

        public static DataTable GetStdDdl(CESTypeConnState st, int stdId, bool update = false)
        {

            string preFix = st.db + "_";
            // Keyed "<db>_STD:<stdId>". On a miss the dropdown definition is loaded, executed and
            // converted to a DataTable, then cached for 5 minutes; a missing definition or a
            // failed execution throws with the repository's description.
            var dt = update ? null: WebCache.Get<DataTable>(preFix + "STD:" + stdId.ToString());
            if (dt == null)
            {
                var rep = new ESStdDropdownRepo();
                rep.Connect(st);
                var ss = rep.GetOne(stdId);
                if (ss == null)
                {
                    throw new Exception(rep.ErrDescription);
                }
                var rs = rep.Execute(ss);
                if (rs == null)
                {
                    throw new Exception(rep.ErrDescription);
                }
                dt = rs.ToDataTable();

                WebCache.Set<DataTable>(preFix + "STD:" + stdId.ToString(), dt,5);
            }
            return dt;
        }

        /// <summary>
        /// 清除情形流程缓存
        /// </summary>
        /// <param name="rtId"></param>
        /// <param name="st"></param>
        public static void ClearTmpCache(string rtId, CESTypeConnState st, UserCache c = null, int tId = 0, bool incVer = true)
        {
            // The "cBoDgn" entry is removed only when a UserCache is passed; the template version
            // for rtId is incremented unless incVer is false.
            if(c!=null) c.Remove<cBOs>("cBoDgn");

            if(incVer)
            {
                var rep = new cTmpRepo();
                rep.Connect(st);
                if (!rep.IncrementVer(rtId))
                {
                    EchoError(rep);
                }
            }
        }

        internal static aaInfo GetAaInfo(CESTypeConnState st, string clnVersion)
        {
            // License values are cached for 30 minutes under the fixed key "aaInfo", with no
            // database or session part.
            return Get<aaInfo>(() =>
            {
                int feature=0;
                int un = 5;
                int licType = -1;
                cESDBWrapperReg reg = new cESDBWrapperRegClass();
                if (!reg.A1F34FD4(st.server, st.port, st.db, st.token,
                    (int)st.dbmsType, (int)st.dbDriverType,st.isLocal, 1, st.loginInfo.sesId, clnVersion, out feature, out un, out licType))
                {
                    // If the registration call fails for a session with no logged-in user, the out
                    // values are returned instead of an error; for a logged-in user the failure
                    // throws with the error number and description.
                    if (st.loginInfo.userId == 0)
                    {
                        return new aaInfo { feature=feature, un=un,licType=licType };
                    }
                    throw new Exception(reg.errNumber +":"+reg.errDescription);
                }
                return new aaInfo { feature = feature, un = un, licType = licType };
            }, key: "aaInfo", minutes: 30);
           
        }
        /// <summary>
        /// Removing the entry makes the next GetAaInfo call query the registration component again.
        /// </summary>
        internal static void RemoveAaInfo()
        {
            WebCache.Remove<aaInfo>("aaInfo");
        }
    }
}
