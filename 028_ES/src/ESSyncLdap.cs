/*
 * Defines the LDAP synchronization task, which is an ESAutoTask of TaskType Ldap, along with its
 * list type and a repository that stores it and runs the import. The repository's Connect,
 * JoinTrans and override members pass straight to ESAutoTaskRepo, and _GetBO and _SetBO reuse the
 * base row mapping through an ESAutoTask reference. Save and Delete keep the schedule queue in
 * step with the task row inside one transaction. RefreshSche replaces the queued run with the next
 * scheduled time. LdapTimingSync fetches users from the directory as XML, creates or updates local
 * LDAP users matched by lower-cased login, stops LDAP users that are no longer listed, and
 * commits.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.DirectoryServices.Protocols; //Connect LDAP Server
using System.DirectoryServices;//user account info from ldap server
using System.Xml;

public class ESSyncLdap : ESAutoTask
{
    public ESSyncLdap()
    {
        // A new task always starts as the Ldap type. GetOne can still return a stored
        // LdapNotUpdateDept task.
        this.TaskType = CESEnum_AutoTaskType.Ldap;
    }

}

public class ESSyncLdaps : BOList<ESSyncLdap>
{

}

public class ESSyncLdapRepo : ESAutoTaskRepo
{
    #region  override
    /// <summary>
    /// These members hide the base ones with new and only forward their arguments.
    /// </summary>
    public new void Connect(CESTypeConnState st, string otherDB = "", string localDbKey = "")
    {
        base.Connect(st, otherDB, localDbKey);
    }

    public new void Connect(CLDBCommon.IDBAccessor dba)
    {
        base.Connect(dba);
    }

    public new void ConnectLocal(string key = "", string fileName = "")
    {
        base.ConnectLocal(key, fileName);
    }

    public new void JoinTrans(CLDBCommon.IDBAccessor dba)
    {
        base.JoinTrans(dba);
    }

    public new void JoinTrans(BaseDBOperator x)
    {
        base.JoinTrans(x);
    }


    protected override void Init_()
    {
        base.Init_();
    }

    protected override void GetBO_()
    {
        base.GetBO_();
    }

    protected override void  SetBO_()
    {
        base.SetBO_();
    }

    ESSyncLdap _GetBO(int rowNo = 0)
    {
        ESSyncLdap bo = new ESSyncLdap();
        // _GetBO0 takes an ESAutoTask by ref, so a base-typed variable is needed. bo1 refers to
        // the same object as bo, and bo is the one returned.
        ESAutoTask bo1 = bo;
        this._GetBO0(ref bo1, rowNo);
        return bo;

    }

    void _SetBO(ref ESSyncLdap bo)
    {
        // Values are cleared first, so the row written holds only this task's data.
        this.ClearValues();
        ESAutoTask bo1 = bo;
        this._SetBO0(ref bo1);
    }
    #endregion

    /// <summary>
    /// Looks for an Ldap task first, then an LdapNotUpdateDept task. If neither exists, it returns a new
    /// unsaved item, so null only signals a failed query.
    /// </summary>
    public ESSyncLdap GetOne()
    {
        this.ClearValuesAndFilter();

        this.MainTable.SetFilter("TaskType", (int)CESEnum_AutoTaskType.Ldap);
        if (!this.GetOne(false))
        {
            return null;
        }

        // The LdapNotUpdateDept type is queried only when no Ldap task exists.
        if (this.MainTable.RecordNum == 0)
        {
            this.ClearValuesAndFilter();

            this.MainTable.SetFilter("TaskType", (int)CESEnum_AutoTaskType.LdapNotUpdateDept);
            if (!this.GetOne(false))
            {
                return null;
            }

            if (this.MainTable.RecordNum == 0)
            {
                ESSyncLdap bo1 = new ESSyncLdap();
                return bo1;
            }
        }
        ESSyncLdap bo = _GetBO();

        return bo;
    }

    public ESSyncLdaps GetAll()
    {
        this.ClearValuesAndFilter();

        // The two task types are queried in turn. A failure of either query returns null.
        this.MainTable.SetFilter("TaskType", (int)CESEnum_AutoTaskType.Ldap);
        if (!this.GetList(true))
        {
            return null;
        }

        this.ClearValuesAndFilter();

        this.MainTable.SetFilter("TaskType", (int)CESEnum_AutoTaskType.LdapNotUpdateDept);
        if (!this.GetList(true))
        {
            return null;
        }

        ESSyncLdap bo = null;
        ESSyncLdaps bos = new ESSyncLdaps();
        for (int i = 0; i < this.MainTable.RecordNum; i++)
        {
            bo = _GetBO(i);
            bos.Add(bo);
        }
        return bos;
    }

    ///<summary>
    ///Delete ldapsync info from db
    ///</summary>
    public bool Delete(int taskId)
    {
        bool beginTrans = false;
        try
        {
            // Only the filter is cleared, not the values.
            this.ClearFilter();

            this.BeginTrans(ref beginTrans);
            // The queue entry is removed before the task row, inside the same transaction, so both
            // go or neither does.
            _RemoveQueue(taskId);
            this.MainTable.SetFilter("TaskId", taskId);
            if (!this.Delete(true, true, true))
            {
                return false;
            }
            return CommitTrans(ref beginTrans);
        }
        catch (Exception e)
        {
            this.SetErr(e.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            this.EndTrans(beginTrans);
        }
    }


    ///<summary>
    ///Save ldapsync info to db
    ///</summary>
    public bool Save(ref ESSyncLdap x)
    {
        bool beginTrans = false;
        try
        {
            // ExistsInDB, not the Id, decides whether the row is inserted or updated.
            bool isNew = x.ExistsInDB ? false : true;

            // The name is fixed to "LDAP" for both the current and previous value, whatever the
            // caller passed.
            x.Name = "LDAP";
            x.Name_0 = "LDAP";
            _SetBO(ref x);

            bool ok = false;
            BeginTrans(ref beginTrans);
            if (isNew)
            {
                ok = this.Add(true);
            }
            else
            {
                ok = this.Update(true);
            }
            if (!ok)
            {
                return false;
            }

            // The queue entry is set up from the saved task before the commit, so it commits
            // together with the task row.
            _InitQueue(x);

            return base.CommitTrans(ref beginTrans);

        }
        catch (Exception e)
        {
            this.SetErr(e.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            this.EndTrans(beginTrans);
        }
    }

    ///<summary>
    ///Refresh RefreshSche info to db
    ///</summary>
    public bool RefreshSche(ESSyncLdap x)
    {
        try
        {
            _RemoveQueue(x.Id);
            // The next run is computed from the last processed time. If that time has already
            // passed, for example after downtime, it is computed again from now so the queued time
            // is not in the past.
            DateTime lastTime = GetLastPTime(x.Id);
            DateTime theTime = x.Schedule.GetNextTime(lastTime);
            if (theTime < DateTime.Now)
            {
                theTime = x.Schedule.GetNextTime(DateTime.Now);
            }

            return NewSche(x.Id, theTime);

        }
        catch (Exception ex)
        {
            this.SetErr(ex);
            return false;
        }
    }

    /// <summary>
    /// Returns false when the task or home settings can't be loaded. Returns true with no changes
    /// when LDAP is disabled. Any failure thrown after that is caught, stored with SetErr, and
    /// reported as false. syncLdap receives the loaded task even when the sync later fails.
    /// </summary>
    public  bool LdapTimingSync(int taskId, ref ESSyncLdap syncLdap)
    {
        try
        {
            this.ClearErr();

            //得到设置信息
            ESSyncLdap esLdapSync = this.GetOne();
            if (esLdapSync == null)
            {
                return false;
            }
            syncLdap = esLdapSync;

            //得到LDAP配置信息  
            ESHomeRepo hr = new ESHomeRepo();
            hr.Connect(this.st);
            ESHome theHome = hr.GetOne(true);
            if (theHome == null)
            {
                return false;
            }
            if (!theHome.LDEnable)
            {
                return true;
            }
             
            string xmlErrInfo = "";
            // If the first fetch reports an error, the second method is tried. An error value of
            // "1" from it becomes message 55606, and any other error text is thrown as it is.
            string sXml = theHome.GetUsersFromLDSNew(ref xmlErrInfo);
            if (!string.IsNullOrEmpty(xmlErrInfo))
            {
                sXml = theHome.GetUsersFromLDSNew2(ref xmlErrInfo);
                if (xmlErrInfo == "1")
                {
                    ThrowError(GetErrMsg(55606));
                }
                else if (!string.IsNullOrEmpty(xmlErrInfo))
                {
                    ThrowError(xmlErrInfo);
                }
            }
            if (string.IsNullOrEmpty(sXml))
            {
                ThrowError(GetErrMsg(55607));
            }

            ESDeptRepo dr = new ESDeptRepo();
            dr.Connect(this.st);
            ESDepts ds = dr.GetList(-1);
            Dictionary<string, int> depts = new Dictionary<string, int>();
            foreach (ESDept b in ds)
            {
                // Department full names have "-" replaced by "/" to form the keys that the ou or
                // department attribute is matched against. Two departments that map to the same
                // key make Dictionary.Add throw, which ends the sync with an error.
                depts.Add(b.FullName.Replace("-", "/"), b.Id);
            }

            //取Home/users，转成ESUsers  
            ESUserRepo ur = new ESUserRepo();
            ur.Connect(this.st);
            ESUsers users = ur.GetAll();
            if (users == null)
            {
                ThrowError(ur.ErrInfo);
            }
          
                // The list starts with every existing LDAP user's id. Each user found in the XML
                // is removed from it, and whoever is left is stopped at the end.
                string ldapUids = "";
                foreach (ESUser u in users)
                {
                    if (u.UType == CESEnum_UserType.ldapUser)
                        Pubfunc.f_appItemToList(u.Id.ToString(), ref ldapUids);
                }

                XmlDocument xd = new XmlDocument();
                // With no resolver, external references in the XML are not fetched.
                xd.XmlResolver = null;
                xd.LoadXml(sXml);
                XmlElement rootXml = xd.DocumentElement;
                for (int i = 0; i < rootXml.ChildNodes.Count; i++)
                {
                    // Every child of the root is cast to XmlElement, so a text or comment child
                    // makes the cast throw.
                    XmlElement node = (XmlElement)rootXml.ChildNodes.Item(i);

                    string sDN = getValue(node, "DN");
                    if (string.IsNullOrEmpty(sDN) || sDN=="-" )
                        continue;

                    // Each name lists attributes to try in order, and the first non-empty one
                    // wins.
                    string dispName = getValue(node, "name,displayname,cn");
                    string sLogin;

                    // LDUidFirst decides whether uid or samaccountname is preferred for the login.
                    if (theHome.LDUidFirst)
                    {
                        sLogin = getValue(node, "uid,samaccountname,cn");
                    }
                    else
                    {
                        sLogin = getValue(node, "samaccountname,cn,uid");
                    }
                    if (string.IsNullOrEmpty(dispName) || string.IsNullOrEmpty(sLogin))
                    {
                        continue;
                    }


                    string deptPath = getValue(node, "ou,department");
                    string eml = getValue(node, "mail");
                    string tel = getValue(node, "telephonenumber,mobile");
                    string pwd = getValue(node, "userpassword");
                    int deptId;
                    // An empty or unknown department path falls back to the department keyed
                    // "_root".
                    if ((deptPath == "" || !depts.ContainsKey(deptPath)))
                    {
                        deptPath = ds.Item("_root").Name;
                        deptId = ds.Item("_root").Id;
                    }
                    else
                    {
                        deptId = depts[deptPath];
                    }

                    CESEnum_UserState us;
                    string userCtrl = getValue(node, "useraccountcontrol");
                    // Bit 0x0002 of userAccountControl is the Active Directory account-disabled
                    // flag. A value of 514 (512 plus 2) gives stopped, and 512 gives normal. A
                    // non-numeric value makes int.Parse throw.
                    if (userCtrl != "" && (int.Parse(userCtrl) & 0x0002) == 0x0002)
                        us = CESEnum_UserState.stopped;
                    else
                        us = CESEnum_UserState.normal;

                    //和本地数据相应用户比较
                    ESUser u1;
                    // Local users are keyed by lower-cased login. A user disabled in the directory
                    // who is not already local is skipped instead of being created.
                    if (users.ContainsKey(sLogin.ToLower()))
                    {
                        u1 = users.Item(sLogin.ToLower());
                        Pubfunc.f_removeItemFromList(u1.Id.ToString(), ref ldapUids);
                    }
                    else
                    {
                        if (us == CESEnum_UserState.stopped)
                        {
                            continue;
                        }

                        u1 = new ESUser();
                        u1.SynLogin = theHome.UiOption.SynLogin;
                        u1.ExitOnNewLogin = theHome.UiOption.ExitOnNewLogin;
                    }
                    u1.UType = CESEnum_UserType.ldapUser;
                    u1.LdDn = sDN;
                    // The name is made unique against other users' names, and the display name
                    // copies it.
                    u1.Name = GetNewUserName(dispName, sLogin.ToLower(), users);
                    u1.Login = sLogin;
                    // The department is set only for the Ldap task type. LdapNotUpdateDept keeps the
                    // local department.
                    if (esLdapSync.TaskType == CESEnum_AutoTaskType.Ldap)
                    {
                        u1.DeptId = deptId;
                    }
                    u1.Email = eml;
                    u1.MobilePhone = tel;
                    // An existing password is kept when the directory gives none.
                    if (!string.IsNullOrEmpty(pwd))
                    {
                        u1.Pwd = pwd;
                    }
                    u1.DispName = u1.Name;
                    u1.AccState = (int)us;

                    // This repository's dba is passed in, and a failed save aborts the whole sync.
                    if (!ur.Save(ref u1,false, false, false, dba))
                    {
                        ThrowError(ur.ErrInfo);

                    }

                    // A newly created user is added to the collection, so a later entry with the
                    // same login updates it, and GetNewUserName sees its name.
                    if (!users.ContainsKey(sLogin.ToLower()))
                        users.Add(sLogin.ToLower(), u1);
                }

                if (!string.IsNullOrEmpty(ldapUids))
                {
                    if (!ur.UpdateUserState(ldapUids, CESEnum_UserState.stopped))
                    {
                        ThrowError(ur.ErrInfo);
                    }
                }
                // The commit is made on dba directly before returning.
                dba.CommitTrans(); //确保返回时已提交

            return true;
        }
        catch (Exception ex)
        {
            this.SetErr(ex);
            return false;
        }
    }

    /// <summary>
    /// GetAttribute returns an empty string for a missing attribute. For "uid,samaccountname,cn",
    /// uid is returned if it is non-empty, then samaccountname, then cn, and otherwise "".
    /// </summary>
    string getValue(XmlElement anode, string attrNames)
    {
        if (string.IsNullOrEmpty(attrNames))
            return "";

        string attrVal;
        string[] attrs = attrNames.Split(',');
        for (int i = 0; i < attrs.Length; i++)
        {
            attrVal = anode.GetAttribute(attrs[i]);
            if (!string.IsNullOrEmpty(attrVal))
            {
                return attrVal;
            }
        }
        return "";
    }

    /// <summary>
    /// Appends "1" until no user with a different login has the name. If "Li" and "Li1" both belong
    /// to others, the result is "Li11". The user's own login doesn't count as a clash.
    /// </summary>
    string GetNewUserName(string newUName, string login,  ESUsers users)
    {
        foreach (ESUser u in users)
        {
            if (u.Name == newUName && u.Login.ToLower() != login)
             return   GetNewUserName(newUName+ "1", login, users);
        }
       return  newUName;
    }

}
