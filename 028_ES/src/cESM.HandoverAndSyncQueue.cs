/*
 * Moves one user's work on one report template to another user inside a single database
 * transaction, reads a user's designer permissions into XML, looks up pending work items for
 * notices and for opening, and writes sync queue entries and queue-driven case saves. HandoverJob
 * first records what the old user held in the handover tables and only then rewrites owners and
 * to-do rows, so those records keep the state from before the handover. Several statements branch
 * on the database type where the SQL dialects differ. InsertSyncQueue caches sync settings per
 * database key in syncSettings. SaveQueueData loads a case into the local database through
 * PrepareQueueData and then saves it with CaseSave under one generated id.
 */
using System;
using CLDBCommon;
using ClESRule;
using System.Xml;
using Newtonsoft.Json;

public partial class cESM : BaseDBOperator
{
    /// <summary>
    /// Holds the statement text HandoverJob builds; it is passed by ref to ExecSql and is fully
    /// rebuilt before each following statement.
    /// </summary>
    private string SQLString = "";
    #region 工作移交相关代码

    /// <summary>
    /// 工作移交
    /// </summary>
    /// <param name="rtId">所属表编码</param>
    /// <param name="fromUserId">原承办人</param>
    /// <param name="toUserId">接受人</param>
    /// <returns>成功返回true，否则返回false</returns>
    public bool HandoverJob(string rtId, int fromUserId, int toUserId)
    {
        ClearErr();
        // Both users are fetched in one call with a comma-joined id list, e.g. ids 7 and 12 give
        // "7,12".
        ESUserRepo repo = new ESUserRepo();
        repo.Connect(m_oDba);
        ESUsers users = repo.GetUserInfos(fromUserId + "," + toUserId);
        // Fewer than two users ends the method with false and without setting an error, e.g. when
        // either id has no user record; no transaction has been started at this point.
        if (users.Count < 2)
        {
            return false;
        }
        // ItemById picks each user by id, so the order of the returned users does not matter.
        ESUser fromUser = users.ItemById(fromUserId);
        ESUser toUser = users.ItemById(toUserId);

        // BeginTrans sets this flag, and the finally block passes it to EndTrans on every path out
        // of the try, including exceptions.
        bool oTrans = false;
        try
        {
            // One new handover id is drawn before the transaction starts; it is the shared key of
            // the ES_HandoverJob, ES_HandoverRc and ES_handoverWi rows written below.
            int hId = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdHandOverId, 1);
            SQLString = "";
            cESParams oESParams = new cESParams();
            BeginTrans(ref oTrans);
            //移交记录：ES_HandoverJob
            SQLString = "insert into ES_HandoverJob(hId,fromUserId,fromUserName,toUserId,toUserName,rtId,hTime) values(?,?,?,?,?,?,getdate())";
            // GSDB and MySQL get now() in place of getdate() for the handover time.
            if (m_oDba.DBMSType == DBMSTypes.GSDB || m_oDba.DBMSType == DBMSTypes.MySQL)
            {
                SQLString = SQLString.Replace("getdate()", "now()");
            }
            // The ? placeholders are filled in the order the parameters are added; the names are
            // only labels, e.g. fillUserOld below appears nowhere in its SQL, so keep the SetCol
            // order matching the placeholder order.
            oESParams.Clear();
            DBHelper.SetCol(ref oESParams, "hId", hId, ESDataTypes.ftSmallint, false, null, false, -1);
            DBHelper.SetCol(ref oESParams, "fromUserId", fromUserId, ESDataTypes.ftSmallint, false, null, false, -1);
            DBHelper.SetCol(ref oESParams, "fromUserName", fromUser.Name, ESDataTypes.ftVarChar, false, null, false, -1);
            DBHelper.SetCol(ref oESParams, "toUserId", toUserId, ESDataTypes.ftSmallint, false, null, false, -1);
            DBHelper.SetCol(ref oESParams, "toUserName", toUser.Name, ESDataTypes.ftVarChar, false, null, false, -1);
            DBHelper.SetCol(ref oESParams, "rtId", rtId, ESDataTypes.ftVarChar, false, null, false, -1);
            m_oDba.ExecSql(ref SQLString, oESParams);
            //工作移交记录相关的报表：ES_HandoverRc
            SQLString = " insert into ES_HandoverRc ( hid , rcId ) ";
            SQLString += " select ? , rcId from ES_repCase where rtId = ? and ( fillUser = ? or lstFiller = ? ) ";
            oESParams.Clear();
            DBHelper.SetCol(ref oESParams, "hId", hId, ESDataTypes.ftSmallint, false, null, false, -1);
            DBHelper.SetCol(ref oESParams, "rtId", rtId, ESDataTypes.ftVarChar, false, null, false, -1);
            DBHelper.SetCol(ref oESParams, "fillUser", fromUserId, ESDataTypes.ftSmallint, false, null, false, -1);
            DBHelper.SetCol(ref oESParams, "lstFiller", fromUserId, ESDataTypes.ftSmallint, false, null, false, -1);
            m_oDba.ExecSql(ref SQLString, oESParams);
            //更新表 ES_RepCase 的 创建人和最后填报人
            SQLString = " Update ES_RepCase ";
            SQLString += " set fillUser = ?, fillUserName = ?, fillDept = ?, fillDeptName = ? ";
            SQLString += " where rtId = ? and fillUser = ? ";
            oESParams.Clear();
            DBHelper.SetCol(ref oESParams, "fillUser", toUserId, ESDataTypes.ftSmallint, false, null, false, -1);
            DBHelper.SetCol(ref oESParams, "fillUserName", toUser.Name, ESDataTypes.ftVarChar, false, null, false, -1);
            DBHelper.SetCol(ref oESParams, "fillDept", toUser.DeptId, ESDataTypes.ftSmallint, false, null, false, -1);
            DBHelper.SetCol(ref oESParams, "fillDeptName", toUser.DeptName, ESDataTypes.ftVarChar, false, null, false, -1);
            DBHelper.SetCol(ref oESParams, "rtId", rtId, ESDataTypes.ftVarChar, false, null, false, -1);
            DBHelper.SetCol(ref oESParams, "fillUserOld", fromUserId, ESDataTypes.ftSmallint, false, null, false, -1);
            m_oDba.ExecSql(ref SQLString, oESParams);

            SQLString = " Update ES_RepCase ";
            SQLString += " set lstFiller = ?, lstFillerName = ? ";
            SQLString += " where rtId = ? and lstfiller = ? ";
            oESParams.Clear();
            DBHelper.SetCol(ref oESParams, "lstFiller", toUserId, ESDataTypes.ftSmallint, false, null, false, -1);
            DBHelper.SetCol(ref oESParams, "lstFillerName", toUser.Name, ESDataTypes.ftVarChar, false, null, false, -1);
            DBHelper.SetCol(ref oESParams, "rtId", rtId, ESDataTypes.ftVarChar, false, null, false, -1);
            DBHelper.SetCol(ref oESParams, "lstfillerOld", fromUserId, ESDataTypes.ftSmallint, false, null, false, -1);
            m_oDba.ExecSql(ref SQLString, oESParams);

            //添加工作项移交记录表
            SQLString = "insert into ES_handoverWi ( HId , wiId , creBy , comBy , todo )";
            SQLString += string.Format(" select ?,w.wiId,w.creBy,w.comBy,{0}(t.userId,0)", SqlHelper.IsNullFunc(this.m_oDba.DBMSType));
            SQLString += " from ES_WorkItem w";
            SQLString += " inner join ES_RepCase r on r.rtId = ? and w.rcId = r.rcId";
            SQLString += " left join ES_Witodo t on t.wiId = w.wiId and t.userId = ?";
            SQLString += " where w.creBy = ? or w.comBy = ?";
            oESParams.Clear();
            DBHelper.SetCol(ref oESParams, "hId", hId, ESDataTypes.ftSmallint, false, null, false, -1);
            DBHelper.SetCol(ref oESParams, "rtId", rtId, ESDataTypes.ftVarChar, false, null, false, -1);
            DBHelper.SetCol(ref oESParams, "userId", fromUserId, ESDataTypes.ftSmallint, false, null, false, -1);
            DBHelper.SetCol(ref oESParams, "creBy", fromUserId, ESDataTypes.ftSmallint, false, null, false, -1);
            DBHelper.SetCol(ref oESParams, "comBy", fromUserId, ESDataTypes.ftSmallint, false, null, false, -1);
            m_oDba.ExecSql(ref SQLString, oESParams);
            //更新工作项的创建人及办理人
            if (m_oDba.DBMSType != DBMSTypes.SQLServer)
            {
                SQLString = " Update ES_workitem w ";
                SQLString += " set w.creBy = ?, w.crebyName = ? ";
                SQLString += " from es_repcase r where w.rcid = r.rcid and r.rtId = ? and w.creBy = ? ";
            }
            else
            {
                SQLString = " Update w ";
                SQLString += " set w.creBy = ?, w.crebyName = ? ";
                SQLString += " from ES_workitem w , es_repcase r where w.rcid = r.rcid and r.rtId = ? and w.creBy = ? ";
            }
            oESParams.Clear();
            DBHelper.SetCol(ref oESParams, "creBy", toUserId, ESDataTypes.ftSmallint, false, null, false, -1);
            DBHelper.SetCol(ref oESParams, "crebyName", toUser.Name, ESDataTypes.ftVarChar, false, null, false, -1);
            DBHelper.SetCol(ref oESParams, "rtId", rtId, ESDataTypes.ftVarChar, false, null, false, -1);
            DBHelper.SetCol(ref oESParams, "creByOld", fromUserId, ESDataTypes.ftSmallint, false, null, false, -1);

            m_oDba.ExecSql(ref SQLString, oESParams);

            if (m_oDba.DBMSType != DBMSTypes.SQLServer)
            {
                SQLString = " Update ES_workitem w ";
                SQLString += " set w.comBy = ?, w.combyName = ? ";
                SQLString += " from es_repcase r where w.rcid = r.rcid and r.rtId = ? and w.comBy = ? ";
            }
            else
            {
                SQLString = " Update w ";
                SQLString += " set w.comBy = ?, w.combyName = ? ";
                SQLString += " from ES_workitem w , es_repcase r where w.rcid = r.rcid and r.rtId = ? and w.comBy = ? ";
            }
            oESParams.Clear();
            DBHelper.SetCol(ref oESParams, "comBy", toUserId, ESDataTypes.ftSmallint, false, null, false, -1);
            DBHelper.SetCol(ref oESParams, "combyName", toUser.Name, ESDataTypes.ftVarChar, false, null, false, -1);
            DBHelper.SetCol(ref oESParams, "rtId", rtId, ESDataTypes.ftVarChar, false, null, false, -1);
            DBHelper.SetCol(ref oESParams, "comByOld", fromUserId, ESDataTypes.ftSmallint, false, null, false, -1);
            m_oDba.ExecSql(ref SQLString, oESParams);
            //删除原办理人的待办数据
            SQLString = "delete {0} from es_witodo d where d.userId = ? and exists (select 1 from  ( select d.wiId from es_witodo d , es_workitem w ,es_repcase r where d.wiid = w.wiid and w.rcid = r.rcid and r.rtId = ? and d.userId = ? ) a";
            SQLString += " where d.wiId = a.wiId)";
            // {0} becomes "d" on SQL Server, giving "delete d from es_witodo d ...", and is empty
            // for other databases.
            SQLString = string.Format(SQLString, m_oDba.DBMSType == DBMSTypes.SQLServer ? "d" : "");
            oESParams.Clear();
            DBHelper.SetCol(ref oESParams, "userIdOld", fromUserId, ESDataTypes.ftSmallint, false, null, false, -1);
            DBHelper.SetCol(ref oESParams, "rtId", rtId, ESDataTypes.ftVarChar, false, null, false, -1);
            DBHelper.SetCol(ref oESParams, "userIdNew", toUserId, ESDataTypes.ftSmallint, false, null, false, -1);
            m_oDba.ExecSql(ref SQLString, oESParams);
            //更改待办详细数据
            if (m_oDba.DBMSType != DBMSTypes.SQLServer)
            {
                SQLString = " Update ES_wiToDo d ";
                SQLString += " set d.userId = ? ";
                SQLString += " from ES_workitem w , es_repcase r  where d.wiid = w.wiid and w.rcid = r.rcid and r.rtId = ? and d.userId = ? ";
            }
            else
            {
                SQLString = " Update d ";
                SQLString += " set d.userId = ? ";
                SQLString += " from ES_wiToDo d , ES_workitem w , es_repcase r  where d.wiid = w.wiid and w.rcid = r.rcid and r.rtId = ? and d.userId = ? ";
            }
            oESParams.Clear();
            DBHelper.SetCol(ref oESParams, "userIdNew", toUserId, ESDataTypes.ftSmallint, false, null, false, -1);
            DBHelper.SetCol(ref oESParams, "rtId", rtId, ESDataTypes.ftVarChar, false, null, false, -1);
            DBHelper.SetCol(ref oESParams, "userIdOld", fromUserId, ESDataTypes.ftSmallint, false, null, false, -1);
            m_oDba.ExecSql(ref SQLString, oESParams);
            //删除原办理人的已办数据
            SQLString = "delete {0} from ES_wiToDo_Done d where d.userId = ? and exists (select 1 from  ( select d.wiId from ES_wiToDo_Done d , es_workitem w ,es_repcase r where d.wiid = w.wiid and w.rcid = r.rcid and r.rtId = ? and d.userId = ? ) a";
            SQLString += " where d.wiId = a.wiId)";
            SQLString = string.Format(SQLString, m_oDba.DBMSType == DBMSTypes.SQLServer ? "d" : "");
            oESParams.Clear();
            DBHelper.SetCol(ref oESParams, "userIdOld", fromUserId, ESDataTypes.ftSmallint, false, null, false, -1);
            DBHelper.SetCol(ref oESParams, "rtId", rtId, ESDataTypes.ftVarChar, false, null, false, -1);
            DBHelper.SetCol(ref oESParams, "userIdNew", toUserId, ESDataTypes.ftSmallint, false, null, false, -1);
            m_oDba.ExecSql(ref SQLString, oESParams);
            //更改已办详细数据
            if (m_oDba.DBMSType != DBMSTypes.SQLServer)
            {
                SQLString = " Update ES_wiToDo_Done d ";
                SQLString += " set d.userId = ? ";
                SQLString += " from ES_workitem w , es_repcase r  where d.wiid = w.wiid and w.rcid = r.rcid and r.rtId = ? and d.userId = ? ";
            }
            else
            {
                SQLString = " Update d ";
                SQLString += " set d.userId = ? ";
                SQLString += " from ES_wiToDo_Done d , ES_workitem w , es_repcase r  where d.wiid = w.wiid and w.rcid = r.rcid and r.rtId = ? and d.userId = ? ";
            }
            oESParams.Clear();
            DBHelper.SetCol(ref oESParams, "userIdNew", toUserId, ESDataTypes.ftSmallint, false, null, false, -1);
            DBHelper.SetCol(ref oESParams, "rtId", rtId, ESDataTypes.ftVarChar, false, null, false, -1);
            DBHelper.SetCol(ref oESParams, "userIdOld", fromUserId, ESDataTypes.ftSmallint, false, null, false, -1);
            m_oDba.ExecSql(ref SQLString, oESParams);
            //写日志
            DBHelper.LogAction(this.m_oDba, m_oConnState, ResourceExternal.LoadResString("R53170", "工作移交"), GetErrMsg(53171, fromUser.Name, toUser.Name), rtId, "", "", CESEnum_LogType.UserOperation);
            // The method's result is the commit result, so a failed commit returns false even
            // though every statement ran.
            bool lvRet = CommitTrans(ref oTrans);
            return lvRet;
        }
        catch (Exception e)
        {
            // Any failing statement lands here: the error is recorded and false returned, and
            // EndTrans in finally still runs with the flag.
            SetErr("Error in cESM.HandoverJob: " + e.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(oTrans);
        }
    }

