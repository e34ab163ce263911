using System;
using CLDBCommon;

/// <summary>
/// Departments (ES_Dept) as the user, LDAP sync, outer-link and case-import code reads them: one
/// department by number (such as the roots "_root", "_groot" and "_out"), or a list.
/// </summary>
public class ESDeptRepo : BOSet
{
    public ESDeptRepo()
    {
        this.Init_();
    }

    protected override void Init_()
    {
        SetMainTable("ES_Dept", "", GetDisplayName(Enum_DispName.ES_Dept), "", "OrdNum,DeptId");
        AddFldInMain("DeptId", ESDataTypes.Int, "", "", 0, true);
        AddFldInMain("DeptNo", ESDataTypes.Str, GetDisplayName(Enum_DispName.dept_no), "", 0);
        AddFldInMain("DeptName", ESDataTypes.Str, GetDisplayName(Enum_DispName.dept_name), "", 50);
        AddFldInMain("FullName", ESDataTypes.Str);
        AddFldInMain("DispName", ESDataTypes.Str);
        AddFldInMain("Path", ESDataTypes.Str);
        AddFldInMain("SuperId", ESDataTypes.Int);
        AddFldInMain("IsOrg", ESDataTypes.Int);
        AddFldInMain("IsOuter", ESDataTypes.Int);
        AddFldInMain("OrdNum", ESDataTypes.Int);
        AddFldInMain("LinkId", ESDataTypes.Int);
    }

    private ESDept GetDept(int i)
    {
        ESDept d = new ESDept();
        d.Id = MainTable.GetFldValue<int>("DeptId", i);
        d.No = MainTable.GetFldValue<string>("DeptNo", i);
        d.Name = MainTable.GetFldValue<string>("DeptName", i);
        d.FullName = MainTable.GetFldValue<string>("FullName", i);
        d.DispName = MainTable.GetFldValue<string>("DispName", i);
        d.Path = MainTable.GetFldValue<string>("Path", i);
        d.SuperId = MainTable.GetFldValue<int>("SuperId", i);
        d.IsOrg = MainTable.GetFldValue<int>("IsOrg", i) == 1;
        d.IsOuter = MainTable.GetFldValue<int>("IsOuter", i) == 1;
        d.OrdNum = MainTable.GetFldValue<int>("OrdNum", i);
        d.LinkId = MainTable.GetFldValue<int>("LinkId", i);
        d.DeptId_0 = d.Id;
        d.__n280381b4c8703632d91e387f();
        return d;
    }

    /// <summary>The department with this number, or null (none, or an error in ErrInfo).</summary>
    /// <param name="withAddProp">The callers ask for none; the department's added properties are not read.</param>
    public ESDept GetOne(string deptNo, bool withAddProp = false)
    {
        ClearValues();
        MainTable.SetFilter("DeptNo", deptNo);
        if (!GetOne(true) || MainTable.RecordNum == 0)
        {
            return null;
        }
        return GetDept(0);
    }

    /// <summary>The department with this id, or null (none, or an error in ErrInfo).</summary>
    /// <param name="withAddProp">As in GetOne by number: the added properties are not read.</param>
    public ESDept GetOne(int deptId, bool withAddProp = false)
    {
        ClearValues();
        MainTable.SetFilter("DeptId", deptId);
        if (!GetOne(true) || MainTable.RecordNum == 0)
        {
            return null;
        }
        return GetDept(0);
    }

    /// <summary>Departments under superId (-1: all), limited to the comma list deptIds when it is given; null on an error.</summary>
    public ESDepts GetList(int superId = -1, string deptIds = "")
    {
        ClearValues();
        if (superId != -1)
        {
            MainTable.SetFilter("SuperId", superId);
        }
        if (!string.IsNullOrEmpty(deptIds))
        {
            MainTable.SetFilterIn("DeptId", deptIds);
        }
        if (!GetList(true))
        {
            return null;
        }
        ESDepts list = new ESDepts();
        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            ESDept d = GetDept(i);
            list.Add(d.Id.ToString(), d, d.Id);
        }
        return list;
    }

    /// <summary>The departments whose ids are in the comma list deptIds.</summary>
    public ESDepts GetList(string deptIds)
    {
        return GetList(-1, deptIds);
    }
}
