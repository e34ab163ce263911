/*
 * Template repository operations: preparing a template's local copy and view tables, working out a
 * user's rights and hidden fields, recomputing the lock, delete-lock and hide state of cases,
 * checking template names and numbers for clashes, and collecting the views a template depends on.
 * Most methods pick a sub-table by name with SubTable, set its filters, run GetList or GetOne, and
 * read fields by row index. Failures are raised through ThrowError or recorded with SetErr and
 * reported as false or null. Every lock and hide entry point ends in AddTrigger_DependDate, which
 * zeroes one state column of ES_RepCase and then reapplies the template's stored update case by
 * case. GetDependViews gathers view ids on a stack through the recursive getDependViewsAsc.
 */
using System;
using System.Collections.Generic;
using System.Web;
using System.Text;
using System.Xml;
using System.Text.RegularExpressions;
using System.IO;
using CLDBCommon;
using System.Linq;



public partial class cTmpRepo : cBORepo
{

    /// <summary>
    /// Local database accessor, taken from the LocalDB handed to PrepareLocalTemplate and used
    /// there for the local view-table calls; each call replaces it with the accessor of the LocalDB
    /// it was given.
    /// </summary>
    private IDBAccessor m_localDba;

    ///<summary>
    ///从数据库获取描述模板文件及相关信息，
    ///生成父级、子级关系完整数据列表到LocalDB
    ///生成必要的临时文件
    ///</summary>
    internal void PrepareLocalTemplate(LocalDB pLdb, string pRtIDs, ref string pTempDir, ref string pWPSFullName, 
        ref string pWPSExtName, CESEnum_fileFormat pTargetFileFormat = CESEnum_fileFormat.xls, 
        bool pNoDownload = false)
    {
        // Filled through the ref argument of PrepareTemplates and decides whether view tables are
        // built at the end and whether GetTmpFile is asked to account for them.
        bool makeView = false; // true = 生成视图表

        //字段和表结构，保存到ESPreview.s3db
        //====================================================

        //读取字段数据库信息
        m_localDba = pLdb.Dba;
        // When PrepareTemplates fails the method returns quietly: nothing is downloaded, no view
        // table is built, and m_localDba already points at the new accessor.
        if (!pLdb.PrepareTemplates(pRtIDs,ref makeView)) return;

        //获取及生成wps模板文件到本地临时目录（中间步骤，不作为预览wps返回）
        if (DBHelper.NeedDownLoadXlsFile(m_oConnState) && !pNoDownload)
        {
            //新API直接读
            if (!GetTmpFile(pRtIDs, ref pTempDir, ref pWPSExtName,
                pTargetFileFormat, makeView))
            {
                // A failed GetTmpFile raises ErrInfo, so the copy below only runs with a file that
                // GetTmpFile has produced.
                ThrowError(ErrInfo);
            }

            // The copy is made only when the caller supplies a base name; an empty pWPSFullName
            // leaves the file where GetTmpFile put it.
            if (!string.IsNullOrEmpty(pWPSFullName))
            {
                // The extension reported by GetTmpFile is appended, e.g. "out\a" with extension
                // "xls" becomes "out\a.xls", and the new name is handed back through the ref
                // parameter.
                pWPSFullName = pWPSFullName + "." + pWPSExtName;
                // pTempDir serves as the source file path set by GetTmpFile; File.Copy without an
                // overwrite flag throws if the target file already exists.
                System.IO.File.Copy(pTempDir, pWPSFullName);
            }
        }

        //生成视图表数据
        if (makeView)
        {
            //读取视图表信息
            ESRtTableRepo tableRepo = new ESRtTableRepo();
            // Reads the table definitions for the given templates from the local database, with no
            // table-style filter (unknown).
            ESRtTables tables = tableRepo.GetAll_Local(pRtIDs, m_localDba, CESEnum_TabStyle.unknown);
            // A null result stands for a failed read and is raised with the table repository's
            // error text.
            if(tables == null)
            {
                ThrowError(tableRepo.ErrInfo);
            }
            // Every table read above is written into the middle view table on the same local
            // accessor.
            foreach (ESRtTable table in tables)
            {
                tableRepo.Create_BigTempTable_(table, m_localDba); // 生成表记录到中间表MidView
            }
        }
    }

    /// <summary>
    /// Short form used when only the local database rows are needed: pNoDownload is true, so no
    /// template file is fetched or copied.
    /// </summary>
    internal void PrepareLocalTemplate(LocalDB pLdb, string pRtIDs)
    {
        // One empty local variable is enough for all three ref parameters because the download
        // branch, the only code that reads or writes them, is skipped.
        string tmpTempDir = "";
        PrepareLocalTemplate(pLdb, pRtIDs, ref tmpTempDir, ref tmpTempDir, ref tmpTempDir, CESEnum_fileFormat.xls, true);
    }


    /// <summary>
    /// 判断模板是否存在工作流，同时会检查工作流设置时是否启用
    /// </summary>
    /// <param name="rtId"></param>
    /// <param name="chkEnable">是否需要判断工作流设置时处于启用状态，true：需要判断该工作流已经启用；false：只判断是否存在工作流</param>
    /// <returns>true：模板存在工作流；false：模板不存在</returns>
    public bool hasWorkflow(string rtId, bool chkEnable = true)  //2016-01-15检查模板是否存在工作流
    {
        // A separate workflow repository is opened on this repository's connection state, and the
        // answer is taken from it unchanged.
        cWorkflowRepo wfr = new cWorkflowRepo();
        wfr.Connect(this.m_oConnState, "", "");
        return wfr.HasWorkflow(rtId, chkEnable);
    }

