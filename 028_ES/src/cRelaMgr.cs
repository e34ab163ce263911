/*
 * Keeps link rows between documents and report cases in the main table ES_DMDOC_RC, which is read
 * through the view ES_v_DMDOC_RC, and keeps document-to-document links in the sub table
 * ES_DMDOC_LINK. Each public method first clears the manager's shared values and filters, then
 * sets its own filters, because the tables keep state between calls. Every write method brackets
 * its work with BeginTrans, CommitTrans or RollbackTrans, and EndTrans, passing one succ flag by
 * reference, so a failure in any step undoes the whole call. Removing links to cases first runs a
 * lock and permission check against ES_RepCase. cRepCase and cRepCases carry the rows that come
 * back.
 */
using System;
using System.Collections.Generic;


using ESBasic;
using CLDBCommon;


public class cRelaMgr : BOSet
{
    #region 初始化

    /// <summary>
    /// Registers the schema that later calls rely on. RC_ID and DOC_ID are the only main fields
    /// passed true as the last argument, and they are the same pair later named as the column list
    /// for Add2DB.
    /// </summary>
    protected override void Init_()
    {

        this.SetMainTable("ES_DMDOC_RC", "ES_v_DMDOC_RC", "", "", "", "");

        this.AddFldInMain("RC_ID", CLDBCommon.ESDataTypes.String, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, true);
        this.AddFldInMain("DOC_ID", CLDBCommon.ESDataTypes.Int, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
        this.AddFldInMain("CAXFORM", CLDBCommon.ESDataTypes.Int, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
        this.AddFldInMain("REVISION", CLDBCommon.ESDataTypes.Int, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
        this.AddFldInMain("RT_ID", CLDBCommon.ESDataTypes.String, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20);
        this.AddFldInMain("DOC_NAME", CLDBCommon.ESDataTypes.String, "");
        this.AddFldInMain("FILENAME_USER", CLDBCommon.ESDataTypes.String, "");
        this.AddFldInMain("CAXDOCTYPE", CLDBCommon.ESDataTypes.Int);
        this.AddFldInMain("REVISION", CLDBCommon.ESDataTypes.Int);
        this.AddFldInMain("STATE", CLDBCommon.ESDataTypes.Int);
        this.AddFldInMain("CHECKOUT_BY_ID", CLDBCommon.ESDataTypes.Int);
        this.AddFldInMain("OPERATE_TIME", CLDBCommon.ESDataTypes.DateTime);

        // These columns come from the view, and GetRcForDoc reads several of them (rcDesc,
        // fillDate, rtId, rtName) back when it lists the cases of a document.
        this.AddFldInMain("RcDesc", CLDBCommon.ESDataTypes.String);
        this.AddFldInMain("FillDate", CLDBCommon.ESDataTypes.DateTime);
        this.AddFldInMain("PATH_NAME", CLDBCommon.ESDataTypes.String);
        this.AddFldInMain("RtId", CLDBCommon.ESDataTypes.String);
        this.AddFldInMain("RtName", CLDBCommon.ESDataTypes.String);




        // Each link row pairs DOC_ID with LINKTO_DOC_ID and carries a DEPENDON value, which
        // AddDocForDoc sets on insert and setDepended changes in place.
        this.AddSubTable("ES_DMDOC_LINK");
        this.AddFldInSub("ES_DMDOC_LINK", "DOC_ID", CLDBCommon.ESDataTypes.Int, "", "", 0, true);
        this.AddFldInSub("ES_DMDOC_LINK", "LINKTO_DOC_ID", CLDBCommon.ESDataTypes.Int, "", "", 0, true);
        this.AddFldInSub("ES_DMDOC_LINK", "DEPENDON", CLDBCommon.ESDataTypes.Int);
    }

    /// <summary>
    /// GetBO_ and SetBO_ do nothing; data moves only through the explicit table calls in each
    /// method.
    /// </summary>
    protected override void GetBO_()
    {
    }

    protected override void SetBO_()
    {
    }

    public cRelaMgr()
    {
        // Init_ must run before any other method, since every filter and field name below refers
        // to what it registered.
        this.Init_();
        
    }

    #endregion 初始化

    #region 表单，工作表，文档关联

    /// <summary>
    /// Lists the cases linked to docId, narrowed to one rtId when one is given. It returns null
    /// with the error set if the query fails, and an empty cRepCases if nothing matches.
    /// </summary>
    public cRepCases GetRcForDoc(int docId, string rtId = "")
    {
        this.ClearValuesAndFilter();

        this.MainTable.SetFilter("DOC_ID", docId, "=");
        if (!string.IsNullOrEmpty(rtId))
        {
            this.MainTable.SetFilter("rtId", rtId, "=");
        }

        // The field list limits the query to the five columns that the loop below reads.
        if (!this.MainTable.GetList(false, "rc_Id,rtId,rtName,rcDesc,fillDate", "", false, 0, false))
        {
            this.SetErr(this.MainTable.ErrInfo);
            return null;
        }

        cRepCases cases = new cRepCases();
        cRepCase rc = null;
        for (int i = 0; i < this.MainTable.RecordNum; i++)
        {
            rc = new cRepCase();

            // Rows come from the database, so each one is marked as existing and gets Id_0 equal
            // to Id, the same state RefreshByDB_ sets.
            rc.ExistsInDB = true;

            rc.Id = this.MainTable.GetFldValue<string>("rc_Id",i);
            rc.Id_0 = rc.Id;
            rc.RtId = this.MainTable.GetFldValue<string>("rtId", i);
            rc.RtName = this.MainTable.GetFldValue<string>("rtName", i);
            rc.Desc = this.MainTable.GetFldValue<string>("rcDesc", i);
            rc.FillDate = this.MainTable.GetFldValue<DateTime>("fillDate", i);

            cases.Add(rc);
        }

        return cases;
    }

    /// <summary>
    /// Replaces the links rather than appending to them. For docId 5 and rcIds "R1,R2" it deletes
    /// any existing (5,R1) and (5,R2) rows and then inserts both again, so repeating the call
    /// creates no duplicates. With empty rcIds the delete still runs and the insert branch is
    /// skipped.
    /// </summary>
    public bool AddRcForDoc(int docId, string rcIds)
    {
        bool succ = false;
        try
        {
            this.ClearValuesAndFilter();
            this.MainTable.SetFilter("DOC_ID", docId, "=");
            this.MainTable.SetFilterIn("RC_ID", rcIds, false, ',');

            // The transaction starts after the filters are set but before the delete, so the
            // delete and the insert commit or roll back together.
            this.BeginTrans(ref succ);
            if (!this.MainTable.Delete(true))
            {
                // Failures go through ThrowError; the catch block records the message and rolls
                // back.
                this.ThrowError(this.MainTable.ErrInfo);
            }

            if (!string.IsNullOrEmpty(rcIds))
            {
                string[] idArr = rcIds.Split(',');
                for (int i = 0; i < idArr.Length; i++)
                {
                    // Each id fills its own value row i, and Add2DB then writes all the rows in a
                    // single call.
                    this.MainTable.SetFldValue("DOC_ID", docId, i);
                    this.MainTable.SetFldValue("RC_ID", idArr[i], i);

                }

                if (!this.MainTable.Add2DB(-1, "DOC_ID,RC_ID", true))
                {
                    this.ThrowError(this.MainTable.ErrInfo);
                }
            }

            // The result of CommitTrans becomes the method's result.
            return this.CommitTrans(ref succ);
        }
        catch (System.Exception error)
        {
            this.SetErr("Error in cRelaMgr.AddRcForDoc: " + error.Message, CESEnum_ErrType.Customed);
            this.RollbackTrans(ref succ);
            return false;
        }
        finally
        {
            // EndTrans runs on every exit and receives the final succ value.
            this.EndTrans(succ);
        }
    }

    /// <summary>
    /// Returns true when none of the cases in the comma-separated rcIds is blocked. Otherwise it
    /// collects their descriptions, sets an error and returns false. The caller counts as an admin
    /// if the login says so or, failing that, if the user record loaded by userId has IsDocAdmin.
    /// Admins are blocked only by lockState 1 or 2. Other users are also blocked by the ACL and
    /// template-property conditions below.
    /// </summary>
    private bool refuseDelUseAndLock(string rcIds, bool onlyLock = false)
    {
        bool admin = this.st.loginInfo.isAdmin;
        if (!admin)//非系统管理员，查询是否是单证管理员
        {
            ESUserRepo userRepo = new ESUserRepo();
            userRepo.Connect(this.st,"","");
            ESUser operatorInfo = userRepo.GetOne(this.st.loginInfo.userId,null,true,false,false,false);
            admin = operatorInfo.IsDocAdmin;
        }

        string sql = "";
        CLDBCommon.cESParams ps = new cESParams();
        if (admin)
        {
            sql = "select rep.rcDesc from ES_RepCase rep where rep.rcId in ({0}) and (rep.lockState=1 or rep.lockState=2)";
            // Quotes are doubled and each id is wrapped in single quotes, so "A1,B'2" becomes
            // 'A1','B''2' inside the in list.
            sql = string.Format(sql, "'" + string.Join("','", rcIds.Replace("'", "''").Split(',')) + "'");
        }
        else
        {
            //b.RelaDoc为1是该工作表或表单可以被删除，不为1则不能删除。l.RelDocSelfDel为1表示用户只能取消自己发布的工作表或表单相关文档，为0则不限制。l.RelDocAdminDel为1表示只有管理员可以取消工作表或表单相关文档，为0则只要有取消权限即可.
            sql = "select rep.rcDesc from ES_RepCase rep where rcId in ({0}) and (rep.lockState=1 or rep.lockState=2\r\n" +
                  "\t\t\t            or not exists (select 1 from ES_v_TmpAclUser acl where acl.RelaDoc=1 and acl.UserId={1} and acl.RtId = rep.RtId) \r\n" +
                  "\t\t                or exists (select 1 from ES_TmpProp prop where ((prop.RelDocSelfDel =1 and rep.fillUser<>{1}) or (prop.RelDocSelfDel=0 and prop.RelDocAdminDel=1)) and prop.RtId = rep.RtId))";
            // The caller's userId fills both {1} placeholders, in the ACL test and in the fillUser
            // comparison.
            sql = string.Format(sql, "'" + string.Join("','", rcIds.Replace("'", "''").Split(',')) + "'",this.st.loginInfo.userId);
        }
        // ps stays empty; every value is already in the SQL text.
        IESRecordset rc = this.m_oDba.ExecQuery(sql, ps);

        if (rc.eof)//没有上传锁定或管理员审核的表不需要检查权限
        {
            return true;
        }

        List<string> list = new List<string>();
        while (!rc.eof)
        {
            list.Add(rc.get_fieldsText("rcDesc",null));
            rc.MoveNext();
        }

        // DeleteRcForDoc passes true and gets a message naming the blocked cases joined by commas;
        // DeleteDocForRc uses the default false and gets the generic message.
        if (onlyLock)
        {
            this.SetErr(ResourceExternal.ErrMsg(ResourceExternal.LoadResString("R53178", "相关表单 @ 不能被取消"),string.Join(",",list)), CESEnum_ErrType.Customed);
        }
        else
        {
            this.SetErr(ResourceExternal.ErrMsg(ResourceExternal.LoadResString("R53179", "相关文档不能被取消")), CESEnum_ErrType.Customed);
        }

        return false;
    }

    /// <summary>
    /// The permission check runs before any filter or transaction is set up. If it refuses, the
    /// method returns false with that check's error and nothing is deleted, and EndTrans in the
    /// finally block still runs with succ false.
    /// </summary>
    public bool DeleteRcForDoc(int docId, string rcIds)
    {
        bool succ = false;
        try
        {
            
            if (!this.refuseDelUseAndLock( rcIds,true))
            {
                return false;
            }

            this.ClearValuesAndFilter();
            this.MainTable.SetFilter("DOC_ID", docId, "=");
            this.MainTable.SetFilterIn("RC_ID", rcIds,false, ',');

            this.BeginTrans(ref succ);
            if (!this.MainTable.Delete(true))
            {
                this.ThrowError(this.MainTable.ErrInfo);
            }

            return this.CommitTrans(ref succ);
        }
        catch (System.Exception error)
        {
            this.SetErr("Error in cRelaMgr.DeleteRcForDoc: " + error.Message, CESEnum_ErrType.Customed);
            this.RollbackTrans(ref succ);
            return false;
        }
        finally
        {
            this.EndTrans(succ);
        }
    }

    #endregion 表单，工作表，文档关联

    #region 文档与文档关联

    /// <summary>
    /// Mirrors AddRcForDoc with one case and many documents: the matching rows are deleted, then
    /// one row per document id is inserted. Each id goes through int.Parse, so a non-numeric entry
    /// throws, the catch block records it, and the delete is rolled back.
    /// </summary>
    public bool AddDocForRc(string rcId, string docIds)
    {
        bool succ = false;
        try
        {
            this.ClearValuesAndFilter();
            this.MainTable.SetFilterIn("DOC_ID", docIds,false, ',');
            this.MainTable.SetFilter("RC_ID", rcId, "=");

            this.BeginTrans(ref succ);
            if (!this.MainTable.Delete(true))
            {
                this.ThrowError(this.MainTable.ErrInfo);
            }

            if (!string.IsNullOrEmpty(docIds))
            {
                string[] idArr = docIds.Split(',');
                for (int i = 0; i < idArr.Length; i++)
                {
                    this.MainTable.SetFldValue("DOC_ID", int.Parse(idArr[i]), i);
                    this.MainTable.SetFldValue("RC_ID", rcId, i);

                }

                if (!this.MainTable.Add2DB(-1,"DOC_ID,RC_ID",false))
                {
                    this.ThrowError(this.MainTable.ErrInfo);
                }
            }

            return this.CommitTrans(ref succ);
        }
        catch (System.Exception error)
        {
            this.SetErr("Error in cRelaMgr.AddDocForRc: " + error.Message, CESEnum_ErrType.Customed);
            this.RollbackTrans(ref succ);
            return false;
        }
        finally
        {
            this.EndTrans(succ);
        }
    }

    /// <summary>
    /// Only the single rcId is checked, so every document link to that case is either allowed or
    /// refused together.
    /// </summary>
    public bool DeleteDocForRc(string rcId, string docIds)
    {
        bool succ = false;
        try
        {
            if (!this.refuseDelUseAndLock(rcId))
            {
                return false;
            }

            this.ClearValuesAndFilter();
            this.MainTable.SetFilterIn("DOC_ID", docIds,false, ',');
            this.MainTable.SetFilter("RC_ID", rcId, "=");

            this.BeginTrans(ref succ);
            if (!this.MainTable.Delete(true))
            {
                this.ThrowError(this.MainTable.ErrInfo);
            }

            return this.CommitTrans(ref succ);
        }
        catch (System.Exception error)
        {
            this.SetErr("Error in cRelaMgr.DeleteDocForRc: " + error.Message, CESEnum_ErrType.Customed);
            this.RollbackTrans(ref succ);
            return false;
        }
        finally
        {
            this.EndTrans(succ);
        }
    }

    #endregion 文档与文档关联

    #region 关联文档

    /// <summary>
    /// Links docId to each id in docIds, all with the same dependOn value. Existing rows in the
    /// direction docId to id are deleted first, so the call replaces those rows rather than
    /// duplicating them. Rows pointing the other way are left alone.
    /// </summary>
    public bool AddDocForDoc(int docId, string docIds, int dependOn = 0)
    {
        BOTable linkTable = this.SubTable("ES_DMDOC_LINK");
        linkTable.ClearValuesAndFilter();
        bool succ = false;
        try
        {
            linkTable.SetFilter("DOC_ID", docId, "=");
            linkTable.SetFilterIn("LINKTO_DOC_ID", docIds, false,',');

            this.BeginTrans(ref succ);
            if (!linkTable.Delete())
            {
                this.ThrowError(linkTable.ErrInfo);
            }

            if (!string.IsNullOrEmpty(docIds))
            {
                string[] idArr = docIds.Split(',');
                for (int i = 0; i < idArr.Length; i++)
                {
                    linkTable.SetFldValue("DOC_ID", docId, i);
                    linkTable.SetFldValue("LINKTO_DOC_ID", int.Parse(idArr[i]), i);
                    linkTable.SetFldValue("DEPENDON", dependOn, i);
                }

                if (!linkTable.Add2DB())
                {
                    this.ThrowError(linkTable.ErrInfo);
                }
            }

            return this.CommitTrans(ref succ);
        }
        catch (System.Exception error)
        {
            this.SetErr("Error in cRelaMgr.AddDocForDoc: " + error.Message, CESEnum_ErrType.Customed);
            this.RollbackTrans(ref succ);
            return false;
        }
        finally
        {
            this.EndTrans(succ);
        }
    }

    /// <summary>
    /// Removes the links in both directions. For docId 7 and docIds "8,9" the first delete removes
    /// (7,8) and (7,9) and the second removes (8,7) and (9,7).
    /// </summary>
    public bool DeleteDocForDoc(int docId, string docIds)
    {
        BOTable linkTable = this.SubTable("ES_DMDOC_LINK");
        linkTable.ClearValues();
        bool succ = false;
        try
        {
            this.BeginTrans(ref succ);

            // ClearFilter before each delete keeps the second set of conditions from being
            // combined with the first.
            linkTable.ClearFilter();
            linkTable.SetFilter("DOC_ID", docId, "=");
            linkTable.SetFilterIn("LINKTO_DOC_ID", docIds,false, ',');
            if (!linkTable.Delete())
            {
                this.ThrowError(linkTable.ErrInfo);
            }

            linkTable.ClearFilter();
            linkTable.SetFilter("LINKTO_DOC_ID", docId, "=");
            linkTable.SetFilterIn("DOC_ID", docIds, false, ',');
            if (!linkTable.Delete())
            {
                this.ThrowError(linkTable.ErrInfo);
            }


            return this.CommitTrans(ref succ);
        }
        catch (System.Exception error)
        {
            this.SetErr("Error in cRelaMgr.DeleteDocForDoc: " + error.Message, CESEnum_ErrType.Customed);
            this.RollbackTrans(ref succ);
            return false;
        }
        finally
        {
            this.EndTrans(succ);
        }
    }

    #endregion 关联文档

    #region 附属文档

    /// <summary>
    /// Sets DEPENDON to 1 on the existing links from docId to each listed document;
    /// DeleteDependedForDoc sets it back to 0.
    /// </summary>
    public bool setDependedForDoc(int docId, string docIds)
    {
        return setDepended(docId, docIds, 1);
    }

    public bool DeleteDependedForDoc(int docId, string docIds)
    {
        return setDepended(docId, docIds, 0);
    }

    /// <summary>
    /// Changes DEPENDON on rows that already exist, through Update2DB, and inserts nothing. Empty
    /// docIds splits into one empty string, which int.Parse rejects, so the call ends in the catch
    /// block and returns false.
    /// </summary>
    private bool setDepended(int docId, string docIds, int dependOn)
    {
        BOTable linkTable = this.SubTable("ES_DMDOC_LINK");
        linkTable.ClearValuesAndFilter();
        bool succ = false;
        try
        {
            this.BeginTrans(ref succ);
            string[] idArr = docIds.Split(',');
            int relaDocId = 0;
            for (int i = 0; i < idArr.Length; i++)
            {
                relaDocId = int.Parse(idArr[i]);
                // The key columns use the overload that takes the value twice, unlike DEPENDON.
                linkTable.SetFldValue("DOC_ID", docId, docId, i);
                linkTable.SetFldValue("LINKTO_DOC_ID", relaDocId, relaDocId, i);
                linkTable.SetFldValue("DEPENDON", dependOn, i);                
            }

            if (!linkTable.Update2DB())
            {
                this.ThrowError(linkTable.ErrInfo);
            }
            
            return this.CommitTrans(ref succ);
        }
        catch (System.Exception error)
        {
            this.SetErr("Error in cRelaMgr.DeleteDocForDoc: " + error.Message, CESEnum_ErrType.Customed);
            this.RollbackTrans(ref succ);
            return false;
        }
        finally
        {
            this.EndTrans(succ);
        }
    }

    #endregion 附属文档

    #region 删除文档关联


    /// <summary>
    /// 删除相关的所有关联,包括与表单的关联，与文档的关联
    /// </summary>
    /// <param name="docId"></param>
    /// <returns></returns>
    public bool DeleteDocRela(int docId)
    {
        // Removes every relation of docId in one transaction: its case links in the main table,
        // then sub-table rows where it is the source, then rows where it is the target.
        this.ClearValuesAndFilter();
        bool succ = false;
        try
        {
            this.BeginTrans(ref succ);

            //与表单的关联
            this.MainTable.SetFilter("DOC_ID", docId, "=");
            this.MainTable.Delete(true);

            this.ClearValuesAndFilter();
            BOTable linkTable = this.SubTable("ES_DMDOC_LINK");
            linkTable.SetFilter("DOC_ID", docId, "=");
            linkTable.Delete();

            this.ClearValuesAndFilter();
            linkTable.SetFilter("LINKTO_DOC_ID", docId, "=");
            linkTable.Delete();

            this.CommitTrans(ref succ);
            return true;
        }
        catch (System.Exception error)
        {
            this.SetErr("Error in cRelaMgr.DeleteDocRela: " + error.Message, CESEnum_ErrType.Customed);
            this.RollbackTrans(ref succ);
            return false;
        }
        finally
        {
            this.EndTrans(succ);
        }
    }

    #endregion 删除文档关联
}

#region 关联表单生成日志

/// <summary>
/// A log row whose PrtId carries the primary-key attribute and whose PrtTime carries the Updating
/// special property. Loading it from the database only marks it as existing.
/// </summary>
public class cCasePrtLog : BOItem
{
    #region properties
    [ESPrimaryKey(true, true)]
    public int PrtId;

    [SpecialProperty(Enum_DateType.Updating)]
    public System.DateTime PrtTime;

    public string RcId = "";

    public string Computer = "";
    public string Ip = "";
    public int PrtUId;
    public int TId;
    public string WiId = "";
    public string TName = "";
    public string UserName = "";
    public string Client = "";

    internal override void RefreshByDB_()
    {
        this.ExistsInDB = true;
    }
    #endregion properties
}

public class cCasePrtLogs : BOList<cCasePrtLog>
{
}

#endregion 关联表单生成日志

#region 找关联表单

/// <summary>
/// A report case as read for a document. Id can be set only inside the assembly, and Id_0 holds the
/// Id as last loaded, which RefreshByDB_ resets.
/// </summary>
public class cRepCase : BOItem
{
    #region properties
    [ESPrimaryKey(true, false)]
    public string Id { get;internal set; }
    public string Id_0 { get; internal set; }
    public string RtId = "";    
    public string Desc = "";
    public CESType_Operator Filler = new CESType_Operator();
    public CESType_Operator LstFiller = new CESType_Operator();
    public string OpenByName = "";
    public int OpenById;
    public int OpenMode;
    public DateTime FillDate = new DateTime();
    public DateTime LstFillDate = new DateTime();
    public string FillUser = "";
    public string RtName = "";
    public string WiId = "";
    internal string PlanItemId = "";
   
	public bool Opened;
    public int State;
    public bool Locked;
    public bool LockedDelete;
    internal int LockedByUser,lockedTime;

    internal override void RefreshByDB_()
    {
        this.ExistsInDB = true;
        this.Id_0 = this.Id;
    }
    #endregion properties
}

#endregion 找关联表单

public class cRepCases : BOList<cRepCase>
{
    /// <summary>
    /// Each case is stored under its Id as key, so GetRcForDoc builds a list keyed by rc_Id.
    /// </summary>
    public void Add(cRepCase item)
    {
        this.Add(item.Id, item);
    }
}
