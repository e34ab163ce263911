/*
 * Describes who may take part in a workflow authorization. cWftAuth holds the auth type, two
 * flags, a role list and a list of scopes, where each scope is a field, actor-relation, job or
 * user rule. Auth writes everything into one Auth element. AuthLoad reads it back and loads Roles
 * before AuthScopes, because the role names gathered from Roles become the RoleDisp of job scopes.
 * Loading drops entries that no longer resolve and falls back to Assign when no scope survives.
 */
using System;
using CLDBCommon;
using System.Xml;


/// <summary>
///  业务流  -  信息采集和授权 - 作者授权方式
/// </summary>
/// 
[Serializable]
public class CESType_wftAuthScope
{
    public CESEnum_wfScopeType ScopeType;
    /// <summary>
    /// 角色岗位
    /// </summary>
    public String RoleDisp = "";

    /// <summary>
    /// 表字段重的变量
    /// </summary>
    public String RtfIds = "";  // 多个字段如果有其中一个满足，则满足
    public String RtfNames = "";  // 多个字段如果有其中一个满足，则满足
    /// <summary>
    /// Saved as its integer value in rtfMeaning, and only for byField scopes.
    /// </summary>
    public CESEnum_wfMean RtfMeaning;   // 比较（=，<,>,>=,<=）

    public CESEnum_wftActorType ActorType;  // 角色身份
    public string Relation = "";

    public string UserIds = "";
}

/// <summary>
///  业务流  - 作者授权方式 - 表示所有世纪作者  - 表示其中某种方式都可以
/// </summary>
[Serializable]
public class cWftAuthScopes : BOList<CESType_wftAuthScope>
{
    public void Add(CESType_wftAuthScope item)
    {
        // Every scope gets id 0 and a key taken from its scope type number.
        Add(((int)item.ScopeType).ToString(), item, 0);
    }
    /// <summary>
    /// 把作者信息导出到xml
    /// </summary>
    /// <param name="doc"></param>
    /// <returns></returns>
    internal XmlElement saveToXml(XmlDocument doc)
    {
        //<Auth AuthType="1">
        //    <AuthScopes>
        //        <AuthScope ScopeType= relation="上级"/>         岗位化归属的表示职能
        //        <AuthScope ScopeType= RtfIds=""    MeanType=" 等于|大于|小于|大于等于|小于等于 >
        //        <AuthScope ScopeType=     />            角色归属
        //        <AuthScope ScopeType=     />            部门归属
        //        <AuthScope ScopeType=     />            重定义人员
        //        <AuthScope ScopeType=     />            表示重定义人，但是是收益方定义，这个部分在收益的授权时是不能发书
        //    </AuthScopes>
        //    <Roles>
        //        <Role  RoleName="" DeptScope="" DeptNames=""   />       
        //    </Roles>     
        //</Auth>


        try
        {
            XmlElement nAuthScopes = doc.CreateElement("AuthScopes");

            // 输出格式：
            XmlElement nOne = null;
            foreach (CESType_wftAuthScope all in this)
            {
                nOne = doc.CreateElement("AuthScope");
                nAuthScopes.AppendChild(nOne);
                // The extra attributes depend on the type: byField writes names and meaning, Actor
                // its actor type and relation, User its ids. job and any other type write
                // ScopeType alone, since a job scope takes its role text from the Roles element on
                // load.
                nOne.SetAttribute("ScopeType", ((int)all.ScopeType).ToString());


                if (all.ScopeType == CESEnum_wfScopeType.byField)
                {
                    //设置采集范围的方式 -- 通过表单的
                    nOne.SetAttribute("rtfNames", all.RtfNames);
                    nOne.SetAttribute("rtfMeaning", ((int)all.RtfMeaning).ToString());

                }
                else if (all.ScopeType == CESEnum_wfScopeType.Actor)
                {
                    //设置采集范围的方式 -- 关系
                    nOne.SetAttribute("ActorType", ((int)all.ActorType).ToString());
                    nOne.SetAttribute("relation", all.Relation);
                }
                else if (all.ScopeType == CESEnum_wfScopeType.User)
                {
                    nOne.SetAttribute("UserIds", all.UserIds);
                }

            }

            return nAuthScopes;
        }
        catch (Exception ex)
        {
            throw (ex);
        }
    }   // function saveToXml