    /// <summary>
    /// 设计器工作移交
    /// </summary>
    /// <param name="fromUserId">原承办人</param>
    /// <param name="toUserId">承办人</param>
    /// <param name="bCopy">是否为复制迁移权限</param>
    /// <param name="selectIds">选择的要移交、复制的资源id列表，逗号分割</param>
    public bool HandOverDesign(int fromUserId, int toUserId, bool bCopy = false, string selectIds = "")
    {
        ClearErr();
        // Delegates the whole designer handover or copy to cACMgr on this connection state and
        // copies its error text when it reports failure.
        cACMgr oACMgr = new cACMgr();
        oACMgr.Connect(m_oConnState, "", "", "");
        bool bRet = oACMgr.HandOverDesign(fromUserId, toUserId, bCopy, selectIds);
        if (!bRet)
        {
            SetErr(oACMgr.ErrInfo);
        }

        return bRet;
    }

    /// <summary>
    /// 取得设计器用户的权限信息
    /// 输出的xml格式为
    /// &lt;itms&gt;
    /// &lt;tmp Id="" name="" cre="" dgn="" qry="" rewrite="" map="" /&gt;
    /// &lt;word Id="" name="" cre="" dgn="" /&gt;
    /// &lt;std Id="" name="" cre="" /&gt;
    /// &lt;dd Id="" name="" cre="" /&gt;
    /// &lt;dt Id="" name="" cre="" qry="" rewrite="" map="" /&gt;
    /// &lt;qry Id="" name="" cre="" dgn="" /&gt;
    /// &lt;/itms&gt;
    /// </summary>
    /// <param name="userId"></param>
    /// <returns></returns>
    public string GetDesignAcl(int userId)
    {
        // The itms element is never added to xmlDoc; its OuterXml is returned directly. Each query
        // below appends one child element per result row.
        XmlDocument xmlDoc = new XmlDocument();
        XmlElement itemsEle = xmlDoc.CreateElement("itms");
        ClearErr();
        string strSql = "";
        cESParams oESParams = new cESParams();
        IESRecordset oRecordset = null;
        try
        {
            XmlElement itemEle = null;
            // 表格权限
            DBHelper.SetCol(ref oESParams, "userId", userId, ESDataTypes.ftSmallint, false, null, false, -1);
            // The first branch lists templates where the user has an ACL row. The second lists
            // templates the user created that have no ACL row for their creator, with one row per
            // ACL entry, so the permission flags there come from other users' rows. UNION drops
            // only fully identical rows, so one template can yield several elements.
            strSql = @" select t.rtId , t.rtname , t.creuid , a.userId, a.Dgn , a.Qry , a.Rewrite , a.Map from es_tmp t , ES_DesignAcl a "
                + " Where t.objId = a.objId And a.userId = ? "
                + " Union select t.rtId , t.rtname , t.creuid , a.userId, a.Dgn , a.Qry , a.Rewrite , a.Map from es_tmp t , ES_DesignAcl a "
                + " Where t.objId = a.objId And t.objId not in (select t.objId from ES_Tmp t, ES_DesignAcl a where t.objId = a.objId and a.userid=t.creuid) "
                + " And t.CreUId = ? ";
            oESParams.Clear();
            DBHelper.SetCol(ref oESParams, "userId", userId, ESDataTypes.ftSmallint, false, null, false, -1);
            DBHelper.SetCol(ref oESParams, "userId1", userId, ESDataTypes.ftSmallint, false, null, false, -1);
            oRecordset = this.m_oDba.ExecQuery(strSql, oESParams);
            while (!oRecordset.eof)
            {
                itemEle = xmlDoc.CreateElement("tmp");
                itemsEle.AppendChild(itemEle);
                itemEle.SetAttribute("Id", oRecordset.get_fieldsText("rtId", ""));
                itemEle.SetAttribute("name", oRecordset.get_fieldsText("rtName", ""));
                // cre is "1" only when the template's creator is this user, e.g. creUid 5 and
                // userId 5.
                itemEle.SetAttribute("cre", oRecordset.get_fieldsInt("creUid", 0) == userId ? "1" : "0");
                itemEle.SetAttribute("dgn", oRecordset.get_fieldsInt("dgn", 0).ToString());
                itemEle.SetAttribute("qry", oRecordset.get_fieldsInt("qry", 0).ToString());
                itemEle.SetAttribute("rewrite", oRecordset.get_fieldsInt("rewrite", 0).ToString());
                itemEle.SetAttribute("map", oRecordset.get_fieldsInt("map", 0).ToString());

                oRecordset.MoveNext();
            }
            // 套打权限
            strSql = @" select t.rtId , t.rtname , t.creuid , a.userId, a.Dgn , a.Qry , a.Rewrite , a.Map from es_tmpWord t , ES_DesignAcl a "
                + " Where t.objId = a.objId And a.userId = ? ";
            oESParams.Clear();
            DBHelper.SetCol(ref oESParams, "userId", userId, ESDataTypes.ftSmallint, false, null, false, -1);
            oRecordset = this.m_oDba.ExecQuery(strSql, oESParams);
            while (!oRecordset.eof)
            {
                itemEle = xmlDoc.CreateElement("word");
                itemsEle.AppendChild(itemEle);
                itemEle.SetAttribute("Id", oRecordset.get_fieldsText("rtId", ""));
                itemEle.SetAttribute("name", oRecordset.get_fieldsText("rtName", ""));
                itemEle.SetAttribute("cre", oRecordset.get_fieldsInt("creUid", 0) == userId ? "1" : "0");
                itemEle.SetAttribute("dgn", oRecordset.get_fieldsInt("dgn", 0).ToString());
                oRecordset.MoveNext();
            }
            // 人员选择器
            strSql = " select stdId , stdname from ES_FillStd where stdType <> 6 and creUid = ? ";
            oESParams.Clear();
            DBHelper.SetCol(ref oESParams, "userId", userId, ESDataTypes.ftSmallint, false, null, false, -1);
            oRecordset = this.m_oDba.ExecQuery(strSql, oESParams);
            while (!oRecordset.eof)
            {
                itemEle = xmlDoc.CreateElement("std");
                itemsEle.AppendChild(itemEle);
                itemEle.SetAttribute("Id", oRecordset.get_fields("stdId").ToString());
                itemEle.SetAttribute("name", oRecordset.get_fieldsText("stdname", ""));
                itemEle.SetAttribute("cre", "1");
                oRecordset.MoveNext();
            }
            // 数据字典
            strSql = " select domainId, domainname from ES_DataDomain where creUid = ? ";
            oESParams.Clear();
            DBHelper.SetCol(ref oESParams, "userId", userId, ESDataTypes.ftSmallint, false, null, false, -1);
            oRecordset = this.m_oDba.ExecQuery(strSql, oESParams);
            while (!oRecordset.eof)
            {
                itemEle = xmlDoc.CreateElement("dd");
                itemsEle.AppendChild(itemEle);
                itemEle.SetAttribute("Id", oRecordset.get_fields("domainId").ToString());
                itemEle.SetAttribute("name", oRecordset.get_fieldsText("domainname", ""));
                itemEle.SetAttribute("cre", "1");
                oRecordset.MoveNext();
            }
            // 数据表
            strSql = " select t.dtId , t.dtname , t.creuid , a.Qry , a.Rewrite , a.Map from ES_DataTable t , ES_DtDesignAcl a "
                + " Where t.dtId = a.dtId And a.userId = ? "
                + " Union "
                + " select t.dtId , t.dtname , t.creuid , a.Qry , a.Rewrite , a.Map from ES_DataTable t , ES_DtDesignAcl a "
                + " Where t.dtId = a.dtId And a.userId <> t.CreUId"
                + " And t.CreUId = ? ";
            oESParams.Clear();
            DBHelper.SetCol(ref oESParams, "userId", userId, ESDataTypes.ftSmallint, false, null, false, -1);
            DBHelper.SetCol(ref oESParams, "userId1", userId, ESDataTypes.ftSmallint, false, null, false, -1);
            oRecordset = this.m_oDba.ExecQuery(strSql, oESParams);
            while (!oRecordset.eof)
            {
                itemEle = xmlDoc.CreateElement("dt");
                itemsEle.AppendChild(itemEle);
                itemEle.SetAttribute("Id", oRecordset.get_fields("dtId").ToString());
                itemEle.SetAttribute("name", oRecordset.get_fieldsText("dtname", ""));
                itemEle.SetAttribute("cre", oRecordset.get_fieldsInt("creUid", 0) == userId ? "1" : "0");
                itemEle.SetAttribute("qry", oRecordset.get_fieldsInt("qry", 0).ToString());
                itemEle.SetAttribute("rewrite", oRecordset.get_fieldsInt("rewrite", 0).ToString());
                itemEle.SetAttribute("map", oRecordset.get_fieldsInt("map", 0).ToString());
                oRecordset.MoveNext();
            }
            // 数据查询条件
            strSql = " select t.stdId , t.stdname , t.creuid , a.Dgn from ES_FillStd t , ES_DesignAcl a ,ES_StdQry q"
                + " Where t.stdtype = 6 and t.stdId = q.stdId And q.objId = a.objId And a.userId = ? "
                + " Union "
                + " select t.stdId , t.stdname , t.creuid , a.Dgn from ES_FillStd t , ES_DesignAcl a ,ES_StdQry q"
                + " Where t.stdtype = 6 and t.stdId = q.stdId And q.objId = a.objId And a.userId <> t.CreUId"
                + " And t.CreUId = ? ";
            oESParams.Clear();
            DBHelper.SetCol(ref oESParams, "userId", userId, ESDataTypes.ftSmallint, false, null, false, -1);
            DBHelper.SetCol(ref oESParams, "userId1", userId, ESDataTypes.ftSmallint, false, null, false, -1);
            oRecordset = this.m_oDba.ExecQuery(strSql, oESParams);
            while (!oRecordset.eof)
            {
                itemEle = xmlDoc.CreateElement("qry");
                itemsEle.AppendChild(itemEle);
                itemEle.SetAttribute("Id", oRecordset.get_fields("stdId").ToString());
                itemEle.SetAttribute("name", oRecordset.get_fieldsText("stdname", ""));
                itemEle.SetAttribute("cre", oRecordset.get_fieldsInt("creUid", 0) == userId ? "1" : "0");
                itemEle.SetAttribute("dgn", oRecordset.get_fieldsInt("dgn", 0).ToString());
                oRecordset.MoveNext();
            }

            return itemsEle.OuterXml;
        }
        catch (Exception e)
        {
            // On any failure the error is set and an empty string returned instead of partial XML.
            SetErr("Error in cESM.GetDesignAcl: " + e.Message, CESEnum_ErrType.Customed);
            return "";
        }
        finally
        {
            if (oRecordset != null)
                oRecordset.Dispose();
        }
    }

