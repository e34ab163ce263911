/*
 * Admin actions for user accounts and staff handover, reading their inputs from Request and
 * returning ApiResult values. GetGlobalUser and SaveGlobalUser work on the "ESSystem" user store,
 * and the global save first checks uniqueness in every application database before it syncs the
 * user to them. SaveUser is the per-application form save: it merges request fields into a loaded
 * or new ESUser, runs CheckOtpAuth and SetSuper, builds the role and extra-property collections,
 * and then calls Save. ClearPwd limits which users a department admin may reset. The handover
 * actions list users who own templates with data, then move jobs or design rights from one user to
 * others.
 */
using System;
using System.Data;
using System.Xml;
using System.Linq;

using System.Text;
using System.Data.SqlClient;
using System.Web.Mvc;
using System.Collections.Generic;

using CLDBCommon;
using EsWeb.Models;
using Newtonsoft.Json;
using Spire.Xls;

namespace EsWeb.Controllers
{
    public partial class SysManageController : BaseApiController
    {
        /// <summary> 获取用户信息 </summary>
        /// <param name="userId">用户Id</param>
        /// <param name="deptId">部门Id</param>
        public ApiResult GetGlobalUser()
        {
            int userId = ConvertHelper.ToInt32(Request["userId"]);
            int deptId = ConvertHelper.ToInt32(Request["deptId"]);
            ESUser oUser = new ESUser();
            oUser.Id = userId;

            ESUserRepo oUserRepo = new ESUserRepo();
            // The repositories in this method connect with "ESSystem", as SaveGlobalUser does,
            // while SaveUser and the handover actions pass an empty string.
            oUserRepo.Connect(thisConn.m_stateForEsCore3, "ESSystem", "");

            // With userId 0 the method returns a blank ESUser whose Id is 0, ready for a create
            // form; otherwise the stored user replaces it, and a failed load returns the
            // repository's error.
            if (userId != 0)
            {
                oUser = oUserRepo.GetOne(userId);
                if (oUser == null)
                {
                    return Api(-1, oUserRepo.ErrNumber + ":" + oUserRepo.ErrDescription);
                }
                // The returned user shows fingerprint as enabled when either fingerprint check is
                // set, which mirrors how SaveUser clears both checks when FpEnabled is false.
                oUser.FpEnabled = oUser.CheckLoginFp || oUser.CheckFpOnly;

            }

            ESUsers users = oUserRepo.GetList("", 0, -1, "");
            // A failed list load is reported only for a user whose LinkId is 0; for a linked user
            // the lookup below just gets null from the list.
            if (oUser.LinkId == 0 && oUserRepo.ErrNumber != 0)
            {
                return Api(-1, oUserRepo.ErrNumber + ":" + oUserRepo.ErrDescription);
            }

            ESUser loginUser = users.FirstOrDefault(w => w.Id == oUser.LinkId);


            ESDeptRepo oDeptRepo = new ESDeptRepo();
            oDeptRepo.Connect(thisConn.m_stateForEsCore3, "ESSystem", "");
            ESDept oDept = new ESDept();
            // The department is looked up only when the manager settings name one, and a missing
            // department is reported as an error.
            if (oUser.UserMgr.DeptId != 0)
            {
                oDeptRepo.Connect(thisConn.m_stateForEsCore3, "ESSystem", "");
                oDept = oDeptRepo.GetOne(oUser.UserMgr.DeptId);
                if (oDept == null)
                {
                    return Api(-1, oDeptRepo.ErrNumber + ":" + oDeptRepo.ErrDescription);
                }
            }

            ESHome oHome = new ESHome();
            ESHomeRepo homeRepo = new ESHomeRepo();
            homeRepo.Connect(thisConn.m_stateForEsCore3, "ESSystem", "");
            // The home settings go back with the user; SaveUser reads the same record and passes
            // its UseOtpAuth to CheckOtpAuth.
            oHome = homeRepo.GetOne(false, false);

            return Api(new
            {
                oUser = oUser,
                oHome = oHome,
            });
        }

