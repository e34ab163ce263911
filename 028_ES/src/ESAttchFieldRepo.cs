/*
 * Stores and loads attached-field definitions: rows of ES_AttchFld, read through ES_v_AttchFld,
 * each with child link rows in ES_RtfLink. Reads run a filtered GetList or GetOne and turn each
 * buffered row into an ESAttchField through _getFldFromBo, which also gathers that row's links.
 * Writes first pass the field through _mkSpecWithExpr, which checks its expression and join
 * condition and collects the referenced table and field ids into the shared Rela, then copy it
 * into the buffer with _updFldToDB. Most public writes wrap this in BeginTrans(ref
 * fromOut)/CommitTrans with EndTrans in finally, record references through RefsMgr, and clear the
 * shared buffer first.
 */
using CLDBCommon;
using ClESRule;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.Web;

public class ESAttchFieldRepo : BOSet
{
    /// <summary>
    /// Created and connected the first time _mkSpecWithExpr runs, then reused for every later check
    /// made by this instance.
    /// </summary>
    protected CESExpresstion m_oExp;//供全局使用
    /// <summary>
    /// Holds the table and field ids that _mkSpecWithExpr finds; callers clear it before each field
    /// so SetDataRef gets only that field's references.
    /// </summary>
    public ESType_RuleRelation Rela = new ESType_RuleRelation();//供全局使用

    /// <summary>
    /// Writes reference records; every method calls JoinTrans before SetDataRef so the reference
    /// changes commit together with the field rows.
    /// </summary>
    private ESDataRef RefsMgr = new ESDataRef();

    /// <summary>
    /// Builds the table layout at construction, so the buffer has its columns before any read or
    /// write below.
    /// </summary>
    public ESAttchFieldRepo()
    {
        Init_();
    }