    /// <summary>
    /// 获取用户的授权信息
    /// 返回权限Xml，如：
    /// <userAuths>
    ///   <userAuth u="1" d="1" export="1" expFmts="" prt="1" batchUpd="0" selfupd="0" 
    ///     readLimit="1" readscope="57796"  readScopeDefType="0"   expSpec="" 
    ///     byFlds="" fillBySub="0" partInProc="0" />
    /// </userAuths>
    /// </summary>
    /// <param name="rtId"></param>
    /// <param name="userId"></param>
    /// <param name="wftId"></param>
    /// <param name="hiddenFlds"></param>
    /// <param name="userTmpAcl"></param>
    /// <returns></returns>
    public string GetUserAuthData_(string rtId, int userId, int wftId,
        ref string hiddenFlds,
        ref cUserTmpAcl userTmpAcl)
    {
        // Per-user ACL rows for a template; one user can have several rows, and the loop below
        // merges them.
        BOTable btb = SubTable("ES_v_TmpAclUser_r");

        btb.ClearValuesAndFilter();
        btb.SetFilter("RtId", rtId, "=");
        btb.SetFilter("UserId", userId, "=");

        // Takes the sub-table's field list and drops the two filter columns, so the query reads
        // every other field the loop may ask for.
        string s = btb.FldNames(EnumFldPrefix.none, false, false, false, false, "", false, false, false, false, false, true);
        // The removed columns are already fixed by the filter, so they are not read back.
        Pubfunc.f_setMinus(ref s, "RtId,UserId", ',');

        if (!btb.GetList(false, s, "ReadScope"))
        { ThrowError(btb.ErrInfo); }

        //返回权限集合
        if (btb.RecordNum == 0)
        {
            // With no ACL row the user cannot read the template; the empty string is returned and
            // hiddenFlds is left as the caller passed it.
            userTmpAcl.read = false;
            return "";
        }
        else
        {
            userTmpAcl.read = true;
        }

        // Each ACL row becomes one userAuth element under userAuths, with its attributes copied as
        // text from the row.
        XmlDocument pXmlDoc = new XmlDocument();
        //创建节点userAuths
        XmlElement pXmlNode = pXmlDoc.CreateElement("userAuths");
        XmlElement pXmlChiledNode = null;
        string s_hiddenflds = "";
        bool HiddenNotNull = false;
        string s_temp = "";
        for (int i = 0; i < btb.RecordNum; i++)
        {
            //读取属性
            pXmlChiledNode = pXmlDoc.CreateElement("userAuth");
            pXmlNode.AppendChild(pXmlChiledNode);
            pXmlChiledNode.SetAttribute("u", btb.GetFldText("u", i));
            pXmlChiledNode.SetAttribute("d", btb.GetFldText("d", i));
            pXmlChiledNode.SetAttribute("prt", btb.GetFldText("prt", i));
            pXmlChiledNode.SetAttribute("export", btb.GetFldText("export", i));
            pXmlChiledNode.SetAttribute("selfupd", btb.GetFldText("selfupd", i));
            pXmlChiledNode.SetAttribute("readscope", btb.GetFldText("readscope", i));
            pXmlChiledNode.SetAttribute("expSpec", btb.GetFldText("expSpec", i));
            pXmlChiledNode.SetAttribute("byFlds", btb.GetFldText("byFlds", i));
            pXmlChiledNode.SetAttribute("partInProc", btb.GetFldText("partInProc", i));
            pXmlChiledNode.SetAttribute("fillBySub", btb.GetFldText("fillBySub", i));
            pXmlChiledNode.SetAttribute("lock", btb.GetFldText("lock", i));
            pXmlChiledNode.SetAttribute("unlock", btb.GetFldText("unlock", i));

            // The permission flags are only ever set to true, so a right granted by any one row
            // holds; flags the caller's userTmpAcl already had set stay set.
            if (btb.GetFldValue<int>("prt", i) != 0)
            { userTmpAcl.print = true; }

            if (btb.GetFldValue<int>("export", i) != 0)
            { userTmpAcl.export = true; }

            if (btb.GetFldValue<int>("exportList", i) != 0)
            { userTmpAcl.exportList = true; }

            if (btb.GetFldValue<int>("initData", i) != 0)
            { userTmpAcl.initData = true; }
            if (btb.GetFldValue<int>("initPic", i) != 0)
            { userTmpAcl.initPic = true; }

            if (btb.GetFldValue<int>("CanWatchWfProc", i) != 0)
            { userTmpAcl.wfProc = true; }

            if (btb.GetFldValue<int>("unlock", i) != 0)
            { userTmpAcl.canUnLock = true; }
            if (btb.GetFldValue<int>("C", i) != 0)
            { userTmpAcl.create = true; }
            if (btb.GetFldValue<int>("BatchUpd", i) != 0)
            { userTmpAcl.batchUpd = true; }
            //读取用户隐藏字段集
            if (!HiddenNotNull)
            {
                // Hidden fields are merged across rows; a row with an empty list ends the merge
                // with an empty result, and HiddenNotNull stops later rows from being read.
                s_temp = btb.GetFldText("HiddenFlds", i);
                if (string.IsNullOrEmpty(s_temp))
                {
                    s_hiddenflds = "";
                    HiddenNotNull = true;
                }
                else
                {
                    if (string.IsNullOrEmpty(s_hiddenflds))
                    {
                        //第一次:获取可见字段（注意交集是隐藏的字段）
                        s_hiddenflds = s_temp;
                    }
                    else
                    {
                        //求隐藏字段并集（取并集）

                        s_hiddenflds = Pubfunc.f_setMixed(s_temp, s_hiddenflds, ',');
                        // Once the combined list of f_setMixed comes back empty it stays empty:
                        // the flag stops further rows from changing it.
                        if (string.IsNullOrEmpty(s_hiddenflds))
                        {
                            s_hiddenflds = "";
                            HiddenNotNull = true;
                        }
                    }

                }
            }
        }
        //返回总隐藏字段集
        hiddenFlds = s_hiddenflds;
        // Only the userAuths element's own XML is returned; the XmlDocument is used to create the
        // nodes and is not returned.
        return pXmlNode.OuterXml;
    }