        /// <summary>
        /// oldLogin is taken from oUser.Login, so the two logins always compare equal here. oldOpt
        /// is set when the user already uses OTP and either OTP is not requested or the token id
        /// differs from txtOTPAuth. newOpt is set when OTP is requested and either the user does
        /// not use it yet or the token differs. The method returns true only when neither side uses
        /// OTP, or when both do and the token ids match. For example, UseOtpAuth true, OtpTokenId
        /// "A" and txtOTPAuth "B" returns false.
        /// </summary>
        private bool CheckOtpAuth(ref ESUser oUser, ref string errMsg, bool chkUseOTPAuth = false, string txtOTPAuth = "", bool fraUseOTPAuth = false)
        {
            string oldLogin = oUser.Login;
            bool newOpt = false;
            bool oldOpt = false;
            if (oUser.UseOtpAuth)
            {
                //原来有用：没改动账号或者改动了账号但没有启用、或者启用时没有填写动态令牌、或者填写的序列号与原来的序列号不符
                if (oUser.Login != oldLogin || (oUser.Login == oldLogin &&
                    (!chkUseOTPAuth || (chkUseOTPAuth && oUser.OtpTokenId != txtOTPAuth))))
                {
                    oldOpt = true;
                    string user_opt = oUser.Login + "," + oUser.OtpTokenId;
                }
            }
            if (chkUseOTPAuth)
            {
                //启用动态令牌：没改动动态令牌、或者改动了但没有启用动态令牌、或者改动了动态令牌、但启用时填写的序列号与填写账号时不符
                if (oUser.Login != oldLogin || (oUser.Login == oldLogin &&
                    (!oUser.UseOtpAuth || (oUser.UseOtpAuth && oUser.OtpTokenId != txtOTPAuth))))
                {
                    newOpt = true;
                    string user_opt = oldLogin + "," + txtOTPAuth;
                }
            }

            // Either flag ends the check with a fixed message, and callers turn it into a -3001
            // error response.
            if (oldOpt || newOpt)
            {
                errMsg = "64位系统不支持动态令牌。";
                return false;
            }
            return true;
        }

        /// <summary>
        /// The manager settings come from the userMgrJson request field. Only MgrType is always
        /// copied. RoleId and DeptId are copied for InheritFromRole, MgrId for specificUser, and
        /// for any other type the user keeps its earlier ids. The method always returns true.
        /// </summary>
        private bool SetSuper(ref ESUser oUser)
        {
            CESType_UserManager mgr = ConvertHelper.ToJsonObj<CESType_UserManager>(Request["userMgrJson"]);

            oUser.UserMgr.MgrType = mgr.MgrType;
            if (oUser.UserMgr.MgrType == CESEnum_MgrType.InheritFromRole) //按角色管理人员
            {
                oUser.UserMgr.RoleId = mgr.RoleId;
                oUser.UserMgr.DeptId = mgr.DeptId;
            }
            else if (oUser.UserMgr.MgrType == CESEnum_MgrType.specificUser)    //按人员管理人员
            {
                oUser.UserMgr.MgrId = mgr.MgrId;
            }                  
            return true;
        }

