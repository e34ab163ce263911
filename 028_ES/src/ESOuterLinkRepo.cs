/*
 * Stores and reads outer links in ES_OuterLink, reading through the view ES_v_OuterLink, with
 * LinkName as an alternate key. GetAll and both GetOne overloads load records and convert them
 * with AllByRs. AllByRs also loads each link's access list through a new ESOuterLinkAclRepo
 * connected with st. Add, Update and Delete write the link row inside a transaction and then
 * update the access rows through an ESOuterLinkAclRepo joined to that transaction with JoinTrans.
 * Add takes a new id from the system id sequence and stamps it on every access entry before saving
 * them.
 */
using System;
using CLDBCommon;

public class ESOuterLinkRepo : BOSet
{

    /// <summary>
    /// construtor
    /// </summary>
    public ESOuterLinkRepo()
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
        SetMainTable("ES_OuterLink", "ES_v_OuterLink", "", "", "", "");
        this.AddFldInMain("LinkId", ESDataTypes.ESInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
            0, true);
        this.AddFldInMain("ClassId", ESDataTypes.ESInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
            0, false);
        this.AddFldInMain("LinkName", ESDataTypes.ESString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
            50, false);
        this.AddFldInMain("LinkDesc", ESDataTypes.ESString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
            1500, false);
        this.AddFldInMain("Url", ESDataTypes.ESString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
            200, false);
        this.AddFldInMain("CreUId", ESDataTypes.ESInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
            0, false);
        this.AddFldInMain("creUName", ESDataTypes.ESString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
            50, false);
        this.AddFldInMain("CreTime", ESDataTypes.ESDateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
            0, false);
        this.AddFldInMain("IfShow", ESDataTypes.ESInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
            0);
        this.AddFldInMain("IfOpen", ESDataTypes.ESInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
            0);
        this.AddFldInMain("Paras", ESDataTypes.ESString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
            200);
        // ClassName, FullName and Path are read in AllByRs but never written by SetByRs.
        this.AddFldInMain("ClassName", ESDataTypes.ESString, "", "", 0, false, CESEnum_SysId.none, true);
        this.AddFldInMain("FullName", ESDataTypes.ESString, "", "", 0, false, CESEnum_SysId.none, true);
        this.AddFldInMain("Path", ESDataTypes.ESString, "", "", 0, false, CESEnum_SysId.none, true);
        // Registers LinkName as an alternate key; GetOne(string) looks a link up by this column.
        MainTable.AddAk("LinkName");

    }

    protected override void GetBO_()
    {
        throw new NotImplementedException();
    }

    protected override void SetBO_()
    {
        throw new NotImplementedException();
    }
    /// <summary>
    /// Builds a link from record i. Id is copied into _id, which SetByRs passes as the key's stored
    /// value. The ACL is fetched with a separate query per link.
    /// </summary>
    ESOuterLink AllByRs(int i = 0)
    {
        ESOuterLink link = new ESOuterLink();
        link.Id = MainTable.GetFldValue<int>("LinkId", i);
        link.ExistsInDB = true;
        link._id = link.Id;
        link.Name = MainTable.GetFldValue<string>("LinkName", i);
        link.Desc = MainTable.GetFldValue<string>("LinkDesc", i);
        link.Url = MainTable.GetFldValue<string>("Url", i);
        // Any nonzero stored value reads as true; SetByRs writes the flags back as 1 or 0.
        link.IfShow = MainTable.GetFldValue<int>("IfShow", i) != 0;
        link.IfOpen = MainTable.GetFldValue<int>("IfOpen", i) != 0;
        link.Paras = MainTable.GetFldValue<string>("Paras", i);
        link.ClassId = MainTable.GetFldValue<int>("ClassId", i);
        link.ClassName = MainTable.GetFldValue<string>("ClassName", i);
        link.ClassFullName = MainTable.GetFldValue<string>("FullName", i);
        link.Path = MainTable.GetFldValue<string>("Path", i);
        link.CreUid = MainTable.GetFldValue<int>("CreUId", i);
        link.CreUName = MainTable.GetFldValue<string>("creUName", i);
        link.CreTime = MainTable.GetFldValue<DateTime>("CreTime", i);
        // Runs one more query per link: loading N links makes N access queries, plus department
        // lookups. If the load fails, Acl becomes null.
        link.Acl = GetAcl(link.Id);
        return link;
    }
    /// <summary>
    /// Writes the link into record i. For LinkId, _id (the key value captured when the row was
    /// read) is passed along with Id.
    /// </summary>
    void SetByRs(ESOuterLink link, int i = 0)
    {
        MainTable.SetFldValue("LinkId", link.Id, link._id, i);
        MainTable.SetFldValue("LinkName", link.Name, i);
        MainTable.SetFldValue("LinkDesc", link.Desc, i);
        MainTable.SetFldValue("Url", link.Url, i);
        MainTable.SetFldValue("IfShow", link.IfShow ? 1 : 0, i);
        MainTable.SetFldValue("IfOpen", link.IfOpen ? 1 : 0, i);
        MainTable.SetFldValue("Paras", link.Paras, i);
        MainTable.SetFldValue("ClassId", link.ClassId, i);
        MainTable.SetFldValue("CreUId", link.CreUid, i);
        MainTable.SetFldValue("creUName", link.CreUName, i);
        // An unset time (DateTime.MinValue, as on a new link) is stored as the current time; any
        // other value is written unchanged.
        if (link.CreTime == DateTime.MinValue)
        {
            MainTable.SetFldValueCurrentTime("CreTime", i);
        }
        else
        {
            MainTable.SetFldValue("CreTime", link.CreTime, i);
        }
    }
    /// <summary>
    /// 取得所有的自定义链接
    /// </summary>
    /// <returns></returns>
    public ESOuterLinks GetAll()
    {
        bool isOwnTrans = false;
        try
        {
            ClearFilter();
            ClearValues();
            BeginTrans(ref isOwnTrans);
            //6.0 取得所有的自定义链接是否有权限
            if (!GetList(true, false, "", false, "", ""))
            {
                return null;
            }
            ESOuterLinks ret = new ESOuterLinks();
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
        finally
        {
            EndTrans(isOwnTrans);
        }
    }
    /// <summary>
    /// 取得一个指定 id 的外部链接配置
    /// </summary>
    /// <param name="linkId"></param>
    /// <returns></returns>
    public ESOuterLink GetOne(int linkId)
    {
        try
        {
            ClearFilter();
            ClearValues();
            MainTable.SetFilter("LinkId", linkId, "=");
            // A failed lookup is thrown and then caught, so the method returns null with the error
            // recorded. AllByRs() then reads record 0.
            if (!GetOne(false))
            {
                ThrowError(ErrInfo);
            }
            ESOuterLink link = AllByRs();
            return link;
        }
        catch (Exception e)
        {
            SetErr(e);
            return null;
        }
    }
    /// <summary>
    /// 取得一个指定 name 的外部链接配置
    /// </summary>
    /// <param name="linkName"></param>
    /// <returns></returns>
    public ESOuterLink GetOne(string linkName)
    {
        try
        {
            ClearFilter();
            ClearValues();
            // Same flow as the id lookup, matching on the LinkName column.
            MainTable.SetFilter("LinkName", linkName, "=");
            if (!GetOne(false))
            {
                ThrowError(ErrInfo);
            }
            ESOuterLink link = AllByRs();
            return link;
        }
        catch (Exception e)
        {
            SetErr(e);
            return null;
        }
    }
    public bool Add(ESOuterLink outerlink)
    {
        bool isOwnTrans = false;
        try
        {
            ClearValues();
            ClearFilter();
            BeginTrans(ref isOwnTrans);
            // The id is taken before SetByRs, so the inserted row and the access entries get the
            // new value.
            outerlink.Id = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdLinkId, 1);
            SetByRs(outerlink);
            if (!Add(true, "", true))
            {
                ThrowError(ErrInfo);
            }
            //6.0 添加自定义链接配置权限
            ESOuterLinkAclRepo repo = new ESOuterLinkAclRepo();
            repo.Connect(m_oDba);
            repo.JoinTrans(this);
            // Acl must not be null: a null list throws here, ends in the catch and returns false.
            // Each entry is given the new id because Save deletes and inserts by the first entry's
            // LinkId.
            for (int i = 0; i < outerlink.Acl.Count; i++)
            {
                outerlink.Acl[i].LinkId = outerlink.Id;
            }
            if (!repo.Save(outerlink.Acl))
            {
                ThrowError(repo.ErrInfo);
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
    public bool Update(ESOuterLink outerlink)
    {
        bool isOwnTrans = false;
        try
        {
            ClearFilter();
            ClearValues();
            BeginTrans(ref isOwnTrans);
            SetByRs(outerlink);
            if (!Update(true, "", false, ""))
            {
                ThrowError(ErrInfo);
            }
            //6.0 修改自定义链接配置权限
            ESOuterLinkAclRepo repo = new ESOuterLinkAclRepo();
            repo.Connect(m_oDba);
            repo.JoinTrans(this);
            // Access entries are saved with the LinkId they already carry. An empty Acl makes Save
            // return true at once, so the old access rows stay.
            if (!repo.Save(outerlink.Acl))
            {
                ThrowError(repo.ErrInfo);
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
    public bool Delete(int id)
    {
        bool isOwnTrans = false;
        try
        {
            ClearValues();
            ClearFilter();
            BeginTrans(ref isOwnTrans);
            MainTable.SetFilter("LinkId", id, "=");
            // The link row is deleted first, then its access rows, both inside the same
            // transaction.
            if (!MainTable.Delete())
            {
                ThrowError(MainTable.ErrInfo);
            }
            //6.0 删除自定义链接配置权限
            ESOuterLinkAclRepo repo = new ESOuterLinkAclRepo();
            repo.Connect(m_oDba);
            repo.JoinTrans(this);
            if (!repo.Delete(id))
            {
                ThrowError(repo.ErrInfo);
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
    public bool SetAcl(ESOuterLinkAcl acl)
    {
        // Unlike Add and Update, this repository is connected with st and is not joined to any
        // transaction. An empty list changes nothing.
        ESOuterLinkAclRepo repo = new ESOuterLinkAclRepo();
        repo.Connect(st);
        if (!repo.Save(acl))
        {
            SetErr(repo.ErrInfo);
            return false;
        }
        return true;
    }
    public ESOuterLinkAcl GetAcl(int id)
    {
        try
        {
            // repo.GetAll reports its own failures by returning null, with the error recorded on
            // repo rather than here; the catch only handles exceptions thrown while creating or
            // connecting the repository.
            ESOuterLinkAclRepo repo = new ESOuterLinkAclRepo();
            repo.Connect(st);
            return repo.GetAll(id);
        }
        catch (Exception e)
        {
            SetErr(e);
            return null;
        }
    }
}