    /// <summary>
    /// Same hidden-field merge as GetUserAuthData_, without building any rights: zero rows give "",
    /// and so does any row with an empty list.
    /// </summary>
    internal string GetUserHiddenFields(string pRtId,int pUserId)
    {
        //用户隐藏字段（暂不考虑wftID、优先级等特征）
        BOTable btb = SubTable("ES_v_TmpAclUser_r");
        //用户隐藏字段（暂不考虑wftID、优先级等特征）
        btb.ClearValuesAndFilter();
        btb.SetFilter("RtId", pRtId, "=");
        btb.SetFilter("UserId", pUserId, "=");
        //获取隐藏字段信息
        if (!btb.GetList(false, "HiddenFlds", "HiddenFlds"))
        {
            ThrowError(btb.ErrInfo);
        }

        //获取隐藏字段信息
        string s_hiddenflds = "";
        string s_Temp = "";

        for (int i = 0; i < btb.RecordNum; i++)
        {

            // Any row without hidden fields ends the search with "" at once, whatever earlier rows
            // held.
            s_Temp = btb.GetFldText("HiddenFlds", i);
            if (string.IsNullOrEmpty(s_Temp))
            {
                return "";
            }
            if (string.IsNullOrEmpty(s_hiddenflds))
            {
                //第一次:获取隐藏字段
                s_hiddenflds = s_Temp;
            }
            else
            {
                //求隐藏字段并集（取并集）
                s_hiddenflds = Pubfunc.f_setMixed(s_Temp, s_hiddenflds, ',');
            }
            // After a merge that yields nothing there is no point reading further rows, so "" is
            // returned right away.
            if (s_hiddenflds == "")
            {
                return "";
            }
        }
        return s_hiddenflds;
    }


    #region 锁定视图
    /// <summary>
    /// For each template in the comma list, recomputes its lock state (kind 0) from its stored
    /// expression, passing the template's own LockDependDate flag; mode 6 is the template-list
    /// occasion.
    /// </summary>
    internal void LockViewsByRtIds(string pUnion_RtIDs)
    {

        // The repository's values and filters are reset before ES_Tmp is filtered, as in the
        // sibling methods.
        ClearValuesAndFilter();

        BOTable tmpTable = SubTable("ES_Tmp");

        tmpTable.SetFilterIn("RtId", pUnion_RtIDs);

        string s = "RtId,LockExpSpec,LockDependDate";

        if (!tmpTable.GetList(false, s))
        {
            ThrowError(tmpTable.ErrInfo);
        }

        for (int i = 0; i < tmpTable.RecordNum; i++)
        {
            // LockDependDate is stored as an integer; any non-zero value counts as true.
            AddTrigger_DependDate(tmpTable.GetFldText("RtId", i), tmpTable.GetFldText("LockExpSpec", i), tmpTable.GetFldValue<int>("LockDependDate", i) == 0 ? false : true,
                0, 6, "", "");
        }

    }

    /// <summary>
    /// Refreshes the lock state of every template whose lock is both expression-driven and
    /// date-dependent; both filters must be 1, and dependDate is passed as true.
    /// </summary>
    internal void LockViewsDependDate()
    {

        ClearValuesAndFilter();

        BOTable tmpTable = SubTable("ES_Tmp");

        tmpTable.SetFilter("IfLockByExp", 1, "=");
        tmpTable.SetFilter("LockDependDate", 1, "=");

        string s = "RtId,LockExpSpec";

        if (!tmpTable.GetList(false, s))
        {
            ThrowError(tmpTable.ErrInfo);
        }

        for (int i = 0; i < tmpTable.RecordNum; i++)
        {
            AddTrigger_DependDate(tmpTable.GetFldText("RtId", i), tmpTable.GetFldText("LockExpSpec", i), true, 0, 4, "", "");
        }
    }

    /// <summary>
    /// The delete-lock counterpart of LockViewsDependDate: kind 1, selected by the delete-lock
    /// flags and using lockDeleteExpSpec.
    /// </summary>
    internal void LockDeleteViewsDependDate()
    {

        ClearValuesAndFilter();

        BOTable tmpTable = SubTable("ES_Tmp");

        tmpTable.SetFilter("ifLockDeleteByExp", 1, "=");
        tmpTable.SetFilter("lockDeleteDependDate", 1, "=");

        string s = "RtId,lockDeleteExpSpec";

        if (!tmpTable.GetList(false, s))
        {
            ThrowError(tmpTable.ErrInfo);
        }

        for (int i = 0; i < tmpTable.RecordNum; i++)
        {
            AddTrigger_DependDate(tmpTable.GetFldText("RtId", i), tmpTable.GetFldText("lockDeleteExpSpec", i), true, 1, 4, "", "");
        }
    }

    /// <summary>
    /// The hide counterpart: kind 2, templates with IfHidByExp and HidDependDate both 1, expression
    /// taken from HidExpSpec.
    /// </summary>
    internal void HideViewsDependDate()
    {

        ClearValuesAndFilter();

        BOTable tmpTable = SubTable("ES_Tmp");

        tmpTable.SetFilter("IfHidByExp", 1, "=");
        tmpTable.SetFilter("HidDependDate", 1, "=");

        string s = "RtId,HidExpSpec";

        if (!tmpTable.GetList(false, s))
        {
            ThrowError(tmpTable.ErrInfo);
        }

        for (int i = 0; i < tmpTable.RecordNum; i++)
        {
            AddTrigger_DependDate(tmpTable.GetFldText("RtId", i), tmpTable.GetFldText("HidExpSpec", i), true, 2, 4, "", "");
        }
    }
    