        /// <summary>
        /// Saves a user of the current application. An id of 0 starts from a new ESUser; any other
        /// id first loads the stored user, so fields the request does not set keep their stored
        /// values.
        /// </summary>
        public ApiResult SaveUser()
        {
            ESUserRepo oUserRepo = new ESUserRepo();
            ESDeptRepo oDeptRepo = new ESDeptRepo();
            ESUser oUser = new ESUser();
            oUser.Id = ConvertHelper.ToInt32(Request["id"]);

            oUserRepo.Connect(thisConn.m_stateForEsCore3, "", "");
            if (oUser.Id != 0)
            {
                oUser = oUserRepo.GetOne(oUser.Id);
            }
            // The department comes from the request on every save, and the dept number and names
            // copied below are refreshed from that department.
            oUser.DeptId = ConvertHelper.ToInt32(Request["deptId"]);

            bool optAuth = ConvertHelper.ToBoolean((Request["useOtpAuth"]));
            string txtOTPAuth = Request["otpTokenId"];
            ESHomeRepo homeRepo = new ESHomeRepo();
            homeRepo.Connect(thisConn.m_stateForEsCore3, "", "");
            ESHome oHome = homeRepo.GetOne(false, false);
            if (oHome == null)
            {
                EchoError(homeRepo);
            }
            
            string errMsg = "";
            // oUser here still holds the stored values, so CheckOtpAuth compares the saved OTP
            // settings with the requested ones before the request fields are applied.
            if (!CheckOtpAuth(ref oUser, ref errMsg, optAuth, txtOTPAuth, oHome.UseOtpAuth))
            {
                return Api(-1, -3001 + ":" + errMsg);
            }

            if (oUser.DeptId != 0)
            {
                oDeptRepo.Connect(thisConn.m_stateForEsCore3, "", "");
                ESDept oDeptTMP = oDeptRepo.GetOne(oUser.DeptId);
                if (oDeptRepo.ErrNumber != 0)
                {
                    return Api(-1, -3001 + ":" + errMsg);
                }
                oUser.DeptNo = oDeptTMP.No;
                oUser.DeptFullName = oDeptTMP.FullName;
                oUser.DeptName = oDeptTMP.Name;

            }

            

            oUser.FirstName = Request["firstName"];
            oUser.LastName = Request["lastName"];
            oUser.Name = Request["name"];
            oUser.DispName = Request["dispName"];

            oUser.Login = Request["login"];
            // The password is replaced, trimmed, only when pwdSet is true; otherwise the loaded or
            // empty password is left as it is.
            if (ConvertHelper.ToBoolean(Request["pwdSet"]))
            {
                oUser.Pwd = Request["pwd"].Trim();
            }

            oUser.MobilePhone = Request["mobilePhone"];
            oUser.Email = Request["email"];
            oUser.ExitOnNewLogin = ConvertHelper.ToBoolean(Request["exitOnNewLogin"]);
            oUser.AccState = ConvertHelper.ToInt32(Request["accState"]);
            oUser.SynLogin = !ConvertHelper.ToBoolean(Request["noSynLogin"]);

            // When the IP or MAC checkbox is off the list is stored empty, whatever text the
            // request sent.
            oUser.IpList = ConvertHelper.ToBoolean((Request["chkIP"])) ? Request["ipList"] : "";
            oUser.MacList = ConvertHelper.ToBoolean(Request["chkMAC"]) ? Request["macList"] : "";
            oUser.PwdNoChange = ConvertHelper.ToBoolean(Request["pwdNoChange"]);
            oUser.ExitOnNewLogin = ConvertHelper.ToBoolean(Request["exitOnNewLogin"]);
            oUser.NoAgent = ConvertHelper.ToBoolean(Request["noAgent"]);
            oUser.WxUserId = Request["wxUserId"];
            oUser.WxAccount = Request["wxAccount"];
            oUser.DingUserId = Request["dingUserId"];
            oUser.FsUserId = Request["fsUserId"];
            oUser.CheckGeneral = ConvertHelper.ToBoolean(Request["checkGeneral"]);

            oUser.FpEnabled = ConvertHelper.ToBoolean(Request["fpEnabled"]);
            // Both fingerprint checks are forced to false when fingerprint is off, so FpEnabled
            // false can never be saved next to an active check.
            oUser.CheckLoginFp = oUser.FpEnabled ? ConvertHelper.ToBoolean(Request["checkLoginFp"]) : false;
            oUser.CheckFpOnly = oUser.FpEnabled ? ConvertHelper.ToBoolean(Request["checkFpOnly"]) : false;

            oUser.SmsVerify= ConvertHelper.ToBoolean(Request["SmsVerify"]);
            oUser.EmailVerify = ConvertHelper.ToBoolean(Request["EmailVerify"]);



            string checkInfo = "";
            // Uniqueness is checked after all identity fields are filled in, so it sees the
            // requested login, name and contacts.
            if (!oUserRepo.CheckUnique(oUser, ref checkInfo))
            {
                return Api(-1, oUserRepo.ErrNumber + ":" + checkInfo);
            }

            // SetSuper runs after the uniqueness check and always succeeds, so this error branch
            // is never taken with its current code.
            if(!SetSuper(ref oUser))
            {
                return Api(-1, oUserRepo.ErrNumber + ":" + oUser.ErrDescription);
            }


            //角色信息
            ESUserRole curRole = new ESUserRole();
            ESUserRoles roles = new ESUserRoles();
            var rolesStr= ConvertHelper.ToJsonObj<List<ESUserRole>>(Request["rolesJson"]);
            bool hasAdmin = false;
            // Each submitted role gets a department scope. With empty DeptIds, the roles
            // Administrators, DB Admin and DataAnalysis get the all scope with no ids or names,
            // and every other role gets the user's own department. Non-empty DeptIds equal to the
            // user's DeptId as text give the self scope; any other value gives the custom scope
            // with the client's names. For example, with DeptId 12, "12" is self and "12,15" is
            // custom.
            foreach (var r in rolesStr)
            {
                curRole = new ESUserRole();
                curRole.UserId = oUser.Id;
                curRole.RoleId = r.RoleId;
                curRole.DeptIds = r.DeptIds;
               
                if (r.RoleName == "Administrators") //记录是否有系统管理员
                {
                    hasAdmin = true;
                }

                if (string.IsNullOrWhiteSpace(curRole.DeptIds) || curRole.DeptIds != oUser.DeptId.ToString())
                {
                    if (string.IsNullOrWhiteSpace(curRole.DeptIds))
                    {
                        if (r.RoleName == "Administrators" || r.RoleName == "DB Admin" || r.RoleName == "DataAnalysis")
                        {
                            curRole.DeptIds = "";
                            curRole.DeptScope = ESCliSet.DEPT_SCOPE_ALL;
                            curRole.DeptNames = "";
                        }
                        else
                        {
                            curRole.DeptIds = oUser.DeptId.ToString();
                            curRole.DeptScope = ESCliSet.DEPT_SCOPE_SELF;
                            curRole.DeptNames = oUser.DeptName;
                        }
                    }
                    else
                    {
                        curRole.DeptScope = ESCliSet.DEPT_SCOPE_CUSTOM;
                        curRole.DeptNames = r.DeptNames;
                    }
                }
                else
                {
                    curRole.DeptScope = ESCliSet.DEPT_SCOPE_SELF;
                    curRole.DeptNames = oUser.DeptName;
                }

                roles.Add(curRole);
            }

            // A user named Admin who was not sent the Administrators role gets role Id 2 appended,
            // with no department scope set.
            if (oUser.Name == "Admin" && !hasAdmin)
            {
                curRole = new ESUserRole();
                curRole.UserId = oUser.Id;
                curRole.RoleId = 2;
                roles.Add(curRole);
            }
            oUser.Roles = roles;

            //附加属性 开始
            ESAddPropSettingRepo addSettingRepo = new ESAddPropSettingRepo();
            addSettingRepo.Connect(thisConn.m_stateForEsCore3, "", "");
            int resCount = 0;
            // All extra-property settings are loaded once, both to validate the submitted values
            // and to pick the pessimistic-lock subset that is passed to Save.
            ESAddPropSettings settings = addSettingRepo.GetAll(ref resCount);
            var addProps = ConvertHelper.ToJsonObj<List<AddPropModel>>(Request["addPropStr"]);
            if (addProps.Count > 0)
            {
                oUser.AddProp.UserId = oUser.Id;
                foreach (var addProp in addProps)
                {
                    var strValue = !string.IsNullOrEmpty(addProp.Value) ? addProp.Value : "";
                    // Each submitted value is matched to its setting by RealName against the
                    // setting's Name. A numeric setting with a non-numeric value raises EchoError
                    // with the setting's name.
                    ESAddPropSetting setting = settings.FirstOrDefault(w => w.Name == addProp.RealName);
                    if (setting.BaseType == CESEnum_BaseType.esBaseTypeNum && !Pubfunc.IsNumeric(strValue))
                    {
                        EchoError(-1, Util.FmtRes(mRm.GetString("R82797"), setting.Name));
                    }
                    if (setting.BaseType == CESEnum_BaseType.esBaseTypePic)
                    {
                        // Picture values go through Util.DeDynamicImgPath before storage, and an
                        // empty picture value stays empty.
                        strValue = !string.IsNullOrEmpty(strValue) ? Util.DeDynamicImgPath(strValue) : "";
                    }
                    
                    oUser.AddProp.List.Add(addProp.RealName, strValue);
                }
            }
            
            // Only the settings with the pessimistic lock type are handed to Save, whatever
            // properties the request submitted.
            ESAddPropSettings pessimisticSettings = new ESAddPropSettings();
            pessimisticSettings.AddRange(settings.Where(w => w.LckType == CESEnum_LckType.Pessimistic));

            //附加属性 结束

            //选项信息
            CESType_UserOption userOption = oUserRepo.GetOption(oUser.Id);

            // The user's stored options are carried over unchanged, or a default option object is
            // used when none exist, so this save does not reset them.
            oUser.Options = userOption != null ? userOption : new CESType_UserOption();

            // Save receives the user by ref, and the signature step below uses oUser.Id as it
            // stands after the call.
            if (!oUserRepo.Save(ref oUser, true, false, true, null, pessimisticSettings))
            {
                return Api(-1, oUserRepo.ErrNumber + ":" + oUserRepo.ErrDescription);
            }


            // Signatures are attached only when the raw id field is the text "0", which is the
            // create case; editing a user never touches signatures here.
            if(Request["id"] == "0")
            {
                //数字签名
                var collSigns = ConvertHelper.ToJsonObj<List<ESSignature>>(Request["signaturesStr"]);
                if (collSigns.Count > 0)
                {
                    ESSignatureRepo signRepo = new ESSignatureRepo();
                    signRepo.Connect(thisConn.m_stateForEsCore3, "", "");
                    foreach (var v in collSigns)
                    {
                        v.UserId = oUser.Id;
                        signRepo.Update(v);
                    }
                }
            }
            

            return Api();
        }

