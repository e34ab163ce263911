/*
 * Holds the roles of an authorization setting, each with a department scope and an optional list
 * of departments, and round-trips them through XML by role and department name. Loading resolves
 * names against ESRoles and ESDepts and skips unknown roles and departments. It hands the accepted
 * role names back to the caller, and cWftAuth.AuthLoad passes them on to its job scopes.
 */
using System;
using System.Xml;
using CLDBCommon;

/// <summary>
///业务定义-职能
/// </summary>
/// 
[Serializable]
public class cWftRoles : BOList<CESType_wftRole>
{
    public void Add(CESType_wftRole item)
    {
        // This overload keys by RoleId as text, while loadFromXml keys by role name.
        Add(item.RoleId .ToString (), item);
    }
    /// <summary>
    /// 从xml中导出数据
    /// </summary>
    /// <param name="nRoot"></param>
    internal void loadFromXml(XmlElement nRoot, ref string RoleIds, ESRoles vcRoles, ESDepts vcDepts)
    {
        this.Clear();
        CESType_wftRole role = null;
        String strRoleName = "";
        String strDepts = "";
        String[] strA = null;

        foreach (XmlElement nLevel in nRoot.ChildNodes)
        {
            role = new CESType_wftRole();
            strRoleName = Pubfunc.getNodeAttr(nLevel, "RoleName", "");
            // Unknown role names are skipped and are not added to RoleIds.
            if (!vcRoles.ContainsKey(strRoleName))
                continue;

            // RoleIds collects the accepted strRoleName values.
            Pubfunc.f_appItemToList(strRoleName, ref RoleIds);
            role.RoleName = strRoleName;
            role.RoleId = vcRoles.Item(strRoleName).Id;
            strDepts = Pubfunc.getNodeAttr(nLevel, "DeptNames", "");
            // 部门信息
            if (strDepts != "")
            {
                // Each comma-separated name is matched against a department's FullName. The first
                // match adds that department's id and name, and names with no match are dropped.
                strA = strDepts.Split(new char[] { ',' });
                for (int i = 0; i < strA.Length; i++)
                {
                    foreach (ESDept d in vcDepts)
                    {
                        if (d.FullName != strA[i])
                            continue;

                        Pubfunc.f_appItemToList(d.Id .ToString (), ref role.DeptIds, ",", false);
                        Pubfunc.f_appItemToList(d.FullName, ref role.DeptNames, ",", false);
                        break;
                    }
                }
            }
            role.DeptScope = (CESEnum_wfDeptScope)Pubfunc.getNodeAttr(nLevel, "DeptScope", 0);
            // An AssignedDept scope with no department left falls back to NoLimitDept.
            if ((role.DeptScope == CESEnum_wfDeptScope.AssignedDept) && string.IsNullOrEmpty(role.DeptIds))
                role.DeptScope = CESEnum_wfDeptScope.NoLimitDept;

            Add(role.RoleName, role);
        }

    }   // function loadFromXml
    /// <summary>
    /// 把职能信息导出到xml
    /// </summary>
    /// <param name="doc"></param>
    /// <returns></returns>
    internal XmlElement saveToXml(XmlDocument doc)
    {
        try
        {

            XmlElement nRoles = doc.CreateElement("Roles");

            // An empty list still yields an empty Roles element.
            if (this.Count == 0)
                return nRoles;       // 有数据

            // 输出格式：
            // <Roles>
            //      <Role  RoleName="" DeptScope="" DeptNames=""   />           
            // </Roles>
            XmlElement nRole = null;



            // 表头的职能
            foreach (CESType_wftRole role in this)
            {
                nRole = doc.CreateElement("Role");
                nRoles.AppendChild(nRole);
                nRole.SetAttribute("RoleName", role.RoleName);
                nRole.SetAttribute("DeptScope", ((int)role.DeptScope).ToString ());
                // DeptNames holds only the departments that resolved at load time.
                nRole.SetAttribute("DeptNames", role.DeptNames);

            }

            return nRoles;
        }
        catch (Exception ex)
        {
            throw (ex);
        }
    }   // function saveToXml

}