    #endregion
    /// <summary>
    /// 取得消息数
    /// </summary>
    /// <param name="userId">用户编号</param>
    /// <param name="lastTime">最近获取消息的时间</param>
    /// <param name="notes"></param>
    /// <returns></returns>
    public int GetCurrentMsgNum(int userId, DateTime lastTime, ref string notes)
    {
        try
        {
            string strSql = "";
            // 编辑状态工作项、办理中，权限控制
            strSql = "select a.tName,a.wiDesc,a.creByName " //可以获取标题内容
                + " from ES_v_WiList a"
                + " where a.state = ? and a.DelFlag = ? and a.wiType <= ?"
                + " and exists (select 1 from es_witodo b where a.wiId = b.wiId and b.userId = ?)"
                + " and a.creDate>?"
                + " order by a.credate desc ";
            cESParams pms = new cESParams();
            pms.SetInt(0, "state", 0, false, null);
            pms.SetInt(1, "DelFlag", 0, false, null);
            pms.SetInt(2, "wiType", 2, false, null);// 取办理中和暂停办理
            pms.SetInt(3, "userId", userId, false, null);
            pms.SetDate(4, "creDate", lastTime, false, null);
            IESRecordset rs = dba.ExecQuery(strSql, pms);
            string creByName = "";//创建人
            string wiDesc = "";//描述
            // Each row becomes one line: the creator name in brackets, then the description, or
            // the template name when the description is empty. Example: creator "Admin", empty
            // description, template name "Monthly report" gives "[Admin] Monthly report"; with no
            // creator name it gives just "Monthly report".
            while (!rs.eof)
            {
                creByName = "";
                if (!string.IsNullOrEmpty(rs.get_fieldsText("creByName")))
                {
                    creByName = "[" + rs.get_fieldsText("creByName", "") + "] ";
                }
                wiDesc = rs.get_fieldsText("wiDesc", "");
                if (!string.IsNullOrEmpty(wiDesc))
                {
                    creByName += wiDesc;
                }
                else
                {
                    creByName += rs.get_fieldsText("tName", "");
                }
                // notes is not cleared first, so lines are added to whatever the caller passed in,
                // separated by Environment.NewLine.
                Pubfunc.f_appItemToList(creByName, ref notes, Environment.NewLine);
                rs.MoveNext();
            }
            // The returned count is the recordset's row count, not a count of lines added to
            // notes.
            return rs.rowCount;
        }
        catch (Exception e)
        {
            // On failure the error is recorded and 0 is returned; notes may already hold the lines
            // added before the failure.
            SetErr(e);
            return 0;
        }
    }
    /// <summary>
    /// 打开办理中的工作项
    /// </summary>
    /// <param name="wiId">工作项编码</param>
    /// <param name="userId">用户编码</param>
    /// <returns></returns>
    public string GetToDoInfo(string wiId, int userId)
    {
        try
        {
            string strSql = "";
            // 编辑状态工作项、办理中，权限控制
            strSql = string.Format("select a.rcId,a.wiId,a.tId,a.RtId,(select {1}(max(CanWatchWfProc),0) from ES_v_TmpAclUser where rtId = a.RtId and userId='{0}') As CanWatchWfProc", userId.ToString(), SqlHelper.IsNullFunc(dba.DBMSType));
            strSql += " from ES_v_WiList a";
            strSql += " where a.state = ? and a.DelFlag = ? and a.wiType <= ?";
            strSql += " and exists (select 1 from es_witodo b where a.wiId = b.wiId and b.userId = ?)";
            strSql += " and a.wiId = ?";
            // The same state, deletion, type and to-do checks as GetCurrentMsgNum, narrowed to one
            // work item id.
            cESParams pms = new cESParams();
            pms.SetInt(0, "state", 0, false, null);
            pms.SetInt(1, "DelFlag", 0, false, null);
            pms.SetInt(2, "wiType", 2, false, null);// 取办理中和暂停办理
            pms.SetInt(3, "userId", userId, false, null);
            pms.SetText(4, "wiId", wiId, false, false, null);
            IESRecordset rs = dba.ExecQuery(strSql, pms);
            // An empty string means the item is not open for this user or does not exist.
            if (rs.eof)
            {
                return "";
            }
            // Joins five fields with underscores in fixed order. Example: rcId "R1", wiId "W9",
            // CanWatchWfProc 1, tId 3, RtId "T2" give "R1_W9_1_3_T2".
            return string.Format("{0}_{1}_{2}_{3}_{4}", rs.get_fieldsText("rcId"), rs.get_fieldsText("wiId"), rs.get_fieldsInt("CanWatchWfProc", 0).ToString(),rs.get_fieldsInt("tId", 0).ToString(), rs.get_fieldsText("RtId"));
        }
        catch (Exception e)
        {
            SetErr(e);
            return "";
        }
    }

