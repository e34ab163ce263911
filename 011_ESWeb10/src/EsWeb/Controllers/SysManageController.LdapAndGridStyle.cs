/*
 * Serves system-management API actions on this controller. They cover the global design-permission
 * rule, temp-file deletion protection, bringing directory users in from LDAP or a Windows domain,
 * data grid styling, and the list of deletion tasks. Each action creates a repository, connects it
 * to the session state (thisConn.m_stateForEsCore3, or st for grid styles), reads form fields from
 * Request, calls the repository, and reports failures through EchoError or Api(-1, message). For
 * LDAP, GetLdapSearch builds candidate entries whose userdesc field matches the UserDesc value
 * that ImportLdapUser stores as a password. For domains, ConnDomain checks the credentials before
 * handing off to GetDomainUser, and ImportDomainUser saves the chosen accounts.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.Web;
using System.Web.Mvc;
using System.Data;
using System.Data.OleDb;
using ESCore;
using NPOI;
using System.DirectoryServices;
using System.Collections;


namespace EsWeb.Controllers
{
    public partial class SysManageController : BaseApiController
    {
        #region  控制所有菜单的授权 


        /// <summary>
        /// 获取所有全局权属规则设置
        /// </summary>
        /// <returns>Api结果，Data为ESGlobalSafeRepo下的CESType_AclRule</returns>
        public ApiResult GetAclRule(int global = 0)
        {
            // Reads the single global rule record. Its three id lists are comma-separated user
            // ids, which the loop below turns into comma-separated user names for display.
            ESGlobalSafeRepo repo = new ESGlobalSafeRepo();
            repo.Connect(thisConn.m_stateForEsCore3);
            CESType_AclRule aclRule = repo.GetAclRule();

            if (aclRule == null)
            {
                EchoError(repo);
            }
            string DesignAllUser = "";//授权所有控制设计的人
            string DesignAllViewUserIds = "";//授权所有控制设计只读的人
            string DesignAllApiUserIds = "";//授权所有控制API的人
            //获取用户授权名称
            ESUsers users;
            // Any nonzero global resolves names against all users; zero resolves them against
            // designers only. Ids that are not in the chosen pool drop out of the name lists, and
            // the same pool is returned as designUser id/name pairs.
            if(global !=0)
            {
                users = _GetAll();//获取所有用户
            }
            else
            {
                users = _GetAllDesigners();//获取设计员
            }
            // Example: with DesignAllUserIds "3,7" and a pool holding users 3 and 9, only user 3
            // is listed, so designAllUser ends up as just user 3's name. Names follow the pool's
            // order, not the order of the stored ids.
            foreach (ESUser user in users)
            {
                if (Pubfunc.f_itemExists(user.Id.ToString(), aclRule.DesignAllUserIds, ","))
                {
                    Pubfunc.f_appItemToList(user.Name, ref DesignAllUser, ",", false);
                }
                if (Pubfunc.f_itemExists(user.Id.ToString(), aclRule.DesignAllViewUserIds, ","))
                {
                    Pubfunc.f_appItemToList(user.Name, ref DesignAllViewUserIds, ",", false);
                }
                if (Pubfunc.f_itemExists(user.Id.ToString(), aclRule.DesignAllApiUserIds, ","))
                {
                    Pubfunc.f_appItemToList(user.Name, ref DesignAllApiUserIds, ",", false);
                }
            }
            var data = new
            {
                designAllUser = DesignAllUser,
                designAllViewUser = DesignAllViewUserIds,
                designAllApiUser = DesignAllApiUserIds,
                designUser = users.Select(p => new { UserId = p.Id, UserName = p.Name })
            };

            // The rule object and the anonymous name object are passed together to Util.Mixin, and
            // its result becomes the Data payload. The client therefore gets the stored ids
            // alongside the resolved names.
            return Api(Util.Mixin(aclRule, data));
        }
        /// <summary>
        /// 保存所有控全局权属规则设置
        /// </summary>
        /// <returns>api结果，Data中返回数据无具体意义(该方法不用返回结果，因为前台Post采用的两个数据的Jason)</returns>
        public ApiResult SaveAclRule(int global = 0)
        {
            // The stored rule is loaded first and only the properties set below are overwritten.
            // Any rule field not listed here keeps its saved value.
            ESGlobalSafeRepo repo = new ESGlobalSafeRepo();
            repo.Connect(thisConn.m_stateForEsCore3);
            CESType_AclRule aclRule = repo.GetAclRule();
            aclRule.RWScope = ConvertHelper.ToInt32(Request["RWScope"]);
            aclRule.RWDeptSet = ConvertHelper.ToInt32(Request["RWDeptSet"]);
            // RWRoleSet arrives as a boolean but is stored as the integer 1 or 0.
            aclRule.RWRoleSet = ConvertHelper.ToBoolean(Request["RWRoleSet"]) ? 1 : 0;
            aclRule.DgnScope = ConvertHelper.ToInt32(Request["DgnScope"]);
            aclRule.DgnDeptSet = ConvertHelper.ToInt32(Request["DgnDeptSet"]);

            aclRule.ExcludeAdmin = ConvertHelper.ToBoolean(Request["ExcludeAdmin"]);
            aclRule.RWHasDesignAuth = ConvertHelper.ToBoolean(Request["RWHasDesignAuth"]);

            // The id lists are saved exactly as posted, in the comma-separated id format that
            // GetAclRule parses back into names.
            aclRule.DesignAllUserIds = Request["DesignAllUserIds"];
            aclRule.DesignAllViewUserIds = Request["DesignAllViewUserIds"];
            aclRule.DesignAllApiUserIds = Request["DesignAllApiUserIds"];

            if (!repo.SetAclRule(aclRule))
            {
                EchoError(repo);
            }

            return Api();
        }

        /// <summary>
        /// 临时文件删除安全性,获取临时文件删除安全性数据
        /// </summary>
        /// <returns>api返回数据，Data为ESTmpSafe</returns>
        public ApiResult GetTmpSafe()
        {
            // Reads the single temp-file deletion protection record. DelPwdType is returned under
            // the key delTmpType, the same key SaveTmpSafe reads back.
            ESTmpSafeRepo repo = new ESTmpSafeRepo();
            repo.Connect(thisConn.m_stateForEsCore3);
            ESTmpSafe tmpSafe = repo.GetOne();
            if (tmpSafe == null)
            {
                EchoError(repo);
            }
            var data = new
            {
                delTmpNeedPwd = tmpSafe.DelTmpNeedPwd,
                delTmpDataNeedPwd = tmpSafe.DelTmpDataNeedPwd,
                allowUnprotect = tmpSafe.AllowUnprotect,
                delPwd = tmpSafe.DelPwd,
                delTmpType = tmpSafe.DelPwdType,
            };
            return Api(data);
        }
        /// <summary>
        /// 临时文件删除安全性
        /// </summary>
        /// <returns>api结果，Data为空</returns>
        public ApiResult SaveTmpSafe()
        {
            ESTmpSafeRepo repo = new ESTmpSafeRepo();
            repo.Connect(thisConn.m_stateForEsCore3);
            string txtNew = Request["txtNew"];
            int option = ConvertHelper.ToInt32(Request["option"]);
            bool delTmpNeedPwd = ConvertHelper.ToBoolean(Request["delTmpNeedPwd"]);
            bool delTmpDataNeedPwd = ConvertHelper.ToBoolean(Request["delTmpDataNeedPwd"]);
            // The deletion password is upper-cased before saving, so passwords typed in different
            // letter cases are stored as the same value.
            string delPwd = Request["delPwd"].ToUpper();
            bool allowUnprotect = ConvertHelper.ToBoolean(Request["allowUnprotect"]);
            int delTmpType = ConvertHelper.ToInt32(Request["delTmpType"]);
            // The third flag is passed as false on every call. The last argument is false whenever
            // the session database is ESSystem. For any other database it is true only when option
            // is 0, so option 1 yields false.
            if (!repo.Save(delTmpNeedPwd, delTmpDataNeedPwd, false, allowUnprotect, txtNew, (CESEnum_PwdType)delTmpType, delPwd, (st.db == "ESSystem") ? false : option == 0))
            {
                EchoError(repo);
            }

            return Api();
        }


        /// <summary>
        /// 导入LDAP域用户
        /// </summary>
        /// <returns></returns>
        public ApiResult ImportLdapUser()
        {
            string repeatLogin = "";
            // postJson is a JSON array of ESUser objects. From each one, Login, DeptId, LdDn,
            // Name, Email, MobilePhone and UserDesc are read.
            List<ESUser> importUser = ConvertHelper.ToJsonObj<List<ESUser>>(Request["postJson"]);
            bool isUpdateDeptPassWord = ConvertHelper.ToBoolean(Request["chkUpdateDept"]);


            ESUserRepo repo = new ESUserRepo();
            repo.Connect(thisConn.m_stateForEsCore3);
            //获取域用户
            ESUsers users = repo.GetList("", 0, 3, thisConn.m_stateForEsCore3.loginInfo.chargeDeptId, false, "", false, 0, false, true, true);

            ESAddPropSettingRepo oApsRepo = new ESAddPropSettingRepo();
            oApsRepo.Connect(thisConn.m_stateForEsCore3);
            int status = 0;
            // The additional-property settings are loaded once and passed to every Save in the
            // loop.
            ESAddPropSettings aps = oApsRepo.GetAll(ref status, true);

            List<string> loginNames = new List<string>();
            foreach (ESUser userLogin in importUser)
            {
                ESUser user = null;//最终导入的对象  
                // Matching compares logins ignoring case. A null or empty user list leaves user
                // null, which means the entry is treated as new.
                if (users != null && users.Count > 0)
                {
                    user = users.FirstOrDefault(p => p.Login.Equals(userLogin.Login, StringComparison.OrdinalIgnoreCase));
                }

                if (user == null)
                {
                    user = new ESUser();
                    user.Login = userLogin.Login;
                    user.DeptId = userLogin.DeptId;
                }

                // When CheckUnique rejects the login, the stored LDAP-type user with that login is
                // fetched. If it is found, the fields below are applied to that record instead of
                // the fresh object.
                if (!repo.CheckUnique(user, ref repeatLogin))
                {
                    ESUser user_ = repo.GetOne(user.Login, CESEnum_UserFilterType.eCESEnum_UserLDUser);
                    if (user_ != null)
                    {
                        user = user_;
                    }
                }
                // Type, DN, name, email and mobile are always overwritten from the posted entry,
                // for new and existing users alike.
                user.UType = CESEnum_UserType.eCESEnum_UTypeLDUser;
                user.LdDn = userLogin.LdDn;
                user.Name = userLogin.Name;
                //更新部门
                if (isUpdateDeptPassWord)
                {
                    // Existing users move to the posted department only when chkUpdateDept is set.
                    // New users already received the posted DeptId when they were created.
                    user.DeptId = userLogin.DeptId;
                }
                user.Email = userLogin.Email;
                user.MobilePhone = userLogin.MobilePhone;

                // UserDesc carries the password from the posted entry. A blank value leaves Pwd as
                // it was, which keeps an existing user's password.
                if (!string.IsNullOrWhiteSpace(userLogin.UserDesc))
                    user.Pwd = userLogin.UserDesc;//密码
                user.DispName = user.Name;

                // The first failed save ends the request with the error text and the logins saved
                // so far. Earlier saves in the loop are not rolled back here.
                if (!repo.Save(ref user, false, false, false, null, aps, true))
                {
                    return Api(-1, repo.ErrDescription, loginNames);
                }
                loginNames.Add(userLogin.Login);
            }
            return Api(loginNames);

        }

        /// <summary>
        /// 获取LDAP导入User,返回LDAP节点和用户信息
        /// </summary>
        /// <returns>api结果</returns>
        public ApiResult GetLdapImportUser()
        {
            // Returns the configured LDAP host from the home record together with the users of the
            // current login's charged departments.
            ESHomeRepo ServerRepo = new ESHomeRepo();
            ServerRepo.Connect(thisConn.m_stateForEsCore3);
            ESHome hs = ServerRepo.GetOne(true);
            ESUserRepo userRepo = new ESUserRepo();
            userRepo.Connect(thisConn.m_stateForEsCore3);
            ESUsers users = userRepo.GetList("", 0, 3, thisConn.m_stateForEsCore3.loginInfo.chargeDeptId, false, "", false, 0, false, true, false);
            if (users == null)
            {
                EchoError(userRepo);
            }
            var data = new
            {
                LDHost = hs.LDHost,
                Users = users,
            };
            return Api(data);
        }

        /// <summary>
        /// 获取元素中第一个非空的属性值
        /// </summary>
        /// <returns>属性值，都为空时返回空串</returns>
        private static string GetFirstAttr(System.Xml.XmlElement elem, string attrs)
        {
            // attrs is a comma-separated priority list, and the first attribute with a non-blank
            // value wins. Example: "ou,department" on an element with ou="" and department="Sales"
            // returns "Sales". GetAttribute yields an empty string for a missing attribute, so
            // missing and blank are treated alike.
            string[] arrAttes = attrs.Split(new char[] { ',' });
            string attr;
            for (int i_ = 0; i_ < arrAttes.Length; i_++)
            {
                attr = arrAttes[i_];
                string str_ = elem.GetAttribute(attr);
                if (!string.IsNullOrWhiteSpace(str_))
                    return str_;
            }
            return "";
        }
        /// <summary>
        /// LDAP查找
        /// </summary>
        /// <returns>api结果</returns>
        public ApiResult GetLdapSearch()
        {
            string filter = Request["filter"];
            //根据filter在LDAP目录方式获取数据，返回 DN部门 姓名 登录名 部门 手机 邮箱 首次口令设置
            ESHomeRepo hsRepo = new ESHomeRepo();
            hsRepo.Connect(thisConn.m_stateForEsCore3);
            ESHome hs = hsRepo.GetOne(true);
            string xml = "";
            string strErr = "";
            // The lookup returns the directory entries as an XML string and reports problems
            // through strErr rather than by throwing.
            xml = hs.GetUsersFromLDSNew(ref strErr, filter);
            // Any error text from the first lookup triggers a retry through GetUsersFromLDSNew2.
            // If the retry also fails, the request ends with an error: a resource message when
            // the second error is "1", otherwise the second error text.
            if (!string.IsNullOrEmpty(strErr))
            {
                xml = hs.GetUsersFromLDSNew2(ref strErr, filter);
                if (strErr == "1")
                    return Api(-1, mRm.GetString("R84097"));

                if (!string.IsNullOrEmpty(strErr))
                    return Api(-1, strErr);
                if (string.IsNullOrEmpty(xml))
                    return Api(-1, mRm.GetString("R84098"));
            }
            else
            {
                // Even without an error, an empty XML string counts as no result and returns the
                // R84098 message.
                if (string.IsNullOrEmpty(xml))
                {
                    return Api(-1, mRm.GetString("R84098"));
                }
            }
            // All departments are loaded so that the charged department ids can be turned into
            // full names.
            ESDeptRepo deptRepo = new ESDeptRepo();
            deptRepo.Connect(thisConn.m_stateForEsCore3);
            ESDepts dept = deptRepo.GetList("");
            if (dept == null)//获取所有部门表
            {
                EchoError(deptRepo);
            }
            string allChargeFullName = "";
            string[] strManageDeptId = thisConn.m_stateForEsCore3.loginInfo.chargeDeptId.Split(',');
            //当前用户可管理的部门Id
            ArrayList authDeptIds = new ArrayList();
            Dictionary<string, int> deptHashTable = new Dictionary<string, int>();
            deptHashTable.Clear();
            //遍历
            for (int i = 0; i < strManageDeptId.Length; i++)

            {
                // Id "1" is skipped, so it adds neither a name nor an authDeptIds entry. Example:
                // charged ids "1,5" where department 5 has full name "HQ-Sales" give
                // allChargeFullName "HQ/Sales", one authDeptIds entry, and a lookup entry mapping
                // "HQ/Sales" to 5.
                if (strManageDeptId[i] != "1")
                {
                    for (int j = 0; j < dept.Count; j++)
                    {
                        // The lookup key and allChargeFullName both use FullName with "-" replaced
                        // by "/", so the department filter on the LDAP attribute and the later
                        // deptId lookup agree. The ContainsKey check stops Add from throwing when
                        // two charged ids map to the same full name.
                        if (dept[j].Id == Convert.ToInt32(strManageDeptId[i]) && !deptHashTable.ContainsKey(dept[j].FullName.Replace("-", "/")))//deptname---id
                        {
                            Pubfunc.f_appItemToList(dept[j].FullName.Replace("-", "/"), ref allChargeFullName, ",", false);
                            authDeptIds.Add(new
                            {
                                id = dept[j].Id,
                                fullName = dept[j].FullName.Replace("-", "/")
                            });

                            deptHashTable.Add(dept[j].FullName.Replace("-", "/"), dept[j].Id);
                        }
                    }
                }
            }

            //解析XML
            System.Xml.XmlDocument doc = new System.Xml.XmlDocument();
            // With no resolver, LoadXml does not fetch external DTDs or entities that the returned
            // XML might reference.
            doc.XmlResolver = null;
            doc.LoadXml(xml);
            System.Xml.XmlElement root = doc.DocumentElement;
            List<object> usersList = new List<object>();
            // Each child of the root represents one directory entry, with its values held as
            // attributes.
            for (int i = 0; i < root.ChildNodes.Count; i++)//每个节点
            {
                // The "as" cast yields null for text or comment child nodes. GetFirstAttr
                // would then throw, so the XML root must contain only element children.
                var chiildNode = root.ChildNodes[i] as System.Xml.XmlElement;
                // The department name comes from ou, or from department when ou is blank. It is
                // compared against the slash-separated charged names built above.
                string dept_full_name = GetFirstAttr(chiildNode, "ou,department");

                // Full admins see every entry. Department admins see only entries whose department
                // name is in their charged list. Any other login gets an empty users list.
                if ((thisConn.m_stateForEsCore3.loginInfo.isDeptAdmin && Pubfunc.f_itemExists(dept_full_name, allChargeFullName, ",")) || thisConn.m_stateForEsCore3.loginInfo.isAdmin)
                {
                    string domain = chiildNode.GetAttribute("DN");
                    // Entries with an empty DN or a DN of "-" are skipped before any other
                    // attribute is read.
                    if (domain == "" || domain == "-")
                    {
                        continue;
                    }

                    int deptId = 0;

                    string displayName = GetFirstAttr(chiildNode, "name,displayname,cn");
                    // When LDUidFirst is set, the login prefers uid, then samaccountname, then cn.
                    // Otherwise it prefers samaccountname, then cn, then uid.
                    string login = GetFirstAttr(chiildNode, (hs.LDUidFirst ? "uid,samaccountname,cn" : "samaccountname,cn,uid"));
                    string mail = GetFirstAttr(chiildNode, "mail");
                    string mobilePhone = GetFirstAttr(chiildNode, "telephonenumber,mobile");
                    string userpassword = GetFirstAttr(chiildNode, "userpassword");
                    // A blank department name, or one not in the charged lookup, falls back to the
                    // department keyed "_root" and uses both its name and its id. A matched name
                    // takes its id from the lookup.
                    if (string.IsNullOrWhiteSpace(dept_full_name) || !deptHashTable.ContainsKey(dept_full_name))
                    {
                        dept_full_name = dept.Item("_root").Name;
                        deptId = dept.Item("_root").Id;
                    }
                    else
                    {
                        deptId = deptHashTable[dept_full_name];
                    }
                    string accountDisabled = GetFirstAttr(chiildNode, "useraccountcontrol");
                    // The listed useraccountcontrol values, or a missing attribute, mark the entry
                    // "ok". Any other value marks it "no".
                    if (accountDisabled == "66048" || accountDisabled == "512" || accountDisabled == "514" || accountDisabled == "544" || accountDisabled == "")
                    {
                        accountDisabled = "ok";
                    }
                    else accountDisabled = "no";
                    // Entries missing a display name or a login are dropped only here, after the
                    // department and status checks.
                    if (string.IsNullOrWhiteSpace(displayName) || string.IsNullOrWhiteSpace(login)) continue;//符合标准

                    // The password attribute is sent twice. userdesc matches the UserDesc field
                    // that ImportLdapUser stores as the password.
                    usersList.Add(new
                    {
                        domain = domain,
                        name = displayName,
                        login = login,
                        deptId = deptId,
                        email = mail,
                        mobilephone = mobilePhone,
                        userdesc = userpassword,
                        accountdisabled =  accountDisabled,
                        userpassword = userpassword,
                    });
                }

            }
            // authDeptIds lists the charged departments with "/"-separated full names, the same
            // form used in the filter above.
            var result = new
            {
                users = usersList,
                authDeptIds = authDeptIds
            };
            return Api(result);
        }




        /// <summary>
        /// LDAP连接域
        /// </summary>
        /// <returns>api结果</returns>
        public ApiResult ConnDomain(string domainName, string domainServer, string userName, string userPassword)
        {
            // Both name and server must be non-blank; each has its own resource message when
            // missing.
            if (string.IsNullOrWhiteSpace(domainName))
            {
                return Api(-1, mRm.GetString("R84093"));
            }
            if (string.IsNullOrWhiteSpace(domainServer))
            {
                return Api(-1, mRm.GetString("R84094"));
            }
            try
            {
                DirectoryEntry de;
                bool rslt = true;
                // The first check binds to the domain through the LDAP provider with the given
                // credentials. Reading Name makes DirectoryEntry bind, so bad credentials show up
                // either as a blank name or as an exception handled by the catch below.
                de = new DirectoryEntry("LDAP://" + domainName, userName, userPassword);
                if (de == null || String.IsNullOrWhiteSpace(de.Name))
                {
                    rslt = false;
                }
                else
                {

                    de = new DirectoryEntry("WinNT://" + domainName, domainName + @"\" + userName, userPassword);
                    if (de == null || String.IsNullOrWhiteSpace(de.Name))
                    {
                        rslt = false;
                    }
                    else
                    {
                        rslt = false;
                        foreach (DirectoryEntry child in de.Children)
                        {
                            if (child.Name != null)
                            {
                                rslt = true;
                                break;
                            }
                        }
                    }
                }
                // A failure in either check returns the same R84092 message.
                if (rslt == false)
                {
                    return Api(-1, mRm.GetString("R84092"));
                }
                // The domain user list is built only after both credential checks have passed.
                return GetDomainUser(domainServer, domainName, userName, userPassword);


            }
            catch (Exception x)
            {
                // Any exception, including a failed bind in either provider or in the search, is
                // returned as its message text.
                return Api(-1, x.Message);
            }
        }

        /// <summary>
        /// 查找用户
        /// </summary>
        /// <returns>查找的域用户信息</returns>
        private SearchResultCollection SearchUserADHelper(string domainADsPath, string username, string password)
        {
            // Signing asks for signed LDAP traffic. The filter selects person-category objects of
            // class user anywhere in the subtree under the path, sorted by name ascending, with at
            // most 10000 results requested.
            DirectoryEntry entry = new DirectoryEntry(domainADsPath, username, password, AuthenticationTypes.Signing);//设置访问验证模式和访问域帐号，密码
            DirectorySearcher searcher = new DirectorySearcher(entry, "");
            searcher.Filter = @"(&(objectCategory=person)(objectClass=user))";
            searcher.SizeLimit = 10000;//最大成员数
            searcher.SearchScope = System.DirectoryServices.SearchScope.Subtree;//搜索的作用域
            searcher.Sort = new SortOption("name", SortDirection.Ascending);//按什么属性排序，按什么方式排
            return searcher.FindAll();//搜索结果并放到 searchResult 里
        }

        /// <summary>
        /// 过滤后域用户列表
        /// </summary>
        /// <returns>过滤后域用户列表</returns>
        public ApiResult GetDomainUser(string domainServer, string domainName, string userName, string userPassword)
        {
            ESUserRepo userRepo = new ESUserRepo();
            userRepo.Connect(thisConn.m_stateForEsCore3);
            //判断是精确归属模式还是全局模式
            ESUsers users = null;
            // Department admins who are not full admins compare only against users in their
            // charged departments; everyone else compares against all users. Any domain account
            // whose name matches one of these logins is left out of the result.
            if (thisConn.m_stateForEsCore3.loginInfo.isDeptAdmin && !thisConn.m_stateForEsCore3.loginInfo.isAdmin)
            {
                users = userRepo.GetList("", 0, -1, thisConn.m_stateForEsCore3.loginInfo.chargeDeptId, true, "", false, 0, false, true, false);
            }
            else
            {
                users = userRepo.GetList("", 0, -1, "", false, "", false, 0, false, true, false);
            }
            if (users == null)
            {
                EchoError(userRepo);
            }
            try
            {
                List<object> domainUserList = new List<object>();
                string adPath1 = "LDAP://" + domainName;
                SearchResultCollection result = SearchUserADHelper(adPath1, domainName + @"\" + userName, userPassword);
                int row = 0;
                foreach (SearchResult sr in result)
                {
                    // row counts every search result, including the ones skipped below, so row
                    // numbers can have gaps. Example: if results 1 and 2 are skipped, the first
                    // listed account gets row 3.
                    row++;
                    DirectoryEntry de = sr.GetDirectoryEntry();
                    // Only entries of schema class User that are neither disabled nor locked are
                    // considered. InvokeGet reads those two flags from the underlying directory
                    // object.
                    if (de.SchemaClassName.Equals("User", StringComparison.OrdinalIgnoreCase) && !(bool)de.InvokeGet("AccountDisabled") && !(bool)de.InvokeGet("IsAccountLocked"))
                    {
                        //如果查询到了域成员
                        string currentDeLogin = de.Properties["name"].Value.ToString();
                        bool isFind = false;
                        foreach (ESUser user in users)
                        {
                            //如果查询到同名的用户，则不明显示
                            if (currentDeLogin.Equals(user.Login, StringComparison.OrdinalIgnoreCase))
                            {
                                isFind = true;
                                break;
                            }
                        }
                        if (!isFind)
                        {
                            // Values are passed through as the directory returns them. An empty
                            // property's Value is null and goes out as null.
                            domainUserList.Add(new
                            {
                                row = row,
                                name = de.Properties["name"].Value,
                                login = de.Properties["sAMAccountName"].Value,
                                desc = de.Properties["Description"].Value,
                                email = de.Properties["mail"].Value,
                                mobilephone = de.Properties["mobile"].Value
                            });
                        }
                    }
                }
                return Api(domainUserList);
            }
            catch (Exception x)
            {
                return Api(-1, x.Message);
            }
        }

        /// <summary>
        /// 导入域用户
        /// </summary>
        /// <returns>导入完的域用户</returns>
        public ApiResult ImportDomainUser()
        {
            List<ESUser> importUser = ConvertHelper.ToJsonObj<List<ESUser>>(Request["postJson"]);
            // An empty list is rejected with a resource message before any repository work starts.
            if (importUser.Count == 0)
            {
                return Api(-1, mRm.GetString("R84095"));
            }
            string domainName = Request["DomainName"];
            ESUserRepo userRepo = new ESUserRepo();
            userRepo.Connect(thisConn.m_stateForEsCore3);

            List<int> userIdList = new List<int>();
            foreach (ESUser user in importUser)
            {
                ESUser esUser = new ESUser();
                // Login falls back to the account name when the posted login is blank.
                esUser.Login = string.IsNullOrWhiteSpace(user.Login) ? user.Name : user.Login;
                esUser.Name = user.Name;
                esUser.UType = CESEnum_UserType.eCESEnum_UTypeDomain;
                esUser.Domain = domainName;
                esUser.DispName = esUser.Name;
                esUser.UserDesc = user.UserDesc;
                // Every imported domain user is saved with DeptId 0 and no additional-property
                // settings, unlike the LDAP import.
                esUser.DeptId = 0;

                // Blank email and mobile values leave the fresh ESUser's defaults in place.
                if (!string.IsNullOrWhiteSpace(user.Email))
                {
                    esUser.Email = user.Email;
                }
                if (!string.IsNullOrWhiteSpace(user.MobilePhone))
                {
                    esUser.MobilePhone = user.MobilePhone;
                }
                if (userRepo.Save(ref esUser, false, false, false, null, null, true))
                {
                    // The id recorded is the one from the posted object, not from the saved
                    // esUser.
                    userIdList.Add(user.Id);
                }
                else
                {
                    // The first failed save stops the loop and returns the error with the ids of
                    // the users saved before it.
                    return Api(-1, userRepo.ErrDescription, userIdList);
                }
            }
            return Api(userIdList);
        }

        #endregion

        #region  控制所有菜单的授权 - 网格样式设置

        /// <summary>
        /// 获取网格样式
        /// </summary>
        /// <returns>网格数据</returns>
        public ApiResult GetGridStyle()
        {
            // The grid style repositories connect with st rather than the session state used by
            // the other actions here.
            DataGridStyleRepo repo = new DataGridStyleRepo();
            repo.Connect(st);
            DataGridStyle dataGridStyle = repo.ReturnValue();
            // Failure is detected from ErrNumber rather than from a null result.
            if (repo.ErrNumber != 0)
            {
                EchoError(repo);
            }

            //设置网格默认样式
            dataGridStyle.TitBackColor = !string.IsNullOrWhiteSpace(dataGridStyle.TitBackColor) ? dataGridStyle.TitBackColor : "#217346";
            dataGridStyle.TitFontColor = !string.IsNullOrWhiteSpace(dataGridStyle.TitFontColor) ? dataGridStyle.TitFontColor : "#ffffff";
            // The default font names come from resource strings, not from literals.
            dataGridStyle.TitFontName = !string.IsNullOrWhiteSpace(dataGridStyle.TitFontName) ? dataGridStyle.TitFontName : mRm.GetString("R84282");
            dataGridStyle.TitFontSize = dataGridStyle.TitFontSize != 0 ? dataGridStyle.TitFontSize : 13;
            dataGridStyle.TitHeight = dataGridStyle.TitHeight != 0 ? dataGridStyle.TitHeight : 24;

            dataGridStyle.CInBackColor = !string.IsNullOrWhiteSpace(dataGridStyle.CInBackColor) ? dataGridStyle.CInBackColor : "#ffffff";
            dataGridStyle.CInFontColor = !string.IsNullOrWhiteSpace(dataGridStyle.CInFontColor) ? dataGridStyle.CInFontColor : "#000000";
            dataGridStyle.CInFontName = !string.IsNullOrWhiteSpace(dataGridStyle.CInFontName) ? dataGridStyle.CInFontName : mRm.GetString("R84283");
            dataGridStyle.CInFontSize = dataGridStyle.CInFontSize != 0 ? dataGridStyle.CInFontSize : 13;
            dataGridStyle.CInHeight = dataGridStyle.CInHeight != 0 ? dataGridStyle.CInHeight : 24;
            dataGridStyle.CInSelect = !string.IsNullOrWhiteSpace(dataGridStyle.CInSelect) ? dataGridStyle.CInSelect : "#9fcdb3";
            dataGridStyle.CInOver = !string.IsNullOrWhiteSpace(dataGridStyle.CInOver) ? dataGridStyle.CInOver : "#e9f5ee";
            dataGridStyle.CInTurnOne = !string.IsNullOrWhiteSpace(dataGridStyle.CInTurnOne) ? dataGridStyle.CInTurnOne : "#white";
            dataGridStyle.CInTurnTwo = !string.IsNullOrWhiteSpace(dataGridStyle.CInTurnTwo) ? dataGridStyle.CInTurnTwo : "#E1E8EF";
            dataGridStyle.CInRowNum = dataGridStyle.CInRowNum != 0 ? dataGridStyle.CInRowNum : 20;
            return Api(dataGridStyle);
        }
        /// <summary>
        /// 保存网格样式
        /// </summary>
        /// <returns>保存网格样式</returns>
        public ApiResult SaveGridStyle()
        {
            // A fresh object is built rather than loading the stored style, so every saved field
            // comes from the request. Blank or zero values are stored as they are and only
            // replaced by GetGridStyle's defaults when read.
            DataGridStyle DataGridStyle = new DataGridStyle();
            #region 标题样式
            DataGridStyle.TitBackColor = Request["TitBackColor"];
            DataGridStyle.TitFontColor = Request["TitFontColor"];
            DataGridStyle.TitFontName = Request["TitFontName"];
            DataGridStyle.TitFontSize = ConvertHelper.ToInt32(Request["TitFontSize"]);
            DataGridStyle.TitHeight = ConvertHelper.ToInt32(Request["TitHeight"]);
            DataGridStyle.TitBold = ConvertHelper.ToBoolean(Request["TitBold"]);
            DataGridStyle.TitItalic = ConvertHelper.ToBoolean(Request["TitItalic"]);
            DataGridStyle.TitOverLine = ConvertHelper.ToBoolean(Request["TitOverLine"]);
            DataGridStyle.TitUnderLine = ConvertHelper.ToBoolean(Request["TitUnderLine"]);
            DataGridStyle.TitStrikeout = ConvertHelper.ToBoolean(Request["TitStrikeout"]);
            DataGridStyle.TitClrj = ConvertHelper.ToInt32(Request["TitClrj"]);
            #endregion
            #region 正体样式
            DataGridStyle.CInBackColor = Request["CInBackColor"];
            DataGridStyle.CInFontColor = Request["CInFontColor"];
            DataGridStyle.CInFontName = Request["CInFontName"];
            DataGridStyle.CInFontSize = ConvertHelper.ToInt32(Request["CInFontSize"]);
            DataGridStyle.CInHeight = ConvertHelper.ToInt32(Request["CInHeight"]);
            DataGridStyle.CInRowNum = ConvertHelper.ToInt32(Request["CInRowNum"]);
            DataGridStyle.CInTurnOne = Request["CInTurnOne"];
            DataGridStyle.CInTurnTwo = Request["CInTurnTwo"];
            DataGridStyle.CInSelect = Request["CInSelect"];
            DataGridStyle.CInOver = Request["CInOver"];
            DataGridStyle.CInBold = ConvertHelper.ToBoolean(Request["CInBold"]);
            DataGridStyle.CInItalic = ConvertHelper.ToBoolean(Request["CInItalic"]);
            DataGridStyle.CInOverline = ConvertHelper.ToBoolean(Request["CInOverline"]);
            DataGridStyle.CInUnderline = ConvertHelper.ToBoolean(Request["CInUnderline"]);
            DataGridStyle.CInStrikeout = ConvertHelper.ToBoolean(Request["CInStrikeout"]);
            DataGridStyle.CInClrj = ConvertHelper.ToInt32(Request["CInClrj"]);
            DataGridStyle.CInStyleFlag = ConvertHelper.ToInt32(Request["CInStyleFlag"]);
            DataGridStyle.CInWidthFlag = ConvertHelper.ToInt32(Request["CInWidthFlag"]);
            #endregion 
            DataGridStyleRepo repo = new DataGridStyleRepo();
            repo.Connect(st);
            if (!repo.Save(DataGridStyle))
            {
                EchoError(repo);
            }
            return Api();
        }

        /// <summary>
        /// 恢复网格样式
        /// </summary>
        /// <returns>恢复网格样式</returns>
        public ApiResult ResumeGridStyle()
        {
            DataGridStyleRepo repo = new DataGridStyleRepo();
            repo.Connect(st);
            // ToResume must succeed before the style is read back. The returned style does not get
            // the defaults that GetGridStyle fills in.
            if (!repo.ToResume())
            {
                EchoError(repo);
            }
            DataGridStyle dataGridStyle = repo.ReturnValue();
            return Api(dataGridStyle);
        }

        #endregion
        #region 后台任务删除计划
        /// <summary>
        /// 获取删除临时文件任务
        /// </summary>
        /// <returns>删除临时文件任务列表</returns>
        public ApiResult GetAllDelTask()

        {
            cTmpRepo repo = new cTmpRepo();
            repo.Connect(thisConn.m_stateForEsCore3);
            cTmps tmps = repo.GetAll("", 0, "", true);

            ESDelTaskRepo delRepo = new ESDelTaskRepo();
            delRepo.Connect(thisConn.m_stateForEsCore3);

            ESDelTasks tasks = delRepo.GetAll();
            
            // IsToSiginFirstDelete is true only for tasks whose DeleteType equals the enum value
            // 4. Each task is returned with its id, table, type and explanation.
            var result = tasks.Select(p => new { taskId = p.Id, tableId = p.TableId, taskType = p.Type, IsToSiginFirstDelete = p.DeleteType == (ESEnum.CESEnum_DeleteType)4, explain = p.Explain });

            return Api(result);
        }
        #endregion
    }
}
