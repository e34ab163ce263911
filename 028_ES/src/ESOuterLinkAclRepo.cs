/*
 * Stores and reads the access entries for outer links in ES_OuterLinkAcl, reading through the view
 * ES_v_OuterLinkAcl. ESOuterLinkAcl is the list that Save takes and GetAll returns. Save replaces
 * every row of one link: it deletes by the first entry's LinkId and then inserts each entry inside
 * a transaction. GetAll reads the rows for one link and turns each into an entry with AllByRs,
 * which also looks up department names. Delete removes all rows of a link.
 */
using System;

public class ESOuterLinkAcl : BOList<CESType_OuterLinkAci>
{
}
public class ESOuterLinkAclRepo : BOSet
{
    /// <summary>
    /// construtor
    /// </summary>
    public ESOuterLinkAclRepo()
    {
        // Defines the table and fields at construction, so Connect only has to attach a
        // connection.
        Init_();
    }
    public void Connect(CESTypeConnState st, string otherDB = "", string localDbKey = "")
    {
        base.Connect(st, otherDB, localDbKey);
    }


    protected override void Init_()
    {
        SetMainTable("ES_OuterLinkAcl", "ES_v_OuterLinkAcl", "", "", "", "");
        this.AddFldInMain("LinkId", ESDataTypes.ESInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
            0, true);
        this.AddFldInMain("RoleId", ESDataTypes.ESInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
            0, true);
        this.AddFldInMain("DeptScope", ESDataTypes.ESInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
            0, false);
        this.AddFldInMain("DeptIds", ESDataTypes.ESString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
            200, false);
        this.AddFldInMain("RoleName", ESDataTypes.ESString, "", "",
            0, false, CESEnum_SysId.none, true);
    }

    protected override void GetBO_()
    {
        throw new NotImplementedException();
    }
    /// <summary>
    /// Builds the entry for record i. hns and hnt keep the LinkId and RoleId as read, so that
    /// SetByRs can pass them as the stored key values.
    /// </summary>
    CESType_OuterLinkAci AllByRs(int i)
    {
        CESType_OuterLinkAci aci = new CESType_OuterLinkAci();
        aci.ExistsInDB = true;
        aci.LinkId = MainTable.GetFldValue<int>("LinkId", i);
        aci.hns = aci.LinkId;
        aci.RoleId = MainTable.GetFldValue<int>("RoleId", i);
        aci.hnt = aci.RoleId;
        aci.RoleName = MainTable.GetFldValue<string>("RoleName", i);
        aci.DeptIds = MainTable.GetFldValue<string>("DeptIds", i);
        // DeptScope 0 means every department; any other stored value means the listed DeptIds
        // only.
        aci.AllDept = MainTable.GetFldValue<int>("DeptScope", i) == 0;
        if (!string.IsNullOrEmpty(aci.DeptIds))
        {
            // Opens a separate department repository and query for each entry with department ids,
            // then joins the names with commas.
            ESDeptRepo deptrepo = new ESDeptRepo();
            deptrepo.Connect(st);
            ESDepts list = deptrepo.GetList(aci.DeptIds);
            string f = "";
            foreach (ESDept ed in list)
            {
                Pubfunc.f_appItemToList(ed.Name, ref  f, ",");
            }
            aci.DeptNames = f;
        }
        return aci;
    }


    protected override void SetBO_()
    {
        throw new NotImplementedException();
    }
    void SetByRs(CESType_OuterLinkAci aci, int i)
    {
        MainTable.SetFldValue("LinkId", aci.LinkId, aci.hns, i);
        MainTable.SetFldValue("RoleId", aci.RoleId, aci.hnt, i);
        // Writes AllDept back as 0 or 1, the reverse of the mapping in AllByRs; RoleName and
        // DeptNames are not written.
        MainTable.SetFldValue("DeptScope", aci.AllDept ? 0 : 1, i);
        MainTable.SetFldValue("DeptIds", aci.DeptIds, i);
    }
    #region save, fill, add
    /// <summary>
    /// 保存一个 id 对应门户配置的权限
    /// </summary>
    /// <param name="acl"></param>
    /// <returns></returns>
    public bool Save(ESOuterLinkAcl acl)
    {
        bool isOwnTrans = false;
        try
        {
            // An empty list returns true without touching the database, so existing rows for the
            // link stay in place.
            if (acl.Count == 0)
            {
                return true;
            }
            ClearValues();
            ClearFilter();
            // BeginTrans reports through isOwnTrans whether this call opened the transaction; the
            // same flag goes to CommitTrans and EndTrans.
            BeginTrans(ref isOwnTrans);
            // The delete uses only the first entry's LinkId, so every entry in the list is
            // expected to carry the same LinkId.
            MainTable.SetFilter("LinkId", acl[0].LinkId, "=");
            if (!MainTable.Delete())
            {
                ThrowError(MainTable.ErrInfo);
            }
            ClearFilter();
            ClearValues();
            for (int i = 0; i < acl.Count; i++)
            {
                SetByRs(acl[i], i);
            }
            if (!Add(true, "", false))
            {
                // A failed insert returns false here, before CommitTrans is reached.
                return false;
            }
            return CommitTrans(ref isOwnTrans);
        }
        catch (Exception e)
        {
            SetErr(e);
            return false;
        }
        finally
        {
            EndTrans(isOwnTrans);
        }
    }
    /// <summary>
    /// 获取一个 id 对应门户配置的权限
    /// </summary>
    /// <param name="id"></param>
    /// <returns></returns>
    public ESOuterLinkAcl GetAll(int id)
    {
        try
        {
            ClearFilter();
            ClearValues();
            MainTable.SetFilter("LinkId", id, "=");
            if (!MainTable.GetList())
            {
                ThrowError(MainTable.ErrInfo);
            }
            ESOuterLinkAcl ret = new ESOuterLinkAcl();
            // No matching rows gives an empty list; any error gives null with the error recorded.
            for (int i = 0; i < MainTable.RecordNum; i++)
            {
                ret.Add(AllByRs(i));
            }
            return ret;
        }
        catch (Exception e)
        {
            SetErr(e);
            return null;
        }
    }
    #endregion
    #region delete
    /// <summary>
    /// 删除对应门户的权限
    /// </summary>
    /// <param name="linkId"></param>
    /// <returns></returns>
    public bool Delete(int linkId)
    {
        bool isOwnTrans = false;
        try
        {
            ClearFilter();
            ClearValues();
            BeginTrans(ref isOwnTrans);
            // Deletes every access row of the link.
            MainTable.SetFilter("LinkId", linkId, "=");
            if (!MainTable.Delete())
            {
                ThrowError(MainTable.ErrInfo);
            }
            return CommitTrans(ref isOwnTrans);
        }
        catch (Exception e)
        {
            SetErr(e);
            return false;
        }
        finally
        {
            EndTrans(isOwnTrans);
        }
    }
    #endregion
}