    /// <summary>
    /// 是否使用新版本的表单保存
    /// </summary>
    /// <param name="rtId"></param>
    /// <param name="wftId"></param>
    /// <param name="errMsg"></param>
    /// <returns></returns>
    public bool UseNewVersionOfSaveForm(string rtId, int wftId, ref string errMsg)
    {
        // Clears errMsg and returns true for any template and workflow id.
        errMsg = "";
        return true;
    }

    /// <summary>
    /// 刷新表格及其数据表
    /// </summary>
    /// <param name="rtId"></param>
    /// <param name="checkVersion"></param>
    public void RefreshTmp(string rtId, bool checkVersion = false)
    {
        // Refreshes the template table first, then rebuilds the big temp table for each table the
        // local repository returns for rtId.
        refreshTmpTable(rtId, checkVersion);
        ESRtTableRepo repo = new ESRtTableRepo();
        ESRtTables tables = repo.GetAll_Local(rtId, localDba, CESEnum_TabStyle.unknown, false, false, false);
        // A null table list is raised with the repository's error text.
        if (tables == null)
        {
            ThrowError(repo.ErrInfo);
        }
        foreach (ESRtTable table in tables)
        {
            repo.Create_BigTempTable_(table, localDba);
        }
    }

    /// <summary>
    /// 按同步设置写入同步队列
    /// </summary>
    private void InsertSyncQueue(CESEnum_SyncQueueOp op, string db, string rtId, string rcId = "", string wiId = "", string backData = "", string nextWfts = "", bool undoNext = false, int wftId = 0, string ruleParam = "")
    {
        // Returns without queuing when sync is off for the database connection or
        // NeedInsertSyncQueue is false.
        if (!DBHelper.IsUseSync(dba))
        {
            return;
        }
        if (!NeedInsertSyncQueue)
        {
            return;
        }
        // Settings are cached per database key in syncSettings; only a cache miss queries the
        // repository, and a repository error is raised.
        ESSyncSetting setting = syncSettings.Item(db);
        if (setting == null)
        {
            setting = syncSettingRepo.GetOne(db);
            if (syncSettingRepo.ErrNumber != 0)
            {
                ThrowError(syncSettingRepo.ErrInfo);
            }
            // No setting for this database key means nothing is queued, and nothing is cached, so
            // the next call queries again.
            if (setting == null)
            {
                return;
            }
            syncSettings.Add(db, setting, setting.SyncId);
        }
        if (!setting.UseSync)
        {
            return;
        }
        // A publisher with no subscriber servers has nowhere to send the change.
        if (setting.SyncRole == CESEnum_SyncRole.Publisher && setting.SubServers.Count == 0)
        {
            return;
        }
        ESSyncQueues queues = new ESSyncQueues();
        ESSyncQueue queue;
        string condition;
        int subServerId;
        int count = 0;
        IESRecordset rs = null;
        cRuleAgent agent = new cRuleAgent();
        agent.Connect(st, "", m_sLocalDbKey);
        // A publisher writes one queue row per subscriber server, while any other role writes a
        // single row with SubServerId 0.
        int serverCount = 1;
        if (setting.SyncRole == CESEnum_SyncRole.Publisher)
        {
            serverCount = setting.SubServers.Count;
        }
        for (int i = 0; i < serverCount; i++)
        {
            if (setting.SyncRole == CESEnum_SyncRole.Publisher)
            {
                subServerId = setting.SubServers.Item(i).SubServerId;
            }
            else
            {
                subServerId = 0;
            }
            condition = "";
            // CheckDirection decides whether this template syncs toward this server and may return
            // a condition that must also hold for the case.
            if (!setting.CheckDirection(rtId, subServerId, ref condition))
            {
                continue;
            }
            if (!string.IsNullOrEmpty(condition))
            {
                // The condition is evaluated by the rule agent against this case; an empty result
                // or a first value of 0 or less skips this server, and a null result is raised as
                // an error.
                agent.InitForApp(rtId, 1, rcId, ruleParam, "", null, null, true);
                rs = agent.ApplySimple(condition, ref count, 0, 1, "", "", "", "", false);
                if (rs == null)
                {
                    ThrowError(agent.ErrInfo);
                    return;
                }
                if (rs.eof || rs.get_fieldsInt(0, 0) <= 0)
                {
                    continue;
                }
            }
            // With no rtId, the template id is taken from the case record; once set, later loop
            // passes reuse it.
            if (string.IsNullOrEmpty(rtId))
            {
                cRepCaseRepo caseRepo = new cRepCaseRepo();
                caseRepo.Connect(st, "", "");
                cRepCase repCase = caseRepo.GetOne(rcId);
                if (repCase == null)
                {
                    ThrowError(caseRepo.ErrInfo);
                }
                rtId = repCase.RtId;
            }
            queue = new ESSyncQueue();
            queue.SubServerId = subServerId;
            // Every row is created as waiting for export and carries all the change details the
            // caller passed.
            queue.Type = CESEnum_SyncQueueType.WaitExport;
            queue.Op = op;
            queue.DB = db;
            queue.RtId = rtId;
            queue.RcId = rcId;
            queue.WiId = wiId;
            queue.WftId = wftId;
            queue.BackData = backData;
            queue.NextWfts = nextWfts;
            queue.UndoNext = undoNext;
            // When the queue is being imported, the originating server number is kept; otherwise
            // this server's own number from the setting is stored.
            if (SyncQueueImport)
            {
                queue.CreateBySubServerNo = CreateBySubServerNo;
            }
            else
            {
                queue.CreateBySubServerNo = setting.SubServerNo;
            }
            queues.Add(queue);
        }
        // All rows for this change are added in one call, and only when at least one server passed
        // its checks. Example: a publisher with 3 subscribers where one fails CheckDirection adds
        // 2 rows.
        if (queues.Count > 0)
        {
            syncQueueRepo.Add(queues);
        }
    }

