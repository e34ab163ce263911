using System;
using System.Collections;
using System.Collections.Generic;
using ESBasic;
using CLDBCommon;

namespace ESCore3
{
    /// <summary>
    /// 临时数据加密信息。
    /// </summary>
    public class ESTmpSafe : BOItem
    {   
        /// <summary>
        /// The same key is passed to Decrypt3 in DecryptProtectPwd and to Encrypt3 in
        /// EncryptProtectPwd. Both sides must use the same key so that a stored TmpProtectPwd or
        /// RtPwd value can be read back.
        /// </summary>
        internal const string DesKey = "YOUR_DES_KEY";//密码加密的钥匙

        #region 属性

        /// <summary>
        /// 页面上填写的原码
        /// </summary>
        public string ProtectPwd
        {
            // The getter is internal, so code outside this assembly can set the protect password
            // but cannot read it back. Outside callers reach the stored value only through
            // ESTmpSafeRepo.GetPwd.
            internal get { return this._protectPwd; }
            set { this._protectPwd = value; }
        }

        /// <summary>
        /// 内存中保存的上一次授权的密码密文
        /// </summary>
        internal string PreParseTmpProtectPwd
        {
            // Holds the text before the first '#' of the decrypted value. DecryptProtectPwd fills
            // it and EncryptProtectPwd puts it back in front, so the prefix survives a load and
            // save round trip unchanged.
            get { return this._preParseTmpProtectPwd; }
            set { this._preParseTmpProtectPwd = value; }
        }

        /// <summary>
        /// 内存中保存的的密文
        /// </summary>
        internal string InMemoryProtectPwd
        {
            // GetBOFromTable sets this to ProtectPwd right after decrypting. It keeps the value as
            // loaded even if ProtectPwd is assigned later.
            get { return this._inMemoryProtectPwd; }
            set { this._inMemoryProtectPwd = value; }
        }

        /// <summary>
        /// 删除临时文件是否需要密码
        /// </summary>
        public bool DelTmpNeedPwd
        {
            get { return this._delTmpNeedPwd; }
            set { this._delTmpNeedPwd = value; }
        }

        /// <summary>
        /// 删除临时文件数据是否需要密码
        /// </summary>
        public bool DelTmpDataNeedPwd
        {
            get { return this._delTmpDataNeedPwd; }
            set { this._delTmpDataNeedPwd = value; }
        }

        /// <summary>
        /// 临时删除或恢复密码
        /// </summary>
        public string DelPwd
        {
            get { return this._delPwd; }
            set { this._delPwd = value; }
        }

        /// <summary>
        /// 办公删除是否需要密码
        /// </summary>
        public bool DelAppNeedPwd
        {
            get { return this._delAppNeedPwd; }
            set { this._delAppNeedPwd = value; }
        }

        /// <summary>
        /// Selects which hash ChkDelPwd applies to the input before comparing it with DelPwd. It is
        /// stored as the integer column PwdType and cast straight back to the enum on load.
        /// </summary>
        public CESEnum_PwdType DelPwdType
        {
            get { return this._delPwdType; }
            set { this._delPwdType = value; }
        }

        /// <summary>
        /// 允许取消保护。默认不建议打开。
        /// </summary>
        public bool AllowUnprotect
        {
            get { return _allowUnprotect; }
            set { _allowUnprotect = value; }
        }
        #endregion

        private bool _delTmpNeedPwd;
        private bool _delTmpDataNeedPwd;
        private string _delPwd;
        private bool _delAppNeedPwd;
        private CESEnum_PwdType _delPwdType;
        /// <summary>
        /// Starts as an empty string, so EncryptProtectPwd on an object whose ProtectPwd was never
        /// set still yields a well-formed "prefix#" value.
        /// </summary>
        private string _protectPwd = "";