    /// <summary>
    /// Hide counterpart of LockViewsByRtIds: kind 2, expression from HidExpSpec, with the
    /// template's own HidDependDate flag.
    /// </summary>
    internal void HideViewsByRtIds(string pUnion_RtIDs)
    {

        ClearValuesAndFilter();
        
        BOTable tmpTable = SubTable("ES_Tmp");

        tmpTable.SetFilterIn("RtId", pUnion_RtIDs);

        string s = "RtId,HidExpSpec,HidDependDate";

        if (!tmpTable.GetList(false, s))
        {
            ThrowError(tmpTable.ErrInfo);
        }

        for (int i = 0; i < tmpTable.RecordNum; i++)
        {
            AddTrigger_DependDate(tmpTable.GetFldText("RtId", i), tmpTable.GetFldText("HidExpSpec", i),
                tmpTable.GetFldValue<int>("HidDependDate", i) == 0 ? false : true,
                2, 6, "", "");
        }
    }

    /// <summary>
    /// Delete-lock counterpart of LockViewsByRtIds: kind 1, expression from LockDeleteExpSpec and
    /// the template's own LockDeleteDependDate flag.
    /// </summary>
    internal void LockDeleteViewsByRtIds(string pUnion_RtIDs)
    {

        ClearValuesAndFilter();

        BOTable tmpTable = SubTable("ES_Tmp");

        tmpTable.SetFilterIn("RtId", pUnion_RtIDs);

        string s = "RtId,LockDeleteExpSpec,LockDeleteDependDate";

        if (!tmpTable.GetList(false, s))
        {
            ThrowError(tmpTable.ErrInfo);
        }

        for (int i = 0; i < tmpTable.RecordNum; i++)
        {
            AddTrigger_DependDate(tmpTable.GetFldText("RtId", i), tmpTable.GetFldText("LockDeleteExpSpec", i),
                tmpTable.GetFldValue<int>("LockDeleteDependDate", i) == 0 ? false : true,
                1, 6, "", "");
        }
    }


    /// <summary>
    /// Re-evaluates a template's lock (kind 0), delete-lock (1) or hide (2) expression: the state
    /// of case rcId, or of every case of rtId when rcId is empty, is cleared, and the spec's
    /// update (its sql attribute, limited by @rcId) sets it again where the expression holds.
    /// mode names the occasion (4 date refresh, 5 case save, 6 template list, 8 case delete).
    /// </summary>
    internal void AddTrigger_DependDate(string rtId, string spec, bool dependDate, int kind, int mode = 0, string rcId = "", string wiId = "")
    {
        // kind indexes this array directly, so only 0, 1 and 2 are valid; any other value throws
        // IndexOutOfRangeException before the database is touched.
        string col = new[] { "LockState", "LockDeleteState", "HidState" }[kind];
        cESParams ps = new cESParams();
        ps.SetText(0, "RtId", rtId);
        // The same where clause and parameters serve both the reset and the case lookup, so both
        // always cover the same set of cases.
        string where = " where RtId=?";
        if (!string.IsNullOrEmpty(rcId))
        {
            ps.SetText(1, "RcId", rcId);
            where += " and RcId=?";
        }
        // The state is zeroed first, so a case the expression no longer matches ends up 0; e.g.
        // kind 1 with no rcId runs "update ES_RepCase set LockDeleteState=0 where RtId=?".
        string sql = "update ES_RepCase set " + col + "=0" + where;
        if (!m_oDba.ExecSql(ref sql, ps)) ThrowError(m_oDba.errDescription);
        string upd = string.IsNullOrEmpty(spec) ? "" : Pubfunc.getNodeAttr(spec, "sql");
        // Without an sql attribute in the spec, the reset is all that happens and every covered
        // case stays at 0.
        if (string.IsNullOrEmpty(upd)) return;
        List<string> rcIds = new List<string>();
        // With a given rcId only that case is reapplied; otherwise every case of the template is
        // listed with the where clause used for the reset.
        if (!string.IsNullOrEmpty(rcId)) rcIds.Add(rcId);
        else
        {
            IESRecordset rs = m_oDba.ExecQuery("select RcId from ES_RepCase" + where, ps);
            if (rs == null) ThrowError(m_oDba.errDescription);
            using (rs)
            {
                while (!rs.eof) { rcIds.Add(rs.get_fieldsText(0)); rs.MoveNext(); }
            }
        }
        // The stored update is run once per case, with @rcId turned into a positional parameter
        // bound to that case's id.
        foreach (string id in rcIds)
        {
            cESParams p = new cESParams();
            p.SetText(0, "rcId", id);
            // s is rebuilt from upd on each pass, so whatever ExecSql does to its ref argument
            // cannot carry over to the next case.
            string s = upd.Replace("@rcId", "?");
            if (!m_oDba.ExecSql(ref s, p)) ThrowError(m_oDba.errDescription);
        }
    }

    /// <summary>The same for the expression the template stores for kind.</summary>
    internal void AddTrigger_DependDate(string rtId, int kind, int mode, string rcId, string wiId)
    {
        // Looks up the template's stored expression for the given kind and passes it to the main
        // overload, with dependDate false.
        BOTable t = SubTable("ES_Tmp");
        t.ClearValuesAndFilter();
        t.SetFilter("RtId", rtId);
        // Same kind order as the state columns in the main overload: 0 lock, 1 delete-lock, 2
        // hide.
        string fld = new[] { "LockExpSpec", "LockDeleteExpSpec", "HidExpSpec" }[kind];
        if (!t.GetOne(fld)) ThrowError(t.ErrInfo);
        // A template with no ES_Tmp row yields an empty spec, so its cases are only reset to 0.
        AddTrigger_DependDate(rtId, t.RecordNum == 0 ? "" : t.GetFldText(fld), false, kind, mode, rcId, wiId);
    }