    internal void loadFromXml(XmlElement nRoot, string strRoleDisp, ESRtTables vcRts)
    {
        this.Clear();

        CESType_wftAuthScope scope = null;
        String[] strA = null;
        String strRtNames = "";
        Boolean bHas = false;
        String sRid = "";
        String sFid = "";
        ESRtField vcFld = null;

        foreach (XmlElement nLevel in nRoot.ChildNodes)
        {
            scope = new CESType_wftAuthScope();
            // An element becomes a scope only when bHas ends true, so types outside the four cases
            // below are never added.
            scope.ScopeType = (CESEnum_wfScopeType)Pubfunc.getNodeAttr(nLevel, "ScopeType", 0);
            bHas = false;

            switch (scope.ScopeType)
            {
                case CESEnum_wfScopeType.job:
                    // A job scope survives only if some role was loaded, because its text is the
                    // role-name list passed in.
                    if (strRoleDisp != "")
                    {
                        scope.RoleDisp = strRoleDisp;
                        bHas = true;
                    }
                    break;
                case CESEnum_wfScopeType.Actor:
                    scope.ActorType = (CESEnum_wftActorType)Pubfunc.getNodeAttr(nLevel, "ActorType", 0);
                    scope.Relation = Pubfunc.getNodeAttr(nLevel, "relation", "");
                    bHas = true;
                    break;
                case CESEnum_wfScopeType.byField:
                    //  增加新旧的兼容 -- 一般用ATR 模式
                    if (nLevel.Attributes.GetNamedItem("DTName") !=null)
                        strRtNames = nLevel.Attributes.GetNamedItem("DTName").Value+"."+ Pubfunc.getNodeAttr(nLevel, "rtfName", "");
                    else
                        strRtNames = Pubfunc.getNodeAttr(nLevel, "rtfNames", "");


                    if (strRtNames != "")
                    {
                        strA = strRtNames.Split(new char[] { ',' });
                        // Each name is split at its dot and resolved, and deleted fields are
                        // skipped for both lists, so ids and names stay paired. Example: "A.x,B.y"
                        // where only A.x exists keeps one id and the name A.x.
                        for (int i = 0; i < strA.Length; i++)
                        {
                            Pubfunc.SplitStr(strA[i], ".", ref sRid, ref sFid);
                            vcFld = vcRts.FindFld(sRid, sFid);
                            if (vcFld == null)
                                continue;
                            // 除去已经删除的部分
                            Pubfunc.f_appItemToList(vcFld.Id .ToString (), ref scope.RtfIds);
                             Pubfunc.f_appItemToList(strA[i], ref scope.RtfNames);
                        }
                        // 确定比较方法
                        scope.RtfMeaning = (CESEnum_wfMean)Pubfunc.getNodeAttr(nLevel, "rtfMeaning", 0);
                    }
                    // A field scope with no field left is dropped.
                    bHas = (scope.RtfIds != "");
                    break;

                case CESEnum_wfScopeType.User:
                    scope.UserIds= Pubfunc.getNodeAttr(nLevel, "UserIds", "");
                    bHas = true;
                    break;

            }   // switch

            if (bHas)
                Add(scope);
        }   // for each  AuthScope
    }   // function loadFromXml


}   // class cWftAuthScopes : BOList<CESType_wftAuthScope>


/// <summary>
///  业务流  -  信息采集和授权
/// </summary>
[Serializable]
public class cWftAuth
{
    #region 成员变量
    public CESEnum_wfAuthType AuthType;


    private cWftRoles m_cRoles = new cWftRoles();
    /// <summary>
    /// 收益方、被授权人
    /// </summary>
    public cWftRoles Roles
    {
        get { return m_cRoles; }
        set { m_cRoles = value; }
    }


    private cWftAuthScopes m_cScopes = new cWftAuthScopes();
    /// <summary>
    /// 收益方、被授权人
    /// </summary>
    public cWftAuthScopes Scopes { get { return m_cScopes; } }

    /// <summary>
    /// ExceptCom and LogicAnd round-trip as "1"/"0" attributes of the Auth element.
    /// </summary>
    public Boolean ExceptCom = false;
    public Boolean LogicAnd = false;

    #endregion 成员变量

    #region 成员函数


