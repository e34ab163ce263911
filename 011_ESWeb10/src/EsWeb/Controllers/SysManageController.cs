/*
 * Serves the system-management screens for administrators: it lists applications, reads and saves
 * the company and global settings, and lists departments. Each action builds a repository, calls
 * Connect with the session state (st or thisConn.m_stateForEsCore3), reads or writes through it,
 * and returns the result wrapped by Api. GetGlobal assembles one payload from ESHome, the LDAP
 * sync task, the SMS setting and, outside ESSystem, the published banners. SaveGlobal reloads
 * ESHome, overwrites only the group of fields chosen by the "switch" request value, drops the
 * cached ESHome, and saves. GetDepts relies on GetDeptList, which chooses the starting department
 * from the caller's login role.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.Http;
using EsWeb.Utility;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json;
using System.Dynamic;
using EsWeb;
using System.Text;
using EsWeb.Models;
using ESBasic;

namespace EsWeb.Controllers
{
    [Auth(Roles = "Admin,DeptAdmin")]
    public partial class SysManageController : BaseApiController
    {
        //应用管理
        public List<cESApplication> GetAllApp()
        {
            // Reads the application list through CacheHelper for the current session. Unlike
            // GetAppList, it applies no filtering and no icon path rewriting.
            return CacheHelper.GetApps(this.st).ToList();
        }
        public ApiResult GetAppList(int all = 0)
        {
            ESApplicationRepo appRepo = new ESApplicationRepo();
            // The two empty strings are the remaining Connect arguments. This connects against the
            // session's current database.
            appRepo.Connect(st, "", "");

            cESApplications apps = appRepo.GetAll();
            // A null result means GetAll failed, and EchoError reports the repository's error.
            if (apps == null)
            {
                this.EchoError(appRepo);
            }
            List<cESApplication> apps2 = apps.ToList();
            // With the default all=0, only entries with IsPhone 0 and NotAllowDel 0 are kept. Any
            // other value, for example all=1, returns every application.
            if (all == 0)
            {
                apps2 = apps2.Where(a => a.IsPhone == 0 && a.NotAllowDel == 0).ToList();
            }

            foreach (cESApplication app in apps2)
            {
                // Rewrites Icon on the objects the repository returned. A non-blank icon goes
                // through Util.DynamicImgPath, and a null or whitespace icon falls back to the
                // fixed default image path.
                app.Icon = !string.IsNullOrWhiteSpace(app.Icon) ? Util.DynamicImgPath(app.Icon) : "Images/AppIcon/0.png";
            }
            // The client receives the list under the key APPS.
            return Api(new { APPS = apps2 });
        }

        //全局设置
        [Auth(Roles = "Admin,DeptAdmin,AuthAdmin,LogAdmin,NfsAdmin,DeptNfsAdmin")]
        public ApiResult GetGlobal(int global = 0)
        {
            // This empty instance is replaced by the GetOne result a few lines below.
            ESHome home = new ESHome();

            ESHomeRepo repo = new ESHomeRepo();
            // Any non-zero global reads ESHome with "ESSystem" as the database argument; 0 passes
            // "" for the current database. SaveGlobal selects ESSystem only when global is exactly
            // 1.
            repo.Connect(this.thisConn.m_stateForEsCore3, global != 0 ? "ESSystem" : "");
            home = repo.GetOne();
            ESSyncLdapRepo syncRepo = new ESSyncLdapRepo();
            syncRepo.Connect(this.thisConn.m_stateForEsCore3, "", "");
            ESSyncLdap ldap = syncRepo.GetOne();
            // CreTime is set to now on the object being returned. Nothing in this method writes it
            // back.
            ldap.Schedule.CreTime = DateTime.Now;
            // Year 1 is the year of DateTime's default value, so this branch covers a schedule
            // whose start was never stored. Start becomes now. End is tomorrow's short date parsed
            // back to midnight minus one second, which is 23:59:59 of today.
            if (ldap.Schedule.StartTime.Year == 1)
            {
                ldap.Schedule.StartTime = DateTime.Now;
                ldap.Schedule.EndTime = ConvertHelper.ToDateTime(DateTime.Now.AddDays(1).ToShortDateString()).AddSeconds(-1);
            }

            // Clamps the interval to at least 1, so a stored 0 or a negative value is shown as 1.
            ldap.Schedule.Interval = ldap.Schedule.Interval >= 1 ? ldap.Schedule.Interval : 1;

            if (home == null)
            {
                // A missing ESHome record returns code -1 with two resource messages joined
                // together. The LDAP sync task is read before this check runs.
                return Api(-1, mRm.GetString("R84015") + mRm.GetString("R84033")); ;
            }

            ESSmsSettingRepo smsSetRepo = new ESSmsSettingRepo();
            // The SMS setting always comes from ESSystem, whatever the global argument is.
            smsSetRepo.Connect(this.thisConn.m_stateForEsCore3, "ESSystem");
            cESSmsSetting smsSetting = smsSetRepo.GetOne();

            // The base payload copies ESHome fields under their own property names, except that Id
            // is exposed as lowercase id.
            object data = new   //公司信息
            {
                id = home.Id,
                CompanyName = home.CompanyName,
                Address = home.Address,
                Zip = home.Zip,
                Tel = home.Tel,
                Fax = home.Fax,
                Email = home.Email,
                WebUrl = home.WebUrl,
                BankName = home.BankName,
                BankAccount = home.BankAccount,
                TaxNo = home.TaxNo,
                JPerson = home.JPerson,
                AcctMonthType = home.AcctMonthType,
                AcctMonth = home.AcctMonth,
                AcctDay = home.AcctDay,
                AcctTime = home.AcctTime,
                DBName = home.DBName,   //数据库名
                DirectSql = home.DirectSql,
                NFSEnable = home.NFSEnable,   //开启外网云文件系统
                NFSMenuEnable = home.NFSMenuEnable,   //开启外网文件系统 菜单
                SaveFileInNFS = home.SaveFileInNFS,   //附件保存在外网文件系统中
                DomainUser = home.DomainUser,   //域账户登陆	
                AllowRoleGrp = home.AllowRoleGrp,	            //允许岗位分组 
                AllowOuter = home.AllowOuter,          //允许对外开放
                AttLimit = home.AttLimit,            //限制上传的附件类型	
                UseSmtp = home.UseSmtp,             //使用SMTP协议邮件
                UseSms = home.UseSms,             //使用短消息
                SmsVerify = home.SmsVerify,            //短消息验证码
                SmsValidPeriod = home.SmsValidPeriod,        //短消息验证码有效期(秒)                     
                EmailVerify = home.EmailVerify,          //是否支持邮件验证
                EmailValidPeriod = home.EmailValidPeriod,       //邮件验证码有效期(秒)
                UseOtpAuth = home.UseOtpAuth,       //启用OTP口令认证
                MultiPwd = home.MultiPwd,             //多终端可同时登录                 
                WfConExec = home.WfConExec,             //办理环节可驳回、可提交 
                UseFingerPrint = home.UseFingerPrint,        //启用指纹登陆
                RegUserEnabled = home.RegUserEnabled,           //允许新用户自动注册
                ResetPwd = home.ResetPwd,         //密码强制复杂策略
                ConsolidatedAccount = home.ConsolidatedAccount,      //合并账户
                MaintainUser = home.MaintainUser,           //允许管理员维护添加部门成员
                EnableUserAutoTask = home.EnableUserAutoTask,      //允许员工设置自己的任务
                TmpFirst = home.TmpFirst,        //表单优先在线编辑
                TodoShowTmpClass = home.TodoShowTmpClass,              //待办列表按表单分类显示  

                UseBI = home.UseBI,   //使用智能BI
                BIUrl = home.BIUrl,

                WebSetting = home.WebSetting,   //PC端使用情况

                UseNotice = home.UseNotice,    //启用公告
                WaterMarkingUseforWeb = home.WaterMarkingUseforWeb,   //启用用户名水印特效
                SmsLogin = home.SmsLogin,        //允许短信验证登录
                AdminCantViewLog = home.AdminCantViewLog,          //管理员可查看登陆日志
                AdminCantDelLog = home.AdminCantDelLog,              //管理员可删除和修改登陆日志
                ESWebUrl = home.ESWebUrl,             //外部链接地址
                UiOption = home.UiOption,
                HasAppTitle = home.HasAppTitle,
                AppTitle = home.AppTitle,
                AppWindowCaption = home.AppWindowCaption,
                AppBackgroundImage = home.AppBackgroundImage,
                MenuStyle = home.MenuStyle,
                HideHead = home.HideHead,
                HideGridline = home.HideGridline,
                HideEditbox = home.HideEditbox,
                Security = home.Security,
                WorkSectionPromptStyle = home.WorkSectionPromptStyle,
                FillCaseOpenPrompt = home.FillCaseOpenPrompt,
                ExecRulePrompt = home.ExecRulePrompt,
                UseSync = home.UseSync,
                SyncRole = home.SyncRole,
            };

            // The LDAP connection fields and the cloud id and key are added only for callers
            // holding the Admin role. The other roles allowed by this method's Auth attribute
            // receive the payload without these keys.
            if (this.HasAuth("Admin"))
            {
                data = data.Mixin(new //ldap设置、同步腾讯云办公账户
                {
                    LDEnable = home.LDEnable,
                    LDHost = home.LDHost,
                    LDPort = home.LDPort,
                    LDBaseDN = home.LDBaseDN,
                    LDBindDN = home.LDBindDN,
                    LDPasswd = home.LDPasswd,
                    LDLoginNameProp = home.LDLoginNameProp,
                    LDUidFirst = home.LDUidFirst,
                    LDFilter = home.LDFilter,
                    TencentCloudId = home.TencentCloudId,
                    TencentCloudKey = home.TencentCloudKey,
                });
            }

            // Adds Enable from the SMS setting's IfUse, CompName from the server machine name, and
            // the LDAP sync task. The task's Schedule carries an extra desc text built by
            // Description(). The result of each Mixin call becomes the new payload.
            data = data.Mixin(new
            {
                Enable = smsSetting.IfUse,
                CompName = ComputerHelper.GetComputerName(),
                task = new  //计划任务设置
                {
                    Id = ldap.Id,
                    Name = ldap.Name,
                    Description = ldap.Description,
                    HasSche = ldap.HasSche,   //包含时间计划	
                    TaskType = ldap.TaskType,  //任务类型
                    Schedule = ldap.Schedule.Mixin(new { desc = ldap.Schedule.Description() }),
                },
            });

            // String.Compare with ignoreCase true returns 0 on a match, so banners and the default
            // name are added only when the session database is not ESSystem, in any letter case.
            if (String.Compare("ESSystem", this.st.db, true) != 0)
            {
                cESBannerRepo bannerRepo = new cESBannerRepo();
                bannerRepo.Connect(this.st, "");
                cESBanners banners = bannerRepo.GetAll(2); //2代表状态为发布的banner
                // Failure is detected through ErrNumber being non-zero rather than through a null
                // result.
                if (bannerRepo.ErrNumber != 0)
                {
                    this.EchoError(bannerRepo);
                }
                string dftRtName = "";
                // The default name is looked up only when UiOption.DftRtId is non-empty; otherwise
                // dftRtName stays an empty string.
                if (!string.IsNullOrEmpty(home.UiOption.DftRtId))
                {
                    dftRtName = CacheHelper.GetRtName(this.Cache, this.st, home.UiOption.DftRtId);
                }

                // Each banner is reduced to Url, Ord and a constant Exp false.
                data = data.Mixin(new
                {
                    banners = banners.Select(ban => new { ban.Url, ban.Ord, Exp = false }),
                    dftRtName = dftRtName,
                });
            }

            // taskTypeItems is always returned as false.
            data = data.Mixin(new
            {
                taskTypeItems = false
            });

            return Api(data);
        }

        //保存设置
        public ApiResult SaveGlobal(string BankAccount, ESSchedule schedule = null, ESHome home = null)
        {
            // global and switch are read from the raw request, not from the parameters. switch
            // picks the field group to overwrite: 0 is company and accounting data, 1 is login,
            // security and integration options, and 2 is UiOption display settings. Any other
            // value overwrites nothing but still reaches the save step.
            int global = ConvertHelper.ToInt32(this.Request["global"]);
            int @switch = ConvertHelper.ToInt32(this.Request["switch"]);

            // The account is taken from the request again and checked before any branch runs, so
            // every switch value is rejected with -1 when a non-blank account fails
            // RegexHelper.IsNumberic.
            string account = this.Request["BankAccount"];
            if (!string.IsNullOrWhiteSpace(account) && !RegexHelper.IsNumberic(account))
            {
                return Api(-1, mRm.GetString("R84038"));
            }

            ESHome config = new ESHome();

            ESHomeRepo repo = new ESHomeRepo();
            // Only global == 1 targets ESSystem; any other value uses the current database.
            repo.Connect(this.thisConn.m_stateForEsCore3, global == 1 ? "ESSystem" : "");
            // The stored record is edited in place, so fields outside the chosen group keep their
            // saved values when it is written back.
            config = repo.GetOne();

            if (@switch == 0)
            {
                config.CompanyName = this.Request["CompanyName"];
                config.Address = this.Request["Address"];
                config.Zip = this.Request["Zip"];
                config.Tel = this.Request["Tel"];
                config.Fax = this.Request["Fax"];
                config.Email = this.Request["Email"];
                config.WebUrl = this.Request["WebUrl"];
                config.BankName = this.Request["BankName"];
                config.BankAccount = account;
                config.TaxNo = this.Request["TaxNo"];
                config.JPerson = this.Request["JPerson"];
                config.AcctDay = ConvertHelper.ToInt32(this.Request["AcctDay"]);
                config.AcctTime = ConvertHelper.ToInt32(this.Request["AcctTime"]);
                config.AcctMonth = ConvertHelper.ToInt32(this.Request["AcctMonth"]);
                // The request's integer is cast straight to the fiscal-month enum.
                config.AcctMonthType = (CESEnum_FiscalMonthInYear)ConvertHelper.ToInt32(this.Request["AcctMonthType"]);

            }
            else if (@switch == 1)
            {
                config.AllowOuter = ConvertHelper.ToBoolean(this.Request["allowOuter"]);  //允许对外开放
                config.DomainUser = ConvertHelper.ToBoolean(this.Request["domainUser"]);   //域账户登录
                config.LDEnable = ConvertHelper.ToBoolean(this.Request["lDEnable"]); //域登陆配置
                // Fingerprint login is forced off on every switch-1 save, whatever the request
                // contains.
                config.UseFingerPrint = false;  //启用指纹登录
                config.ResetPwd = ConvertHelper.ToBoolean(this.Request["resetPwd"]);//密码复杂策略
                config.AllowRoleGrp = ConvertHelper.ToBoolean(this.Request["allowRoleGrp"]);   //允许岗位分组
                config.EnableUserAutoTask = ConvertHelper.ToBoolean(this.Request["enableUserAutoTask"]);   //允许员工设置自己的任务
                config.TmpFirst = ConvertHelper.ToBoolean(this.Request["tmpFirst"]);  //表单优先在线编辑
                config.TodoShowTmpClass = ConvertHelper.ToBoolean(this.Request["TodoShowTmpClass"]);   //待办列表按表单分类显示

                config.SmsVerify = ConvertHelper.ToBoolean(this.Request["smsVerify"]);  //短信验证
                config.SmsValidPeriod = ConvertHelper.ToInt32(this.Request["smsValidPeriod"]);
                config.EmailVerify = ConvertHelper.ToBoolean(this.Request["emailVerify"]);//邮箱验证
                config.EmailValidPeriod = ConvertHelper.ToInt32(this.Request["emailValidPeriod"]);

                config.NFSEnable = ConvertHelper.ToBoolean(this.Request["nFSEnable"]);//开启外网文件系统
                config.SaveFileInNFS = ConvertHelper.ToBoolean(this.Request["saveFileInNFS"]);//附件保存在外网文件系统中               
                config.NFSMenuEnable = ConvertHelper.ToBoolean(this.Request["nFSMenuEnable"]);//开启外网文件系统 菜单
                config.AttLimit = this.Request["attLimit"];

                config.DirectSql = ConvertHelper.ToBoolean(this.Request["directSql"]);//直连模式

                config.UseBI = ConvertHelper.ToBoolean(this.Request["UseBI"]);//是否与智能BI集成
                config.BIUrl = this.Request["BIUrl"];//智能BI的服务地址

                config.LDHost = this.Request["LDHost"];   //域账户域控服务器IP
                config.LDPort = ConvertHelper.ToInt32(this.Request["LDPort"]);  //域账户域控口
                config.LDPort = ConvertHelper.ToInt32(this.Request["LDPort"]);  //域账户域控口
                config.LDBaseDN = this.Request["LDBaseDN"]; //域搜索起始节点
                config.LDBindDN = this.Request["LDBindDN"];  //账户dn
                config.LDPasswd = this.Request["LDPasswd"];    //账户密码
                config.LDUidFirst = ConvertHelper.ToBoolean(this.Request["LDUidFirst"]);   //优先sAMAccountName
                config.LDLoginNameProp = this.Request["LDLoginNameProp"];  //登陆的账户属性
                config.LDFilter = this.Request["LDFilter"];    //筛选条件

                config.HideHead = ConvertHelper.ToBoolean(this.Request["HideHead"]);  //桌面版显示框架
                config.HideGridline = ConvertHelper.ToBoolean(this.Request["HideGridline"]);  //桌面版显示框架
                config.UseNotice = ConvertHelper.ToBoolean(this.Request["useNotice"]);  //品牌定制：是否启用公告

                // SMS and SMTP usage live in ESSysSetting, which has its own repository and is
                // saved on its own, separately from ESHome.
                ESSysSettingRepo sysSetRepo = new ESSysSettingRepo();
                sysSetRepo.Connect(this.thisConn.m_stateForEsCore3, "");
                cESSysSetting sysSetting = sysSetRepo.GetOne();

                sysSetting.UseSms = ConvertHelper.ToBoolean(this.Request["useSms"]);//使用短信验证
                sysSetting.UseSmtp = ConvertHelper.ToBoolean(this.Request["useSmtp"]);



                // SetOption, ResetPwd and SetSmtp each write immediately, before ESHome is saved.
                // If a later step fails, the writes already made stay in place, and the error
                // returns as "ErrNumber:ErrDescription".
                if (!sysSetRepo.SetOption(sysSetting))   //使用短信+使用短信验证:不相关联,且sysSetting的默认值为1。
                {
                    return Api(-1, string.Format("{0}:{1}", sysSetRepo.ErrNumber, sysSetRepo.ErrDescription));
                }

                // The password-complexity flag just read into config is also pushed through the
                // system setting repository.
                if (!sysSetRepo.ResetPwd(config.ResetPwd))
                {
                    return Api(-1, string.Format("{0}:{1}", sysSetRepo.ErrNumber, sysSetRepo.ErrDescription));
                }

                // Only UseSmtp is copied onto the stored SMTP setting; its other fields are saved
                // back as they were read.
                ESSmtpSetting smtpSetting = sysSetRepo.GetSmtp();
                smtpSetting.UseSmtp = sysSetting.UseSmtp;
                if (!sysSetRepo.SetSmtp(smtpSetting))
                {
                    return Api(-1, string.Format("{0}:{1}", sysSetRepo.ErrNumber, sysSetRepo.ErrDescription));
                }

            }
            else if (@switch == 2)
            {
                // Switch 2 touches only UiOption, and its enum fields are cast from request
                // integers.
                config.UiOption.MultiPage = ConvertHelper.ToBoolean(this.Request["MultiPage"]);
                config.UiOption.PageSize = ConvertHelper.ToInt32(this.Request["PageSize"]);
                config.UiOption.ShowRecentUse = ConvertHelper.ToBoolean(this.Request["ShowRecentUse"]);
                config.UiOption.RecentUseNum = ConvertHelper.ToInt32(this.Request["RecentUseNum"]);
                config.UiOption.ShowTodo = ConvertHelper.ToBoolean(this.Request["ShowTodo"]);
                config.UiOption.TodoOrd = ConvertHelper.ToInt32(this.Request["TodoOrd"]);
                config.UiOption.TodoOrderBy = ConvertHelper.ToInt32(this.Request["TodoOrderBy"]);
                config.UiOption.ShowDoneWi = (CESEnum_ShowDoneWi)ConvertHelper.ToInt32(this.Request["ShowDoneWi"]);
                config.UiOption.WiDateNum = ConvertHelper.ToInt32(this.Request["WiDateNum"]);
                config.UiOption.WiDateUnit = (CESEnum_TimeUnit)ConvertHelper.ToInt32(this.Request["WiDateUnit"]);
                config.UiOption.ShowDoing = ConvertHelper.ToBoolean(this.Request["ShowDoing"]);
                config.UiOption.MbFirstPage = (CESEnum_MbFirstPage)ConvertHelper.ToInt32(this.Request["MbFirstPage"]);
                config.UiOption.UseDateObj = ConvertHelper.ToBoolean(this.Request["UseDateObj"]);
                config.UiOption.UseTreeObj = ConvertHelper.ToBoolean(this.Request["UseTreeObj"]);
                config.UiOption.UsePicObj = ConvertHelper.ToBoolean(this.Request["UsePicObj"]);
                config.UiOption.ShowOffLineFillIn = ConvertHelper.ToInt32(this.Request["ShowOffLineFillIn"]);
                config.UiOption.CloseBookAutoRefresh = ConvertHelper.ToBoolean(this.Request["CloseBookAutoRefresh"]);
                config.UiOption.DftBanner = ConvertHelper.ToInt32(this.Request["dftBanner"]);
                config.UiOption.DftRtId = this.Request["dftRtId"];
                config.UiOption.SynLogin = ConvertHelper.ToBoolean(this.Request["synLogin"]);
                config.UiOption.ExitOnNewLogin = ConvertHelper.ToBoolean(this.Request["exitOnNewLogin"]);
            }

            // Removes the cached ESHome entry keyed by the session's database name before the
            // write.
            WebCache.Remove<ESHome>(this.st.db);
            if (global == 1)
            {
                // A global save goes through SaveGlobal and returns at once, so the LDAP sync task
                // block below never runs for global == 1.
                if (!repo.SaveGlobal(config))
                {
                    return Api(-1, string.Format("{0}:{1}", repo.ErrNumber, repo.ErrDescription));
                }
                return Api();
            }
            else
            {
                // For a local save, switch 2 writes through SetBatchOption and every other switch
                // through Save with three false flags.
                if (@switch == 2)
                {
                    if (!repo.SetBatchOption(config))
                    {
                        return Api(-1, string.Format("{0}:{1}", repo.ErrNumber, repo.ErrDescription));
                    }
                }
                else
                {
                    if (!repo.Save(config, false, false, false))
                    {
                        return Api(-1, string.Format("{0}:{1}", repo.ErrNumber, repo.ErrDescription));
                    }
                }
              
            }

            // The sync task is updated only on a switch-1 local save whose request carries
            // taskType. schedule is the bound parameter.
            if (@switch == 1 && this.Request["taskType"] != null)
            {
                ESSyncLdapRepo syncRepo = new ESSyncLdapRepo();
                syncRepo.Connect(this.thisConn.m_stateForEsCore3, "", "");
                ESSyncLdap ldap = syncRepo.GetOne();
                // Weekday flags are reset to "0000000" unless the cycle is daily, and Months is
                // emptied unless the cycle is monthly. For example, a weekly cycle stores neither
                // weekday flags nor months.
                if (schedule.Cycle != CESEnum_TimeUnit.tuDay)
                {
                    schedule.Wks = "0000000";
                }
                if (schedule.Cycle != CESEnum_TimeUnit.tuMonth)
                {
                    schedule.Months = "";
                }
                // With one run per day, the repeat interval is normalised to 1 and ValUnit to 0.
                if (schedule.TimesOneDay == 1)
                {
                    schedule.Interval = 1;
                    schedule.ValUnit = 0;
                }

                ldap.Schedule = schedule;
                ldap.TaskType = (CESEnum_AutoTaskType)ConvertHelper.ToInt16(this.Request["taskType"]);
                // HasSche is true for any cycle except tuNone.
                ldap.HasSche = (schedule.Cycle != CESEnum_TimeUnit.tuNone);

                // LDEnable was just set from the request above. The task is saved only when that
                // flag and syncLdap are both true. Save takes ldap by ref, and a message is sent
                // when the resulting Id is positive.
                if (config.LDEnable && ConvertHelper.ToBoolean(this.Request["syncLdap"]))//同步
                {
                    if (!syncRepo.Save(ref ldap))
                    {
                        return Api(-1, syncRepo.ErrDescription);
                    }
                    if (ldap.Id > 0)
                    {
                        Util.SendESMsg(this.thisConn.m_stateForEsCore3, CESEnum_IMesop.esopNone);//发送消息
                    }
                }
                else
                {
                    // Otherwise an existing task (Id > 0) is deleted and a message is sent. With
                    // no existing task, nothing is written.
                    if (ldap.Id > 0)
                    {
                        if (!syncRepo.Delete(ldap.Id))
                        {
                            return Api(-1, syncRepo.ErrDescription);
                        }
                        if (ldap.Id > 0)
                        {
                            Util.SendESMsg(this.thisConn.m_stateForEsCore3, CESEnum_IMesop.esopNone);//发送消息
                        }
                    }
                }

            }
            return Api();
        }

        /// <summary>
        /// Returns null and fills errMsg on failure. An empty pId means the first load, where the
        /// root is chosen from the caller's role; a non-empty pId returns that department's direct
        /// children.
        /// </summary>
        public List<ESDept> GetDeptList(string pId, ref string errMsg, int global = 0)
        {
            ESHomeRepo repo = new ESHomeRepo();
            ESDeptRepo deptRepo = new ESDeptRepo();

            List<ESDept> deptList = new List<ESDept>();
            // The ESHome repository always uses the current database; only the department
            // repository switches to ESSystem when global is 1.
            repo.Connect(this.thisConn.m_stateForEsCore3, "");

            if (global == 1)
            {
                deptRepo.Connect(this.thisConn.m_stateForEsCore3, "ESSystem");
            }
            else
            {
                deptRepo.Connect(this.thisConn.m_stateForEsCore3, "");
            }


            if (global == 0)//局部
            {
                // AllowOuter selects the first GetList argument: -1 when outer access is allowed,
                // 0 otherwise.
                ESHome home = repo.GetOne(true);
                if (string.IsNullOrWhiteSpace(pId))//第一次加载
                {
                    string chargeId = "";//值为空才是表示全局

                    // Admins, and AuthAdmins who are not also DeptAdmins, get an empty chargeId,
                    // which the inline comment marks as the whole tree. A DeptAdmin is limited to
                    // the department id in chargeDeptId. Any other caller gets an error built from
                    // the repository before any list call is made.
                    if (this.st.loginInfo.isAdmin || (this.st.loginInfo.isAuthAdmin && !this.st.loginInfo.isDeptAdmin))
                    {
                        chargeId = "";
                    }
                    else if (this.st.loginInfo.isDeptAdmin)
                    {
                        chargeId = this.thisConn.m_stateForEsCore3.loginInfo.chargeDeptId;
                    }
                    else
                    {
                        errMsg = string.Format("{0}:{1}", deptRepo.ErrNumber, deptRepo.ErrDescription);
                        return null;
                    }

                    deptList = deptRepo.GetList(home.AllowOuter ? -1 : 0, chargeId).ToList();
                }
                else
                {
                    // When a parent id is given, that id is passed as the second GetList argument.
                    deptList = deptRepo.GetList(home.AllowOuter ? -1 : 0, pId).ToList();
                }
            }
            else//全局
            {
                // A global request lists with -1 and an empty id, regardless of role or
                // AllowOuter.
                deptList = deptRepo.GetList(-1, "").ToList();
            }

            if (deptList == null)
            {
                errMsg = string.Format("{0}:{1}", deptRepo.ErrNumber, deptRepo.ErrDescription);
                return null;
            }

            // A non-empty pId keeps only entries whose PId equals it, for both global and local
            // lists.
            if (!string.IsNullOrWhiteSpace(pId))
            {
                deptList = deptList.Where(item => item.PId == pId).ToList();
            }

            return deptList;
        }

        /// <summary>
        /// AuthAdmin is allowed in addition to the controller's Admin and DeptAdmin roles.
        /// </summary>
        [Auth(Roles = "Admin,DeptAdmin,AuthAdmin")]
        public ApiResult GetDepts(int global = 0, string pId = "")
        {
            string errMsg = "";
            List<ESDept> deptList = GetDeptList(pId, ref errMsg, global);

            // Fails when no list came back or any error text was set, and returns errMsg with -1.
            if (deptList == null || !string.IsNullOrWhiteSpace(errMsg))
            {
                return Api(-1, errMsg);
            }

            // Each department is flattened for the tree view. The name is NickName when it is
            // non-blank and Name otherwise, the icon goes through DynamicImgPath, and DType is
            // sent as its integer value.
            List<object> depts = deptList.Select(item => new
            {
                id = item.Id,
                name = String.IsNullOrWhiteSpace(item.NickName) ? item.Name : item.NickName,  //用于界面显示
                pId = item.PId,
                ord = item.Ord,
                sn = item.SN,
                icon = Util.DynamicImgPath(item.Icon),
                mobile = item.Mobile,
                loc = item.Loc,
                dType = (int)item.DType,
                hasSon = item.HasSon
            }).ToList<object>();

            // The client receives the list under the key depts.
            return Api(new { depts = depts });
        }
    }
}