    /// <summary>
    /// 该方法由公共服务器调用
    /// 保存队列数据，方便优化性能，从数据保存到队列执行的时间
    /// </summary>
    /// <param name="rtId"></param>
    /// <param name="rcId"></param>
    /// <param name="wiId"></param>
    /// <param name="isNewCase"></param>
    /// <param name="backData"></param>
    /// <param name="nextWfts"></param>
    /// <param name="wftId"></param>
    /// <param name="wftName"></param>
    public void SaveQueueData(string rtId, string rcId, string wiId, bool isNewCase, string backData,
        string nextWfts, int wftId, string wftName)
    {
        // The random name is the working id that ties the local case data loaded here to the
        // following CaseSave call.
        string id = Pubfunc.GetRndName();
        cTmpRepo repo = new cTmpRepo();
        repo.Connect(m_oConnState, "", "");
        repo.PrepareLocalTemplate(localDB, rtId);
        // Loads the case into local tables and commits them before saving.
        PrepareQueueData(id, rtId, rcId, wiId, wftId);

        string retm = "";
        // The five ref outputs all point to one local that is not read afterwards; a false result
        // is raised with this object's error text.
        if (!CaseSave(id, rtId, rcId, ref retm, ref retm, ref retm, ref retm, ref retm, isNewCase, wiId, wftId, wftName, false, 1, nextWfts, false, "", "", false, null))
        {
            ThrowError(this.ErrInfo);
        }
    }