    /// <summary>
    /// The column names registered here are the strings that _getFldFromBo, _updFldToDB and the
    /// column-limited Update2DB calls use, so a rename must be made in all of them.
    /// </summary>
    protected override void Init_()
    {
        #region 主表结构
        SetMainTable("ES_AttchFld", "ES_v_AttchFld", "", "", "No", "");

        AddFldInMain("Id", ESDataTypes.eLong, "", "", 0, true,
    CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);

        AddFldInMain("RtId", ESDataTypes.eString, "", "", 50, false,
    CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);

        AddFldInMain("RttId", ESDataTypes.eLong, "", "", 0, false,
    CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);

        AddFldInMain("Dt", ESDataTypes.eString, "", "", 500, false,
    CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);

        AddFldInMain("JoinCond", ESDataTypes.eString, "", "", 2000, false,
    CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);

        AddFldInMain("Name", ESDataTypes.eString, "", "", 100, false,
    CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);

        AddFldInMain("AttchType", ESDataTypes.eLong, "", "", 0, false,
    CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);

        AddFldInMain("AttchExpr", ESDataTypes.eString, "", "", 2000, false,
    CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);

        AddFldInMain("AttchExprSpec", ESDataTypes.eString, "", "", 4000, false,
    CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);

        AddFldInMain("No", ESDataTypes.eLong, "", "", 0, false,
    CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);

        AddFldInMain("DataFormat", ESDataTypes.eString, "", "", 4000, false,
    CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);

        AddFldInMain("BindRtfId", ESDataTypes.eLong, "", "", 0, false,
    CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);

        // This column and the other seven passed true as the eighth argument (SpecialBaseType,
        // LinkId, DataEncrypt, DataDecrypt, DtId, FldId, FullName) are read by _getFldFromBo but
        // are not set by _updFldToDB.
        AddFldInMain("BaseType", ESDataTypes.eLong, "", "", 0, false,
    CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);

        AddFldInMain("SpecialBaseType", ESDataTypes.eLong, "", "", 0, false,
    CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);

        AddFldInMain("LinkId", ESDataTypes.eLong, "", "", 0, false,
    CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);

        // LinkType and LinkOpSpec are written only by SaveLink, and LinkType also by RemoveLink,
        // each through a column-limited update.
        AddFldInMain("LinkType", ESDataTypes.eLong, "", "", 0, false,
    CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);

        AddFldInMain("LinkOpSpec", ESDataTypes.eString, "", "", 0, false,
    CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);

        AddFldInMain("DataEncrypt", ESDataTypes.eLong, "", "", 0, false,
    CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);

        AddFldInMain("DataDecrypt", ESDataTypes.eLong, "", "", 0, false,
CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);

        AddFldInMain("DtId", ESDataTypes.eLong, "", "", 0, false,
CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);

        AddFldInMain("FldId", ESDataTypes.eLong, "", "", 0, false,
CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);

        AddFldInMain("FullName", ESDataTypes.eString, "", "", 0, false,
CESEnum_SysId.none, true, "", "", 0, false, true, "", false, false, false);


        // Stored as a number: _updFldToDB writes 1 or 0, and _getFldFromBo treats only 1 as true.
        AddFldInMain("IsFindFld", ESDataTypes.eLong, "", "", 0, false,
CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);

        // Link rows loaded with the main rows. _getFldLinks matches them by RtfId against a
        // field's LinkId, and _updLinkToDB writes them with RtfId set to the field's Id.
        AddSubTable("ES_RtfLink", "ES_v_RtfLink", "", "", true, Enum_SaveAction.none, Enum_RelaType.One2Many, "", "");
        AddFldInSub("ES_RtfLink", "RtfId", ESDataTypes.eLong, "", "", 0, true,
        CESEnum_SysId.none, false, "", true, "", false, false, false, false);

        AddFldInSub("ES_RtfLink", "No", ESDataTypes.eLong, "", "", 0, true,
        CESEnum_SysId.none, false, "", true, "", false, false, false, false);

        AddFldInSub("ES_RtfLink", "RtId", ESDataTypes.eString, "", "", 20, false,
        CESEnum_SysId.none, false, "", true, "", false, false, false, false);

        AddFldInSub("ES_RtfLink", "Url", ESDataTypes.eString, "", "", 200, false,
        CESEnum_SysId.none, false, "", true, "", false, false, false, false);

        AddFldInSub("ES_RtfLink", "Para", ESDataTypes.eString, "", "", 1000, false,
    CESEnum_SysId.none, false, "", true, "", false, false, false, false);

        AddFldInSub("ES_RtfLink", "EditMode", ESDataTypes.eLong, "", "", 0, false,
    CESEnum_SysId.none, false, "", true, "", false, false, false, false);

        AddFldInSub("ES_RtfLink", "LinkIgnoreFill", ESDataTypes.eLong, "", "", 0, false,
    CESEnum_SysId.none, false, "", true, "", false, false, false, false);

        AddFldInSub("ES_RtfLink", "OpCond", ESDataTypes.eString, "", "", 0, false,
CESEnum_SysId.none, false, "", true, "", false, false, false, false);

        AddFldInSub("ES_RtfLink", "CheckAuth", ESDataTypes.eLong, "", "", 0, false,
CESEnum_SysId.none, false, "", true, "", false, false, false, false);

        AddFldInSub("ES_RtfLink", "CloseOriCase", ESDataTypes.eLong, "", "", 0, false,
CESEnum_SysId.none, false, "", true, "", false, false, false, false);

        AddFldInSub("ES_RtfLink", "SaveOriCase", ESDataTypes.eLong, "", "", 0, false,
CESEnum_SysId.none, false, "", true, "", false, false, false, false);

        AddFldInSub("ES_RtfLink", "RtName", ESDataTypes.eString, "", "", 0, false,
CESEnum_SysId.none, true, "", true, "", false, false, false, false);
        AddFldInSub("ES_RtfLink", "UpdTime", ESDataTypes.eTime, "", "", 0, false,
CESEnum_SysId.none, false, "", true, "", false, false, false, false);

        // Pairs main LinkId with child RtfId; this is the same pairing _getFldLinks uses to attach
        // links to a field.
        AddFk("ES_RtfLink", "LinkId", "RtfId", Enum_DelAction.none, Enum_DelAction.none);
        #endregion
    }
    #region 对数据库进行操作的私有方法
    /// <summary>
    /// Turns buffered main row rowIndex into a field object. ExistsInDB is set true, so a later
    /// Save on it runs Update, not Add. Integer flags become true only for the value 1. Enum
    /// columns are cast with no range check. The default row 0 is what GetOne relies on.
    /// </summary>
    private ESAttchField _getFldFromBo(int rowIndex = 0)
    {
        ESAttchField fld = new ESAttchField();
        fld.ExistsInDB = true;
        fld.Id = MainTable.GetFldValue<int>("Id", rowIndex);
        fld.RtId = MainTable.GetFldValue<string>("RtId", rowIndex);
        fld.RttId = MainTable.GetFldValue<int>("RttId", rowIndex);
        fld.DtId = MainTable.GetFldValue<int>("DtId", rowIndex);
        fld.FldId = MainTable.GetFldValue<int>("FldId", rowIndex);
        fld.FullName = MainTable.GetFldValue<string>("FullName", rowIndex);
        fld.Dt = MainTable.GetFldValue<string>("Dt", rowIndex);
        fld.JoinCond = MainTable.GetFldValue<string>("JoinCond", rowIndex);
        fld.Name = MainTable.GetFldValue<string>("Name", rowIndex);
        fld.AttchType = (CESEnum_AttchFldType)MainTable.GetFldValue<int>("AttchType", rowIndex);
        fld.AttchExpr = MainTable.GetFldValue<string>("AttchExpr", rowIndex);
        fld.AttchExprSpec = MainTable.GetFldValue<string>("AttchExprSpec", rowIndex);
        fld.No = MainTable.GetFldValue<int>("No", rowIndex);
        fld.LinkId = MainTable.GetFldValue<int>("LinkId", rowIndex);
        fld.DataFormat = MainTable.GetFldValue<string>("DataFormat", rowIndex);
        fld.BindRtfId = MainTable.GetFldValue<int>("BindRtfId", rowIndex);
        fld.BaseType = (CESEnum_BaseType)MainTable.GetFldValue<int>("BaseType", rowIndex);
        fld.SpecialBaseType = (CESEnum_SpecialBaseType)MainTable.GetFldValue<int>("SpecialBaseType", rowIndex);
        fld.LinkType = (Enum_LinkType)MainTable.GetFldValue<int>("LinkType", rowIndex);
        fld.OpCondSpecLinkRt = MainTable.GetFldValue<string>("LinkOpSpec", rowIndex);

        fld.IsFindFld = MainTable.GetFldValue<int>("IsFindFld", rowIndex) == 1;

        fld.DataEncrypt = MainTable.GetFldValue<int>("DataEncrypt", rowIndex) == 1;
        fld.DataDecrypt = MainTable.GetFldValue<int>("DataDecrypt", rowIndex) == 1;
        // Links come from the child rows already in the buffer, so they load only when the query
        // that filled the main table also brought the matching ES_RtfLink rows.
        _getFldLinks(fld);
        return fld;
    }
    /// <summary>
    /// Scans every buffered link row, not just this field's, and adds those whose RtfId equals
    /// fld.LinkId, keyed by the target RtId. Example: LinkId 42 with rows RtfId 42, 7, 42 gives two
    /// links. If none match, LinkType is reset to enolink in memory only.
    /// </summary>
    private void _getFldLinks(ESAttchField fld)
    {
        BOTable subTab = null;
        subTab = SubTable("ES_RtfLink");
        ESRtFldLink link = null;
        for (int i = 0; i < subTab.RecordNum; i++)
        {
            if (subTab.GetFldValue<int>("RtfId", i) == fld.LinkId)
            {
                link = new ESRtFldLink();
                link.LinkRtId = subTab.GetFldValue<string>("RtId", i);
                link.LinkToUrl = subTab.GetFldValue<string>("Url", i);
                link.LinkPara = subTab.GetFldValue<string>("Para", i);
                link.LinkEditMode = (CESEnum_linkOpenType)subTab.GetFldValue<int>("EditMode", i);
                link.LinkIgnoreFill = subTab.GetFldValue<int>("LinkIgnoreFill", i) == 1;
                link.OpCond = subTab.GetFldValue<string>("OpCond", i);
                link.CheckAuth = subTab.GetFldValue<int>("CheckAuth", i) == 1;
                link.LinkRtName = subTab.GetFldValue<string>("RtName", i);

                link.CloseOriCase = subTab.GetFldValue<int>("CloseOriCase", i) == 1;
                link.SaveOriCase = subTab.GetFldValue<int>("SaveOriCase", i) == 1;
                fld.FldLinks.Add(link.LinkRtId, link);
            }
        }
        //当数据中去除关联时，关联类型却没变
        if ((int)fld.LinkType != (int)Enum_LinkType.enolink && fld.FldLinks.Count == 0)
            fld.LinkType = Enum_LinkType.enolink;
    }