        public ESTmpSafe()
        {
            // Both start empty, so a fresh object encrypts to "#" plus the password, which
            // DecryptProtectPwd splits back into an empty prefix and that password.
            this._inMemoryProtectPwd = "";
            this._preParseTmpProtectPwd = "";
        }

        /// <summary>
        /// 验证删除密码是否正确
        /// </summary>
        public bool ChkDelPwd(string inputPwd)
        {
            // A null or empty DelPwd means no delete password is configured, so any input,
            // including null, is accepted.
            if (string.IsNullOrEmpty(this.DelPwd))
            {
                return true;
            }

            // DelPwd is compared with the hash of the input rather than the input itself, ignoring
            // case. DelPwd must therefore already hold the digest in the form MD5_Str or SM3_Str
            // produces.
            if(this.DelPwdType == CESEnum_PwdType.IsMd5)
            {
                return DelPwd.Equals(Pubfunc.MD5_Str(inputPwd), StringComparison.CurrentCultureIgnoreCase);
            }
            else
            {
                if (this.DelPwdType == CESEnum_PwdType.IsSM3)
                {
                    return DelPwd.Equals(DBHelper.SM3_Str(inputPwd), StringComparison.CurrentCultureIgnoreCase);
                }
                else {
                    // Any DelPwdType other than the two handled hash types rejects every input
                    // once a DelPwd is set.
                    return false;
                   }

            }
            
        }

        #region 加解密

        /// <summary>
        /// Decrypts the stored value and splits it at the first '#'. For example, decrypted
        /// "abc#xyz" gives prefix "abc" and password "xyz". Without a '#', the whole text becomes
        /// the password and the prefix stays empty. The prefix is cleared first, so no earlier
        /// value leaks through. The password is both stored in ProtectPwd and returned.
        /// </summary>
        internal string DecryptProtectPwd(string protectPwd)
        {
            this._preParseTmpProtectPwd = "";
            string pwd = "";
            pwd = DBHelper.Decrypt3(protectPwd, ESTmpSafe.DesKey);

            if (pwd != "")
            {
                int index = 0;
                // IndexOf finds the first '#', so later '#' characters stay in the password:
                // "a#b#c" yields prefix "a" and password "b#c". A prefix containing '#' would not
                // survive the round trip.
                index = pwd.IndexOf("#");
                if (index >= 0)
                {
                    this._preParseTmpProtectPwd = pwd.Substring(0, index);
                    pwd = pwd.Substring(index + 1);
                }

            }

            this._protectPwd = pwd;

            return pwd;
        }

        /// <summary>
        /// Inverse of DecryptProtectPwd: it joins prefix and password with '#' and encrypts the
        /// result with the shared key. For example, prefix "" and password "p" encrypt the text
        /// "#p".
        /// </summary>
        internal string EncryptProtectPwd()
        {
            string protectPwd = this._preParseTmpProtectPwd + "#" + this.ProtectPwd;
            protectPwd = DBHelper.Encrypt3(protectPwd, ESTmpSafe.DesKey);
            return protectPwd;
        }

        #endregion
        private string _inMemoryProtectPwd;//内存密码
        private string _preParseTmpProtectPwd;//上次授权密码
        private bool _allowUnprotect;//允许去授权
    }

    /// <summary>
    /// 临时数据保护信息数据类。
    /// </summary>
    public class ESTmpSafeRepo : BOSet
    {
        private const int ErrIdBase = 33300;