    private void PrepareQueueData(string id, string rtId, string rcId, string wiId, int wftId)
    {
        // The steps run in this order and end with a commit of localDba. A failed commit is raised with
        // localDba's own description.
        InitLockAndHiddenInf(rtId, 1, wftId, false);
        // Local case tables are cleared before loading so rows from an earlier case under another
        // id are not saved with this one.
        localDB.ClearCaseTables();

        LoadCaseTables(id, rtId, rcId, wiId, false, false);

        // Both pictures and links of the case are copied to the local database under the same
        // working id.
        casePicRepo.Db2Local_(CESEnum_PicOrLink.ePic, id, rcId, "", "", false, false);
        casePicRepo.Db2Local_(CESEnum_PicOrLink.eLink, id, rcId, "", "", false, false);

        if (!this.localDba.CommitTrans())
        {
            ThrowError(this.localDba.errDescription);
        }
    }

    private void LoadFrameworkSetting(ref string sysCode, ref string url)
    {
        try
        {
            // Framework settings are loaded once and cached in fwSetting. If none exist, or any exception
            // occurs, sysCode and url keep the values the caller passed in.
            if (fwSetting == null)
            {
                ESSysSettingRepo repo = new ESSysSettingRepo();
                repo.Connect(st, "", "");
                fwSetting = repo.GetFW();
                // A null result is not cached, so each later call asks the repository again until
                // settings exist.
                if (fwSetting == null)
                {
                    return;
                }
            }
            sysCode = fwSetting.FWSyscode;
            url = fwSetting.FWUrl;

        }
        catch { }
    }
}