        /// <summary>
        /// Saves a user in the "ESSystem" store and then copies it into the applications. It fills
        /// the same fields as SaveUser but without roles, extra properties, manager settings or
        /// signatures.
        /// </summary>
        public ApiResult SaveGlobalUser()
        {
            ESUserRepo oUserRepo = new ESUserRepo();
            ESDeptRepo oDeptRepo = new ESDeptRepo();
            ESUser oUser = new ESUser();
            int userId = ConvertHelper.ToInt32(Request["id"]);
            oUserRepo.Connect(thisConn.m_stateForEsCore3, "ESSystem", "");
            if (userId != 0)
            {
                oUser = oUserRepo.GetOne(userId);
            }

            oUser.UseOtpAuth = ConvertHelper.ToBoolean((Request["userOptAuth"]));
            oUser.DeptId = ConvertHelper.ToInt32(Request["deptId"]);
            
            string errMsg = "";
            // CheckOtpAuth is called without the request values, so it succeeds only when
            // userOptAuth is false; a request that turns OTP on gets the -3001 error.
            if (!CheckOtpAuth(ref oUser, ref errMsg))
            {
                return Api(-1, -3001 + ":" + errMsg);
            }

            if (oUser.DeptId != 0)
            {
                oDeptRepo.Connect(thisConn.m_stateForEsCore3, "ESSystem", "");
                ESDept oDeptTMP = oDeptRepo.GetOne(oUser.DeptId);
                if (oDeptRepo.ErrNumber != 0)
                {
                    return Api(-1, -3001 + ":" + errMsg);
                }
                oUser.DeptNo = oDeptTMP.No;
                oUser.DeptFullName = oDeptTMP.FullName;
                oUser.DeptName = oDeptTMP.Name;
            }

            
            oUser.Name = Request["name"];
            oUser.DispName = Request["dispName"];

            oUser.Login = Request["login"];
            if (ConvertHelper.ToBoolean(Request["pwdSet"]))
            {
                oUser.Pwd = Request["pwd"].Trim();
            }

            oUser.MobilePhone = Request["mobilePhone"];
            oUser.Email = Request["email"];
            oUser.ExitOnNewLogin = ConvertHelper.ToBoolean(Request["exitOnNewLogin"]);
            oUser.AccState = ConvertHelper.ToInt32(Request["accState"]);
            oUser.SynLogin = !ConvertHelper.ToBoolean(Request["noSynLogin"]);

            oUser.IpList = ConvertHelper.ToBoolean((Request["chkIP"])) ? Request["ipList"] : "";
            oUser.MacList = ConvertHelper.ToBoolean((Request["chkMac"])) ? Request["macList"] : "";

            oUser.PwdNoChange = ConvertHelper.ToBoolean((Request["pwdNoChange"]));

            oUser.ExitOnNewLogin = ConvertHelper.ToBoolean((Request["exitOnNewLogin"]));

            oUser.PwdNoChange = ConvertHelper.ToBoolean((Request["pwdNoChange"]));

            oUser.NoAgent = ConvertHelper.ToBoolean((Request["noAgent"]));

            oUser.WxAccount = Request["wxAccount"];
            oUser.WxUserId = Request["wxUserId"];
            oUser.DingUserId = Request["dingUserId"];
            oUser.FsUserId = Request["fsUserId"];
            oUser.CheckGeneral = ConvertHelper.ToBoolean(Request["checkGeneral"]);

            oUser.FpEnabled = ConvertHelper.ToBoolean(Request["fpEnabled"]);
            oUser.CheckLoginFp = oUser.FpEnabled ? ConvertHelper.ToBoolean(Request["checkLoginFp"]) : false;
            oUser.CheckFpOnly = oUser.FpEnabled ? ConvertHelper.ToBoolean(Request["checkFpOnly"]) : false;

            string checkInfo = "";
            if (!oUserRepo.CheckUnique(oUser, ref checkInfo))
            {
                return Api(-1, oUserRepo.ErrNumber + ":" + checkInfo);
            }

            ESApplicationRepo appRepo = new ESApplicationRepo();
            appRepo.Connect(thisConn.m_stateForEsCore3, "", "");
            // The user must be unique in the system store and in every application database, and
            // the first clash names that application's Db in the message.
            foreach (var a in appRepo.GetAll())
            {
                oUserRepo.Connect(thisConn.m_stateForEsCore3, a.Db, "");
                if (!oUserRepo.CheckUnique(oUser, ref checkInfo))
                {
                    return Api(-1, oUserRepo.ErrNumber + ":" + checkInfo+"  In App: [" + a.Db+"]" );
                }
            }

            // The loop leaves the repository connected to the last application database, so it
            // reconnects to "ESSystem" before saving the global record.
            oUserRepo.Connect(thisConn.m_stateForEsCore3, "ESSystem", "");
            if (!oUserRepo.SaveGlobalUser(ref oUser))
            {
                return Api(-1, oUserRepo.ErrNumber + ":" + oUserRepo.ErrDescription);
            }

            // The sync is told whether the user is new by the request id, not by the id after the
            // save.
            oUserRepo.SyncGlobalUserToApp(oUser, oUser.DeptId, userId == 0);

            return Api();

        }

