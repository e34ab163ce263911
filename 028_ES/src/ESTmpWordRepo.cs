/*
 * Loads and saves Word report templates as business objects. Init_ declares the template row and
 * its child tables. tranTableToBO and the getSub helpers copy loaded rows into an ESTmpWord, while
 * tranBOToTable and its helpers write one back before Add or Update runs. Save and FromXml pick
 * the add or update path inside a transaction, and the update path also rewrites rule queries when
 * a parameter is renamed or retyped. Other methods find dependent templates and views through SQL,
 * import standards and naming rules from XML, and move template files and per-user sub templates
 * between blobs and the work directory. Table values held by the base repo are shared state, so
 * most entry points clear values or filters before filling them.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Web;
using System.Xml;
using NPOI.XWPF.UserModel;
using CLDBCommon;

/// <summary>
/// Extends cBORepo, whose MainTable holds the object rows used by every template; this class adds
/// the template sub tables and maps them to and from ESTmpWord.
/// </summary>
public class ESTmpWordRepo : cBORepo
{
    /// <summary>
    /// Companion repo for data-reference records, used by Delete; every Connect and JoinTrans
    /// override below points it at this repo's accessor so that its work joins the same
    /// transaction.
    /// </summary>
    ESDataRef dataRefRepo = new ESDataRef();

    /*
     * Overrides base class function
     * The effect is that if other DB accessors are joined into this repo, then
     * the dataRefRepo in this repo needs to be made aware too.
     */
    public override void Connect(CESTypeConnState st, string otherDB = "", string localDbKey = "")
    {
        base.Connect(st, otherDB, localDbKey);
        // Must follow the base call, because the base call is what sets m_oDba.
        dataRefRepo.JoinTrans(m_oDba);
    }
    public override void Connect(IDBAccessor dba)
    {
        base.Connect(dba);
        dataRefRepo.JoinTrans(m_oDba);
    }
    public override void JoinTrans(IDBAccessor dba)
    {
        base.JoinTrans(dba);
        dataRefRepo.JoinTrans(m_oDba);
    }

    public override void JoinTrans(BaseDBOperator x)
    {
        base.JoinTrans(x);
        // This overload hands the operator itself, not m_oDba, to the companion repo.
        dataRefRepo.JoinTrans(x);
    }

    /*
     * Overriden functions explicitly defined ended here
     */

    public ESTmpWordRepo() : base() { }

    /*
     * Overrides base class function
     * Owing to the sequence in which base repo's constructor is executed, this function will be called when
     * base constructor finishes its job. Here you can add tables in addition to those already
     * added in base repo.
     * Note in case constructor in base class is overridden, it can only be implemented at the end of the overriden constructor.
    */
    protected override void Init_()
    {
        base.Init_();
        // ES_TmpWord extends the main object one-to-one and is saved with add-or-update; its RtId
        // is the key that the child tables below join on.
        AddSubTable("ES_TmpWord", "", "", "", true, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2One, "", "");
        // Every ES_TmpWord field reuses the same display-name entry; only the column names, types
        // and sizes differ.
        AddFldInSub("ES_TmpWord", "RtId", ESDataTypes.ESString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, true);
        AddFldInSub("ES_TmpWord", "objId", ESDataTypes.ESNumber, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);
        AddFldInSub("ES_TmpWord", "RtNo", ESDataTypes.ESString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
        AddFldInSub("ES_TmpWord", "RtName", ESDataTypes.ESString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 100);
        AddFldInSub("ES_TmpWord", "ClassId", ESDataTypes.ESNumber, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInSub("ES_TmpWord", "Ver", ESDataTypes.ESNumber, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInSub("ES_TmpWord", "OrdNum", ESDataTypes.ESNumber, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInSub("ES_TmpWord", "ExportFileType", ESDataTypes.ESNumber, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInSub("ES_TmpWord", "MailMerge", ESDataTypes.ESNumber, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        AddFldInSub("ES_TmpWord", "MergeRow", ESDataTypes.ESNumber, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        AddFldInSub("ES_TmpWord", "MergeCol", ESDataTypes.ESNumber, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        AddFldInSub("ES_TmpWord", "CustomSubTmp", ESDataTypes.ESNumber, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        AddFldInSub("ES_TmpWord", "UpdTime", ESDataTypes.ESTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInSub("ES_TmpWord", "CreateNamingRuleSpec", ESDataTypes.ESString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false);
        AddFldInSub("ES_TmpWord", "ReCreateNamingRuleSpec", ESDataTypes.ESString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false);
        AddFldInSub("ES_TmpWord", "FileFormat", ESDataTypes.ESNumber, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        // Deleting the main object cascades to this row through ObjId; RtNo and RtName are each
        // declared as alternate keys, which matches the uniqueness that isUnique checks.
        AddFk("ES_TmpWord", "ObjId", "ObjId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);
        AddAk("ES_TmpWord", "RtNo");
        AddAk("ES_TmpWord", "RtName");

        // Template file blobs, one-to-many on RtId with save action none; the add and update paths
        // name this table explicitly in their table lists.
        AddSubTable("ES_TmpAdd", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many);
        AddFldInSub("ES_TmpAdd", "RtId", ESDataTypes.ESString, "", "", 20, true);
        AddFldInSub("ES_TmpAdd", "TmpFile", ESDataTypes.ESBlob);
        AddFldInSub("ES_TmpAdd", "UpdTime", ESDataTypes.ESTime);
        AddFk("ES_TmpWord", "ES_TmpAdd", "RtId", "RtId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);

        // Parameters are declared with ES_v_WordParam as the second argument, and StdName and
        // StdType carry an extra true flag; both are read in getSubWordparams, but
        // tranBOToTable4WordParam writes neither.
        AddSubTable("ES_WordParam", "ES_v_WordParam", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many); 
        AddFldInSub("ES_WordParam", "ParamId", ESDataTypes.ESNumber, "", "", 0, true);
        AddFldInSub("ES_WordParam", "RtId", ESDataTypes.ESString, "", "", 20, false);
        AddFldInSub("ES_WordParam", "ParamName", ESDataTypes.ESString, "", "", 10, false);
        AddFldInSub("ES_WordParam", "ParamDesc", ESDataTypes.ESString, "", "", 100, false);
        AddFldInSub("ES_WordParam", "ParamType", ESDataTypes.ESNumber, "", "", 0, false);
        AddFldInSub("ES_WordParam", "ParamNo", ESDataTypes.ESNumber, "", "", 0, false);
        AddFldInSub("ES_WordParam", "MultiLine", ESDataTypes.ESNumber, "", "", 0, false);
        AddFldInSub("ES_WordParam", "ListFill", ESDataTypes.ESString, "", "", 4000, false);
        AddFldInSub("ES_WordParam", "StdId", ESDataTypes.ESNumber, "", "", 0, false);
        AddFldInSub("ES_WordParam", "StdName", ESDataTypes.ESString, "", "", 100, false, CESEnum_SysId.none, true);
        AddFldInSub("ES_WordParam", "StdType", ESDataTypes.ESNumber, "", "", 0, false, CESEnum_SysId.none, true);
        AddFldInSub("ES_WordParam", "UpdTime", ESDataTypes.ESTime);
        AddFk("ES_TmpWord", "ES_WordParam", "RtId", "RtId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);

        // Per-user sub template files keyed by RtId and UserId; getSubSubTmp, SaveSubTmp and
        // DeleteSubTmp all select on both columns.
        AddSubTable("ES_WordSubTmpAdd", "", "", "", false, BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many);
        AddFldInSub("ES_WordSubTmpAdd", "RtId", ESDataTypes.ESString, "", "", 20, true);
        AddFldInSub("ES_WordSubTmpAdd", "UserId", ESDataTypes.ESNumber, "", "", 0, true);
        AddFldInSub("ES_WordSubTmpAdd", "TmpFile", ESDataTypes.ESBlob);
        AddFk("ES_TmpWord", "ES_WordSubTmpAdd", "RtId", "RtId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);
    }

    protected override void GetBO_()
    {
        base.GetBO_();
    }

    /// <summary>
    /// Builds an ESTmpWord from main-table row r. _GetBO0 fills the base fields, then the
    /// ES_TmpWord row and the parameters are copied, and optionally the template file and the
    /// current user's sub template. All of these come from sub tables that the caller must already
    /// have loaded. RtId_0 keeps the key as it was loaded, so that tranBOToTable can pass it as the
    /// original value when writing back.
    /// </summary>
    private ESTmpWord tranTableToBO(int r = 0, bool withTmpFile = false, bool getMoreInfo2Export = true, bool getSubTmp = false)
    {
        ESTmpWord x = new ESTmpWord();
        cBO bo = x;
        _GetBO0(ref bo, r, getMoreInfo2Export, getMoreInfo2Export);
        x.RtId = MainTable.GetFldValue<string>("RtId", r);
        x.RtId_0 = x.RtId;
        // getSubTmpWord matches rows on x.ObjId as it stands after _GetBO0, and it may overwrite
        // RtId from the ES_TmpWord row; the parameter and file helpers match on RtId, so they run
        // after it.
        getSubTmpWord(ref x);
        getSubWordparams(ref x);
        if (withTmpFile)
            getSubWordTmpAdd(ref x);
        if (getSubTmp)
            getSubSubTmp(ref x);
        return x;
    }

    private void getSubTmpWord(ref ESTmpWord x)
    {
        // Copies the first ES_TmpWord row whose ObjId equals the object's; with no match, the
        // object keeps its defaults. checkoutRowNoSn and Name_0 record the loaded number and name,
        // which tranBOToTable later passes as the previous values of RtNo and RtName. Flag columns
        // map 1 to true and any other value to false.
        BOTable t = null;
        t = SubTable("ES_TmpWord");
        for (int r = 0; r < t.RecordNum; r++)
        {
            if (x.ObjId == t.GetFldValue<int>("ObjId", r))
            {
                x.RtNo = t.GetFldValue<string>("RtNo", r);
                x.checkoutRowNoSn = x.RtNo;
                x.RtName = t.GetFldValue<string>("RtName", r);
                x.Name_0 = x.RtName;
                x.RtId = t.GetFldValue<string>("RtId", r);
                x.ObjId = t.GetFldValue<int>("objId", r);
                x.RtNo = t.GetFldValue<string>("RtNo", r);
                x.RtName = t.GetFldValue<string>("RtName", r);
                x.ClassId = t.GetFldValue<int>("ClassId", r);
                x.Ver = t.GetFldValue<int>("Ver", r);
                x.OrdNum = t.GetFldValue<int>("OrdNum", r);
                x.ExportFileType = t.GetFldValue<CESEnum_ExportFileType>("ExportFileType", r);
                x.MailMerge = t.GetFldValue<int>("MailMerge", r) == 1;
                x.MergeRow = t.GetFldValue<int>("MergeRow", r);
                x.MergeCol = t.GetFldValue<int>("MergeCol", r);
                x.CustomSubTmp = t.GetFldValue<int>("CustomSubTmp", r) == 1;
                x.NamingRule.CreateNamingRuleSpec = t.GetFldValue<string>("CreateNamingRuleSpec", r);
                x.NamingRule.ReCreateNamingRuleSpec = t.GetFldValue<string>("ReCreateNamingRuleSpec", r);
                x.FileFormat = t.GetFldValue<CESEnum_fileFormatWord>("FileFormat", r);
                break;
            }
        }
    }

    private void getSubWordparams(ref ESTmpWord x)
    {
        // Appends, in table order, every loaded ES_WordParam row whose RtId equals the template's;
        // rows of other templates are skipped.
        BOTable t = null;
        t = SubTable("ES_WordParam");
        ESWordParam p = null;
        for (int r = 0; r < t.RecordNum; r++)
        {
            if (x.RtId != t.GetFldValue<string>("RtId", r))
                continue;
            p = new ESWordParam();
            p.ParamId = t.GetFldValue<int>("ParamId", r);
            p.RtId = t.GetFldValue<string>("RtId", r);
            p.ParamName = t.GetFldValue<string>("ParamName", r);
            p.ParamDesc = t.GetFldValue<string>("ParamDesc", r);
            p.ParamType = t.GetFldValue<int>("ParamType", r);
            p.ParamNo = t.GetFldValue<int>("ParamNo", r);
            p.StdId = t.GetFldValue<int>("StdId", r);
            p.StdName = t.GetFldValue<string>("StdName", r);
            p.StdType = (CESEnum_StdType)t.GetFldValue<int>("StdType", r);
            p.MultiLine = t.GetFldValue<int>("MultiLine", r) == 1;
            p.ListFill = t.GetFldValue<string>("ListFill", r);

            x.AddParam(p);
        }
    }

    private void getSubWordparams(ref ESWordParams x)
    {
        // Replaces x with a new collection holding every loaded parameter row, unfiltered, added
        // under ParamName and ParamId; the update path calls it after narrowing the sub table to
        // one template's rows.
        x = new ESWordParams();
        BOTable t = null;
        t = SubTable("ES_WordParam");
        ESWordParam p = null;
        for (int r = 0; r < t.RecordNum; r++)
        {
            p = new ESWordParam();
            p.ParamId = t.GetFldValue<int>("ParamId", r);
            p.RtId = t.GetFldValue<string>("RtId", r);
            p.ParamName = t.GetFldValue<string>("ParamName", r);
            p.ParamDesc = t.GetFldValue<string>("ParamDesc", r);
            p.ParamType = t.GetFldValue<int>("ParamType", r);
            p.ParamNo = t.GetFldValue<int>("ParamNo", r);
            p.StdId = t.GetFldValue<int>("StdId", r);
            p.StdName = t.GetFldValue<string>("StdName", r);
            p.StdType = (CESEnum_StdType)t.GetFldValue<int>("StdType", r);
            p.MultiLine = t.GetFldValue<int>("MultiLine", r) == 1;
            p.ListFill = t.GetFldValue<string>("ListFill", r);
            x.Add(p.ParamName, p, p.ParamId);
        }
    }

    private void getSubWordTmpAdd(ref ESTmpWord x)
    {
        // Sets TmpFile to the value GetFldSource gives for TmpFile when a loaded ES_TmpAdd row
        // carries this template's RtId; getExistingTmpFile treats such a value as a file path.
        BOTable t = null;
        t = SubTable("ES_TmpAdd");
        for (int r = 0; r < t.RecordNum; r++)
        {
            if (x.RtId == t.GetFldValue<string>("RtId", r))
                x.TmpFile = t.GetFldSource("TmpFile", 0);
        }
    }

    private void getSubSubTmp(ref ESTmpWord x)
    {
        // Takes the sub template of the logged-in user only; if several rows match, the last one
        // read wins.
        BOTable t = null;
        t = SubTable("ES_WordSubTmpAdd");
        for (int r = 0; r < t.RecordNum; r++)
        {
            if (x.RtId == t.GetFldValue<string>("RtId", r) &&
                this.st.loginInfo.userId == t.GetFldValue<int>("UserId", r))
                x.SubTmpFile = t.GetFldSource("TmpFile", r);
        }
    }

    protected override void SetBO_()
    {
        base.SetBO_();
    }

    private void tranBOToTable(ref ESTmpWord x, string fileName = "")
    {
        // Writes the object into row 0 of ES_TmpWord and its child tables after _SetBO0 has filled
        // the main table. Key columns receive the current value together with the value recorded
        // at load time; for example, RtNo gets No and checkoutRowNoSn.
        cBO bo = x;
        _SetBO0(ref bo, true, true);
        int r = 0;
        BOTable t = SubTable("ES_TmpWord");
        t.SetFldValue("RtId", x.RtId, x.RtId_0, r);
        t.SetFldValue("ObjId", x.ObjId, r);
        t.SetFldValue("RtNo", x.No, x.checkoutRowNoSn, r);
        t.SetFldValue("RtName", x.Name, x.Name_0, r);
        t.SetFldValue("ClassId", x.ClassId, r);
        // An existing template gets Ver written as the text Ver+1 in plainText state, which raises
        // the stored number instead of overwriting it with the in-memory value; a new template
        // stores x.Ver as it is.
        if (x.ExistsInDB)
            t.SetFldValue("Ver", "Ver+1", r, false, null, Enum_FldValueState.plainText);
        else
            t.SetFldValue("Ver", x.Ver, r);
        t.SetFldValue("OrdNum", x.OrdNum, r);
        t.SetFldValue("ExportFileType", x.ExportFileType, r);
        t.SetFldValue("MailMerge", x.MailMerge ? 1 : 0, r);
        t.SetFldValue("MergeRow", x.MergeRow, r);
        t.SetFldValue("MergeCol", x.MergeCol, r);
        t.SetFldValue("CustomSubTmp", x.CustomSubTmp ? 1 : 0, r);

        t.SetFldValue("CreateNamingRuleSpec", x.NamingRule.CreateNamingRuleSpec, r);
        t.SetFldValue("ReCreateNamingRuleSpec", x.NamingRule.ReCreateNamingRuleSpec, r);
        t.SetFldValue("FileFormat", x.FileFormat, r);
        tranBOToTable4TmpAdd(x, fileName);
        tranBOToTable4WordParam(x);
    }

    private void tranBOToTable4TmpAdd(ESTmpWord x, string fileName)
    {
        // Always sets the RtId key of row 0, but attaches a file only when fileName is given,
        // passing the file name as the source argument with an empty value.
        int r = 0;
        BOTable t = SubTable("ES_TmpAdd");
        t.SetFldValue("RtId", x.RtId, x.RtId_0, r);
        if (!string.IsNullOrEmpty(fileName))
            t.SetFldValue("TmpFile", "", r, false, fileName);
    }

    private void tranBOToTable4WordParam(ESTmpWord x)
    {
        // Row r of ES_WordParam mirrors Params[r], and MultiLine is stored as 1 or 0.
        BOTable t = SubTable("ES_WordParam");
        ESWordParam p;
        for (int r = 0; r < x.Params.Count; r++)
        {
            p = x.Param(r);
            t.SetFldValue("ParamId", p.ParamId, r);
            t.SetFldValue("RtId", p.RtId, r);
            t.SetFldValue("ParamName", p.ParamName, r);
            t.SetFldValue("ParamDesc", p.ParamDesc, r);
            t.SetFldValue("ParamType", p.ParamType, r);
            t.SetFldValue("ParamNo", p.ParamNo, r);
            t.SetFldValue("StdId", p.StdId, r);
            t.SetFldValue("MultiLine", p.MultiLine ? 1 : 0, r);
            t.SetFldValue("ListFill", p.ListFill, r);
        }
    }

    /// <summary>
    /// checks whether the tmp no and the tmp name are unique
    /// </summary>
    public void isUnique(string rtNo, string rtName, ref bool noIsUnique, ref bool nameIsUnique, string exceptRtId = "")
    {
        // Only ever sets a flag to true, so callers must start both flags at false. exceptRtId
        // leaves out the template being edited, so its own number and name do not count as taken.
        if (GetOne(rtNo, CESEnum_KeyName.esByNo, false, exceptRtId) == null)
            noIsUnique = true;
        if (GetOne(rtName, CESEnum_KeyName.esbyname, false, exceptRtId) == null)
            nameIsUnique = true;
    }

    /// <summary>
    /// </summary>
    /// <param name="rtName"></param>
    /// <param name="withTmpFile"></param>
    /// <param name="getMoreInfo2Export">for export to be more specific</param>
    /// <param name="getSubTmp"></param>
    /// <returns></returns>
    public ESTmpWord GetOneByName(string rtName, bool withTmpFile = false, bool getMoreInfo2Export = false, bool getSubTmp = false)
    {
        // Clears earlier values and filters, then looks for the Word-type main object by its
        // object name. The parameter table is always loaded; the file and per-user sub template
        // tables are added on request, and tranTableToBO reads only what was loaded here. Returns
        // null both when the query fails and when no object matches.
        ClearValuesAndFilter();
        MainTable.SetFilter("ObjType", (int)CESEnum_objType.objWord);
        MainTable.SetFilter("ObjName", rtName);
        // Example: with withTmpFile and getSubTmp both true, the list is the base list plus
        // ",ES_WordParam,ES_TmpAdd,ES_WordSubTmpAdd".
        string tableList = SubTablesToGet_() + ",ES_WordParam";
        if (withTmpFile)
            tableList += ",ES_TmpAdd";
        if (getSubTmp)
            tableList += ",ES_WordSubTmpAdd";
        if (!GetOne(false, tableList))
            return null;
        if (MainTable.RecordNum == 0)
            return null;

        ESTmpWord x = tranTableToBO(0, withTmpFile, true, getSubTmp);

        // Resolving standards and naming-rule descriptions costs several extra queries, so it runs
        // only when asked.
        if (getMoreInfo2Export)
            getMoreInfo4Export(ref x);

        return x;
    }

    /// <summary>
    /// 根据报告单模板名称，获取对应id
    /// </summary>
    /// <param name="name"></param>
    /// <returns></returns>
    internal string getRtIdByName(string name)
    {
        // Returns "" for an empty name or when no template has that name; a failed query throws.
        // Clearing the table first keeps filters left by an earlier call from narrowing this
        // lookup.
        if (string.IsNullOrEmpty(name)) return "";
        BOTable t = SubTable("ES_TmpWord");
        t.ClearValuesAndFilter();
        t.SetFilter("RtName", name);
        if (!t.GetOne("RtId"))
            ThrowError(t.ErrInfo);
        if (t.RecordNum == 0)
            return "";
        return t.GetFldText("RtId", 0);
    }

    private void getMoreInfo4Export(ref ESTmpWord x)
    {
        // Works in two passes over the parameters. The first pass gathers, per standard type, the
        // ids of parameters that have a standard name into comma lists, so that each kind of
        // standard is fetched with one repo call. The second pass attaches each standard's export
        // description to fromXml. Lists are fetched before trees because list fields of the
        // GrpOther group add their tree ids to stdTreeList. Any failed fetch throws.
        string stdList = "";
        string stdDropdownList = "";
        string stdTreeList = "";
        foreach (ESWordParam param in x.Params)
        {
            if (!string.IsNullOrEmpty(param.StdName))
            {
                switch (param.StdType)
                {
                    case CESEnum_StdType.stdDropdown:
                        Pubfunc.f_appItemToList(param.StdId.ToString(), ref stdDropdownList, ",", false);
                        break;
                    case CESEnum_StdType.stdList:
                        Pubfunc.f_appItemToList(param.StdId.ToString(), ref stdList, ",", false);
                        break;
                    case CESEnum_StdType.stdTree:
                        Pubfunc.f_appItemToList(param.StdId.ToString(), ref stdTreeList, ",", false);
                        break;
                }
            }
        }

        // These start as empty collections, so when a kind has no ids the ContainsId checks in the
        // second pass find nothing.
        ESStdDropdowns stdDropdowns = new ESStdDropdowns();
        ESStdTrees stdTrees = new ESStdTrees();
        ESStdLists stdLists = new ESStdLists();
        CESType_FilterDropdown f = new CESType_FilterDropdown();

        if (!string.IsNullOrEmpty(stdDropdownList))
        {
            f.Ids = stdDropdownList;
            ESStdDropdownRepo repo = new ESStdDropdownRepo();
            repo.Connect(this.m_oDba);
            // The dropdown repo takes the id list itself, while the list and tree repos take the
            // shared filter f with its Ids set.
            stdDropdowns = repo.GetAll(stdDropdownList);
            if (stdDropdowns == null)
                ThrowError(repo.ErrInfo);
        }

        if (!string.IsNullOrEmpty(stdList))
        {
            f.Ids = stdList;
            ESStdListRepo repo = new ESStdListRepo();
            repo.Connect(this.m_oDba);
            stdLists = repo.GetAll(f, true);
            if (stdLists == null)
                ThrowError(repo.ErrInfo);
            // Only GrpOther lists contribute here: each of their fields with a nonzero TreeId adds
            // that tree id, so fields with TreeId 5 and 0 add only "5".
            foreach (ESStdList l in stdLists)
            {
                if (l.GrpType != CESEnum_ListGrpType.GrpOther)
                    continue;
                for (int i = 0; i < l.CountListFld; ++i)
                {
                    if (l.ListFld(i).TreeId != 0)
                        Pubfunc.f_appItemToList(l.ListFld(i).TreeId.ToString(), ref stdTreeList, ",", false);
                }
            }
        }

        string sIds = stdTreeList; // avoid conflict with another variable defined in the later part of this function
        if (!string.IsNullOrEmpty(sIds))
        {
            f.Ids = sIds;
            ESStdTreeRepo repo = new ESStdTreeRepo();
            repo.Connect(this.m_oDba);
            stdTrees = repo.GetAll(f, true);
            if (stdTrees == null)
                ThrowError(repo.ErrInfo);
        }
        foreach (ESWordParam param in x.Params)
        {
            switch (param.StdType)
            {
                case CESEnum_StdType.stdDropdown:
                    if (stdDropdowns.ContainsId(param.StdId))
                        param.fromXml = stdDropdowns.ItemById(param.StdId).ToExportDesc();
                    break;
                case CESEnum_StdType.stdList:
                    if (stdLists.ContainsId(param.StdId))
                    {
                        // List parameters also get ListFillDesc, in which the ids of ListFill are
                        // turned into names for export.
                        param.fromXml = stdLists.ItemById(param.StdId).ToExportDesc(stdTrees);
                        param.ListFillDesc = getListFillDesc(param.ListFill, stdLists.ItemById(param.StdId), x.Params);
                    }
                    break;
                case CESEnum_StdType.stdTree:
                    if (stdTrees.ContainsId(param.StdId))
                        param.fromXml = stdTrees.ItemById(param.StdId).ToExportDesc();
                    break;
                default: break;
            }
        }

        // When either naming-rule spec is set, its tags are rewritten in readable form using the
        // first style-1 table of this template. A field with RttId 4 and Id 9, on table Orders and
        // named Date, turns "<T4.F9>" into "<Orders.Date>". With no such table, the descriptions
        // are not assigned.
        if (!string.IsNullOrEmpty(x.NamingRule.CreateNamingRuleSpec) || !string.IsNullOrEmpty(x.NamingRule.ReCreateNamingRuleSpec))
        {
            CESType_FilterRtTable r = new CESType_FilterRtTable();
            r.RtId = x.RtId;
            r.Style = 1;// ES_viewTable
            ESRtTableRepo trepo = new ESRtTableRepo();
            trepo.Connect(this.m_oDba);
            ESRtTables ts = trepo.GetAll(r, true);
            if (ts.Count > 0)
            {
                string input = x.NamingRule.CreateNamingRuleSpec;
                string input2 = x.NamingRule.ReCreateNamingRuleSpec;
                string rtttag = "";
                string rttdesc = "";
                ESRtTable t = ts.Item(0);
                foreach (ESRtField f_ in t.Fields)
                {
                    rtttag = string.Format("<T{0}.F{1}>", f_.RttId, f_.Id);
                    rttdesc = string.Format("<{0}.{1}>", f_.DtName, f_.Name);
                    input = input.Replace(rtttag, rttdesc);
                    input2 = input2.Replace(rtttag, rttdesc);
                }
                x.NamingRule.CreateNamingRuleDesc = input;
                x.NamingRule.ReCreateNamingRuleDesc = input2;
            }
        }
    }
    private string getListFillDesc(string listFill, ESStdList l, ESWordParams ps)
    {
        // Turns ListFill, a comma list of listFieldId->paramId pairs, into names: with list field
        // 3 named Qty and parameter 12 named Count, "3->12" becomes "Qty->Count". An id with no
        // match keeps its number, and an empty ListFill gives "".
        if (string.IsNullOrEmpty(listFill)) return "";
        string ret = "";

        string[] items1 = listFill.Split(',');
        string listfldid = "";
        string paramid = "";
        int paramIdint = 0;
        for (int i = 0; i < items1.Length; ++i)
        {
            string s = items1[i]; // listfldid->paramid
            Pubfunc.SplitStr(items1[i], "->", ref listfldid, ref paramid);
            // A non-numeric field id throws here, before any lookup.
            int.Parse(listfldid);

            if (l.ListFld(listfldid) != null)
                listfldid = l.ListFld(listfldid).FldName;
            // A non-numeric parameter id throws as well.
            paramIdint = int.Parse(paramid);
            if (ps.ContainsId(paramIdint))
                paramid = ps.ItemById(paramIdint).ParamName;

            Pubfunc.f_appItemToList(string.Format("{0}->{1}", listfldid, paramid), ref ret, ",", false);
        }

        return ret;
    }

    /// <summary>
    /// </summary>
    /// <param name="rtIdOrName"></param>
    /// <param name="byWhat"></param>
    /// <param name="withTmpFile"></param>
    /// <param name="exceptRtId">only needed when ByName &amp;&amp; the name is copied from the original tmp</param>
    /// <param name="getSubTmp"></param>
    /// <returns></returns>
    public ESTmpWord GetOne(string rtIdOrName, CESEnum_KeyName byWhat = CESEnum_KeyName.esById, bool withTmpFile = false, string exceptRtId = "", bool getMoreInfo2Export = false, bool getSubTmp = false)
    {
        // Resolves any key to the template name, then loads through GetOneByName. By id or by
        // number, the name is read from ES_TmpWord first. By name, that lookup runs only when
        // exceptRtId is given, so that the RtId <> filter can reject the excluded template;
        // otherwise the given name is used directly. Any other byWhat value also passes the
        // argument on as a name.
        ClearValuesAndFilter();
        string rtName = rtIdOrName;
        BOTable t = SubTable("ES_TmpWord");
        // This filter stays on the table for whichever lookup runs next; for example, isUnique's
        // check by number then ignores the edited template's own row.
        if (!string.IsNullOrEmpty(exceptRtId))
            t.SetFilter("RtId", exceptRtId, "<>");
        if (byWhat == CESEnum_KeyName.esById)
        {
            t.SetFilter("RtId", rtIdOrName);
            if (!t.GetOne("RtName"))
            {
                SetErr(t.ErrInfo);
                return null;
            }
            rtName =  t.GetFldText("RtName", 0);
        }
        else if (byWhat == CESEnum_KeyName.esByNo)
        {
            t.SetFilter("RtNo", rtIdOrName);
            if (!t.GetOne("RtName"))
            {
                SetErr(t.ErrInfo);
                return null;
            }
            rtName = t.GetFldText("RtName", 0);
        }
        else if (byWhat == CESEnum_KeyName.esbyname && !string.IsNullOrEmpty(exceptRtId))
        {
            t.SetFilter("RtName", rtIdOrName);
            if (!t.GetOne("RtName"))
            {
                SetErr(t.ErrInfo);
                return null;
            }
            rtName = t.GetFldText("RtName", 0);
        }
        return GetOneByName(rtName, withTmpFile, getMoreInfo2Export, getSubTmp);
    }

    public ESTmpWords GetAll()
    {
        // Lists every Word-type object; rows are converted without files, export details or sub
        // templates, and null means the list query failed.
        ClearValuesAndFilter();
        MainTable.SetFilter("ObjType", (int)CESEnum_objType.objWord);

        if (!GetList())
            return null;
        ESTmpWords xs = new ESTmpWords();
        ESTmpWord x = null;
        for (int r = 0; r < MainTable.RecordNum; ++r)
        {
            x = tranTableToBO(r, false, false, false);
            xs.Add(x);
        }

        return xs;
    }

    /// <summary>
    /// Get the rt under the ruleset and the tmp to be referred in CustomQry 
    /// </summary>
    /// <param name="x"></param>
    /// <returns></returns>
    public bool GetDependTmps(ESTmpWord x, ref string rtIds, ref string rtNames)
    {
        // Appends to rtIds and rtNames, in matching order, the templates this one depends on:
        // those reached through its rule set's data tables, through standards used by its
        // parameters, and through standards bound to its fields. Then every view found by
        // GetDependViews adds its own dependent templates through ESDBViewRepo. Any failure is
        // reported with SetErr and false, and the lists may already hold partial results by then.
        IESRecordset rs = null;
        try
        {
            string sql = "";
            sql += " select c.rtId,d.rtName from ES_Rules a,ES_RuleRel_DT b,ES_RTTS c,ES_Tmp d where a.rtId = ? and b.ruleId = a.ruleId and c.dtId = b.dtId and c.rtId = d.rtId";
            sql += " union ";
            sql += " select d.rtId,e.rtName from es_tmpword a, es_wordParam b, es_fillstd c, es_rtts d, es_tmp e where a.rtId = ? and a.rtId = b.rtId and b.stdId = c.stdId and c.dtId = d.DtId and d.rtId = e.rtId";
            sql += " union ";
            sql += " select e.rtId,e.rtName from es_tmpword a, es_wordStd b, es_fillstd c, es_v_rtfs d, es_tmp e, es_rtts f where a.rtId = ? and a.rtId = d.rtId and b.stdId = c.stdId and b.FldId = d.FldId and c.dtId = f.dtId and e.rtId = f.RtId";
            // Each of the three union parts has its own ? placeholder for the same RtId, so the
            // value is bound three times, in order.
            cESParams prm = new cESParams();
            DBHelper.SetCol(ref prm, "rtId1", x.RtId);
            DBHelper.SetCol(ref prm, "rtId2", x.RtId);
            DBHelper.SetCol(ref prm, "rtId3", x.RtId);
            rs = m_oDba.ExecQuery(sql, prm);
            while (!rs.eof)
            {
                Pubfunc.f_appItemToList(rs.get_fieldsText("rtId"), ref rtIds, ",", false);
                Pubfunc.f_appItemToList(rs.get_fieldsText("rtName"), ref rtNames, ",", false);
                rs.MoveNext();
            }

            string dtIds = GetDependViews(x.RtId);
            if (!string.IsNullOrEmpty(dtIds))
            {
                string[] sour_1 = dtIds.Split(',');
                ESDBViewRepo vrepo = new ESDBViewRepo();
                // The view repo connects with the connection state rather than joining this
                // accessor.
                vrepo.Connect(this.st);

                for (int set_1 = 0; set_1 < sour_1.Length; set_1++)
                {
                    // A non-numeric entry in dtIds throws in int.Parse and ends in the catch
                    // below.
                    vrepo.GetDependTmps(int.Parse(sour_1[set_1]), ref rtIds, ref rtNames);
                }
            }

            return true;
        }
        catch (Exception e)
        {
            SetErr("Error in ESTmpWord.GetDependTmps: " + e.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            // The using block disposes the recordset on every exit; when the query never ran and
            // rs is still null, it does nothing.
            using (rs)
            {
            };
        }
    }

    /// <summary>
    /// populate all the views that are directly and indirectly referred by the tmp and rule
    /// </summary>
    /// <param name="rtId"></param>
    public string GetDependViews(string rtId)
    {
        // Collects the DtIds of views used directly by the rule set, by parameter standards or by
        // field standards, then recursively every view those are built on. Each id is pushed
        // before its base views, and popping reverses that order: if view A is built on view B,
        // the stack holds A then B, and the result reads "B,A", base views first.
        StringBuilder sb = new StringBuilder();
        sb.Append("select c.DtId from ES_Rules a,ES_RuleRel_DT b,ES_ViewTable c where a.rtId = ? and b.ruleId = a.ruleId and c.dtId = b.dtId");
        sb.Append(" union ");
        sb.Append("select ES_ViewTable.DtId from ES_FillStd join ES_ViewTable on ES_FillStd.DtId = ES_ViewTable.DtId where exists (select 1 from ES_TmpWord join ES_WordParam on ES_TmpWord.RtId = ES_WordParam.RtId and ES_FillStd.StdId = ES_WordParam.StdId and ES_TmpWord.RtId = ?)");
        sb.Append(" union ");
        sb.Append("select ES_ViewTable.DtId from ES_FillStd join ES_ViewTable on ES_FillStd.DtId = ES_ViewTable.DtId where exists (select 1 from ES_TmpWord join es_v_rtfs on ES_TmpWord.RtId = es_v_rtfs.RtId join es_wordStd on es_v_rtfs.FldId = es_wordStd.FldId and ES_FillStd.StdId = es_wordStd.StdId and ES_TmpWord.RtId = ?)");
        cESParams prm = new cESParams();
        DBHelper.SetCol(ref prm, "rtId1", rtId);
        DBHelper.SetCol(ref prm, "rtId2", rtId);
        DBHelper.SetCol(ref prm, "rtId3", rtId);
        // Same three bindings as in GetDependTmps, one per union part.
        IESRecordset rs = m_oDba.ExecQuery(sb.ToString(), prm);
        string dtIds = "";
        Stack<int> st = new Stack<int>();
        while (!rs.eof)
        {
            st.Push(rs.get_fieldsInt(0));
            getDependViews(rs.get_fieldsInt(0), st);
            rs.MoveNext();
        }
        while (st.Count > 0)
        {
            Pubfunc.f_appItemToList(st.Pop().ToString(), ref dtIds, ",", false);
        }
        return dtIds;
    }

    void getDependViews(int dtId, Stack<int> st)
    {
        // Both the base-table list and the name are wrapped in commas so that only whole names
        // match: BaseTables "A,VB" becomes ",A,VB,", which contains ",VB," but not ",B,". Names
        // containing sys_ are left out. SQL Server joins strings with +, the other systems with
        // ||.
        string sqlDepend = string.Format(@"select DtId from ES_DataTable  dt where IsView = 1 and CharIndex( ',' {1} DtName {1} ',',(select ',' {1} BaseTables {1} ',' from ES_ViewTable where DtId = '{0}')) > 0 and CharIndex('sys_',dtName) = 0", dtId, m_oDba.DBMSType == DBMSTypes.eSQLServer? "+": "||");
        // CharIndex exists only on SQL Server, so the function name is swapped here for PostgreSQL
        // and Firebird, and PostgreSQL also takes the "substring in string" form. The argument
        // order written above is kept as is.
        if (m_oDba.DBMSType == DBMSTypes.ePostgreSQL)
            sqlDepend = sqlDepend.Replace("CharIndex", "position").Replace(",(select", " in (select").Replace("'sys_',dtName", "'sys_' in dtName");
        else if (m_oDba.DBMSType == DBMSTypes.eFirebird)
            sqlDepend = sqlDepend.Replace("CharIndex", "fcharindex");
        cESParams prm = new cESParams();
        // The parameter set is empty because every value is already written into the SQL text.
        IESRecordset rs = m_oDba.ExecQuery(sqlDepend, prm);
        while (!rs.eof)
        {
            st.Push(rs.get_fieldsInt(0));
            getDependViews(rs.get_fieldsInt(0), st);
            rs.MoveNext();
        }
    }

    public bool FromXml(XmlElement tmpNode, ref ESTmpWord x, string fileName = "") // fileName needed under upload file model 
    {
        // Reads template properties from the TmpProp child and parameters from wordParams, then
        // adds the template when RtId is empty and updates it otherwise, in one transaction. A
        // false result from the add or update path returns at once, an exception rolls back, and
        // EndTrans runs in every case. After a commit, the object reloads itself with
        // RefreshByDB_.
        XmlElement n = (XmlElement)tmpNode.SelectSingleNode("TmpProp");
        x.Name = Pubfunc.getNodeAttr(n, "rtName", "");
        x.No = Pubfunc.getNodeAttr(n, "rtNo", "");
        x.ExportFileType = (CESEnum_ExportFileType)Pubfunc.getNodeAttr(n, "exportFileType", 0);
        x.ClassFullName = Pubfunc.getNodeAttr(n, "ClassFullName", "");
        x.MailMerge = Pubfunc.getNodeAttr(n, "MailMerge", 0) == 1;
        x.MergeRow = Pubfunc.getNodeAttr(n, "MergeRow", 0);
        x.MergeCol = Pubfunc.getNodeAttr(n, "MergeCol", 0);
        x.CustomSubTmp = Pubfunc.getNodeAttr(n, "CustomSubTmp", 0) == 1;
        x.FileFormat = (CESEnum_fileFormatWord)Pubfunc.getNodeAttr(n, "fileFormat", 0);
        x.LogoPath = Pubfunc.getNodeAttr(n, "LogoExportPath", "");
        // A logo path is stored relative to the work directory, so a non-empty value is prefixed
        // with the work directory string; an empty value stays empty.
        if (!string.IsNullOrEmpty(x.LogoPath))
            x.LogoPath = DBHelper.GetKKWkDir(this.m_oConnState) + x.LogoPath;

        int classId = 0;
        // ClassId is changed only when ClassFullName is present; otherwise x keeps the class it
        // had.
        if (!string.IsNullOrEmpty(x.ClassFullName))
        {
            ESTmpClassRepo crepo = new ESTmpClassRepo();
            crepo.Connect(this.m_oConnState);
            classId = crepo.GetClassIdByFullName(x.ClassFullName);
            x.ClassId = classId;
        }

        XmlElement paramsNode = (XmlElement)tmpNode.SelectSingleNode("wordParams");
        x.Params.FromXml(paramsNode);

        bool b = false;
        try
        {
            BeginTrans(ref b);
            if (string.IsNullOrEmpty(x.RtId))
            {
                if (!tranDataToTableForAdd(ref x, fileName))
                    return false;
            }
            else
            {
                if (!tranDataToTableForUpdate(ref x, fileName))
                    return false;
            }

            bool r = CommitTrans(ref b);
            if (r)
                x.RefreshByDB_();
            return r;
        }
        catch (System.Exception ex)
        {
            RollbackTrans(ref b);
            SetErr("Error in ESTmpWordRepo.FromXml: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(b);
        }
    }

    public bool FromXml_ParamStd(XmlElement tmpNode, ESTmpWord x)
    {
        // For each parameter element under wordParams, imports the attached standard and binds the
        // new standard id to the parameter of the same name. Elements without a name, without a
        // matching parameter or without a std child are skipped. The first import that yields id 0
        // ends the call with false, before anything is saved. Afterwards only StdId and ListFill
        // are written, keyed by ParamId, and nothing is written when no parameter got a standard.
        bool b2Save = false;
        XmlElement paramNode = (XmlElement)tmpNode.SelectSingleNode("wordParams");
        XmlNode n;
        CESEnum_StdType stdtype;
        int stdid = 0;
        string stdname = "";
        string paramname;
        ESStdList stdl = null;
        ESWordParam param = null;
        foreach (XmlElement fnode in paramNode.ChildNodes)
        {
            paramname = Pubfunc.getNodeAttr(fnode, "paramName");
            if (string.IsNullOrEmpty(paramname))
                continue;
            param = x.Params.Item(paramname);
            if (param == null)
                continue;
            n = fnode.SelectSingleNode("std");
            if (n == null)
                continue;

            stdid = 0;
            stdtype = (CESEnum_StdType)Pubfunc.getNodeAttr(n, "StdType", 0);
            stdname = Pubfunc.getNodeAttr(n, "Name", "");
            switch (stdtype)
            {
                case CESEnum_StdType.stdDropdown:
                    {
                        ESStdDropdownRepo repo = new ESStdDropdownRepo();
                        repo.Connect(this.m_oConnState);
                        stdid = repo.ImportFromXml((XmlElement)n, stdname);
                        if (stdid == 0)
                            SetErr(repo.ErrInfo);
                    }
                    break;
                case CESEnum_StdType.stdList:
                    {
                        ESStdListRepo repo = new ESStdListRepo();
                        repo.Connect(this.m_oConnState);
                        // stdl receives the imported list, so that its field ids can be matched
                        // below.
                        stdid = repo.f_impStdListFromXml((XmlElement)n, stdname, ref stdl);
                        if (stdid == 0)
                            SetErr(repo.ErrInfo);
                        // ListFillDesc holds name pairs in the form getListFillDesc produces, and
                        // they are mapped back to ids in the new list: "Qty->Count" becomes
                        // "3->12" when the imported field Qty has FldId 3 and parameter Count has
                        // ParamId 12. A pair whose field or parameter id comes out 0 is dropped.
                        // ListFill changes only when ListFillDesc is set.
                        string listFillDesc = param.ListFillDesc;
                        if (!string.IsNullOrEmpty(listFillDesc))
                        {
                            string listFillId = "";
                            string[] items = listFillDesc.Split(',');
                            string lfname = "", paramname1 = "";
                            int paramid = 0, fldid = 0;
                            for (int i = 0; i < items.Length; ++i)
                            {
                                Pubfunc.SplitStr(items[i], "->", ref lfname, ref paramname1);
                                paramid = x.Params.Item(paramname1).ParamId;
                                fldid = 0;
                                for (int j = 0; j < stdl.CountListFld; ++j)
                                {
                                    if (stdl.ListFld(j).FldName == lfname)
                                    {
                                        fldid = stdl.ListFld(j).FldId;
                                        break;
                                    }
                                }
                                if (paramid != 0 && fldid != 0)
                                    Pubfunc.f_appItemToList(string.Format("{0}->{1}", fldid.ToString(), paramid.ToString()), ref listFillId, ",", false);
                            }
                            param.ListFill = listFillId;
                        }
                    }
                    break;
                case CESEnum_StdType.stdTree:
                    {
                        ESStdTreeRepo repo = new ESStdTreeRepo();
                        repo.Connect(this.m_oConnState);
                        stdid = repo.ImportFromXml((XmlElement)n, stdname);
                        if (stdid == 0)
                            SetErr(repo.ErrInfo);
                    }
                    break;
            }
            if (stdid == 0)
                return false;
            b2Save = true;
            param.StdId = stdid;
        }
        if (!b2Save)
            return true;
        bool t = false;
        try
        {
            BeginTrans(ref t);

            BOTable rt = SubTable("ES_WordParam");
            rt.ClearValuesAndFilter();

            // Every parameter is written, not only those that got a standard, so unchanged
            // parameters are rewritten with their current values.
            for (int r = 0; r < x.Params.Count; r++)
            {
                ESWordParam p = x.Param(r);
                rt.SetFldValue("ParamId", p.ParamId, p.ParamId, r);
                rt.SetFldValue("StdId", p.StdId, r);
                rt.SetFldValue("ListFill", p.ListFill, r);
            }

            // "ParamId" is the key for matching rows, and "StdId,ListFill" are the only columns
            // updated.
            if (!rt.Update2DB(-1, "ParamId", "StdId,ListFill"))
                ThrowError(rt.ErrInfo);

            return CommitTrans(ref t);
        }
        catch (System.Exception ex)
        {
            RollbackTrans(ref t);
            SetErr("Error in ESTmpWordRepo.FromXml_ParamStd: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(t);
        }
    }
    public bool FromXml_NamingRule(XmlElement node, ESTmpWord x)
    {                       
        // Reads the readable naming rules from TmpProp, converts them with Desc2Spec against this
        // template's style-1 tables, and updates only the two spec columns of the ES_TmpWord row
        // for x.RtId. When both rules are empty or no such table exists, nothing is written and
        // true is returned. The transaction starts only once there is something to write.
        bool b = false;
        try
        {
            XmlElement p = (XmlElement)node.SelectSingleNode("TmpProp");
            x.NamingRule.CreateNamingRuleDesc = Pubfunc.getNodeAttr(p, "CreateNamingRule", "");
            x.NamingRule.ReCreateNamingRuleDesc = Pubfunc.getNodeAttr(p, "ReCreateNamingRule", "");

            if (!string.IsNullOrEmpty(x.NamingRule.CreateNamingRuleDesc) || !string.IsNullOrEmpty(x.NamingRule.ReCreateNamingRuleDesc))
            {//导入xml文件添加模板命名规则           
                CESType_FilterRtTable r = new CESType_FilterRtTable();
                r.RtId = x.RtId;
                r.Style = 1;// ES_viewTable 
                ESRtTableRepo trepo = new ESRtTableRepo();
                trepo.Connect(this.m_oDba);
                ESRtTables ts = trepo.GetAll(r, true, false, false, false);
                if (ts.Count > 0)
                {
                    x.NamingRule.Desc2Spec(ts);

                    BeginTrans(ref b);

                    BOTable rt = SubTable("ES_TmpWord");
                    rt.ClearValuesAndFilter();
                    rt.SetFilter("RtId", x.RtId);

                    rt.SetFldValue("RtId", x.RtId, x.RtId, 0);
                    rt.SetFldValue("CreateNamingRuleSpec", x.NamingRule.CreateNamingRuleSpec, 0, false, null, Enum_FldValueState.normal, true, false);
                    rt.SetFldValue("ReCreateNamingRuleSpec", x.NamingRule.ReCreateNamingRuleSpec, 0, false, null, Enum_FldValueState.normal, true, false);
                    if (!rt.Update2DB(-1, "RtId", "CreateNamingRuleSpec,ReCreateNamingRuleSpec"))
                        ThrowError(rt.ErrInfo);

                    return CommitTrans(ref b);
                }                
            }
            return true;
        }
        catch (System.Exception ex)
        {
            RollbackTrans(ref b);
            SetErr("Error in ESTmpWordRepo.FromXml_NamingRule: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(b);
        }
    }

    /// <param name="dba">note it will close other transactions! pass this param only to manage transration yourslef</param>
    /// <returns></returns>
    public bool Save(ref ESTmpWord x, string fileName = "", IDBAccessor dba = null)
    {
        // Adds or updates by x.ExistsInDB, after refreshing the designer details. With a caller's
        // accessor, the repo joins it and leaves the commit to the caller, so true then means the
        // rows were written but not committed. RefreshByDB_ runs on any true result.
        bool b = false;
        try
        {
            if (dba != null)
                JoinTrans(dba);
            x.RefreshDesigner_(this.m_oConnState);//refresh designer id&name from check designer func
            BeginTrans(ref b);

            bool r = false;
            if (x.ExistsInDB)
                r = tranDataToTableForUpdate(ref x, fileName);
            else
                r = tranDataToTableForAdd(ref x, fileName);
            if (!r)
                return false;

            // The commit happens here only when no accessor was passed in.
            if (dba == null)
                r = CommitTrans(ref b);

            if (r)
                x.RefreshByDB_();
            return r;
        }
        catch (System.Exception ex)
        {
            SetErr("Error in ESTmpWord.Save: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(b);
        }
    }
    private bool tranDataToTableForAdd(ref ESTmpWord x, string fileName)
    {
        // A new RtId is a system id with ".1" appended, so 57 gives "57.1"; an RtId set by the
        // caller is kept.
        if (string.IsNullOrEmpty(x.RtId))
            x.RtId = DBHelper.GetSysId(this.m_oDba, CESEnum_SysId.SysIdTmpId, 1) + ".1";
        x.ObjType = CESEnum_objType.objWord;
        // Parameters with ParamId 0 get new ids, and every parameter is tied to the template's
        // RtId before the rows are built.
        foreach (ESWordParam param in x.Params)
        {
            if (param.ParamId == 0)
                param.ParamId = DBHelper.GetSysId(this.m_oDba, CESEnum_SysId.SysIdWordParamId, 1);
            param.RtId = x.RtId;
        }
        // The creator is recorded as a designer with all four rights set: Dgn, Map, Qry and
        // Rewrite.
        cBODesignAci designer = new cBODesignAci();
        designer.DesignerId = this.m_oConnState.loginInfo.userId;
        designer.DesignerName = this.m_oConnState.loginInfo.userName;
        designer.Dgn = true;
        designer.Map = true;
        designer.Qry = true;
        designer.Rewrite = true;
        x.DesignAcl.Add(designer);

        // Values are cleared first so that no rows from an earlier call are saved along; Add then
        // saves the main object together with ES_TmpAdd and ES_WordParam.
        ClearValues();
        tranBOToTable(ref x, fileName);
        return Add(true, "ES_TmpAdd,ES_WordParam", true);
    }

    /// <param name="fileName">如果模板是从客户端第一次更新，需要连模板文件也带上</param>
    /// <returns></returns>
    bool tranDataToTableForUpdate(ref ESTmpWord x, string fileName = "")
    {
        // Loads the stored parameters of this template and assigns ids to new ones. For each
        // parameter that was renamed or retyped, it records an old:new pair, so that rule queries
        // mentioning it are rewritten before the template rows are written and updated. ES_TmpAdd
        // joins the update only when a file name is given.
        ClearValues();

        BOTable t = SubTable("ES_WordParam");
        t.ClearValuesAndFilter();
        t.SetFilter("RtId", x.RtId);
        // Only ParamName, ParamType and ParamId are fetched, which is all the comparison below
        // uses.
        if (!t.GetList(false, "ParamName,ParamType,ParamId"))
        {
            SetErr("Error in ESTmpWord._Update: " + t.ErrDescription, CESEnum_ErrType.Customed);
            return false;
        }

        ESWordParams oldParams = null;
        getSubWordparams(ref oldParams);

        ESWordParam op;
        string replaceParam = "";
        string oldParamDesc = "";
        string newParamDesc = "";
        foreach (ESWordParam p in x.Params)
        {
            if (p.ParamId == 0)
                p.ParamId = DBHelper.GetSysId(this.m_oDba, CESEnum_SysId.SysIdWordParamId, 1);
            else
            {
                // A parameter whose id is not among the stored ones is left untouched, its RtId
                // included.
                op = oldParams.ItemById(p.ParamId);
                if (op == null)
                    continue;

                if (op.ParamName != p.ParamName || op.ParamType != p.ParamType)
                {
                    oldParamDesc = op.ParamName;
                    // Types 1, 2 and 3 add [S], [N] and [D]; other types add nothing. Example:
                    // Amount of type 2 renamed to Total gives "Amount[N]:Total[N]", while a change
                    // from type 4 to type 5 with the same name yields identical descriptions and
                    // no pair.
                    switch (op.ParamType)
                    {
                        case 1: oldParamDesc += "[S]"; break;
                        case 2: oldParamDesc += "[N]"; break;
                        case 3: oldParamDesc += "[D]"; break;
                    }
                    newParamDesc = p.ParamName;
                    switch (p.ParamType)
                    {
                        case 1: newParamDesc += "[S]"; break;
                        case 2: newParamDesc += "[N]"; break;
                        case 3: newParamDesc += "[D]"; break;
                    }
                    if (oldParamDesc != newParamDesc)
                        Pubfunc.f_appItemToList(oldParamDesc + ":" + newParamDesc, ref replaceParam, ",", false);
                }
            }
            p.RtId = x.RtId;
        }

        // repairRuleQry joins this repo's transaction, so the query rewrites commit or fail
        // together with the template update.
        if (!string.IsNullOrEmpty(replaceParam))
            repairRuleQry(x.RtId, replaceParam);

        tranBOToTable(ref x, fileName);
        string tbs = "ES_TmpWord,ES_WordParam";
        if (!string.IsNullOrEmpty(fileName))
            tbs += ",ES_TmpAdd";
        return Update(true, tbs);
    }
    public bool Delete(ESTmpWord x)
    {
        // In one transaction, removes the rules on the template, sets its data-reference marks,
        // deletes its rt tables and finally deletes the main object row selected by ObjId. Any
        // failing step throws or returns false before the commit.
        bool b = false;
        try
        {
            BeginTrans(ref b);

            cRuleBaseRepo rrepo = new cRuleBaseRepo();
            rrepo.JoinTrans(this.m_oDba);
            if (!rrepo.DelByRt(x.RtId))
                ThrowError(rrepo.ErrInfo);

            dataRefRepo.SetDataRef(Enum_DataRef_RefType.eRefInLockExp, x.RtId);
            dataRefRepo.SetDataRef(Enum_DataRef_RefType.eRefInLockDeleteExp, x.RtId);
            dataRefRepo.SetDataRef(Enum_DataRef_RefType.eRefInCustomQry, x.RtId);

            ESRtTableRepo trepo = new ESRtTableRepo();
            trepo.JoinTrans(this.m_oDba);
            if (!trepo.DeleteAll_(x.RtId))
                ThrowError(trepo.ErrInfo);

            // Only the filter is cleared; the main object is then selected by ObjId, and
            // ES_TmpWord follows through the cascading foreign key declared in Init_.
            ClearFilter();
            MainTable.SetFilter("ObjId", x.ObjId);
            if (!Delete(true, true, true))
                return false;

            return CommitTrans(ref b);
        }
        catch (System.Exception ex)
        {
            SetErr("Error in ESTmpWord.Delete: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(b);
        }
    }
    public Dictionary<string, string> GetPicsToLocal(string nos, string picPath)
    {
        ESCasePic pic = new ESCasePic();
        // ESCasePic connects by connection state rather than joining this accessor.
        pic.Connect(this.m_oConnState);
        return pic.GetPicsToLocal(nos, picPath, true);
    }

    /// <summary>
    /// change all queries related to the param that has been replaced, in the fill expressions and the filter condition
    /// </summary>
    /// <param name="rtId"></param>
    /// <param name="replaceParam"></param>
    private void repairRuleQry(string rtId, string replaceParam)
    {
        // Each pair in replaceParam is split at ':' into old and new text. The rewrite is a plain
        // text replace in every fill expression and in the filter condition of each rule query of
        // the template, so with "Amount[N]:Total[N]" an expression holding Amount[N] ends up
        // holding Total[N]. Pairs apply in list order, descriptions are rebuilt, and each query is
        // saved within this repo's transaction.
        if (string.IsNullOrEmpty(replaceParam)) return;
        string[] repLetItems = replaceParam.Split(',');
        cRuleQryRepo repo = new cRuleQryRepo();
        repo.JoinTrans(this);
        cRuleQrys qrys = repo.GetAll(rtId, 0, false, false);
        // With no query list there is nothing to repair, and the call returns quietly.
        if (qrys == null) return;
        foreach (cRuleQry q in qrys)
        {
            cRuleQry x = q;
            foreach (string repLetItem in repLetItems)
            {
                string[] p = repLetItem.Split(':');
                foreach (ESRuleQry_FillItem f in x.FillManner)
                {
                    f.Expr = f.Expr.Replace(p[0], p[1]);
                }
                x.FilterCond = x.FilterCond.Replace(p[0], p[1]);
            }
            x.FillManner.MakeDesc(false);
            x.MakeDesc();
            repo.Update(ref x);
        }
    }

    /// <summary>
    /// </summary>
    /// <param name="x"></param>
    /// <param name="rtName"></param>
    public void GetDesigners(ref ESTmpWord x, string rtName)
    {
        // Both designer methods only cast the template to cBO for the base implementation, with
        // the object type fixed to Word.
        cBO bo = x;
        GetDesigners_(ref bo, rtName, CESEnum_objType.objWord);
    }

    /// <summary>
    /// </summary>
    /// <param name="x"></param>
    public bool SetDesigners(ESTmpWord x)
    {
        cBO bo = x;
        return base.SetDesigners(bo);
    }


    /// <summary>
    /// saves the user's own sub tmp
    /// </summary>
    /// <param name="rtid"></param>
    /// <param name="userid"></param>
    /// <param name="path">filename is always new</param>
    /// <param name="isNew"></param>
    public bool SaveSubTmp(string rtId, int userId, string path, bool isNew)
    {
        // Writes a renamed work copy of the uploaded file through ClearTmpDetailData and
        // CheckBookMark, then stores that copy as the user's sub template blob. It inserts when
        // isNew and otherwise updates the row keyed by RtId and UserId. The work copy is deleted
        // in finally, whether or not the save succeeded.
        bool b = false;
        string s = "";
        try
        {
            string dir = "";
            string fn = Pubfunc.GetPureFileName(path, ref dir);
            string ext = Pubfunc.GetFileExtend(fn, true);
            // A six-digit random number goes before the extension, so the work copy gets a new
            // name each time.
            fn = fn.Replace(ext, "") + Pubfunc.RandomNumber(6) + ext;
            s = Pubfunc.FileSpec(DBHelper.GetKKWkDir(this.m_oConnState), fn);
            using (XmlWord doc = new XmlWord(path))
            {
                // A file without the expected bookmarks is rejected with message 53149 before any
                // transaction starts.
                if (!doc.WordHasESBookmark())
                {
                    SetErr(ResourceExternal.Name(53149), CESEnum_ErrType.Customed);
                    return false;
                }
                doc.ClearTmpDetailData(s);
                doc.CheckBookMark(s);
            }

            BeginTrans(ref b);
            ClearValuesAndFilter();
            BOTable t = SubTable("ES_WordSubTmpAdd");

            t.SetFldBlob("TmpFile", s);
            // TmpFile was already set above for both branches; the update branch sets it again
            // after its key filters.
            if (isNew)
            {
                t.SetFldValue("RtId", rtId);
                t.SetFldValue("UserId", userId);
                if (!t.Add2DB(-1))
                {
                    SetErr(t.ErrInfo);
                    return false;
                }
            }
            else
            {
                t.SetFilter("RtId", rtId);
                t.SetFilter("UserId", userId);
                t.SetFldValue("RtId", rtId, rtId, 0);
                t.SetFldValue("UserId", userId, userId, 0);
                t.SetFldBlob("TmpFile", s);
                if (!t.Update2DB(-1, "RtId,UserId", "TmpFile"))
                {
                    SetErr(t.ErrInfo);
                    return false;
                }
            }
            return CommitTrans(ref b);
        }
        catch (Exception e)
        {
            SetErr("Error in ESTmpWord.SaveSubTmp: " + e.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(b);
            // s is still empty if building the name failed; File.Exists then returns false and
            // nothing is deleted.
            if (File.Exists(s))
                File.Delete(s);
        }
    }

    public bool DeleteSubTmp(string rtId, int userId)
    {
        // Deletes, in a transaction, the ES_WordSubTmpAdd rows that match both RtId and UserId,
        // reporting the table's error on failure.
        bool b = false;
        try
        {
            BeginTrans(ref b);
            ClearFilter();
            BOTable t = SubTable("ES_WordSubTmpAdd");
            t.SetFilter("RtId", rtId);
            t.SetFilter("UserId", userId);
            if (!t.Delete(true, 0, -1))
            {
                SetErr(t.ErrInfo);
                return false;
            }
            return CommitTrans(ref b);
        }
        catch (Exception e)
        {
            SetErr("Error in ESTmpWord.DeleteSubTmp: " + e.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(b);
        }
    }

    /// <summary>Copies the word template rtId's tables into the local database unless they stand there already.</summary>
    internal void CreateTmpData(LocalDB local, string rtId)
    {
        // A failure throws with the local database's own error.
        bool loaded = false;
        if (!local.PrepareTemplate(rtId, ref loaded))
            ThrowError(local.ErrInfo);
    }

    /// <summary>
    /// run for the views and fields involed in the ruleset
    /// </summary>
    /// <param name="local"></param>
    /// <param name="rtId"></param>
    internal void repairFldListfillsInLocal_(LocalDB local, string rtId)
    {
        // Returns without error when the check itself fails. Repairs run only when the template
        // has configured standards, over every local table that GetAll_Local returns for it.
        bool hasConfiguredStds = false;
        CLDBCommon.IDBAccessor dba = local.Dba;
        if (!local.GetTmpHasConfiguredStds(rtId, ref hasConfiguredStds))
            return;

        if (hasConfiguredStds)
        {
            ESRtTableRepo trepo = new ESRtTableRepo();
            ESRtTables ts = trepo.GetAll_Local(rtId, dba, CESEnum_TabStyle.unknown, false, false, false);
            if (ts == null)
                ThrowError(trepo.ErrInfo);
            foreach (ESRtTable x in ts)
                trepo.repairFldListfill_(x, dba);
        }
    }

    /// <summary>
    /// </summary>
    /// <param name="rtId"></param>
    /// <returns></returns>
    public bool IncrementVer(string rtId)
    {
        // Raises Ver by one in SQL on the ES_TmpWord row of rtId, then stamps the main object's
        // update time and user through tranVer2UpdTime_, both under one transaction. Exceptions
        // are not caught here; they reach the caller after EndTrans.
        ClearValues();
        BOTable rt = SubTable("ES_TmpWord");
        rt.SetFldValue("RtId", rtId, rtId, 0);
        rt.SetFldValue("Ver", "Ver+1", 0, false, null, Enum_FldValueState.plainText, true, false);
        bool b = false;
        try
        {
            BeginTrans(ref b);
            if (!rt.Update2DB(-1, "", "Ver"))
            {
                SetErr(rt.ErrInfo);
                return false;
            }
            if (!tranVer2UpdTime_(rtId))
                return false;
            return CommitTrans(ref b);
        }
        finally
        {
            EndTrans(b);
        }
    }

    internal bool tranVer2UpdTime_(string rtId)
    {
        // Looks up the ObjId of rtId's ES_TmpWord row, then updates only UpdTime, UpdUName and
        // UpdUId of that main object, setting them to now and to the logged-in user. It calls
        // BeginTrans itself; when called from IncrementVer, that happens while IncrementVer's
        // transaction is open.
        bool t = false;
        try
        {
            // ClearValues drops the values IncrementVer set, which have already been written by
            // then.
            ClearValues();
            BOTable rt = SubTable("ES_TmpWord");
            rt.SetFilter("RtId", rtId);
            if (!rt.GetOne("ObjId"))
            {
                SetErr(rt.ErrInfo);
                return false;
            }

            int objId = rt.GetFldValue<int>("ObjId", 0);

            BeginTrans(ref t);

            MainTable.SetFldValue("ObjId", objId, objId, 0);
            MainTable.SetFldValueCurrentTime("UpdTime", 0);
            MainTable.SetFldValue("UpdUName", this.st.loginInfo.userName, 0, false, null, Enum_FldValueState.normal, true, false);
            MainTable.SetFldValue("UpdUId", this.st.loginInfo.userId, 0, false, null, Enum_FldValueState.normal, true, false);

            if (!MainTable.Update2DB(-1, "ObjId", "UpdTime,UpdUName,UpdUId"))
            {
                SetErr(MainTable.ErrInfo);
                return false;
            }
            return CommitTrans(ref t);
        }
        catch (Exception ex)
        {
            SetErr(ex);
            return false;
        }
        finally
        {
            EndTrans(t);
        }
    }
    internal string getAuths(string rtId, int userId)
    {
        // Returns every ACL row of the given user on the template's object as XML, with one
        // userAuth element per row carrying attributes d and createWord inside a userAuths root.
        // An unknown template or no rows gives "", and a failed ACL query throws.
        BOTable rt = SubTable("ES_TmpWord");
        rt.ClearValuesAndFilter();
        rt.SetFilter("RtId", rtId);
        if (!rt.GetOne("ObjId"))
            return "";
        int objId = rt.GetFldValue<int>("ObjId", 0);

        rt = SubTable("ES_v_BOAclUser");
        rt.ClearValuesAndFilter();
        rt.SetFilter("ObjId", objId);
        rt.SetFilter("UserId", userId);
        if (!rt.GetList(false))
            ThrowError(rt.ErrInfo);
        if (rt.RecordNum == 0)
            return "";
        XmlDocument doc = new XmlDocument();
        XmlElement n = doc.CreateElement("userAuths");
        XmlElement n1 = null;
        for (int r = 0; r < rt.RecordNum; r++)
        {
            //干脆把认证信息全部返回去，再判断
            n1 = doc.CreateElement("userAuth");
            n.AppendChild(n1);
            n1.SetAttribute("d", rt.GetFldText("d", r));
            n1.SetAttribute("createWord", rt.GetFldText("createWord", r));
        }
        return n.OuterXml;
    }

    public bool SetAcl(ref ESTmpWord x)
    {
        bool b = false;
        try
        {
            // Casts to cBO because UpdAcl takes the base type by reference; the catch rolls back
            // before returning false.
            cBO bo = x;
            BeginTrans(ref b);
            if (!base.UpdAcl(ref bo))
                return false;
            return CommitTrans(ref b);
        }
        catch (Exception e)
        {
            SetErr("Error in ESTmpWord.SetAcl: " + e.Message, CESEnum_ErrType.Customed);
            RollbackTrans(ref b);
            return false;
        }
        finally
        {
            EndTrans(b);
        }
    }

    public bool SaveFile(string rtId, string fileName, CESEnum_fileFormatWord fileFormat = CESEnum_fileFormatWord.docx)
    {
        // Replaces the stored template file of rtId with the file at fileName, updating only
        // TmpFile on the ES_TmpAdd row. An empty fileName changes nothing and counts as success.
        // ESCustomedException errors are kept as raised, and other exceptions get this method's
        // prefix.
        ClearValues();
        if (string.IsNullOrEmpty(fileName))
            return true;

        bool b = false;
        try
        {
            BeginTrans(ref b);
            BOTable t = SubTable("ES_TmpAdd");
            t.ClearValues();
            t.SetFldValue("RtId", rtId, rtId, 0);
            t.SetFldBlob("TmpFile", fileName, 0);

            if (!t.Update2DB(-1, "", "TmpFile"))
                ThrowError(t.ErrInfo);

            return CommitTrans(ref b);
        }
        catch (ESCustomedException ex)
        {
            SetErr(ex);
            return false;
        }
        catch (System.Exception ex)
        {
            SetErr("Error in ESTmpWord.SaveFile: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(b);
        }
    }

    public bool GetTmpFile(string rtId, ref string fileName, ref string ext, CESEnum_fileFormatWord fileFormat = CESEnum_fileFormatWord.docx, bool tmpChanged = true)
    {
        try
        {
            // Extracts the stored file to a work-directory path through getExistingTmpFile, which
            // returns the final path in fileName; any error becomes false with SetErr.
            ClearValues();
            if (!getExistingTmpFile(rtId, ref fileName, "", ext))
                return false;
            return true;
        }
        catch (ESCustomedException ex)
        {
            SetErr(ex);
            return false;
        }
        catch (System.Exception ex)
        {
            SetErr("Error in ESTmpWord.GetTmpFile: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
    }

    bool getExistingTmpFile(string rtId, ref string fileName, string _kkWkDir = "", string ext = "docx")
    {
        // Chooses the destination first: with no fileName, it is rtId plus the extension in the
        // work directory, so rtId "57.1" with "docx" gives "57.1.docx" there; otherwise the
        // extension is appended to fileName. The directory is created if missing, the blob is
        // fetched into the work directory, and the fetched file is moved to the destination unless
        // it is already there.
        string kkWkDir = _kkWkDir;
        if (string.IsNullOrEmpty(kkWkDir))
            kkWkDir = DBHelper.GetKKWkDir(this.m_oConnState);

        string destFileSpec = "";
        if (string.IsNullOrEmpty(fileName))
            destFileSpec = Pubfunc.FileSpec(kkWkDir, rtId + "." + ext);
        else
            destFileSpec = fileName + "." + ext;
        string destPath = "";
        Pubfunc.GetPureFileName(destFileSpec, ref destPath);
        if (!string.IsNullOrEmpty(destPath) && !System.IO.Directory.Exists(destPath))
            System.IO.Directory.CreateDirectory(destPath);

        BOTable rt = SubTable("ES_TmpAdd");
        rt.ClearValuesAndFilter();
        rt.SetFilter("RtId", rtId);
        rt.SourceFilePath = kkWkDir;
        if (!rt.GetOne("TmpFile"))
            ThrowError(rt.ErrInfo);

        string f = rt.GetFldSource("TmpFile", 0);
        // A missing stored file is reported as error 52805 with the RtId as its argument, not
        // thrown.
        if (string.IsNullOrEmpty(f))
        {
            SetErr(52805, new string[] { rtId });
            return false;
        }

        if (f != destFileSpec)
        {
            //for web it could be different with what is exported previously
            if (File.Exists(destFileSpec))
                File.Delete(destFileSpec);
            // File.Move does not replace an existing target, hence the delete just above.
            File.Move(f, destFileSpec);
        }
        // fileName now holds the full destination with the extension, so callers must not append
        // it again.
        fileName = destFileSpec;
        return true;
    }
    public bool UpdateClassId(string rtId, int classId)
    {
        // Moves a template to another class by updating ClassId on both its ES_TmpWord row and its
        // main object, whose ObjId comes from GetOneByRtId. Both updates share one transaction, so
        // a failure of either returns false before the commit.
        ClearValuesAndFilter();
        cBO x = GetOneByRtId(rtId, false);
        BOTable t = SubTable("ES_TmpWord");
        t.SetFldValue("RtId", rtId, rtId, 0);
        t.SetFldValue("ClassId", classId, 0);

        MainTable.SetFldValue("ObjId", x.ObjId, x.ObjId, 0);
        MainTable.SetFldValue("ClassId", classId, 0);

        bool b = false;
        try
        {
            BeginTrans(ref b);
            if (!t.Update2DB(-1, "", "ClassId"))
                return false;
            if (!MainTable.Update2DB(-1, "", "ClassId"))
                return false;
            return CommitTrans(ref b);
        }
        catch(System.Exception ex)
        {
            SetErr("Error in ESTmpWord.UpdateClassId: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(b);
        }
    }
}