    /// <summary>
    /// Stamps the template's main object with the current time and the logged-in user's name and
    /// id; returns false with the error recorded instead of throwing.
    /// </summary>
    internal bool TouchUpdateInfo(string pRtId)
    {
        bool bol = false;
        try
        {
            //模板修改时间
            ClearValues();

            BOTable tmpTable = SubTable("ES_Tmp");
            tmpTable.SetFilter("RtId", pRtId, "=");

            // The template's ObjId is the key of the main-table row to update.
            if (!tmpTable.GetOne("ObjId",false))
            {
                SetErr(tmpTable.ErrInfo);
                return false;
            }

            int tmpObjId = tmpTable.GetFldValue<int>("ObjId",0);
            // bol tracks the transaction started here; the finally block passes it to EndTrans on
            // every exit, including the early false return before commit.
            BeginTrans(ref bol);

            // ObjId is passed for both value arguments, as UpdateClassId does for its keys, so the
            // update finds the row by the same key it writes.
            MainTable.SetFldValue("ObjId", tmpObjId, tmpObjId);
            MainTable.SetFldValueCurrentTime("UpdTime");
            MainTable.SetFldValue("UpdUName", st.loginInfo.userName);
            MainTable.SetFldValue("UpdUId", st.loginInfo.userId);

            // Only the three stamp columns are written, with ObjId named as the key field.
            if (!MainTable.Update2DB(-1, "ObjId", "UpdTime,UpdUName,UpdUId"))
            {
                SetErr(MainTable.ErrInfo);
                return false;
            }


            return CommitTrans(ref bol);
        }
        catch (Exception e)
        {
            SetErr(e);
            return false;
        }
        finally
        {
            EndTrans(bol);
        }
    }

    /// <summary>
    /// Reads the template's MakeThumbnail property; a template without a property row does not need
    /// one, and any non-zero value means it does.
    /// </summary>
    internal bool NeedMakeThumbnail(string pRtId)
    {
        BOTable btb = SubTable("ES_TmpProp");
        btb.ClearValuesAndFilter();
        btb.SetFilter("RtId", pRtId, "=");
        
        if (!btb.GetOne("MakeThumbnail",false))
        {
            ThrowError(btb.ErrInfo);
        }

        if (btb.RecordNum == 0)
        {
            return false;
        }

        return btb.GetFldValue<int>("MakeThumbnail",0) == 0 ? false : true;
    }

    internal void OnTemplatesChanged(string pRtIds)
    {
    }

    /// <summary>
    /// 根据模板名称查询模板ID
    /// </summary>
    /// <param name="pRtName">模板名称</param>
    /// <returns>存在返回模板id,否则返回空串</returns>
    internal string GetRtIdByName(string pRtName)
    {
        // An empty name returns "" without querying.
        if (string.IsNullOrEmpty(pRtName)) return "";
        BOTable btb = this.SubTable("ES_Tmp");
        btb.ClearValuesAndFilter();
        btb.SetFilter("RtName", pRtName, "=");
        // With several templates of the same name, the RtId of the first returned row is used.
        if (!btb.GetOne("RtId",false))
        {
            ThrowError(btb.ErrInfo);
        }

        if (btb.RecordNum == 0)
        {
            return "";
        }
        return btb.GetFldText("RtId", 0);
    }
    #endregion

    /// <summary>
    /// 检查是否有重复的名称
    /// </summary>
    /// <param name="s"></param>
    /// <param name="r"></param>
    /// <returns></returns>
    public bool checkUnique_Name(string s, ref string r)
    {
        if(string.IsNullOrEmpty(s))
        {
            return true;
        }
        // s holds one name per line, split on CRLF, so "A\r\nB" checks A and B.
        string[] sArr = Regex.Split(s, "\r\n", RegexOptions.IgnoreCase);

        BOTable btb = SubTable("ES_Tmp");
        btb.ClearValuesAndFilter();
        // The first name starts an IN filter and the remaining names are added to it, giving one
        // query for all names.
        btb.SetFilterIn("RtName", sArr[0], false, ',');
        
        for (int i = 1; i < sArr.Length; i++)
        {
            btb.AddValue2Filter("RtName", sArr[i]);
        }

        if (!btb.GetList(false, "RtName"))
        {
            SetErr(btb.ErrInfo);
            return false;
        }

        // True means none of the names is taken; otherwise r receives the names found joined by
        // commas and false is returned, e.g. only B existing gives r = "B".
        if (btb.RecordNum == 0)
        {
            return true;
        }
        else
        {
            r = btb.LinkFldValue("RtName", "", ",");
            return false;
        }
    }
    

    /// <summary>
    /// 检查是否文档编码有重复
    /// </summary>
    /// <param name="s"></param>
    /// <returns></returns>
    public bool checkUnique_No(string s, ref string r)
    {
        // An empty input has nothing to check and counts as unique.
        if (string.IsNullOrEmpty(s))
        {
            return true;
        }
        // Each CRLF line holds a number and a name separated by a single LF, e.g.
        // "N1\nA\r\nN2\nB".
        string[] sArr = Regex.Split(s, "\r\n", RegexOptions.IgnoreCase);


        string strSQL = "select RtNo from ES_Tmp where ";
        cESParams Params = new cESParams();

        string sNo = "";
        string sName = "";
        int i;
        for (i = 0; i < sArr.Length; i++)
        {
            //两侧空格被去掉
            Pubfunc.SplitStr(sArr[i], "\n", ref sNo, ref sName);
            // One clause per line: a number clashes only with a template that uses it under
            // another name, so a template keeps its own number; the example gives "(rtNo=? and
            // rtName<>?) or (rtNo=? and rtName<>?)" bound to N1, A, N2, B in that order.
            if (i > 0) strSQL += " or ";
            strSQL += "(rtNo=? and rtName<>?)";
            DBHelper.SetCol(ref Params, "rtNo" + i.ToString(), sNo);
            DBHelper.SetCol(ref Params, "rtName" + i.ToString(), sName);
        }

        IESRecordset rs = null;
        try
        {
            rs = m_oDba.ExecQuery(strSQL, Params);
            // No row means no clash; otherwise each clashing number is appended to r, which keeps
            // anything the caller put there, and false is returned.
            if (rs.eof) return true;

            while (!rs.eof)
            {
                Pubfunc.f_appItemToList(rs.get_fieldsText("RtNo", ""), ref r);

                rs.MoveNext();
            }
            return false;
        }
        catch (System.Exception ex)
        {
            // Query errors are recorded rather than thrown, and the method reports them as a
            // clash-free false.
            SetErr("Error in cTmp.checkUnique_No: " + ex.Message);
            return false;
        }
        finally
        {
            if (rs != null) (rs).Dispose();
        }
    }