        //清空密码和验证器
        public ApiResult ClearPwd()
        {
            // Only admins and department admins may clear passwords. Admins may clear any user;
            // department admins may clear only users in the departments they are in charge of.
            if (!thisConn.m_stateForEsCore3.loginInfo.isAdmin && !thisConn.m_stateForEsCore3.loginInfo.isDeptAdmin)
            {
                return Api(-1, "no auth");
            }

            var uids = Request["uids"];
            string[] uidArr = uids.Split(',');
            if (uidArr.Length > 0)
            {
                ESUserRepo pUserRepo = new ESUserRepo();
                bool chkManager = true;                
                pUserRepo.Connect(thisConn.m_stateForEsCore3, "", "");
                Dictionary<int, int> dicUser = new Dictionary<int, int>();

                if (thisConn.m_stateForEsCore3.loginInfo.isAdmin) //系统管理员可以指定任意部门
                {
                    chkManager = false;
                }

                if (chkManager)
                {
                    string str = "";
                    // For a department admin, the ids of users in chargeDeptId are collected into
                    // dicUser, whose keys are used as a set of allowed ids.
                    IESRecordset rs = pUserRepo.GetRsInDepts(thisConn.m_stateForEsCore3.loginInfo.chargeDeptId, ref str, ref str);
                    while (!rs.eof)
                    {
                        dicUser.Add(rs.get_fieldsInt("UserId", 0), 0);
                        rs.MoveNext();
                    }
                }
                foreach (var item in uidArr)
                {
                    // User Id 1 can be cleared only by user 1 itself, even when the caller is an
                    // admin.
                    if (Convert.ToInt32(item) == 1)
                    {
                        if (thisConn.m_stateForEsCore3.loginInfo.userId != 1) //非Id为1的用户，不能修改Id为1的用户。
                        {
                            return Api(-1, "no auth");
                        }
                       
                    }

                    // Ids are handled in the order given and the first refusal or failure stops
                    // the loop, so users cleared before that stay cleared.
                    if (chkManager && !dicUser.ContainsKey(Convert.ToInt32(item)))
                    {
                        return Api(-1, "no auth");
                    }
                       
                    
                        
                    // ClearPwd is called with an empty second argument for each user that passes
                    // the checks.
                    if (!pUserRepo.ClearPwd(Convert.ToInt32(item), ""))
                    {
                        return Api(-1, pUserRepo.ErrNumber + ":" + pUserRepo.ErrDescription);
                    }
                }
            }

            return Api();
        }

