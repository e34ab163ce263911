/// <summary>
/// Holds one access entry for an outer link: the link and role ids, the role name, whether every
/// department is allowed, and the department ids with their names for display. ESOuterLinkAclRepo
/// sets hns and hnt to the LinkId and RoleId it reads, and later passes them with LinkId and RoleId
/// when it writes the row back.
/// </summary>
public class CESType_OuterLinkAci : BOItem
{
    private int _LinkId;
    private int _hns;
    private int _RoleId;
    private int _hnt;
    private string _RoleName;
    private bool _AllDept = false;
    private string _DeptIds;
    private string _DeptNames;

    public int LinkId
    {
        get { return _LinkId; }
        set { _LinkId = value; }
    }
    internal int hns
    {
        get { return _hns; }
        set { _hns = value; }
    }
    public int RoleId
    {
        get { return _RoleId; }
        set { _RoleId = value; }
    }
    internal int hnt
    {
        get { return _hnt; }
        set { _hnt = value; }
    }
    public string RoleName
    {
        get { return _RoleName; }
        set { _RoleName = value; }
    }
    public bool AllDept
    {
        get { return _AllDept; }
        set { _AllDept = value; }
    }
    public string DeptIds
    {
        get { return _DeptIds; }
        set { _DeptIds = value; }
    }
    /// <summary>
    /// 界面显示为部门名称，0130
    /// </summary>
    /// <returns></returns>
    public string DeptNames
    {
        get { return _DeptNames; }
        set { _DeptNames = value; }
    }
}