    internal void isInHasCreator(ref Boolean b_HasInitor, ref Boolean b_HasCreator, ref Boolean HasAll)
    {
        // The flags are only ever set to true and never cleared, so the caller's initial values
        // carry through. An Actor scope whose actor type equals the enum's default value sets
        // b_HasCreator.
        foreach(CESType_wftAuthScope scope in Scopes)
        {
            if (scope.ScopeType!= CESEnum_wfScopeType.Actor)
                continue;
            if (scope.ActorType == CESEnum_wftActorType.initiator)
                b_HasInitor = true;
            if (scope.ActorType == default(CESEnum_wftActorType))
                b_HasCreator = true;
            if (scope.ActorType == CESEnum_wftActorType.AllActor)
                HasAll = true;
           }
        // Once both flags are set, the role loop cannot change them, so it is skipped; HasAll
        // comes only from scopes.
        if ((b_HasInitor) && (b_HasCreator))
            return;

          // The creator-relative department scopes set b_HasInitor, and the plain relative scopes
          // set b_HasCreator.
          foreach(CESType_wftRole role in Roles)
        {
            if (role.DeptScope == CESEnum_wfDeptScope.sameDeptAsCreator || role.DeptScope == CESEnum_wfDeptScope.sameOrgAsCreator || role.DeptScope == CESEnum_wfDeptScope.equalOrgAsCreator)
                b_HasInitor = true;
            if (role.DeptScope == CESEnum_wfDeptScope.sameDept || role.DeptScope == CESEnum_wfDeptScope.sameOrg || role.DeptScope == CESEnum_wfDeptScope.SubDept || role.DeptScope == CESEnum_wfDeptScope.equalOrg || role.DeptScope == CESEnum_wfDeptScope.SuperDept)
                b_HasCreator = true;
        }

    }   // function  isInHasCreator

    /// <summary>
    /// 把作者信息导出到xml
    /// </summary>
    /// <param name="doc"></param>
    /// <returns></returns>
    internal XmlElement Auth(XmlDocument doc)
    {

        //<Auth AuthType="1">
        //    <AuthScopes>
        //        <AuthScope ScopeType= relation="上级"/>         岗位化归属的表示职能
        //        <AuthScope ScopeType= RtfIds=""    MeanType=" 等于|大于|小于|大于等于|小于等于 >
        //        <AuthScope ScopeType=     />            角色归属
        //        <AuthScope ScopeType=     />            部门归属
        //        <AuthScope ScopeType=     />            重定义人员
        //        <AuthScope ScopeType=     />            表示重定义人，但是是收益方定义，这个部分在收益的授权时是不能发书
        //    </AuthScopes>
        //    <Roles>
        //        <Role  RoleName="" DeptScope="" DeptNames=""   />       
        //    </Roles>     
        //</Auth>


        try
        {
            XmlElement nAuth = doc.CreateElement("Auth");
            nAuth.SetAttribute("AuthType", ((int)AuthType).ToString());
            nAuth.SetAttribute("ExceptCom", ExceptCom ? "1" : "0");
            nAuth.SetAttribute("LogicAnd", LogicAnd ? "1" : "0");

            // AuthLoad finds each child by element name through SelectSingleNode, not by position.
            XmlElement nOne = null;
            // 输出角色信息
            nOne = Roles.saveToXml(doc);
            nAuth.AppendChild(nOne);

            // 输出采集范围信息
            nOne = Scopes.saveToXml(doc);
            nAuth.AppendChild(nOne);
            return nAuth;
        }
        catch (Exception ex)
        {
            throw (ex);
        }
    }   // function saveToXml

    internal void AuthLoad(XmlElement nAuth, ESRoles vcRoles,   ESDepts vcDepts,  ESRtTables vcRts)
    {


        this.AuthType = (CESEnum_wfAuthType)Pubfunc.getNodeAttr(nAuth, "AuthType", 0);
        ExceptCom = Pubfunc.getNodeAttr(nAuth, "ExceptCom", 0)!=0;
        LogicAnd = Pubfunc.getNodeAttr(nAuth, "LogicAnd", 0) != 0;



        // For Assign the method returns right after the header, leaving Roles and Scopes as they
        // were rather than clearing them.
        if (AuthType == CESEnum_wfAuthType.Assign)
            return;


        // Roles must load first, because the role names it collects in strRoleNames feed the job
        // scopes below.
        Roles.Clear();
        XmlElement nLevel = null;
        nLevel = (XmlElement)nAuth.SelectSingleNode("Roles");
        string strRoleNames="";
        if (nLevel != null)
        {
            Roles.loadFromXml(nLevel, ref strRoleNames,  vcRoles , vcDepts);
        }

        // 载入采集数据的方式
        Scopes.Clear();
        nLevel = (XmlElement)nAuth.SelectSingleNode("AuthScopes");
        if (nLevel != null)
            Scopes.loadFromXml(nLevel,strRoleNames, vcRts);
        // Any other type that ends with no surviving scope is downgraded to Assign.
        if (Scopes.Count == 0)
            AuthType = CESEnum_wfAuthType.Assign;
    }   // function loadFromXml

    #endregion 成员函数

}   // class cWftAuth