    /// <summary>
    /// 获取依赖于指定打印模板的数据视图
    /// </summary>
    /// <param name="rtId">打印模板编号</param>
    /// <returns>视图编号列表</returns>
    public string GetDependViews(string rtId)
    {
        //依赖数据视图，规约报表数据源(备用：以下三种情况，ES_FillSpRead.StdId 依赖 ESRtf_Std，应该在打印模板的数据视图表中做了插入)
        //2015-09-09 规约报表依赖数据视图用规约标准为桥梁 来查寻数据视图
        //2015-12-25 规约标准集建立后，所有查询的地方都需要 EXISTS判断
        StringBuilder sb = new StringBuilder();
        // Each union branch finds views tied to the template another way; every branch has exactly
        // one rtId placeholder, seven in all, matching the loop that binds the parameters.
        sb.Append("select c.DtId from ES_Rules a,ES_RuleRel_DT b,ES_ViewTable c where a.rtId = ? and b.ruleId = a.ruleId and c.dtId = b.dtId");
        sb.Append(" union ");
        sb.Append("select ES_ViewTable.DtId from ES_FillStd join ES_ViewTable on  ES_FillStd.DtId = ES_ViewTable.DtId where exists (select 1 from ES_Rtfs join ES_Rtf_Std on ES_Rtfs.rtfId = ES_Rtf_Std.RtfId and ES_FillStd.stdId = ES_Rtf_Std.stdId and ES_Rtfs.RtId = ?)");
        sb.Append(" union ");
        // The lock, delete-lock and hide branches match view names as substrings of the template's
        // stored name lists, skipping names containing sys_.
        sb.Append("select dtId from ES_DataTable where IsView = '1' and CharIndex(DtName,(select LockDts from ES_Tmp where rtId = ?)) > 0 and CharIndex(DtName,'sys_') = 0");
        sb.Append(" union ");
        sb.Append("select dtId from ES_DataTable where IsView = '1' and CharIndex(DtName,(select LockDeleteDts from ES_Tmp where rtId = ?)) > 0 and CharIndex(DtName,'sys_') = 0");
        sb.Append(" union ");
        sb.Append("select dtId from ES_DataTable where IsView = '1' and CharIndex(DtName,(select HidDts from ES_Tmp where rtId = ?)) > 0 and CharIndex(DtName,'sys_') = 0");
        sb.Append(" union ");
        sb.Append(string.Format("select distinct d.dtId from es_v_dataref ref0,ES_DataTable d where objtype={0} and reftype={1} and exists (select dtId from es_v_rtts where rtid=? and ref0.objid= dtId) and cast(ref0.refId as int) = d.dtId"
        , 1, 6));
        sb.Append(" union ");
        sb.Append("select distinct dtId from ES_DataTable dt,ES_AttchFld att where att.AttchType=2 and att.Dt=dt.DtName and att.RtId=? and IsView = '1'");

        cESParams cp = new cESParams();
        // The same rtId is bound once per placeholder, in branch order.
        for (int i = 0; i < 7; i++)
            DBHelper.SetCol(ref cp, "rtId" + i.ToString(), rtId);
        string strSQL = sb.ToString();

        //位置专用函数
        if(m_oDba.DBMSType == DBMSTypes.Oracle)
            strSQL = strSQL.Replace("CharIndex", "position");
        else if (m_oDba.DBMSType == DBMSTypes.Informix)
            strSQL = strSQL.Replace("CharIndex", "fcharindex");
        IESRecordset rs = m_oDba.ExecQuery(strSQL, cp);
        string sResult = "";
        Stack<int> dependViewIdStack = new System.Collections.Generic.Stack<int>();
        try
        {
            while (!rs.eof)
            {
                // Each directly found view is pushed, followed by every view built on it, through
                // the recursion.
                dependViewIdStack.Push(rs.get_fieldsInt(0, 0));
                getDependViewsAsc(rs.get_fieldsInt(0, 0), dependViewIdStack);
                rs.MoveNext();
            }
        }
        finally
        {
            if (rs != null) rs.Dispose();
        }

        // Popping reverses the push order, so views found later, including views built on earlier
        // ones, come first: view 10 found directly and view 20 built on it are pushed 10 then 20
        // and listed 20, 10.
        while (dependViewIdStack.Count > 0)
        {
            Pubfunc.f_appItemToList(dependViewIdStack.Pop().ToString(), ref sResult);
        }
        return sResult;
    }