        //数据交接-获取人员
        public ApiResult GetHandOverUsers()
        {
            string uids = ConvertHelper.ToString(Request["uids"]);
            string unames = ConvertHelper.ToString(Request["unames"]);

            cTmpRepo pTmpRepo = new cTmpRepo();
            pTmpRepo.Connect(thisConn.m_stateForEsCore3, "", "");

            // uids and unames are comma lists matched by position. An empty value in either
            // returns an empty success with no data.
            if (string.IsNullOrEmpty(uids) || string.IsNullOrEmpty(unames))
            {
                return Api();
            }
            string[] uidsArr = uids.Split(',');
            string[] unamesArr = unames.Split(',');
            var data = new List<object>();
            for (int i = 0; i < uidsArr.Length; i++)
            {
                // A user is listed only when GetAll_HasData finds templates for it. For example,
                // uids "5,8" and unames "A,B", where only user 8 has such templates, give one
                // entry with UserId 8 and UserName "B".
                var tmps = pTmpRepo.GetAll_HasData(int.Parse(uidsArr[i]));
                if (tmps.Count == 0)
                {
                    continue;
                }
                data.Add(new
                {
                    UserId= int.Parse(uidsArr[i]),
                    UserName= unamesArr[i],
                });
            }
            // When no user has templates the reply is an empty success rather than an empty list.
            if (data.Count == 0)
            {
                return Api();
            }

            return Api(data);
        }

