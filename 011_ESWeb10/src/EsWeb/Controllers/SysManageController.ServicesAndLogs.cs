/*
 * Handles system-administration API calls: handing designs over between users, listing and copying
 * user permissions, maintaining additional property fields, and reporting on and controlling host
 * services, sessions and queued mail. Most actions follow one pattern: read inputs from Request,
 * create a repository, call Connect on it with thisConn.m_stateForEsCore3, make one repository
 * call, and wrap the outcome with Api or EchoError. The start, stop and restart actions all check
 * names against IsListedService, then start or stop dependent services in a fixed order after the
 * named one. The session and mail list actions build anonymous rows, then sort and page them in
 * memory using a property name sent by the client. DelSesLog switches the shared connection
 * state's database for each application and switches it back afterwards.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Web;
using System.Web.Http;
using System.Web.Mvc;
using System.Xml;
using CLDBCommon;
using ESBasic;
using ESBasic.ObjectManagement;
using EsWeb.Models;
using System.IO;
using ICSharpCode.SharpZipLib.Zip;
using ESCal3;
using ESCalCln10;
using System.Data.SqlClient;
using System.Data;
namespace EsWeb.Controllers
{
	/// <summary>
	/// 系统管理
	/// </summary>
	public partial class SysManageController : BaseApiController
	{
        /// <summary>
        /// 交接工作
        /// </summary>
        /// <returns></returns>
        public ApiResult HandOverDesgin()
        {
            bool containsAuth = ConvertHelper.ToBoolean(Request["copyRight"]);
            int fromUid = ConvertHelper.ToInt32(Request["fromUid"]);
            // A toUid of 0 skips the HandOverDesign call below, and the action still returns
            // success.
            int toUid = ConvertHelper.ToInt32(Request["toUid"]);

            // handDesignStr is a JSON array of items; each item's TmpType chooses one of the five
            // id lists below, and its TmpId is appended to that list.
            List<HandOverDesignModel> lstHand = ConvertHelper.ToJsonObj<List<HandOverDesignModel>>(Request["handDesignStr"]);
            string sRtIds = "";
            string sStdIds = "";
            string sDomainIds = "";
            string sDtIds = "";
            string sQryIds = "";
            // Each TmpType is compared with five localized resource strings, and an item that
            // matches none is ignored. For example, two items of the first type with TmpId 3 and 7
            // append both ids to sRtIds through f_appItemToList, and the other four lists stay
            // empty.
            foreach (HandOverDesignModel hand in lstHand)
            {
                if (hand.TmpType == mRm.GetString("R84043"))
                {
                    Pubfunc.f_appItemToList(hand.TmpId, ref sRtIds);
                }
                else if (hand.TmpType == mRm.GetString("R84044"))
                {
                    Pubfunc.f_appItemToList(hand.TmpId, ref sStdIds);
                }
                else if (hand.TmpType == mRm.GetString("R84045"))
                {
                    Pubfunc.f_appItemToList(hand.TmpId, ref sDomainIds);
                }
                else if (hand.TmpType == mRm.GetString("R84046"))
                {
                    Pubfunc.f_appItemToList(hand.TmpId, ref sDtIds);
                }
                else if (hand.TmpType == mRm.GetString("R84047"))
                {
                    Pubfunc.f_appItemToList(hand.TmpId, ref sQryIds);
                }
            }
            // If no item matched any type, the request is rejected before any repository is
            // created or connected.
            if (string.IsNullOrWhiteSpace(sRtIds) && string.IsNullOrWhiteSpace(sStdIds) && string.IsNullOrWhiteSpace(sDomainIds) && string.IsNullOrWhiteSpace(sDtIds) && string.IsNullOrWhiteSpace(sQryIds))
            {
                return base.Api(-1, mRm.GetString("R84197"));
            }
            string sIdsXml = "";
            // The five lists travel as attributes of a single Ids element. The element is not
            // added to xmlDoc; only its OuterXml string, shaped like <Ids sRtIds="..."
            // sStdIds="..." ... />, is passed on.
            XmlDocument xmlDoc = new XmlDocument();
            XmlElement ele = xmlDoc.CreateElement("Ids");
            ele.SetAttribute("sRtIds", sRtIds);
            ele.SetAttribute("sStdIds", sStdIds);
            ele.SetAttribute("sDomainIds", sDomainIds);
            ele.SetAttribute("sDtIds", sDtIds);
            ele.SetAttribute("sQryIds", sQryIds);
            sIdsXml = ele.OuterXml;
            cESM esm = new cESM();
            // cESM must be connected with the caller's session state before HandOverDesign. On
            // failure, its ErrNumber and ErrDescription are joined into the error message.
            esm.Connect(thisConn.m_stateForEsCore3, "", "");

            if (toUid != 0 && !esm.HandOverDesign(fromUid, toUid, containsAuth, sIdsXml))
            {
                return base.Api(-1, esm.ErrNumber + ":" + esm.ErrDescription);
            }

            return base.Api();
        }

        /// <summary>
        /// 获取用户的权限
        /// </summary>
        /// <returns></returns>
        public ApiResult UserAuth()
        {
            int uid = ConvertHelper.ToInt32(Request["id"]);
            ESUserRepo user = new ESUserRepo();
            user.Connect(thisConn.m_stateForEsCore3, "", "");
            // GetUserAuth returns the user's permission set. A non-zero ErrNumber is reported
            // through EchoError, and the code after it still handles a null result or a null
            // AuthList by returning an empty list.
            var u = user.GetUserAuth(uid);
            if (user.ErrNumber != 0)
            {
                EchoError(user);
            }
            List<object> lstAuth = new List<object>();
            if (u != null)
            {
                if (u.AuthList != null)
                {
                    string sObjType = "";
                    foreach (UserAuth a in u.AuthList)
                    {
                        // Maps each object type to a localized type name for display; an object
                        // type without a case gets an empty string.
                        switch (a.ObjType)
                        {
                            case CESEnum_objType.objRt:
                                sObjType = mRm.GetString("R84043");
                                break;
                            case CESEnum_objType.objQry:
                                sObjType = mRm.GetString("R84047");
                                break;
                                sObjType = mRm.GetString("R84144");
                                break;
                                sObjType = mRm.GetString("R84145");
                                break;
                                sObjType = mRm.GetString("R84146");
                                break;
                                sObjType = mRm.GetString("R84203");
                                break;
                            default:
                                sObjType = "";
                                break;
                        }
                        // Each row shows a granted permission as a check mark, a denied one as an
                        // empty string, and one that does not apply to that object type as a dash.
                        // C, U, D, Print, Lock, Unlock, SaveLocal, WatchWfProc and CreateWord
                        // apply only to objRt, while R and Export apply to objRt and objQry. For
                        // example, an objQry entry with R true and Export false yields R "√",
                        // Export "" and "-" in every other column.
                        lstAuth.Add(new
                        {
                            Type = sObjType,
                            Name = a.ObjName,
                            C = a.ObjType == CESEnum_objType.objRt ? (a.C ? "√" : "") : "-",
                            U = a.ObjType == CESEnum_objType.objRt ? (a.U ? "√" : "") : "-",
                            D = a.ObjType == CESEnum_objType.objRt ? (a.D ? "√" : "") : "-",
                            R = (a.ObjType == CESEnum_objType.objRt || a.ObjType == CESEnum_objType.objQry) ? (a.R ? "√" : "") : "-",
                            Export = (a.ObjType == CESEnum_objType.objRt || a.ObjType == CESEnum_objType.objQry) ? (a.Export ? "√" : "") : "-",
                            Print = a.ObjType == CESEnum_objType.objRt ? (a.Prt ? "√" : "") : "-",
                            Lock = a.ObjType == CESEnum_objType.objRt ? (a.CanLock ? "√" : "") : "-",
                            Unlock = a.ObjType == CESEnum_objType.objRt ? (a.CanUnlock ? "√" : "") : "-",
                            SaveLocal = a.ObjType == CESEnum_objType.objRt ? (a.SaveLocal ? "√" : "") : "-",
                            WatchWfProc = a.ObjType == CESEnum_objType.objRt ? (a.CanWatchWfProc ? "√" : "") : "-",
                            CreateWord = a.ObjType == CESEnum_objType.objRt ? (a.CreateWord ? "√" : "") : "-",
                        });
                    }
                }
            }
            return Api(lstAuth);
        }

        /// <summary>
		/// 复制用户权限（批量）
		/// </summary>
		/// <returns></returns>
        public ApiResult CopyUserAuthAssignPerson()
        {
            // userId is converted with int.Parse, so a missing or non-numeric value raises an
            // exception instead of producing an Api error result.
            string sUserId = Request["userId"];
            string sToUserIds = Request["toUserIds"];
            cBORepo eRepo = new cBORepo();
            eRepo.Connect(thisConn.m_stateForEsCore3, "", "");

            // toUserIds is passed to CopyAuth as the raw request string, and the third argument is
            // always true here.
            if (!eRepo.CopyAuth(int.Parse(sUserId), sToUserIds, true))
            {
                return base.Api(-1, eRepo.ErrNumber + ":" + eRepo.ErrDescription);
            }
            return base.Api();
        }

        /// <summary>
        /// 获取自定义属性
        /// </summary>
        /// <param name="isUser"></param>
        /// <returns></returns>
        public ApiResult GetAddProp(bool isUser)
        {
            var repo = new ESAddPropSettingRepo();
            repo.Connect(thisConn.m_stateForEsCore3, "", "");
            int maxDtId = 0;
            // GetAll also fills maxDtId by reference, but this action does not use that value.
            var all = repo.GetAll(ref maxDtId, isUser);


            // Only settings flagged IsAddPropFld are returned, ordered by No; the other settings
            // GetAll returns are filtered out.
            var result = all.Where(t => t.IsAddPropFld == true)
                .OrderBy(t => t.No);

            return Api(result);
        }
        /// <summary>
        /// 获取RealName，粘贴时的RealName不使用(看数据库内的realname是否被占用)
        /// </summary>
        /// <param name="m_sUsedRealNames"></param>
        /// <returns></returns>
        private string GetRealName(ref string m_sUsedRealNames)
        {
            // Builds candidate names APF01 through APF50 and returns the first one not yet in
            // m_sUsedRealNames, also appending it to that list. Because of this, repeated calls
            // within one save loop never hand out the same name. For example, if APF01 and APF02
            // are already used, the third pass returns APF03.
            string sRealName = "";

            for (int i = 1; i <= 50; ++i)
            {
                // Quoting depends on dbmsType: a value other than the enum's default wraps the
                // name in double quotes, otherwise square brackets are used. The used-name check
                // only matches names stored with the same quoting. PadLeft gives two digits, so 7
                // becomes 07 and 10 stays 10.
                if (st.dbmsType != default(DBMSTypes))
                {
                    sRealName = "\"APF" + i.ToString().PadLeft(2, '0') + "\"";
                }
                else
                {
                    sRealName = "[APF" + i.ToString().PadLeft(2, '0') + "]";
                }
                if (!Pubfunc.ItemExists(sRealName, m_sUsedRealNames, ","))
                {
                    Pubfunc.f_appItemToList(sRealName, ref m_sUsedRealNames);
                    return sRealName;
                }
            }
            // Reached only when all fifty names are already used; it returns the last candidate,
            // APF50 in its quoting, without adding it to the used list.
            return sRealName;
        }
        //保存新增或修改后的附加属性
        public ApiResult SaveAddProp()
        {
            bool isUser = ConvertHelper.ToBoolean(Request["isUser"]);
            var repo = new ESAddPropSettingRepo();
            repo.Connect(thisConn.m_stateForEsCore3, "", "");
            int maxDtId = 0;
            // GetAll is needed for two things: the existing settings, used to find taken names and
            // the numbering base, and maxDtId, which is assigned to newly created settings.
            var all = repo.GetAll(ref maxDtId, isUser);

            //最大顺序号
            int maxNo = 0;
            //已经被占用的realname
            string struse = "";
            // A single pass collects the RealNames already held by additional property fields and
            // sets maxNo to one past the highest No among the other fields. The additional fields'
            // own numbers are not counted. For example, other fields numbered 0 to 4 give maxNo 5.
            for (int i = 0; i < all.Count; i++)
            {
                var temp = all[i];
                if (temp.IsAddPropFld == true)
                {
                    Pubfunc.f_appItemToList(temp.RealName, ref struse);
                }
                else if (temp.No >= maxNo)
                {
                    maxNo = temp.No + 1;
                }
            }

            // postJson carries the edited list of additional properties in display order; each
            // item's position in it sets its No.
            List<ESAddProp> list = ConvertHelper.ToJsonObj<List<ESAddProp>>(Request["postJson"]);
            var domainRepo = new ESDataDomainRepo();
            domainRepo.Connect(thisConn.m_stateForEsCore3, "", "");
            // Every data domain is loaded once, and each posted item is then matched against this
            // list by name.
            var domainList = domainRepo.GetAll("");

            //顺序
            for (int i = 0; i < list.Count; i++)
            {
                // An Id of 0 marks a new field, which gets maxDtId and the next free generated
                // RealName. Any other Id is matched to an existing setting by RealName, not by Id.
                ESAddPropSetting setting = null;

                if (list[i].Id == 0)
                {
                    setting = new ESAddPropSetting()
                    {
                        DtId = maxDtId,
                        RealName = GetRealName(ref struse)
                    };
                }
                else
                {
                    setting = all.FirstOrDefault(t => t.RealName == list[i].RealName);
                }

                // The posted DataType names a data domain, whose InnerType, BaseType, Name and
                // DataLen are copied onto the setting.
                var domain = domainList.FirstOrDefault(t => t.Name == list[i].DataType);

                setting.Name = list[i].Name;
                setting.InnerType = domain.InnerType;
                setting.BaseType = domain.BaseType;
                setting.DataType = domain.Name;
                // No is renumbered from maxNo on each save, so the posted order replaces the
                // stored one. With maxNo 5 and three posted items, they get 5, 6 and 7.
                setting.No = maxNo + i;
                setting.L = domain.DataLen;
                // Picture-based domains always get an empty default value, whatever was posted.
                setting.DefaultVal = domain.BaseType == CESEnum_BaseType.esBaseTypePic ? "" : list[i].DefaultVal;
                setting.StdId = list[i].StdId;
                // PersonalCanUpd and ShowInList are copied only for user properties; for the other
                // kind, the setting keeps the values it already had.
                if (isUser)
                {
                    setting.PersonalCanUpd = list[i].PersonalCanUpd;
                }
                if (isUser)
                {
                    setting.ShowInList = list[i].ShowInList;
                }

                // Each item is saved with its own Save call, and a failure is reported through
                // EchoError with the repository's error.
                if (repo.Save(ref setting, null,isUser) == false)
                {
                    EchoError(repo);
                }
            }
            return Api();
        }
        //删除自定义属性
        public ApiResult DeleteAddProp()
        {
            string FldIds = Request["FldIds"];
            string RealNames = Request["RealNames"];
            bool isUser = ConvertHelper.ToBoolean(Request["isUser"]);
            // Delete is called only when FldIds is non-empty; RealNames is passed along unchanged.
            // An empty FldIds still returns success.
            if (!string.IsNullOrEmpty(FldIds))
            {
                var repo = new ESAddPropSettingRepo();
                repo.Connect(thisConn.m_stateForEsCore3, "", "");
                if (!repo.Delete(FldIds, RealNames,isUser))
                {
                    EchoError(repo);
                }
            }
            return Api();
        }

        /// <summary>
        /// 获取运行时状态
        /// </summary>
        /// <returns></returns>
        public ApiResult GetRunState()
        {
            // Collects four counts for the run state: sessions, waiting mail, waiting SMS and
            // unsent instant messages. Each count comes from its own connected repository.
            ESSessionRepo sessionRepo = new ESSessionRepo();
            sessionRepo.Connect(this.thisConn.m_stateForEsCore3);
            ESMailQ mailRepo = new ESMailQ();
            mailRepo.Connect(this.thisConn.m_stateForEsCore3, "", "");
            int count = 0;
            // The list GetAll returns is not used; only count, filled by reference for waiting
            // mail of the logged-in application, is reported.
            mailRepo.GetAll(new CESType_mailFilter() { state = CESEnum_mailState.mailWait }, ref count, CESEnum_mailState.mailWait, this.thisConn.m_stateForEsCore3.loginInfo.appId);
            ESSmsQ smsRepo = new ESSmsQ();
            smsRepo.Connect(this.thisConn.m_stateForEsCore3, "", "");
            // Waiting SMS are counted by enumerating the items GetAll returns, not through a
            // reference count.
            int smsCount = smsRepo.GetAll(CESEnum_SmState.smwait).Count();
            ESImQ imRepo = new ESImQ();
            imRepo.Connect(this.thisConn.m_stateForEsCore3, "", "");
            int imCount = 0;
            // Like the mail query, this fills imCount by reference with unsent messages of the
            // logged-in application.
            imRepo.GetAll(new CESType_ImFilter() { State = CESEnum_ImQSendState.notSend }, ref imCount, this.thisConn.m_stateForEsCore3.loginInfo.appId);

            bool isLocalHostServer = false;
            string sIp = Util.GetSetting("Host", "");
            if (thisConn.m_stateForEsCore3.loginInfo.userName.ToLower() == "sysadmin" && ComputerHelper.IsLocalHost(sIp))
            {
                isLocalHostServer = false;
            }
            // sessionLogCount comes from GetList called without an application argument, unlike
            // GetSesLogList, which passes an appId.
            return this.Api(new
            {
                sessionLogCount = sessionRepo.GetList().Count(),
                mailCount = count,
                smscount = smsCount,
                imCount = imCount,
                isLocalHostServer = isLocalHostServer,
            });
        }
        /// <summary>
        /// 获取服务列表
        /// </summary>
        /// <returns></returns>
        public ApiResult GetServiceList()
        {
            List<object> lst = new List<object>();
            // ES_Server is always listed, whether or not CheckServiceExists would find it. Each
            // other service is added only when it exists, with a localized title that falls back
            // to a built-in default and its current running state.
            lst.Add(new
            {
                name = "ES_Server",
                title = Util.GetString(mRm, "R84752", "Excel服务器"),
                isRuning = ESSysAdmin.Service.CheckServiceRunning("ES_Server"),
            });
            // ES_SMCServer and ES_NFS_Service are offered only when loginInfo.feature is greater
            // than zero.
            if (thisConn.m_stateForEsCore3.loginInfo.feature > 0)
            {
                if (ESSysAdmin.Service.CheckServiceExists("ES_SMCServer"))
                {
                    lst.Add(new { name = "ES_SMCServer", title = Util.GetString(mRm, "R84753", "短信中心"), isRuning = ESSysAdmin.Service.CheckServiceRunning("ES_SMCServer"), });
                }
                if (ESSysAdmin.Service.CheckServiceExists("ES_NFS_Service"))
                {
                    lst.Add(new { name = "ES_NFS_Service", title = Util.GetString(mRm, "R84757", "网络文件服务器"), isRuning = ESSysAdmin.Service.CheckServiceRunning("ES_NFS_Service"), });
                }
            }
            if (ESSysAdmin.Service.CheckServiceExists("GalteNia"))
            {
                lst.Add(new { name = "GalteNia", title = Util.GetString(mRm, "R84754", "消息服务器"), isRuning = ESSysAdmin.Service.CheckServiceRunning("GalteNia"), });
            }
            if (ESSysAdmin.Service.CheckServiceExists("ES_ShareDoc_Server"))
            {
                lst.Add(new { name = "ES_ShareDoc_Server", title = Util.GetString(mRm, "R84755", "共享文档服务器"), isRuning = ESSysAdmin.Service.CheckServiceRunning("ES_ShareDoc_Server"), });
            }
            // ES_AIServer has the same feature requirement, and its existence is checked in the
            // same condition.
            if (thisConn.m_stateForEsCore3.loginInfo.feature > 0 && ESSysAdmin.Service.CheckServiceExists("ES_AIServer"))
            {
                lst.Add(new { name = "ES_AIServer", title = Util.GetString(mRm, "R84756", "AI助手"), isRuning = ESSysAdmin.Service.CheckServiceRunning("ES_AIServer"), });
            }
            return Api(new
            {
                list = lst
            });
        }

        /// <summary>
        /// 开启服务
        /// </summary>
        /// <param name="serviceName"></param>
        /// <returns></returns>
        public ApiResult StartService(string serviceName)
        {
            // Only names accepted by IsListedService can be started, so a request cannot start any
            // other service on the host.
            if (!IsListedService(serviceName))
            {
                return Api(-1, "Unknown service:" + serviceName);
            }
            try
            {
                // Starts the named service first. ES_Server also starts GalteNia and
                // ES_Sync_Server, and ES_AIServer also starts its two companion services. The
                // second argument of Start is true for every call except ES_Sync_Server.
                ESSysAdmin.Service.Start(serviceName, true);
                if (serviceName == "ES_Server")
                {
                    ESSysAdmin.Service.Start("GalteNia", true);
                }
                if (serviceName == "ES_Server")
                {
                    ESSysAdmin.Service.Start("ES_Sync_Server", false);
                }
                if (serviceName == "ES_AIServer") //AI助手服务的消息服务器
                {
                    ESSysAdmin.Service.Start("ES_AIMsgServer", true);
                    ESSysAdmin.Service.Start("ES_nginx", true);
                }
            }
            catch (Exception ex)
            {
                // An exception from any start call skips the remaining calls in the sequence and
                // returns the exception message as the error.
                return Api(-1, ex.Message);
            }
            return Api();
        }
        /// <summary>
        /// 关闭服务
        /// </summary>
        /// <param name="serviceName"></param>
        /// <returns></returns>
        public ApiResult StopService(string serviceName)
        {
            // The same name check as StartService applies before anything is stopped.
            if (!IsListedService(serviceName))
            {
                return Api(-1, "Unknown service:" + serviceName);
            }
            try
            {
                // Stops the named service first, then the same dependent services that
                // StartService starts for it, in the same order.
                ESSysAdmin.Service.Stop(serviceName);
                if (serviceName == "ES_Server")
                {
                    ESSysAdmin.Service.Stop("GalteNia");
                }
                if (serviceName == "ES_Server")
                {
                    ESSysAdmin.Service.Stop("ES_Sync_Server");
                }
                if (serviceName == "ES_AIServer")//AI助手服务的消息服务器
                {
                    ESSysAdmin.Service.Stop("ES_AIMsgServer");
                    ESSysAdmin.Service.Stop("ES_nginx");
                }
            }
            catch (Exception ex)
            {
                // An exception in any stop call skips the rest of the stop sequence.
                return Api(-1, ex.Message);
            }
            return Api();
        }
        /// <summary>
        /// 重启服务
        /// </summary>
        /// <param name="serviceName"></param>
        /// <returns></returns>
        public ApiResult ReStartService(string serviceName)
        {
            // The same name check as the other control actions applies.
            if (!IsListedService(serviceName))
            {
                return Api(-1, "Unknown service:" + serviceName);
            }
            try
            {
                // Runs the complete stop sequence and then the complete start sequence. An
                // exception in any step skips all later steps, so a failed start can leave the
                // service stopped.
                ESSysAdmin.Service.Stop(serviceName);
                if (serviceName == "ES_Server")
                {
                    ESSysAdmin.Service.Stop("GalteNia");
                }
                if (serviceName == "ES_Server")
                {
                    ESSysAdmin.Service.Stop("ES_Sync_Server");
                }
                if (serviceName == "ES_AIServer")//AI助手服务的消息服务器
                {
                    ESSysAdmin.Service.Stop("ES_AIMsgServer");
                    ESSysAdmin.Service.Stop("ES_nginx");
                }

                ESSysAdmin.Service.Start(serviceName, true);
                if (serviceName == "ES_Server")
                {
                    ESSysAdmin.Service.Start("GalteNia", true);
                }
                if (serviceName == "ES_Server")
                {
                    ESSysAdmin.Service.Start("ES_Sync_Server", false);
                }
                if (serviceName == "ES_AIServer")//AI助手服务的消息服务器
                {
                    ESSysAdmin.Service.Start("ES_AIMsgServer", true);
                    ESSysAdmin.Service.Start("ES_nginx", true);
                }
            }
            catch (Exception ex)
            {
                return Api(-1, ex.Message);
            }
            return Api();
        }

        /// <summary>
        /// 是否为服务列表中的服务
        /// </summary>
        /// <param name="serviceName"></param>
        /// <returns></returns>
        private static bool IsListedService(string serviceName)
        {
            // Name check shared by the three control actions. It has to list every name
            // GetServiceList can return, or a service shown in that list could not be controlled.
            switch (serviceName)
            {
                case "ES_Server":
                case "ES_SMCServer":
                case "ES_NFS_Service":
                case "GalteNia":
                case "ES_ShareDoc_Server":
                case "ES_AIServer":
                    return true;
                default:
                    return false;
            }
        }

        /// <summary>
        /// 下载服务对应的日志文件
        /// </summary>
        /// <param name="serviceName"></param>
        /// <returns></returns>
        public ActionResult DownloadServiceLog(string serviceName)
        {
            string baseDir = AppDomain.CurrentDomain.BaseDirectory;
            // TrimEnd removes the trailing separator so GetParent returns the real parent folder
            // instead of the base folder itself. For example, a base of D:\es\web\ becomes
            // D:\es\web, whose parent D:\es then holds ES_Server.log.
            DirectoryInfo info = Directory.GetParent(baseDir.TrimEnd(Path.DirectorySeparatorChar));
            string sParentDir = info.FullName;
            string sFilePath = "";
            // Log file names do not always match service names: ES_NFS_Service reads
            // NFS_Service.log and ES_ShareDoc_Server reads ES_ShareDoc.log. An unknown name leaves
            // the path empty.
            switch (serviceName)
            {
                case "ES_Server":
                    sFilePath = Path.Combine(sParentDir, "ES_Server.log");
                    break;
                case "ES_SMCServer":
                    sFilePath = Path.Combine(sParentDir, "ES_SMCServer.log");
                    break;
                case "ES_NFS_Service":
                    sFilePath = Path.Combine(sParentDir, "NFS_Service.log");
                    break;
                case "GalteNia":
                    sFilePath = Path.Combine(sParentDir, "GalteNia.log");
                    break;
                case "ES_ShareDoc_Server":
                    sFilePath = Path.Combine(sParentDir, "ES_ShareDoc.log");
                    break;
                case "ES_AIServer":
                    // The AI service's log is read from ais\logs inside the base folder itself,
                    // not from its parent.
                    sFilePath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ais", "logs", "app.log");
                    break;
                default:
                    break;
            }
            // An empty or nonexistent path makes File.Exists return false, and EchoError then
            // reports the path that was looked for.
            if (!System.IO.File.Exists(sFilePath))
            {
                EchoError(-1, "Not found file:" + sFilePath);
            }

            string sFileName = Path.GetFileName(sFilePath);
            // The content type is application/ followed by the extension without its dot, so
            // ES_Server.log is sent as application/log under its own file name.
            return this._File(sFilePath, "application/" + Path.GetExtension(sFilePath).TrimStart('.'), sFileName);
        }

        /// <summary>
        /// 获取会话日志列表
        /// </summary>
        /// <returns></returns>
        public ApiResult GetSesLogList()
        {
            int pageId = ConvertHelper.ToInt32(Request["pageId"]);
            int pageSize = ConvertHelper.ToInt32(Request["pageSize"]);
            string sort = Request["sort"];
            CESEnum_OrdType order = ConvertHelper.ToInt32(Request["order"]) == 1 ? CESEnum_OrdType.eOrderByAsc : CESEnum_OrdType.eOrderByDesc;
            int global = ConvertHelper.ToInt32(Request["global"]);
            int appId = ConvertHelper.ToInt32(Request["appId"]);
            // When global is 0 and no appId is sent, the list is limited to the caller's own
            // application. Otherwise the sent appId, possibly 0, goes to GetList.
            if (global == 0 && appId == 0)
            {
                appId = this.thisConn.m_stateForEsCore3.loginInfo.appId;
            }
            List<object> lst = new List<object>();
            ESSessionRepo sessionRepo = new ESSessionRepo();
            sessionRepo.Connect(this.thisConn.m_stateForEsCore3);
            List<CESType_Session> lstSession = sessionRepo.GetList(appId).ToList();
            for (int i = 0; i < lstSession.Count; i++)
            {
                CESType_Session session = lstSession[i];
                // Property names in this anonymous row are the names the client's sort parameter
                // must use. isCurrentUser marks the session that is making this request.
                lst.Add(new
                {
                    UserLogin = session.UserLogin,
                    LoginUserName = session.UserName,
                    ComputerName = session.Computer,
                    Ip = session.Ip,
                    BeginTime = session.BeginTime,
                    LoginType = session.LoginTypeDesc,
                    AppName = session.AppName,
                    Id = session.Id,
                    AppId = session.AppId,
                    LastActTime = session.LastActTime,
                    ServerName = session.ServerName,
                    isCurrentUser = session.Id == this.st.loginInfo.sesId,
                    DeptName = session.DeptFullName,
                    RoleName = session.RoleNames,

                });
            }
            // total counts all sessions before paging, so the client can work out the number of
            // pages.
            int total = lstSession.Count;
            // Sorting and paging happen only when both pageSize and pageId are positive; otherwise
            // all rows are returned in repository order. sort is looked up by reflection and is
            // case-sensitive, for example BeginTime. A pageId of 3 with pageSize 20 skips 40 rows
            // and takes up to 20.
            if (pageSize > 0 && pageId > 0)
            {
                //切换降序排序
                if (order == CESEnum_OrdType.eOrderByAsc)
                {
                    lst = lst.OrderBy(o => o.GetType().GetProperty(sort).GetValue(o)).ToList();
                }
                else
                {
                    lst = lst.OrderByDescending(o => o.GetType().GetProperty(sort).GetValue(o)).ToList();
                }
                //分页
                lst = lst.Skip(pageSize * (pageId - 1)).Take(pageSize).ToList();
            }
            return Api(new
            {
                list = lst,
                total = total
            });
        }

        /// <summary>
        /// 删除选中的会话日志
        /// </summary>
        /// <returns></returns>
        public ApiResult DelSesLog()
        {
            List<ES_SesLog> lstSesLog = ConvertHelper.ToJsonObj<List<ES_SesLog>>(Request["selData"]);
            // selData joins the posted session Ids with commas. The same string is used for local
            // termination and for the logout message.
            string selData = string.Join(",", lstSesLog.Select(m => m.Id));
            int global = ConvertHelper.ToInt32(Request["global"]);
            List<cESApplication> applist = GetAllApp();
            if (lstSesLog.Count > 0)
            {
                // In global mode, each session is ended in its own application's database. The
                // shared state's db is set to the application found by AppName before connecting,
                // and sessions whose AppName matches no application are skipped.
                if (global == 1)
                {
                    //分别在各个应用应用库内终结选择的会话
                    foreach (ES_SesLog session in lstSesLog)
                    {
                        cESApplication app = applist.FirstOrDefault(m => m.AppName == session.AppName);
                        if (app != null)
                        {
                            ESSessionRepo sessionRepo = new ESSessionRepo();
                            thisConn.m_stateForEsCore3.db = app.Db;
                            sessionRepo.Connect(this.thisConn.m_stateForEsCore3);
                            sessionRepo.Terminate(session.Id, "");
                        }
                    }
                }
                else
                {
                    // Without global, all selected ids are ended in one Terminate call against the
                    // current database.
                    ESSessionRepo sessionRepo = new ESSessionRepo();
                    sessionRepo.Connect(this.thisConn.m_stateForEsCore3);
                    sessionRepo.Terminate(selData, "");
                }
            }
            // The logout message is sent with every selected id, including sessions that were
            // skipped above.
            Util.SendESMsg(st, CESEnum_IMesop.esopLogout, "", selData);
            if (global == 1)
            {
                // The loop may have left the shared state pointing at an application database, so
                // it is set back to ESSystem for later requests that use thisConn.
                thisConn.m_stateForEsCore3.db = "ESSystem";
            }
            return Api();
        }

        /// <summary>
        /// 获取邮件列表
        /// </summary>
        /// <returns></returns>
        public ApiResult GetMailList()
        {
            int pageId = ConvertHelper.ToInt32(Request["pageId"]);
            int pageSize = ConvertHelper.ToInt32(Request["pageSize"]);
            int state = ConvertHelper.ToInt32(Request["state"]);
            // The search text is lowercased here and compared with lowercased body, subject and
            // recipients, which makes the match case-insensitive.
            string search = (Request["search"] ?? "").ToLower();
            string sort = Request["sort"];
            CESEnum_OrdType order = ConvertHelper.ToInt32(Request["order"]) == 1 ? CESEnum_OrdType.eOrderByAsc : CESEnum_OrdType.eOrderByDesc;
            int global = ConvertHelper.ToInt32(Request["global"]);
            int appId = ConvertHelper.ToInt32(Request["appId"]);
            if (global == 0 && appId == 0)
            {
                appId = this.thisConn.m_stateForEsCore3.loginInfo.appId;
            }
            ESMailQ mailRepo = new ESMailQ();
            mailRepo.Connect(thisConn.m_stateForEsCore3, "", "");
            // Rows are read from the recordset returned by GetAllMail(0), and the appId filter is
            // applied row by row below.
            CLDBCommon.IESRecordset recordSet = mailRepo.GetAllMail(0);

            List<object> lst = new List<object>();
            ESApplicationRepo appRepo = new ESApplicationRepo();
            appRepo.Connect(this.thisConn.m_stateForEsCore3, "", "");
            List<cESApplication> applist = appRepo.GetAll().ToList();
            if (recordSet != null)
            {
                // The loop walks the recordset by calling MoveNext once per row. Each continue
                // path calls MoveNext first, so the cursor stays in step with i.
                for (int i = 0; i < recordSet.rowCount; i++)
                {
                    int m_appId = recordSet.get_fieldsInt("AppId");
                    if (appId > 0 && m_appId != appId)
                    {
                        recordSet.MoveNext();
                        continue;
                    }
                    cESApplication app = applist.FirstOrDefault(m => m.AppId == m_appId);
                    string sEmBody = recordSet.get_fieldsText("EmBody", null);
                    string sState = recordSet.get_fieldsText("state", null);
                    string sSubject = recordSet.get_fieldsText("EmSubject", null);
                    string sMailTo = recordSet.get_fieldsText("MailTo", null);
                    // A state of 0 keeps rows whose state text equals the first resource string
                    // and whose AppId belongs to a known application. States 1 and 2 compare
                    // against two other resource strings and keep rows even when no application
                    // matches.
                    if ((app != null && state == 0 && sState == mRm.GetString("R84176")) ||
                        (state == 1 && sState == mRm.GetString("R84177")) || (state == 2 && sState == mRm.GetString("R84178")))
                    {
                        // A non-blank search drops a row only when none of body, subject and
                        // recipients contains it.
                        if (!string.IsNullOrWhiteSpace(search)
                            && !sEmBody.ToLower().Contains(search)
                            && !sSubject.ToLower().Contains(search)
                            && !sMailTo.ToLower().Contains(search))
                        {
                            recordSet.MoveNext();
                            continue;
                        }
                        lst.Add(new
                        {
                            EmId = recordSet.get_fieldsText("EmId", null),
                            AppId = app != null ? app.AppId : m_appId,
                            EmBody = sEmBody,
                            CreTime = recordSet.get_fieldsDate("CreTime", new DateTime()),
                            MailTo = sMailTo,
                            EmSubject = sSubject,
                            AppName = app != null ? app.AppName : "",
                        });
                    }
                    recordSet.MoveNext();
                }
            }
            // total counts the rows left after the app, state and search filters, before paging.
            int total = lst.Count;
            // Sorting and paging follow the same rules as GetSesLogList, and sort must name a
            // property of this row, such as CreTime.
            if (pageSize > 0 && pageId > 0)
            {
                //切换降序排序
                if (order == CESEnum_OrdType.eOrderByAsc)
                {
                    lst = lst.OrderBy(o => o.GetType().GetProperty(sort).GetValue(o)).ToList();
                }
                else
                {
                    lst = lst.OrderByDescending(o => o.GetType().GetProperty(sort).GetValue(o)).ToList();
                }
                //分页
                lst = lst.Skip(pageSize * (pageId - 1)).Take(pageSize).ToList();
            }
            return Api(new
            {
                list = lst,
                total = total
            });
        }

        /// <summary>
        /// 删除选中的邮件
        /// </summary>
        /// <returns></returns>
        public ApiResult DelMail()
        {
            string selData = Request["selData"];
            // A trailing comma is trimmed from the posted id list. If nothing remains, no delete
            // is made and success is still returned.
            string sSelData = selData.TrimEnd(',');
            int state = ConvertHelper.ToInt32(Request["state"]);
            ESMailQ repo = new ESMailQ();
            repo.Connect(thisConn.m_stateForEsCore3, "", "");
            if (!string.IsNullOrWhiteSpace(sSelData))
            {
                // A state of 0 deletes from the waiting mail queue; any other state deletes sent
                // mail.
                if (state == 0)
                {
                    repo.DeleteMailWait(sSelData);
                }
                else
                {
                    repo.DeleteMailSend(sSelData);
                }
            }
            return Api();
        }
	}
}