    /// <summary>
    /// Pushes onto the shared stack every view whose base tables include view iDtId, then recurses
    /// into each, so views built on those are added too.
    /// </summary>
    private void getDependViewsAsc(int iDtId, Stack<int> dependViewId)
    {
        //注意：视图表（IsView = 1）的 BaseTable ，用","分割，且","开头和结尾各一个
        string strSQL = string.Format("select DtId from ES_DataTable  dt where IsView = 1 and CharIndex( ',' {1} DtName {1} ',',(select ',' {1} BaseTables {1} ',' from ES_ViewTable where DtId = '{0}')) > 0 and CharIndex('sys_',dtName) = 0", iDtId, m_oDba.DBMSType == DBMSTypes.Access ? "+" :"||");

        //位置专用函数
        if (m_oDba.DBMSType == DBMSTypes.Oracle)
            strSQL = strSQL.Replace("CharIndex", "position");
        else if (m_oDba.DBMSType == DBMSTypes.Informix)
            strSQL = strSQL.Replace("CharIndex", "fcharindex");
        cESParams cp = new cESParams();
        IESRecordset rs = m_oDba.ExecQuery(strSQL, cp);
        try
        {
            while (!rs.eof)
            {
                dependViewId.Push(rs.get_fieldsInt(0, 0));

                getDependViewsAsc(rs.get_fieldsInt(0, 0),dependViewId);

                rs.MoveNext();
            }
        }
        finally
        {
            if (rs != null) rs.Dispose();
        }
    }

    /// <summary>
    /// 获取对指定模板有创建权限的用户
    /// </summary>
    /// <param name="rtId">打印模板ID</param>
    /// <returns>用户ID列表，逗号分隔</returns>
    public string GetAllByUserAuth(string rtId)
    {
        // Filters the main table to ObjType 1 before querying the user ACL view for create rights
        // on the template.
        ClearValuesAndFilter();
        MainTable.SetFilter("ObjType", 1, "=");

        BOTable tmpTable = null;
        tmpTable = SubTable("ES_v_TmpAclUser");
        tmpTable.SetFilter("RtId", rtId, "=");
        tmpTable.SetFilter("C", 1, "=");

        // A failed query returns null, unlike the empty string returned when no user has the
        // right.
        if (!tmpTable.GetList(false, "", ""))
        {
            return null;
        }

        string userIds = "";
        for (int i = 0; i < tmpTable.RecordNum; i++)
        {
            // Every id is prefixed with a comma and the leading one trimmed at the end, e.g. users
            // 3 and 7 give ",3,7" and then "3,7".
            userIds += "," + tmpTable.GetFldValue<int>("UserId", i);
        }

        if (!string.IsNullOrWhiteSpace(userIds))
        {
            return userIds.TrimStart(',');
        }
        return "";
    }

    /// <summary>
    /// 获取需要生成网页的模板
    /// </summary>
    /// <param name="rtIds">模板ID列表，为空时查全部</param>
    /// <returns>模板ID集合</returns>
    public HashSet<string> GetIfMakeWeb(string rtIds = "")
    {
        // With rtIds empty every template is checked; otherwise only the listed ones, and a failed
        // query returns null.
        ClearValuesAndFilter();

        BOTable tmpTable = SubTable("ES_Tmp");
        if (!string.IsNullOrEmpty(rtIds))
            tmpTable.SetFilterIn("RtId", rtIds, false, ',');
        tmpTable.SetFilter("IfMakeWeb", 1, "=");

        if (!tmpTable.GetList(false, "RtId"))
        {
            return null;
        }

        HashSet<string> rtIdSet = new HashSet<string>();
        for (int i = 0; i < tmpTable.RecordNum; i++)
        {
            rtIdSet.Add(tmpTable.GetFldValue<string>("RtId", i));
        }
        return rtIdSet;
    }

    /// <summary>
    /// 获取所有可写不可写，可读不可读模板(按人员)
    /// </summary>
    /// <param name="userId">用户ID</param>
    /// <param name="rtId">打印模板ID</param>
    /// <returns>模板ID列表</returns>
    public List<TmpWriteReadAcl> GetAllCanWriteOrRead(int userId, string rtId = "")
    {
        // Gathers the user's ACL rows, optionally for one template, and merges them into one entry
        // per template.
        ClearValuesAndFilter();

        BOTable tmpTable = null;

        //从视图：  ES_v_TmpAclUser  获取信息
        tmpTable = SubTable("ES_v_TmpAclUser");
        tmpTable.SetFilter("UserId", userId, "=");
        if (!string.IsNullOrEmpty(rtId))
            tmpTable.SetFilter("RtId", rtId, "=");

        if (!tmpTable.GetList(false, "RtId,R,W,C"))
        {
            ThrowError(tmpTable.ErrInfo);
        }

        //返回后进行叠加计算
        List<TmpWriteReadAcl> acl = new List<TmpWriteReadAcl>();
        for (int i = 0; i < tmpTable.RecordNum; i++)
        {
            string tmpRtId = tmpTable.GetFldValue<string>("RtId", i);
            int iRc = tmpTable.GetFldValue<int>("R", i);
            int iWc = tmpTable.GetFldValue<int>("W", i);
            int iCc = tmpTable.GetFldValue<int>("C", i);


            // A linear search per row, so the merge costs grow with the square of the row count.
            TmpWriteReadAcl first = acl.FirstOrDefault(b => b.RtId == tmpRtId);
            if (first == null)
            {
                // A template is added only once a row grants it something, so rows with R, W and C
                // all 0 never create an entry; a later granting row for the same template creates
                // it with that row's values.
                if (iRc == 1 || iWc == 1 || iCc == 1)
                {
                    acl.Add(new TmpWriteReadAcl { RtId = tmpRtId, R = iRc, W = iWc, C = iCc });
                }
            }
            else
            {
                // Rights are merged by OR: rows (T1, R=1, W=0) and (T1, R=0, W=1) leave T1 with
                // R=1 and W=1.
                if (iRc == 1)
                {
                    first.R = 1;
                }

                if (iWc == 1)
                {
                    first.W = 1;
                }

                if (iCc == 1)
                {
                    first.C = 1;
                }
            }

        }
        return acl;
    }