        //数据交接-获取个人模板
        public ApiResult GetHandOverTmp()
        {
            int userId = ConvertHelper.ToInt32(Request["fromUid"]);

            cTmpRepo pTmpRepo = new cTmpRepo();
            pTmpRepo.Connect(thisConn.m_stateForEsCore3, "", "");
            // Returns the templates with data owned by fromUid, the same lookup GetHandOverUsers
            // uses to decide who is listed.
            cTmps tmps = pTmpRepo.GetAll_HasData(userId);

            return Api(tmps);
        }

        //数据交接-部门交接任务
        public ApiResult HandOverJob()
        {
            cESM pESM = new cESM();
            pESM.Connect(thisConn.m_stateForEsCore3, "", "");

            var handJobs = ConvertHelper.ToJsonObj<List<HandOverJobModel>>(Request["handJobStr"]);
            int fromUid = ConvertHelper.ToInt32(Request["fromUid"]);

            foreach (var job in handJobs)
            {
                // Jobs whose ToUid is 0 are skipped. The first failed handover stops the loop, so
                // jobs already moved stay with their new owners.
                if (job.ToUid != 0 && !pESM.HandoverJob(job.RtId, fromUid, job.ToUid))
                {
                    return Api(-1, pESM.ErrNumber + ":" + pESM.ErrDescription);
                }
            }
            return Api();
        }