    /// <summary>
    /// Adds one child row per link to the buffer, starting at the current RecordNum so existing
    /// buffered rows are kept, and numbers No from 1. Example: empty buffer and three links give
    /// rows 0, 1, 2 with No 1, 2, 3. Nothing is written when LinkType is enolink. The database
    /// write is left to the caller's Add2DB.
    /// </summary>
    private void _updLinkToDB(ESAttchField fld)
    {
        if ((int)fld.LinkType == (int)Enum_LinkType.enolink) return;
        BOTable subTab = SubTable("ES_RtfLink");
        int rst = subTab.RecordNum;
        int i = 0;
        foreach (ESRtFldLink link in fld.FldLinks)
        {
            ++i;
            subTab.SetFldValue("RtfId", fld.Id, rst);
            subTab.SetFldValue("No", i, rst);
            subTab.SetFldValue("RtId", link.LinkRtId, rst);
            subTab.SetFldValue("Url", link.LinkToUrl, rst);
            subTab.SetFldValue("Para", link.LinkPara, rst);
            subTab.SetFldValue("EditMode", link.LinkEditMode, rst);
            // Booleans are stored as 1 or 0, matching the ==1 reads in _getFldLinks.
            subTab.SetFldValue("LinkIgnoreFill", link.LinkIgnoreFill ? 1 : 0, rst);
            subTab.SetFldValue("OpCond", link.OpCond, rst);
            subTab.SetFldValue("CheckAuth", link.CheckAuth ? 1 : 0, rst);

            subTab.SetFldValue("CloseOriCase", link.CloseOriCase ? 1 : 0, rst);
            subTab.SetFldValue("SaveOriCase", link.SaveOriCase ? 1 : 0, rst);

            rst++;
        }
    }
    /// <summary>
    /// Copies the field into buffered row rowIndex without touching the database. Batch callers
    /// pass their loop index so each field fills its own row before one Update2DB or Add2DB call
    /// writes them all.
    /// </summary>
    private void _updFldToDB(ESAttchField fld, int rowIndex = 0)
    {
        MainTable.SetFldValue("Id", fld.Id, fld.Id, rowIndex);
        MainTable.SetFldValue("RtId", fld.RtId, rowIndex);
        MainTable.SetFldValue("RttId", fld.RttId, rowIndex);
        MainTable.SetFldValue("Dt", fld.Dt, rowIndex);
        MainTable.SetFldValue("JoinCond", fld.JoinCond, rowIndex);
        MainTable.SetFldValue("Name", fld.Name, rowIndex);
        MainTable.SetFldValue("AttchType", (int)fld.AttchType, rowIndex);
        MainTable.SetFldValue("AttchExpr", fld.AttchExpr, rowIndex);
        MainTable.SetFldValue("AttchExprSpec", fld.AttchExprSpec, rowIndex);
        MainTable.SetFldValue("No", fld.No, rowIndex);
        MainTable.SetFldValue("DataFormat", fld.DataFormat, rowIndex);
        MainTable.SetFldValue("BindRtfId", fld.BindRtfId, rowIndex);

        MainTable.SetFldValue("IsFindFld", fld.IsFindFld ? 1 : 0, rowIndex);
    }
    /// <summary>
    /// Checks the field's expressions with the expression engine and, on any failure, throws
    /// ESUserInputException carrying the engine's error text. The engine is given the field's
    /// tables first. When old names are passed, they are replaced in the expression (and, for join
    /// fields, in Dt and JoinCond) before checking. The checked spec is stored in AttchExprSpec.
    /// Unless analysRela is false, the ids found in the expression and in the join condition are
    /// added to Rela.
    /// </summary>
    private void _mkSpecWithExpr(ESAttchField fld, string oldDtNames = "", string oldDfNames = "", bool analysRela = true)
    {
        if (m_oExp == null)
        {
            m_oExp = new CESExpresstion();
            m_oExp.Connect(st.server, st.port, st.getProxyInfo(), st.db, st.token, (int)st.dbmsType, (int)st.dbDriverType, st.isLocal != 0, st.isWeb, st.loginInfo.sesId);
        }
        string dts = fld.Dt;
        string ruleExpr;
        // Only the part before the first ':' of oldDtNames, and before the first '.' of
        // oldDfNames, joins the table list. Example: oldDfNames "T1.F2" adds "T1".
        if (!string.IsNullOrEmpty(oldDtNames))
            Pubfunc.f_appItemToList(oldDtNames.Split(':')[0], ref dts);
        if (!string.IsNullOrEmpty(oldDfNames))
            Pubfunc.f_appItemToList(oldDfNames.Split('.')[0], ref dts);
        if (!string.IsNullOrEmpty(dts))
            m_oExp.SetDts(dts);
        m_oExp.FormDataIn = 1;

        // Names are replaced before Verify runs, so the check sees the new names.
        if (!string.IsNullOrEmpty(oldDtNames) || !string.IsNullOrEmpty(oldDfNames))
        {
            fld.AttchExpr = RulePubFunc.ReplaceNameInExpr(fld.AttchExpr, oldDtNames, oldDfNames);
            if (fld.AttchType == CESEnum_AttchFldType.JoinFld)
            {
                RulePubFunc.ChangDtNameWithNewOne_(ref fld.Dt, oldDtNames);
                RulePubFunc.ReplaceNameInJoinCondXml(ref fld.JoinCond, oldDtNames, oldDfNames);
            }

            //为在定义附加栏目中 检查字段赋值表达式 及 关联表达式（主要为子表名）的有效性
            m_oExp.ReplaceDtOrDfNames(oldDtNames, oldDfNames);
        }

        string spec = "";
        // Verify fills spec. GetSpec then yields specName, an XML text whose tag elements are
        // scanned below, and exprSpec, which is the only output saved on the field.
        if (!m_oExp.Verify(ESRuleDataType.eValueExpr, fld.AttchExpr, ref spec))
            throw new ESUserInputException(m_oExp.ErrDescription);
        string specName = "";
        string exprSpec = "";
        string valueType = "";//表达式的值类型，用于在表达式保存到栏目属性时有个明确的值类型，以便应用于界面
        if (!m_oExp.GetSpec(spec, 0, ref specName, ref exprSpec, ref valueType, true))
            throw new ESUserInputException(m_oExp.ErrDescription);
        fld.AttchExprSpec = exprSpec;
        // ReplaceDtOrDfNames passes false, which leaves Rela alone and skips the join-condition
        // check.
        if (!analysRela) return;
        #region 分析注入的数据表数据字段
        XmlDocument xel = new XmlDocument();
        xel.LoadXml(specName);

        // A tag element at any depth may carry dtId, fldId or both. Each id found is appended to
        // the matching Rela list.
        foreach (XmlElement tag in xel.SelectNodes("//tag"))
        {
            if (tag.HasAttribute("dtId"))
                Pubfunc.f_appItemToList(tag.GetAttribute("dtId"), ref Rela.RelaDataTables);
            if (tag.HasAttribute("fldId"))
                Pubfunc.f_appItemToList(tag.GetAttribute("fldId"), ref Rela.RelaDataFields);
        }
        #endregion

        #region 分析联结表的表继字段
        // JoinCond is XML whose root children carry left and right attributes. Each child becomes
        // "left=right", joined by the localized word from resource 6306 (fallback "并且"). Example:
        // children a/b and c/d give "a=b 并且 c=d", which is then checked as a comparison
        // expression.
        if (!string.IsNullOrEmpty(fld.JoinCond))
        {
            ruleExpr = "";
            xel.LoadXml(fld.JoinCond);
            foreach (XmlElement xe in xel.DocumentElement.ChildNodes)
            {
                if (!string.IsNullOrEmpty(ruleExpr))
                    ruleExpr += " " + ResourceExternal.LoadResString(6306, "并且") + " ";
                ruleExpr += xe.GetAttribute("left") + "=" + xe.GetAttribute("right");
            }
            // spec, specName and exprSpec are reused here. The join's exprSpec is not stored,
            // because AttchExprSpec was already set from the value expression.
            if (!m_oExp.Verify(ESRuleDataType.eCompExpr, ruleExpr, ref spec))
                throw new ESUserInputException(m_oExp.ErrDescription);
            if (!m_oExp.GetSpec(spec, 0, ref specName, ref exprSpec, ref valueType, true))
                throw new ESUserInputException(m_oExp.ErrDescription);
            xel.LoadXml(specName);

            foreach (XmlElement tag in xel.SelectNodes("//tag"))
            {
                if (tag.HasAttribute("dtId"))
                    Pubfunc.f_appItemToList(tag.GetAttribute("dtId"), ref Rela.RelaDataTables);
                if (tag.HasAttribute("fldId"))
                    Pubfunc.f_appItemToList(tag.GetAttribute("fldId"), ref Rela.RelaDataFields);
            }
        }
        #endregion
    }
    #endregion