        /// <summary>
        /// 初始化。
        /// </summary>
        protected override void Init_()
        {
            // The main table is ES_GlobalSafe. Save writes and GetGlobalSafeFromDB reads only the
            // row with Id 1, so that row is the single settings record.
            this.SetMainTable("ES_GlobalSafe");

            // Sets the declared length of the TmpProtectPwd column, which holds the encrypted
            // "prefix#password" text.
            int fldLen = 500;

            this.AddFldInMain("Id", ESDataTypes.Int, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
            this.AddFldInMain("TmpProtectPwd", ESDataTypes.Str, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", fldLen, false);
            this.AddFldInMain("DelTmpNeedPwd", ESDataTypes.Int, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
            this.AddFldInMain("DelTmpDataNeedPwd", ESDataTypes.Int, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
            this.AddFldInMain("AllowUnprotect", ESDataTypes.Int, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);

            // The boolean settings are declared as Int columns. Save writes 1 or 0, and
            // GetBOFromTable treats only 1 as true.
            this.AddFldInMain("DelAppNeedPwd", ESDataTypes.Int, "", "", 0, false);
            this.AddFldInMain("DelPwd", ESDataTypes.Str, "", "", 500, false);
            this.AddFldInMain("PwdType", ESDataTypes.Int, "", "", 0, false);

            // The view's SesId column is what GetPwd filters on to check that a session id exists.
            this.AddSubTable("ES_v_SessionUser");
            this.AddFldInSub("ES_v_SessionUser", "SesId", ESDataTypes.Str);
        }

        /// <summary>
        /// Builds an ESTmpSafe from record 0 of the main table, so a row must already be loaded, as
        /// GetGlobalSafeFromDB ensures. Any flag value other than 1 becomes false.
        /// </summary>
        private ESTmpSafe GetBOFromTable()
        {
            ESTmpSafe tmpSafe = new ESTmpSafe();
            // Marking the object as loaded lets GetPwd skip reloading once this instance is cached
            // in _tmpSafe.
            tmpSafe.ExistsInDB = true;
            int rtId = 0;
            string dbItem = this.MainTable.GetFldValue<string>("TmpProtectPwd", rtId);
            // Decryption fills ProtectPwd and the prefix. The copy into InMemoryProtectPwd must
            // come after it, or it would capture the old value.
            tmpSafe.DecryptProtectPwd(dbItem);
            tmpSafe.InMemoryProtectPwd = tmpSafe.ProtectPwd;
            tmpSafe.DelTmpNeedPwd = this.MainTable.GetFldValue<int>("DelTmpNeedPwd", rtId) == 1;
            tmpSafe.DelTmpDataNeedPwd = this.MainTable.GetFldValue<int>("DelTmpDataNeedPwd", rtId) == 1;
            tmpSafe.DelAppNeedPwd = this.MainTable.GetFldValue<int>("DelAppNeedPwd", rtId) == 1;
            tmpSafe.DelPwd = this.MainTable.GetFldValue<string>("DelPwd", rtId);
            tmpSafe.DelPwdType = (CESEnum_PwdType)this.MainTable.GetFldValue<int>("PwdType", rtId);
            tmpSafe.AllowUnprotect = this.MainTable.GetFldValue<int>("AllowUnprotect", rtId) == 1;
            return tmpSafe;
        }

        /// <summary>
        /// 获取对象
        /// </summary>
        protected override void GetBO_()
        {
            // Caches the loaded settings in _tmpSafe, the instance that GetPwd reads and Save
            // encrypts through.
            this._tmpSafe = this.GetBOFromTable();
        }

        /// <summary>
        /// 将数据保存到数据库。
        /// </summary>
        protected override void SetBO_()
        {
        }
        /// <summary>
        /// Save encrypts through this instance, so the prefix it writes comes from the last loaded
        /// row. It stays empty if nothing was loaded.
        /// </summary>
        private ESTmpSafe _tmpSafe = new ESTmpSafe();
        public ESTmpSafeRepo()
        {
            // Sets up the table and field layout before any query or update runs.
            this.Init_();
        }

        /// <summary>
        /// 保存端口。
        /// </summary>

        public bool Save(bool delTmpNeedPwd, bool delTmpDataNeedPwd, bool delAppNeedPwd, bool allowUnprotect, string pwd, CESEnum_PwdType pwdType, string delPwd, bool changeAll = false)
        {
            // BeginTrans fills this flag, and the same flag goes to CommitTrans and to EndTrans in
            // finally. The finally block runs on every exit, including a failed update and an
            // exception.
            bool isStartTransOutter = false;
            try
            {
                this.ClearValuesAndFilter();
                this.BeginTrans(ref isStartTransOutter);
                this.MainTable.SetFldValue("Id", 1, (object)1);
                // Only the columns listed here are updated. TmpProtectPwd is appended only when
                // pwd is non-empty, so an empty pwd keeps the stored protect password unchanged.
                string flds = "DelTmpNeedPwd,DelTmpDataNeedPwd,DelAppNeedPwd,AllowUnprotect,DelPwd,PwdType";
                if (!string.IsNullOrEmpty(pwd))
                {
                    #region 保护全局安全设置

                    Pubfunc.f_appItemToList("TmpProtectPwd", ref flds, ",", false);

                    //更新超级安全设置
                    {
                        // Assigning the cached object's password before encrypting keeps its
                        // loaded prefix. It also lets later GetPwd calls on this instance see the
                        // new password without reloading.
                        this._tmpSafe.ProtectPwd = pwd;
                        string pwdEncrypt;
                        pwdEncrypt = this._tmpSafe.EncryptProtectPwd();
                        this.MainTable.SetFldValue("TmpProtectPwd", pwdEncrypt);
                    }

                    #region 更新临时表中的RtPwd
                    BOTable parseProc = new BOTable();
                    parseProc.SetTableName("ES_Tmp", "", "", "", "");
                    parseProc.AddField("RtId", ESDataTypes.Str, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);
                    parseProc.AddField("RtPwd", ESDataTypes.Str, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true);

                    // Enlisting ES_Tmp in the repository's transaction makes its RtPwd changes
                    // commit or roll back together with the settings row.
                    parseProc.JoinTrans(this.m_oDba);

                    // With changeAll, every ES_Tmp row has RtPwd cleared in one update, since -1
                    // targets the whole table.
                    if (changeAll)
                    {
                        parseProc.SetFldValue("RtPwd", "");
                        parseProc.Update2DB(-1, "", "RtPwd");
                    }
                    else
                    {
                        // Otherwise, only rows with a non-empty RtPwd are loaded. Each is
                        // decrypted and cleared only when the decrypted password equals "DraGon",
                        // with the update keyed by RtId.
                        parseProc.SetFilter("RtPwd", "", "<>");
                        parseProc.GetList();

                        string desPwd = "";
                        for (int i = 0; i < parseProc.RecordNum; i++)
                        {
                            // A fresh ESTmpSafe is used for each decryption, so checking ES_Tmp
                            // rows never changes the cached _tmpSafe.
                            desPwd = new ESTmpSafe().DecryptProtectPwd(parseProc.GetFldText("RtPwd", i));
                            if (desPwd == "DraGon")
                            {
                                parseProc.SetFldValue("RtPwd", "", i);
                                parseProc.Update2DB(i, "RtId", "RtPwd");
                            }
                        }
                    }
                    #endregion
                }
                #endregion

                // Booleans are stored as 1 or 0 to match the "== 1" test in GetBOFromTable.
                this.MainTable.SetFldValue("DelTmpNeedPwd", delTmpNeedPwd ? 1 : 0);
                this.MainTable.SetFldValue("DelTmpDataNeedPwd", delTmpDataNeedPwd ? 1 : 0);
                this.MainTable.SetFldValue("AllowUnprotect", allowUnprotect ? 1 : 0);
                this.MainTable.SetFldValue("DelAppNeedPwd", delAppNeedPwd ? 1 : 0);
                // Stored exactly as given. Because ChkDelPwd hashes the input before comparing,
                // this must already be the digest matching pwdType.
                this.MainTable.SetFldValue("DelPwd", delPwd);
                this.MainTable.SetFldValue("PwdType", (int)pwdType);

                // If the update fails, the method returns false without committing, and EndTrans
                // in finally still runs.
                bool rtn = this.MainTable.Update2DB(-1, "", flds);

                if (!rtn)
                {
                    return false;
                }
                return this.CommitTrans(ref isStartTransOutter);
            }
            catch (System.Exception e)
            {
                // Records the exception itself and then a fail_to_save error carrying its message,
                // before Save returns false.
                this.SetErr(e);
                this.SetErr((int)Enum_MsgId.fail_to_save, CESEnum_ErrType.ProgramErr, e.Message);
                return false;
            }
            finally
            {
                this.EndTrans(isStartTransOutter);
            }
        }

        /// <summary>
        /// Loads the Id 1 row and refreshes _tmpSafe. It returns false when the query fails, and
        /// also when no row exists, after setting fail_to_get.
        /// </summary>
        private bool GetGlobalSafeFromDB()
        {
            this.ClearFilter();
            this.MainTable.SetFilter("Id", 1);
            bool rtn = this.GetOne(false, "", "", true, false);
            if (!rtn)
            {
                return false;
            }

            if (this.MainTable.RecordNum == 0)
            {
                this.SetErr((int)Enum_MsgId.fail_to_get);
                return false;
            }
            this.GetBO_();
            return true;
        }

        /// <summary>
        /// 获取配置
        /// </summary>
        /// <param name="sessionId">登录客户端上传的sessionId。在服务端（本类）将会判断该sessionId是否是系统管理员的sessionId。</param>
        /// <param name="pwd"></param>
        /// <returns></returns>
        public bool GetPwd(string sessionId, ref string pwd)
        {
            // The settings are loaded from the database only until the cached instance is marked
            // as existing. After that, the cache is used.
            if (!this._tmpSafe.ExistsInDB)
            {
                if (!this.GetGlobalSafeFromDB())
                {
                    return false;
                }
            }

            this.ClearFilter();
            // When st.db differs from "ESSystem", the sessionId must match a SesId in
            // ES_v_SessionUser. A failed query returns false, and no match sets invalid_access.
            if (st.db != "ESSystem")// 系统管理员要能获取到安全信息。
            {
                string tabName = "ES_v_SessionUser";
                BOTable userTab = this.SubTable(tabName);
                userTab.SetFilter("SesId", sessionId);
                bool rtn = userTab.GetOne();
                if (!rtn)
                {
                    return false;
                }

                if (userTab.RecordNum == 0)
                {
                    this.SetErr((int)Enum_MsgId.invalid_access);
                    return false;
                }
            }

          
            // Returns the decrypted password held in the cache, without the prefix.
            pwd = this._tmpSafe.ProtectPwd;
            return true;
        }

        /// <summary>
        /// Always reloads, clearing earlier values and filters first. It returns null on failure;
        /// otherwise it returns a new ESTmpSafe, separate from the one cached in _tmpSafe.
        /// </summary>
        public ESTmpSafe GetOne()
        {
            this.ClearValuesAndFilter();
            if (!this.GetGlobalSafeFromDB())
            {
                return null;
            }
            return this.GetBOFromTable();
        }

        #region ER
        /// <summary>
        /// The codes are passed to SetErr as integers.
        /// </summary>
        private enum Enum_MsgId
        {
            invalid_access = 33301,
            fail_to_get = 33303,
            fail_to_save = 33304,
            Undefined = -1
        }
        #endregion
    }

    #region 表数据

    #region ES_UserOption
    [Serializable]
    public class CESType_UserOption
    {
        public string DftRtId = "";
        public int DftWin = 1;

        public bool UseDateObj = true;
        public bool UseTreeObj = true;
        public bool UsePicObj = true;

        /// <summary>
        /// The default of 0 selects right-to-left movement.
        /// </summary>
        public int MoveDirect = 0;//0表示右->左，1表示左，2表示右。
        public bool TimeOnWork;
        public bool TimeOnReport;
        public string ShowField = "";
        public bool QryAutoFill = true;
        public bool MultiPage = true;
        /// <summary>
        /// Together with MultiPage, this sets the default rows per page: 50 unless the user changes
        /// it.
        /// </summary>
        public int PageSize = 50;
        public bool PwdNoChange = false;
        public CESEnum_ShowDoneWi ShowDoneWi;
        public int WiDateNum;
        public CESEnum_TimeUnit WiDateUnit;
        public int TodoOrderBy = 0;
        public int TodoOrd = 0;

        public int DftBanner = 0;
        public bool WaQuicken = false;
        public string DataOption = "";
        public bool DisplayHomePage = true;
        public bool DisplayTitleBar = true;
        public string PrimaryTitle;
        public CESEnum_UserContentType PrimaryContentType;
        public int PrimaryContent;
        public bool DisplayAssistant = true;
        public string AssistantTitle;
        public CESEnum_UserContentType AssistantContentType;
        public int AssistantContent;

        public bool ShowSubDirFile = true;
        public bool ShowRecentUse = true;
        public int RecentUseNum = 10;
        public bool ShowTodo = true;
        public bool ShowDoing = true;
        public string GridStyle = "";
        public bool ExitOnNewLogin;

        public bool ShowOffLineFillIn;

        public bool ShowQuickFillInWeb;

        public bool CloseBookAutoRefresh = true;

        public CESEnum_MbFirstPage MbFirstPage;

        public Boolean NoticeByMail;
        public Boolean NoticeBySm;
        public Boolean NoticeByIm;
    }
    #endregion

    #region ES_UserOuterInfo
    public class CESType_UserOuterInfo
    {
        public string Company = "";
        public string Address = "";
        public string Zipcode = "";
        public string Telephone = "";
    }
    #endregion

    #region 角色管理范围
    /// <summary>
    /// 系统角色管理范围
    /// </summary>
    public class CESType_UserManager
    {
        /// <summary>
        /// 角色管理范围类型
        /// </summary>
        public CESEnum_MgrType MgrType;

        /// <summary>
        /// 角色管理范围为指定角色时的角色ID
        /// </summary>
        public int RoleId = 0;

        /// <summary>
        /// 角色管理范围为指定部门时的部门ID
        /// </summary>
        public int DeptId = 0;

        /// <summary>
        /// 角色管理范围为指定人员时的人员ID
        /// </summary>
        public int MgrId;
    }
    #endregion

    public class CESType_UserAddProp//用于保存用户属性
    {
        public int UserId;//用户ID
        /// <summary>
        /// Starts empty, so code can add properties without a null check.
        /// </summary>
        public Hashtable List = new Hashtable();
    }

    public class UserAuth
    {
        public int UserId;//用户ID
        public string ObjName = "";//对象名
        public CESEnum_objType ObjType;
        public bool R;
        public bool C;
        public bool U;
        public bool D;
        public bool Export;
        public Boolean Prt;
        public Boolean SaveLocal;
        public Boolean CanLock;
        public Boolean CanUnlock; // Unlock --不可见和编辑 被设置划拨后的账号
        public Boolean CanWatchWfProc;//能否查看流程记录
        public Boolean CreateWord;//能否生成微软Word
    }

    /// <summary>
    /// Typed collection of UserAuth entries, with no members beyond BOList.
    /// </summary>
    public class UserAuths : BOList<UserAuth>
    {
    }

    public class ImUserContact
    {
        #region 公共变量
        public int UserId;
        public int ContactId;
        public string Alias = "";//别名
        public string GrpName = "";//分组名
        #endregion
    }

    /// <summary>
    /// Typed collection of ImUserContact entries, with no members beyond BOList.
    /// </summary>
    public class ImUserContacts : BOList<ImUserContact>
    {
    }
    #endregion
}