        //数据交接-获取角色
        public ApiResult GetHandOverDesgin()
        {
            int fromUid = ConvertHelper.ToInt32(Request["fromUid"]);

            ESUserRepo userRepo = new ESUserRepo();
            userRepo.Connect(thisConn.m_stateForEsCore3, "", "");
            // The logged-in user's DeptId and OrgId set which designers are offered as recipients.
            ESUser user= userRepo.GetOne(thisConn.m_stateForEsCore3.loginInfo.userId);
            ESUsers users = userRepo.GetAllDesigner(thisConn.m_stateForEsCore3.loginInfo.userId, user.DeptId, user.OrgId);
            if (userRepo.ErrNumber != 0)
            {
                return Api(-1, userRepo.ErrNumber + ":" + userRepo.ErrDescription);
            }

            string acl = "";
            cESM pESM = new cESM();
            XmlDocument xmldoc = new XmlDocument();
            var designs = new List<object>();
            pESM.Connect(thisConn.m_stateForEsCore3, "", "");
            // The design rights of fromUid come back as XML, and each child element of the root is
            // one design object, with its rights held as attributes.
            xmldoc.LoadXml(pESM.GetDesignAcl(fromUid));
            foreach (XmlNode xnl in xmldoc.DocumentElement.ChildNodes)
            {
                XmlElement xe = (XmlElement)xnl;
                // The caption joins the labels of the cre, dgn, qry, rewrite and map flags that
                // equal "1". Each step appends a comma and the label, then trims commas from both
                // ends, so off flags leave no stray commas. For example, cre "0" and dgn "1" give
                // ",label", which trims to "label".
                var caption = xe.GetAttribute("cre") == "1" ? mRm.GetString("R84039") : "";
                if (xe.GetAttributeNode("dgn") != null)
                {
                    acl = xe.GetAttribute("dgn") == "1" ? mRm.GetString("R84040") : "";
                    caption = caption + "," + acl;
                    caption = caption.Trim(',');
                }
                if (xe.GetAttributeNode("qry") != null)
                {
                    acl = xe.GetAttribute("qry") == "1" ? mRm.GetString("R84022") : "";
                    caption = caption + "," + acl;
                    caption = caption.Trim(',');
                }
                if (xe.GetAttributeNode("rewrite") != null)
                {
                    acl = xe.GetAttribute("rewrite") == "1" ? mRm.GetString("R84041") : "";
                    caption = caption + "," + acl;
                    caption = caption.Trim(',');
                }
                if (xe.GetAttributeNode("map") != null)
                {
                    acl = xe.GetAttribute("map") == "1" ? mRm.GetString("R84042") : "";
                    caption = caption + "," + acl;
                    caption = caption.Trim(',');
                }

                acl = "";
                // The element name gives the object's type label; an unknown name leaves the label
                // empty.
                switch (xe.Name)
                {
                    case "tmp":
                        acl = mRm.GetString("R84043"); break;
                    case "std":
                        acl = mRm.GetString("R84044"); break;
                    case "dd":
                        acl = mRm.GetString("R84045"); break;
                    case "dt":
                        acl = mRm.GetString("R84046"); break;
                    case "qry":
                        acl = mRm.GetString("R84047"); break;
                    default: break;
                }

                designs.Add(new HandOverDesignModel
                {
                    TmpType = acl,
                    Name = xe.GetAttribute("name"),
                    Acl = caption,
                    TmpId = xe.GetAttribute("Id"),
                });
            }

            
            // The source user is removed from the recipient list so design rights cannot be handed
            // back to the same user.
            return Api(new
            {
                users = users.Where(w => w.Id != fromUid).ToList(),
                designs = designs,
            });
        }
    }
}
