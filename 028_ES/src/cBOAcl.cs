/*
 * A cBOAci is one permission entry for a user or a role, with single operation flags and nested
 * advanced read and update settings. AuthBy selects the grantee: non-zero means a user, zero a
 * role, and Name and Id follow that choice. cBOAcl keys its entries by grantee and department
 * scope, so entries that differ only in their flags share a key.
 */
using System;

using System.Xml.Serialization;

// 用户或角色对应的 权限，存储于 BOAcl
[Serializable]
public class cBOAci
{
    #region 副属性
    public int AuthId { get; set; }
    public string RoleName = "";
    public string UserName = "";

    /// <summary>
    ///  对象的"名字":如果为角色设置的权限记录，则返回RoleName;如果为用户设置的权限记录，则返回UserName
    /// </summary>
    public string Name
    {
        // E.g. AuthBy 1 returns UserName; AuthBy 0 returns RoleName, even when UserName is set.
        get { return AuthBy != 0 ? UserName : RoleName; }
    }
    /// <summary>
    ///  对象的"ID":如果为角色设置的权限记录，则返回RoleId;如果为用户设置的权限记录，则返回UserId
    /// </summary>
    public int Id
    {
        get { return AuthBy != 0 ? UserId : RoleId; }
    }
    #endregion

    #region 主属性
    public int RoleId;
    public int AuthBy;
    public int UserId;
    public CESEnum_UserState AccState;
    public string DeptIds = "";
    public string DeptNames = "";
    public int DeptScope = 0;
    #endregion

    #region 单项操作选择
    public bool R = false;
    public bool C = false;
    public bool U = false;
    public bool D = false;
    public bool Export = false;
    public bool ExportList = false;
    public bool Prt = false;
    public bool SaveLocal = false;
    public bool CanLock = false;
    public bool CanUnlock = false;
    public bool InitData = false;
    public bool DeleteDetails = false;
    public bool InitPic = false;
    public bool CanWatchWfProc = false;
    public bool RelaDoc = false;
    public bool CreateWord = false;
    public bool BatchUpd = false;
    #endregion

    #region 对象级权限控制
    private cBOAci_TmpRead CC_AdvRead = new cBOAci_TmpRead();
    /// <summary>
    /// Getter only: the instance is created with the entry, and callers change its fields in place.
    /// </summary>
    public cBOAci_TmpRead AdvRead { get { return CC_AdvRead; } }

    private cBOAci_TmpUpd CC_AdvUpd = new cBOAci_TmpUpd();
    public cBOAci_TmpUpd AdvUpd { get { return CC_AdvUpd; } }
    #endregion

    #region 内部属性
    internal int Row { get; set; }
    // The object (template) that the entry grants on.
    internal int ObjId;
    #endregion
}

// 用户或角色 对应的 ACL
[Serializable]
public class cBOAcl : BOList<cBOAci>
{
    public new void Add(cBOAci itm)
    {
        // AuthBy 0, UserId 0, RoleId 5, DeptScope 0, DeptIds "" give "0|0|5|0|"; AuthId is passed
        // as the numeric id.
        string id = itm.AuthBy + "|" + itm.UserId + "|" + itm.RoleId + "|" + itm.DeptScope + "|" + itm.DeptIds;
        Add(id, itm, itm.AuthId);
    }
}