    #region 数据库操控方法 
    /// <summary>
    /// Saves each field, and its links when it has any, inside one transaction opened here. The
    /// inner Save and SaveLink call BeginTrans with their own fromOut. The first false returns at
    /// once without CommitTrans, and EndTrans still runs in finally. A throw from SaveLink is
    /// caught here and turned into false.
    /// </summary>
    public bool Save(List<ESAttchField> flds)
    {
        bool fromOut = false;
        try
        {
            BeginTrans(ref fromOut);
            foreach (ESAttchField fld in flds)
            {
                if (!Save(fld))
                    return false;
                if (fld.LinkType != Enum_LinkType.enolink)
                {
                    if (!SaveLink(fld))
                        return false;
                }
            }
            return CommitTrans(ref fromOut);
        }
        catch (Exception e)
        {
            SetErr("Error in ESAttchFieldRepo.Save: " + e.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(fromOut);
        }
    }

    /// <summary>
    /// A field counts as new when Id is 0 or ExistsInDB is false. A new Id is drawn only when Id is
    /// 0, so a field with Id 15 and ExistsInDB false is inserted as 15. The Id draw, expression
    /// check and buffer fill all happen before BeginTrans, so an invalid expression ends in the
    /// catch before any transaction starts.
    /// </summary>
    public bool Save(ESAttchField x)
    {
        bool fromOut = false;
        try
        {
            // Empties the buffer so the row 0 that _updFldToDB fills is the only row Add or Update
            // writes.
            ClearValues();
            bool bIsNew = x.Id == 0 || !x.ExistsInDB;
            if (bIsNew && x.Id == 0)
                x.Id = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdRtfId, 1);

            // Cleared so the references recorded below hold only the ids of this field's
            // expressions.
            Rela.Clear();
            _mkSpecWithExpr(x);
            _updFldToDB(x);
            BeginTrans(ref fromOut);

            RefsMgr.JoinTrans(this);
            // Records this field's references under eRefInAttchFld, keyed by its Id, inside the
            // same transaction as the row write.
            if (!RefsMgr.SetDataRef(Enum_DataRef_RefType.eRefInAttchFld, x.Id.ToString(), Rela.RelaRtts, Rela.RelaRtfs, Rela.RelaDataTables, Rela.RelaDataFields))
            {
                ThrowError(RefsMgr.ErrInfo);
            }

            if (bIsNew)
            {
                if (!Add(true))
                    return false;
            }
            else
            {
                if (!Update(true))
                    return false;
            }
            if (CommitTrans(ref fromOut))
            {
                // The object is refreshed only after a successful commit; on failure it keeps the
                // values set above, including a newly drawn Id.
                x.RefreshByDB_();
                return true;
            }
            return false;
        }
        catch (Exception e)
        {
            SetErr("Error in ESAttchFieldRepo.Save: " + e.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(fromOut);
        }
    }

    /// <summary>
    /// Deletes the main row filtered by Id, then calls SetDataRef with only the reference type and
    /// key, the same form every delete path here uses. Either failure throws, so the catch returns
    /// false and nothing is committed.
    /// </summary>
    public bool Delete(int fldId)
    {
        bool fromOut = false;
        try
        {
            BeginTrans(ref fromOut);
            RefsMgr.JoinTrans(this);
            ClearValuesAndFilter();
            MainTable.SetFilter("Id", fldId);
            if (!Delete(true))
            {
                ThrowError(ErrInfo);
            }
            if (!RefsMgr.SetDataRef(Enum_DataRef_RefType.eRefInAttchFld, fldId.ToString()))
            {
                ThrowError(RefsMgr.ErrInfo);
            }

            return CommitTrans(ref fromOut);
        }
        catch (Exception e)
        {
            SetErr("Error in ESAttchFieldRepo.UpdateFlds: " + e.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(fromOut);
        }
    }

    /// <summary>
    /// Writes each field to buffer row i, then sends one Update2DB limited to Name, No and
    /// IsFindFld. The other columns that _updFldToDB fills are not written. No expression check or
    /// reference update happens.
    /// </summary>
    public bool UpdateNameNos(List<ESAttchField> flds)
    {
        bool fromOut = false;
        try
        {
            BeginTrans(ref fromOut);
            ClearValuesAndFilter();
            for (int i = 0; i < flds.Count; i++)
            {
                _updFldToDB(flds[i], i);
            }
            if (!MainTable.Update2DB(-1, "", "Name,No,IsFindFld"))
            {
                ThrowError(MainTable.ErrInfo);
            }
            return CommitTrans(ref fromOut);
        }
        catch (Exception e)
        {
            SetErr("Error in ESAttchFieldRepo.UpdateFlds: " + e.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(fromOut);
        }
    }

    //单纯是根据原附加栏目字段的表达式替换其中dt及df(在表单模版副本的终止流程时使用,并未保存于数据库中)
    internal void ReplaceDtOrDfNames(string ids, string oldDtNames, string oldDfNames)
    {
        // ids is a comma-separated list. Parts that are not integers, and ids GetOne cannot find,
        // are skipped without error. Each found field is renamed and rechecked with analysRela
        // false, then updated alone. This method opens no transaction of its own, and a failed
        // Update throws to the caller.
        int id = 0;
        ESAttchField fld;
        foreach (string tmpId in ids.Split(','))
        {
            if (int.TryParse(tmpId, out id))
            {
                // GetOne resets the buffer and loads only this row, so _updFldToDB row 0 and
                // Update(true) touch just this field.
                fld = GetOne(id);
                if (fld != null)
                {
                    _mkSpecWithExpr(fld, oldDtNames, oldDfNames, false);
                    _updFldToDB(fld);
                    if (!Update(true)) ThrowError(ErrInfo);
                }
            }
        }
    }
    /// <summary>
    /// Matches old and new fields by AttchExpr alone. Olds with no matching expression are deleted.
    /// Olds whose match changed Name, Dt, JoinCond or BindRtfId are updated. News with no matching
    /// old are added. Example: olds A (Id 1) and B (Id 2), news B with a new Name and D. Id 1 is
    /// deleted, Id 2 gets the new Name, and D is inserted under a fresh Id.
    /// </summary>
    public bool UpdateFlds(List<ESAttchField> olds, List<ESAttchField> news)
    {
        bool fromOut = false;
        try
        {
            BeginTrans(ref fromOut);
            RefsMgr.JoinTrans(this);
            ClearValuesAndFilter();
            // Comma-joined ids of the olds to delete, e.g. "1,5". The string is empty when every
            // old expression still exists, which skips the block.
            string delIds = string.Join(",", olds.Where(old => !news.Exists(n => n.AttchExpr == old.AttchExpr)).Select(old => old.Id));
            if (!string.IsNullOrEmpty(delIds))
            {
                ClearValuesAndFilter();
                MainTable.SetFilterIn("Id", delIds);
                if (!MainTable.Delete(true))
                {
                    ThrowError(MainTable.ErrInfo);
                }
                foreach (string delId in delIds.Split(','))
                {
                    if (!RefsMgr.SetDataRef(Enum_DataRef_RefType.eRefInAttchFld, delId))
                    {
                        ThrowError(RefsMgr.ErrInfo);
                    }
                }
            }
            ClearValuesAndFilter();
            // An old whose matching new field changed none of the four columns is left out, so it
            // is not rewritten.
            List<ESAttchField> forUpdate = olds.Where(old => news.Exists(n => n.AttchExpr == old.AttchExpr
                && (n.Name != old.Name || n.Dt != old.Dt || n.JoinCond != old.JoinCond || n.BindRtfId != old.BindRtfId))).ToList();
            if (forUpdate.Count > 0)
            {
                List<ESAttchField> bindChgedFlds = new List<ESAttchField>();
                ClearValuesAndFilter();
                ESAttchField fld = null;
                for (int i = 0; i < forUpdate.Count; i++)
                {
                    // Never null here, because forUpdate holds only olds whose expression exists
                    // in news. If several news share the expression, the first one is used.
                    fld = news.Find(f => f.AttchExpr == forUpdate[i].AttchExpr);
                    forUpdate[i].Name = fld.Name;
                    forUpdate[i].Dt = fld.Dt;
                    forUpdate[i].JoinCond = fld.JoinCond;
                    // Collected only when the binding moves to a nonzero field. Example: 0 to 12
                    // is propagated; 12 to 0 updates the column but not the resource field.
                    if (forUpdate[i].BindRtfId != fld.BindRtfId && fld.BindRtfId != 0)
                        bindChgedFlds.Add(forUpdate[i]);
                    forUpdate[i].BindRtfId = fld.BindRtfId;
                    Rela.Clear();
                    _mkSpecWithExpr(forUpdate[i]);
                    _updFldToDB(forUpdate[i], i);
                    if (!RefsMgr.SetDataRef(Enum_DataRef_RefType.eRefInAttchFld, forUpdate[i].Id.ToString(), Rela.RelaRtts, Rela.RelaRtfs, Rela.RelaDataTables, Rela.RelaDataFields))
                    {
                        ThrowError(RefsMgr.ErrInfo);
                    }
                }
                // One update for all rows filled above, limited to these four columns.
                if (!MainTable.Update2DB(-1, "", "Dt,JoinCond,Name,BindRtfId"))
                {
                    ThrowError(MainTable.ErrInfo);
                }
                // Runs after the main update, inside the same transaction, because rtFldRepo joins
                // this one.
                if (bindChgedFlds.Count > 0)
                    UpdResDataFmtWithAttchLink(bindChgedFlds);
            }
            ClearValuesAndFilter();
            List<ESAttchField> forAdd = news.Where(n => !olds.Exists(old => old.AttchExpr == n.AttchExpr)).ToList();
            if (forAdd.Count > 0)
            {
                for (int i = 0; i < forAdd.Count; i++)
                {
                    // Each added field gets a fresh Id before its references are recorded, since
                    // SetDataRef is keyed by that Id.
                    forAdd[i].Id = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdRtfId, 1);

                    Rela.Clear();
                    _mkSpecWithExpr(forAdd[i]);
                    _updFldToDB(forAdd[i], i);
                    if (!RefsMgr.SetDataRef(Enum_DataRef_RefType.eRefInAttchFld, forAdd[i].Id.ToString(), Rela.RelaRtts, Rela.RelaRtfs, Rela.RelaDataTables, Rela.RelaDataFields))
                    {
                        ThrowError(RefsMgr.ErrInfo);
                    }
                }
                // Inserts every buffered row from the loop in one call.
                if (!MainTable.Add2DB(-1, "", true, -1, false, true))
                {
                    ThrowError(MainTable.ErrInfo);
                }
            }
            return CommitTrans(ref fromOut);
        }
        catch (Exception e)
        {
            SetErr("Error in ESAttchFieldRepo.UpdateFlds: " + e.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(fromOut);
        }
    }
    #region 通用关联 操作
    /// <summary>
    /// 保存通用关联 附加栏目在修改时才会有修改关联的可能性
    /// </summary>
    /// <param name="x"></param>
    /// <returns></returns>
    public bool SaveLink(ESAttchField x)
    {
        // Computes the operation-condition spec and its references from the links and records them
        // under eRefInOpCondRtLink. Optional or direct links also record the RttIds of their key
        // fields under eRefInRtLink. It then updates LinkType and LinkOpSpec and replaces this
        // field's child rows. There is no catch, so a ThrowError here reaches the caller after
        // EndTrans.
        bool fromOut = false;
        try
        {
            BeginTrans(ref fromOut);
            ESType_RuleRelation rrela = new ESType_RuleRelation();
            x.OpCondSpecLinkRt = x.FldLinks.GetOpCondSpec(m_oConnState, x.RtId, x.Id, ref rrela);
            RefsMgr.JoinTrans(m_oDba);
            if (!RefsMgr.SetDataRef(Enum_DataRef_RefType.eRefInOpCondRtLink, x.Id.ToString(), rrela.RelaRtts, rrela.RelaRtfs, rrela.RelaDataTables, rrela.RelaDataFields))
            {
                ThrowError(RefsMgr.ErrInfo);
            }
            if (x.FldLinks.LinkType == Enum_LinkType.eLinkOptionalRt || x.FldLinks.LinkType == Enum_LinkType.eLinkToRt)
            {
                string linkShortFields = "";//联结选择时的表继字段
                string fldTypes = "";
                foreach (ESRtFldLink fldLink in x.FldLinks)
                {
                    // The part of LinkPara before the first '=' is read as an attached-field id.
                    // Example: "57=..." gives 57, and field 57's RttId goes into fldTypes. A
                    // non-numeric part makes int.Parse throw.
                    string shortField = fldLink.LinkPara.Split('=')[0];
                    Pubfunc.f_appItemToList(shortField, ref linkShortFields);//每个关联中可选表继字段的id号
                    Pubfunc.f_appItemToList(GetOne(int.Parse(shortField)).RttId.ToString(), ref fldTypes);
                }
                if (!RefsMgr.SetDataRef(Enum_DataRef_RefType.eRefInRtLink, x.Id.ToString(), fldTypes, linkShortFields))
                {
                    ThrowError(RefsMgr.ErrInfo);
                }
            }

            // Needed because the GetOne calls above reload the main buffer; clearing it makes the
            // update below write only this field's row.
            ClearValues();
            MainTable.SetFldValue("Id", x.Id, x.Id);
            MainTable.SetFldValue("LinkType", (int)x.LinkType);
            MainTable.SetFldValue("LinkOpSpec", x.OpCondSpecLinkRt);
            if (!MainTable.Update2DB(-1, "", "LinkType,LinkOpSpec"))
                ThrowError(MainTable.ErrInfo);

            // Deletes the existing link rows for this Id, then _updLinkToDB buffers the current
            // links and Add2DB inserts them, so the stored links always match FldLinks.
            BOTable subTab = SubTable("ES_RtfLink");
            subTab.ClearFilter();
            subTab.SetFilter("RtfId", x.Id);
            if (!subTab.Delete(true))
                ThrowError(subTab.ErrInfo);

            subTab.ClearFilter();
            _updLinkToDB(x);
            if (!subTab.Add2DB())
                ThrowError(subTab.ErrInfo);

            return CommitTrans(ref fromOut);
        }
        finally
        {
            EndTrans(fromOut);
        }
    }
    /// <summary>
    /// 字段移除关联
    /// </summary>
    /// <param name="f"></param>
    /// <returns></returns>
    public bool RemoveLink(ESAttchField f)
    {
        // Sets LinkType to 0 for this Id, deletes its link rows and clears its eRefInOpCondRtLink
        // references, all in one transaction. The in-memory field is reset to enolink with no
        // links only after the commit succeeds.
        bool fromOut = false;
        try
        {
            ClearValuesAndFilter();
            BeginTrans(ref fromOut);
            MainTable.SetFilter("Id", f.Id);
            MainTable.SetFldValue("LinkType", 0);
            MainTable.UpdateByFilter("LinkType");

            BOTable subTab = SubTable("ES_RtfLink");
            subTab.SetFilter("RtfId", f.Id);
            subTab.Delete(true);

            RefsMgr.JoinTrans(m_oDba);
            if (!RefsMgr.SetDataRef(Enum_DataRef_RefType.eRefInOpCondRtLink, f.Id.ToString()))
            {
                ThrowError(RefsMgr.ErrInfo);
            }
            if (CommitTrans(ref fromOut))
            {
                f.LinkType = Enum_LinkType.enolink;
                f.FldLinks.Clear();
                return true;
            }
            return false;
        }
        catch (Exception e)
        {
            SetErr("Error in ESAttchFieldRepo.RemoveLink: " + e.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(fromOut);
        }
    }

    /// <summary>
    /// 当绑定栏目保存关联是，更新对应的资源栏目
    /// </summary>
    /// <param name="attchFlds"></param>
    private void UpdResDataFmtWithAttchLink(List<ESAttchField> attchFlds)
    {
        // For each field whose binding changed, copies its settings to the bound resource field
        // only where that field has none. DataFormat is copied only when the resource's is empty
        // and the attached one is not. Links are copied, and saved through rtFldRepo.SaveLink,
        // only when the resource has no link. Fields with neither a format nor a link are skipped.
        // rtFldRepo joins this transaction.
        ESRtFieldRepo rtFldRepo = new ESRtFieldRepo();
        rtFldRepo.JoinTrans(this);
        ESRtField resFld;
        foreach (ESAttchField attchFld in attchFlds)
        {
            if (string.IsNullOrEmpty(attchFld.DataFormat) && attchFld.LinkType == Enum_LinkType.enolink)
                continue;//如果没有数据格式和关联也不用存储
            resFld = rtFldRepo.GetOne(attchFld.BindRtfId);
            if (string.IsNullOrEmpty(resFld.DataFormat) && !string.IsNullOrEmpty(attchFld.DataFormat))
            {
                resFld.DataFormat = attchFld.DataFormat;
                rtFldRepo.UpdateFields(resFld, "DataFormat");
            }
            if (resFld.LinkType == Enum_LinkType.enolink && attchFld.LinkType != Enum_LinkType.enolink)
            {
                resFld.LinkType = attchFld.LinkType;
                resFld.OpCondSpecLinkRt = attchFld.OpCondSpecLinkRt;
                resFld.FldLinks.Clear();
                foreach (ESRtFldLink link in attchFld.FldLinks)
                    resFld.FldLinks.Add(link);
                rtFldRepo.SaveLink(ref resFld);
            }
        }
    }

    #endregion
    /// <summary>
    /// 保存附加栏目对应的数据格式
    /// </summary>
    /// <param name="fldId"></param>
    /// <param name="format"></param>
    /// <returns></returns>
    public bool SaveDataFormat(int fldId, string format)
    {
        // Updates only the DataFormat column of the row matching fldId. There is no expression
        // check and no reference change. An unknown fldId matches no row.
        bool fromOut = false;
        try
        {
            ClearValuesAndFilter();
            MainTable.SetFilter("Id", fldId);
            MainTable.SetFldValue("DataFormat", format);
            BeginTrans(ref fromOut);
            MainTable.UpdateByFilter("DataFormat");
            return CommitTrans(ref fromOut);
        }
        catch (Exception e)
        {
            SetErr("Error in ESAttchField.SaveDataFormat: " + e.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(fromOut);
        }
    }

    /// <summary>
    /// Finds the attached fields of rtId that are bound to any id in fldIds, a list such as
    /// "12,15". It clears the references of each one, then deletes them with Delete(true) under the
    /// same filter, in one transaction.
    /// </summary>
    public bool DeleteBindFlds(string rtId, string fldIds)
    {
        bool fromOut = false;
        try
        {
            BeginTrans(ref fromOut);
            RefsMgr.JoinTrans(this);
            ClearValuesAndFilter();
            MainTable.SetFilter("RtId", rtId);
            MainTable.SetFilterIn("BindRtfId", fldIds);
            MainTable.GetList();
            for (int i = 0; i < MainTable.RecordNum; i++)
            {
                int id = MainTable.GetFldValue<int>("Id", i);
                if (!RefsMgr.SetDataRef(Enum_DataRef_RefType.eRefInAttchFld, id.ToString()))
                {
                    ThrowError(RefsMgr.ErrInfo);
                }
            }
            if (!Delete(true))
            {
                ThrowError(ErrInfo);
            }

            return CommitTrans(ref fromOut);
        }
        catch (Exception e)
        {
            SetErr("Error in ESAttchFieldRepo.UpdateFlds: " + e.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(fromOut);
        }
    }

    /// <summary>
    /// An empty collection returns true with nothing loaded. Only the first table's RtId filters
    /// the query, so every tab is assumed to share it. Rows are de-duplicated by Id, then given to
    /// the table whose Id equals their RttId; rows whose RttId matches no tab are dropped. Bound
    /// resource fields are marked IsBindAttch.
    /// </summary>
    public bool GetAll(ESRtTables tabs)
    {
        if (tabs.Count == 0) return true;//常表单
        ClearValuesAndFilter();
        MainTable.SetFilter("RtId", tabs[0].RtId);//扩展后只用到RtId,RttId在tabs中也无法判断，因为扩展了，一个tab2rt，所以不附加rttId了
        if (!GetList(true))
        {
            return false;
        }
        List<ESAttchField> tmpFlds = new List<ESAttchField>();
        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            // Keeps the first row for each Id. Example: rows with Ids 3, 3, 4 yield fields 3 and
            // 4.
            if (!tmpFlds.Exists(t => t.Id == _getFldFromBo(i).Id))
                tmpFlds.Add(_getFldFromBo(i));//如果当前节点下面的附加字段被删除了但还有附加字段被删除时的挂在主表下 则会形成重复,建议最好只有一个节点下有额外栏目
        }
        ESRtField bindedFld;
        foreach (ESRtTable tab in tabs)
        {
            tab.AttchFields.Clear();
            tab.AttchFields.AddRange(tmpFlds.Where(f => f.RttId == tab.Id));
            foreach (ESAttchField fld in tab.AttchFields)
            {
                if (fld.BindRtfId != 0)
                {
                    bindedFld = tab.Fields.ItemById(fld.BindRtfId);
                    if (bindedFld != null)
                        bindedFld.IsBindAttch = true;
                }
            }
        }
        return true;
    }
    /// <summary>
    /// Same as the collection overload, but filtered by both RtId and this table's Id, so all
    /// loaded fields belong to tab.
    /// </summary>
    public bool GetAll(ESRtTable tab)
    {
        ClearValuesAndFilter();
        MainTable.SetFilter("RtId", tab.RtId);//扩展后只用到RtId,RttId在tabs中也无法判断，因为扩展了，一个tab2rt，所以不附加rttId了
        MainTable.SetFilter("RttId", tab.Id);
        if (!GetList(true))
        {
            return false;
        }
        tab.AttchFields.Clear();
        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            if (!tab.AttchFields.Exists(t => t.Id == _getFldFromBo(i).Id))
                tab.AttchFields.Add(_getFldFromBo(i));
        }
        ESRtField bindedFld;
        foreach (ESAttchField fld in tab.AttchFields)
        {
            if (fld.BindRtfId != 0)
            {
                bindedFld = tab.Fields.ItemById(fld.BindRtfId);
                if (bindedFld != null)
                    bindedFld.IsBindAttch = true;
            }
        }
        return true;
    }
    /// <summary>
    /// Returns null when the row is not found or the read fails. The buffer and filters are reset
    /// first, so any rows a caller had buffered are lost.
    /// </summary>
    public ESAttchField GetOne(int fldId)
    {
        ClearValuesAndFilter();
        MainTable.SetFilter("Id", fldId);
        if (!GetOne(false, "", "", true))
        {
            return null;
        }
        return _getFldFromBo();
    }
    #endregion

    /// <summary>
    /// Not used by this class; all mapping between objects and rows goes through _getFldFromBo and
    /// _updFldToDB.
    /// </summary>
    protected override void SetBO_() { throw new NotSupportedException(); }
    protected override void GetBO_() { throw new NotSupportedException(); }
}