    /// <summary>
    /// 获取是否被扩展中心依赖属性信息
    /// </summary>
    /// <returns></returns>
    public Dictionary<string, cTmpPropInfo> GetPropInfo()
    {
        Dictionary<string, cTmpPropInfo> dic = new Dictionary<string, cTmpPropInfo>();
        //检查是否分离扩展
        string strSQL = @"select tmp.RtId,
                        case when bo1.objNo is NULL then 0 else 1 end as AdvRead,
                        case when bo2.objNo is NULL then 0 else 1 end as AdvFill,
                        case when bo3.objNo is NULL then 0 else 1 end as HiddenFld,
                        tmp.IfLockByExp,
                        tmp.IfLockDeleteByExp,
                        tmp.IfHidByExp,
                        case when wf.Enable is NULL then -1 else wf.Enable end as WfEnable
                    from  ES_Tmp tmp
	                    left join ES_Bo bo1 on tmp.RtNo = bo1.objNo and exists ( select 1 from ES_Acl acl where ReadScope <> 0 and acl.objId = bo1.objId)
	                    left join ES_Bo bo2 on tmp.RtNo = bo2.objNo and exists ( select 1 from ES_Acl acl where (SelfUpd <> 0 or FillFlds <> '') and acl.objId = bo2.objId)
	                    left join ES_Bo bo3 on tmp.RtNo = bo3.objNo and exists ( select 1 from ES_Acl acl where HiddenFlds <> '' and acl.objId = bo3.objId)
                        left join ES_WorkFlow wf on tmp.RtId = wf.RtId";
        using (IESRecordset rs = m_oDba.ExecQuery(strSQL, null))
        {
            while (!rs.eof)
            {
                string rtId = rs.get_fieldsText("RtId");
                cTmpPropInfo infValue = new cTmpPropInfo
                {
                    AdvRead = rs.get_fieldsInt("AdvRead",0) == 1 ? true : false,
                    AdvFill = rs.get_fieldsInt("AdvFill", 0) == 1 ? true : false,
                    HiddenFld = rs.get_fieldsInt("HiddenFld", 0) == 1 ? true : false,
                    IfLockByExp = rs.get_fieldsInt("IfLockByExp", 0) == 1 ? true : false,
                    IfLockDeleteByExp = rs.get_fieldsInt("IfLockDeleteByExp", 0) == 1 ? true : false,
                    IfHidByExp = rs.get_fieldsInt("IfHidByExp", 0) == 1 ? true : false,
                    WfEnable = (CesEnum_WfEnable)rs.get_fieldsInt("WfEnable", 0),
                };
                // Dictionary.Add throws on a repeated key, so each RtId must appear only once in
                // the query's result.
                dic.Add(rtId, infValue);
                rs.MoveNext();
            }

            rs.Close();
        }
        return dic;
    }
    /// <summary>
    /// 更改模板的classID
    /// </summary>
    /// <param name="rtId">模板ID</param>
    /// <param name="classId">需要修改为的class的值</param>
    /// <returns>bool</returns>
    public bool UpdateClassId(string rtId, int classId)
    {
        ClearValuesAndFilter();

        // The template's main object supplies the ObjId for the second update.
        cBO tmpBo = GetOneByRtId(rtId,false);

        BOTable tab = SubTable("ES_Tmp");
        tab.SetFldValue("RtId", rtId, rtId);
        tab.SetFldValue("ClassId", classId);

        MainTable.SetFldValue("ObjId", tmpBo.ObjId, tmpBo.ObjId);
        MainTable.SetFldValue("ClassId", classId);

        bool bol = false;
        try
        {
            // Both class-id updates run in one transaction; either failure returns false before
            // the commit and leaves bol to EndTrans in the finally block.
            BeginTrans(ref bol);
            if(!tab.Update2DB(-1, "", "ClassId"))
            {
                return false;
            }

            if(!MainTable.Update2DB(-1, "", "ClassId"))
            {
                return false;
            }

            return CommitTrans(ref bol);
        }
        catch (Exception ex)
        {
            SetErr("Error in cTmp.UpdateClassId: " + ex.Message);
            return false;
        }
        finally
        {
            EndTrans(bol);
        }
    }

    /// <summary>
    /// Captures two digit runs, e.g. "&lt;T2.F15&gt;" gives 2 and 15; the dot is unescaped, so any
    /// single character may stand between them.
    /// </summary>
    private static Regex fixShtAndColRegex = new Regex("<T(\\d+).F(\\d+)>");

}
/// <summary>
/// 模板读写创建权限
/// </summary>
public class TmpWriteReadAcl
{
    /// <summary>
    /// Template the flags apply to; in GetAllCanWriteOrRead each of R, W and C ends up 1 when any
    /// ACL row of the user grants it.
    /// </summary>
    public string RtId;
    /// <summary>
    /// 可写
    /// </summary>
    public int W;
    /// <summary>
    /// 可读
    /// </summary>
    public int R;
    /// <summary>
    /// 可创建
    /// </summary>
    public int C;
}
/// <summary>
/// 打印模板动作Action
/// </summary>
public class TmpAction
{
    /// <summary>
    /// Name of the sheet the action belongs to; with ObjId and ObjName below, it identifies where
    /// the action is attached.
    /// </summary>
    public string SheetName;
    public int ObjId;
    public string ObjName;

    /// <summary>
    /// 第一步：触发条件
    /// </summary>
    public CESEnum_TmpActTrigger Trigger;

    /// <summary>
    /// 第二步：响应对象类型
    /// </summary>
    public CESEnum_TmpActObjType ObjType;

    /// <summary>
    /// 第三步：响应动作类型
    /// </summary>
    public CESEnum_TmpActType Type;

    /// <summary>
    /// 第四步：动作作用目标
    /// </summary>
    public string Target;

    /// <summary>
    /// 打开方式
    /// </summary>
    public CESEnum_TmpActJumpType JumpType;

    /// <summary>
    /// 打开方式
    /// </summary>
    public bool TriggerLink;

    /// <summary>
    /// 从字段跳转时目标字段的字段名
    /// </summary>
    public string TargetFieldName;

    /// <summary>
    /// 启用动作
    /// </summary>
    public bool Enable;
}
