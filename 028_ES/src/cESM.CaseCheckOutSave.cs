/*
 * Copies a case's stored table rows from the server database (m_oDba) into local working tables on
 * localDba under the key kk, checks cases and work items out to the current user, and saves a
 * case. LoadCaseTables hands each template table by style to LoadSimpleTable, LoadListTable or
 * LoadCrossTable. Each of these deletes the kk rows, reads stored rows through QueryStoredRows (by
 * case id, or by work item from the _wi table) and writes them back, nulling empty values and
 * decrypting encrypted text. CheckOut splits comma lists and calls CheckOutOne per case; each
 * checkout runs a conditional SQL update and then re-reads the row to decide success. CaseSave
 * runs rules, SaveCase, auto-id and location bookkeeping inside one transaction and a casePicRepo
 * batch, commits unless isCaxForm is set, and then reloads tables whose ids were generated;
 * CaseSaveCommitOutside runs the commit steps by itself.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using CLDBCommon;
using ESCore3.Public;

public partial class cESM : BaseDBOperator
{
    /// <summary>
    /// A failed ES_TmpProp lookup raises through ThrowError rather than returning false. The lookup
    /// runs on localDba, while key, file and option go unchanged to casePicRepo.ReadCaseFile.
    /// </summary>
    private bool GetSavedCaseFile(string rtId, string key, ref string file, string option)
    {
        BOTable bOTable = new BOTable();
        bOTable.Connect(localDba);
        bOTable.SetTableName("ES_TmpProp");
        bOTable.AddField("RtId", ESDataTypes.esString);
        bOTable.AddField("SaveFile", ESDataTypes.esInteger);
        bOTable.AddField("IgnoreFile", ESDataTypes.esInteger);
        bOTable.SetFilter("RtId", rtId);
        bOTable.SetFilter("SaveFile", 1);
        bOTable.SetFilter("IgnoreFile", 0);
        if (!bOTable.GetOne("SaveFile"))
        {
            ThrowError(bOTable.ErrInfo);
        }
        // A RecordNum of 0 means no matching property row, so the method returns false and file
        // keeps the value the caller passed.
        if (bOTable.RecordNum == 0)
        {
            return false;
        }
        // The file is passed to casePicRepo.ReadCaseFile only when the template has an ES_TmpProp row with
        // SaveFile=1 and IgnoreFile=0. Otherwise the method returns false and does not call it.
        return casePicRepo.ReadCaseFile(key, ref file, option);
    }

    /// <summary>
    /// Rebuilds the local rows under key kk for every table of template rtId. Data comes from case
    /// rcId, or from work item wiId when one is given. isImport stops identity, auto-id and
    /// system-variable values from being copied, and isDocParaEdit is passed only to byRow and
    /// byCol loads.
    /// </summary>
    private void LoadCaseTables(string kk, string rtId, string rcId, string wiId = "", bool isImport = false, bool isDocParaEdit = false)
    {
        ESRtTables eSRtTables = GetRtTables(rtId);
        // LoadListTable sets this flag only for cross-table header loads, which LoadCrossTable
        // runs with flags of its own, so byRow and byCol loads leave it false.
        bool isNeedSaveXTabRowCol = false;
        foreach (ESRtTable item in eSRtTables)
        {
            if (!item.Created)
            {
                // Tables that are not created get no data copy. Only a simple one, outside an
                // import, is handed to localDB.WriteCaseRow under its T{id} name.
                if (item.Style == CESEnum_TabStyle.simple && !isImport)
                {
                    localDB.WriteCaseRow($"T{item.Id}", kk, null);
                }
            }
            else
            {
                switch (item.Style)
                {
                    case CESEnum_TabStyle.simple:
                        LoadSimpleTable(kk, item, rcId, wiId, isImport);
                        break;
                    case CESEnum_TabStyle.byRow:
                    case CESEnum_TabStyle.byCol:
                        // headMark 0 only matters for cross tables, so byRow and byCol rows load
                        // with every field and are renumbered from 1 unless isDocParaEdit keeps
                        // the stored rn.
                        LoadListTable(kk, item, ref isNeedSaveXTabRowCol, rcId, wiId, isImport, 0, isDocParaEdit);
                        break;
                    case CESEnum_TabStyle.cross:
                        LoadCrossTable(kk, item, rcId, wiId, isImport);
                        break;
                }
            }
        }
    }

    /// <summary>
    /// Replaces the kk rows of a simple table with the stored rows of case rcId or work item wiId,
    /// copying each non-virtual field into column F{Id}.
    /// </summary>
    private void LoadSimpleTable(string kk, ESRtTable pTab, string rcId, string wiId = "", bool isImport = false)
    {
        BOTable bOTable = pTab.GetBOTable();
        bOTable.JoinTrans(localDba);
        // The existing kk rows are deleted first, so a reload never leaves two sets of rows for
        // the same key.
        bOTable.SetFilter("kk", kk);
        if (!bOTable.Delete())
        {
            ThrowError(bOTable.ErrInfo);
        }
        IESRecordset boTableRecsFromWritedDb = QueryStoredRows(pTab, rcId, wiId);
        // When wiId yields no rows, the method calls itself with wiId empty and falls back to the
        // case's own rows. Only when the case has none either is a single placeholder row with kk
        // and rn=1 written. Example: work item W1 has no _wi rows and case rcId has none, so
        // exactly one row with rn 1 is left.
        if (boTableRecsFromWritedDb.eof)
        {
            if (!string.IsNullOrEmpty(wiId))
            {
                LoadSimpleTable(kk, pTab, rcId);
            }
            else
            {
                bOTable.SetFldValue("kk", kk);
                bOTable.SetFldValue("rn", 1);
                if (!bOTable.Add2DB(-1, "kk,rn", generateSysId: false))
                {
                    ThrowError(pTab.ErrInfo);
                }
            }
            return;
        }
        // num is the zero-based row index inside bOTable; flag marks a value that is written as
        // null with field-value state 1 instead of 0.
        int num = 0;
        bool flag = false;
        object value = null;
        string text = "";
        while (!boTableRecsFromWritedDb.eof)
        {
            bOTable.SetFldValue("kk", kk, num);
            foreach (ESRtField field in pTab.Fields)
            {
                text = $"F{field.Id}";
                if (field.IsVirtual)
                {
                    // Virtual fields have no stored column (QueryStoredRows skips them). On import, identity,
                    // auto-id and system-variable fields are not copied, so they can be generated
                    // anew.
                    flag = true;
                }
                else if (isImport && (field.IsIdentity || field.StdType == CESEnum_StdType.stdAutoId || field.StdType == CESEnum_StdType.stdSysvar))
                {
                    flag = true;
                }
                else
                {
                    flag = boTableRecsFromWritedDb.get_fields(text) == null;
                    // A stored date equal to DateTime.MinValue counts as empty, so it is written
                    // as null with the empty state and not as that date.
                    if (!flag && field.BaseType == CESEnum_BaseType.esBaseTypeDate && boTableRecsFromWritedDb.get_fieldsDate(text) == DateTime.MinValue)
                    {
                        flag = true;
                    }
                }
                value = (flag ? null : boTableRecsFromWritedDb.get_fields(text));
                //表达数据存储加密
                if (field.DataEncrypt)
                {
                    // Only non-empty String and NText values go through DBHelper.DataDecryptSM4.
                    // Encrypted fields of other base types, and null or empty values, are copied
                    // as read.
                    if (field.BaseType == CESEnum_BaseType.esBaseTypeString || 
                        field.BaseType == CESEnum_BaseType.esBaseTypeNText)
                    {
                        if (value != null && value.ToString() != "")
                        {
                            value = DBHelper.DataDecryptSM4(value);
                        }
                    }
                }

                // The state argument is 1 for a nulled value and 0 for a copied one, which keeps
                // nulled fields marked apart from loaded ones.
                bOTable.SetFldValue(text, value, num, fromDB: false, null, (Enum_FldValueState)(flag ? 1 : 0));
            }
            // On this path rn, cn and mark are null for every copied row, unlike the placeholder
            // path, which writes rn 1.
            bOTable.SetFldValue("rn", null, num);
            bOTable.SetFldValue("cn", null, num);
            bOTable.SetFldValue("mark", null, num);
            boTableRecsFromWritedDb.MoveNext();
            num++;
        }
        boTableRecsFromWritedDb.Dispose();
        // Every collected row is written in one Add2DB call after the recordset is disposed; an
        // error raises through ThrowError.
        if (!bOTable.Add2DB(-1, "", generateSysId: false))
        {
            ThrowError(bOTable.ErrInfo);
        }
    }

    /// <summary>
    /// Replaces the kk rows of a byRow, byCol or cross table part. For cross tables headMark picks
    /// the part: 0 is the body, which keeps its stored rn and cn. Parts 1 and 2 are the headers
    /// that body rn and body cn refer to; they are renumbered from 1, keep their stored number in
    /// rn0, and set isNeedSaveXTabRowCol when any stored number differs from its new one.
    /// </summary>
    private void LoadListTable(string kk, ESRtTable pTab, ref bool isNeedSaveXTabRowCol, string rcId, string wiId = "", bool isImport = false, int headMark = 0, bool isDocParaEdit = false)
    {
        bool flag = pTab.Style == CESEnum_TabStyle.cross;
        BOTable bOTable = pTab.GetBOTableForCross(headMark);
        bOTable.JoinTrans(localDba);
        bOTable.SetFilter("kk", kk);
        if (!bOTable.Delete())
        {
            ThrowError(bOTable.ErrInfo);
        }
        // Non-cross tables pass -1, so QueryStoredRows selects all non-virtual fields and orders
        // by rn.
        IESRecordset boTableRecsFromWritedDb = QueryStoredRows(pTab, rcId, wiId, flag ? headMark : (-1));
        int num = 0;
        bool flag2 = false;
        object value = null;
        string text = "";
        int num2 = 0;
        int num3 = 0;
        // num4 is the new 1-based row number; num5 holds the stored rn of the previous row read.
        int num4 = 1;
        int num5 = 0;
        while (!boTableRecsFromWritedDb.eof)
        {
            num2 = boTableRecsFromWritedDb.get_fieldsInt("rn");
            // Header rows come from a distinct query ordered by rn, so consecutive rows with the
            // same stored rn repeat one header entry and only the first is kept. A skipped row
            // advances neither num nor num4.
            if (flag && headMark > 0 && num2 == num5)
            {
                boTableRecsFromWritedDb.MoveNext();
                continue;
            }
            num5 = num2;
            if (flag && headMark == 0)
            {
                num3 = boTableRecsFromWritedDb.get_fieldsInt("cn");
            }
            bOTable.SetFldValue("kk", kk, num);
            bOTable.SetFldValue("rn", num4, num);
            // isDocParaEdit overrides the renumbering with the stored rn, which at this point
            // equals num2.
            if (isDocParaEdit)
            {
                bOTable.SetFldValue("rn", num5, num);
            }
            if (flag)
            {
                // Body rows keep their stored rn and cn, which still refer to the old header
                // numbers; LoadCrossTable remaps them after all three parts are loaded.
                if (headMark == 0)
                {
                    bOTable.SetFldValue("rn", num2, num);
                    bOTable.SetFldValue("cn", num3, num);
                }
                else
                {
                    bOTable.SetFldValue("rn0", num2, num);
                    // Example: headers stored as 2, 5 and 7 become rn 1, 2 and 3 with rn0 2, 5 and
                    // 7, and the first row already differs (2 against 1), so the flag is set.
                    // Stored numbers 1, 2 and 3 leave it false.
                    if (num2 != num4)
                    {
                        isNeedSaveXTabRowCol = true;
                    }
                }
            }
            foreach (ESRtField field in pTab.Fields)
            {
                // For cross tables only fields whose HeadMark matches the part being loaded are
                // copied; the other fields belong to one of the other two local tables.
                if (!flag || field.HeadMark == headMark)
                {
                    text = $"F{field.Id}";
                    if (field.IsVirtual || (isImport && (field.IsIdentity || field.StdType == CESEnum_StdType.stdAutoId || field.StdType == CESEnum_StdType.stdSysvar)))
                    {
                        flag2 = true;
                    }
                    else
                    {
                        flag2 = boTableRecsFromWritedDb.get_fields(text) == null;
                        if (!flag2 && field.BaseType == CESEnum_BaseType.esBaseTypeDate)
                        {
                            string text_ = boTableRecsFromWritedDb.get_fields(text).ToString();
                            DateTime dateTime = default(DateTime);
                            DateTime dateTime2 = dateTime;
                            // A date counts as empty when its ToString() text equals that of
                            // default(DateTime), which is DateTime.MinValue. This is the text form
                            // of the check LoadSimpleTable makes with get_fieldsDate.
                            if (text_ == dateTime2.ToString())
                            {
                                flag2 = true;
                            }
                        }
                    }
                    value = (flag2 ? null : boTableRecsFromWritedDb.get_fields(text));
                    //表达数据存储加密
                    if (field.DataEncrypt)
                    {
                        if (field.BaseType == CESEnum_BaseType.esBaseTypeString
                            || field.BaseType == CESEnum_BaseType.esBaseTypeNText)
                        {
                            if (value != null && value.ToString() != "")
                            {
                                value = DBHelper.DataDecryptSM4(value);
                            }
                        }
                    }

                    bOTable.SetFldValue(text, value, num, fromDB: false, null, (Enum_FldValueState)(flag2 ? 1 : 0));
                }
            }
            boTableRecsFromWritedDb.MoveNext();
            num++;
            num4++;
        }
        boTableRecsFromWritedDb.Dispose();
        if (!bOTable.Add2DB(-1, "", generateSysId: false))
        {
            ThrowError(bOTable.ErrInfo);
        }
    }

    /// <summary>
    /// Loads the three parts of a cross table in a fixed order: row headers (headMark 1), column
    /// headers (headMark 2), then the body (headMark 0). The headers must be in place first,
    /// because the body's stored rn and cn are then rewritten to the new header numbers through the
    /// rn0 columns of T{Id}_1 and T{Id}_2.
    /// </summary>
    private void LoadCrossTable(string kk, ESRtTable pTab, string rcId, string wiId, bool isImport = false)
    {
        bool isNeedSaveXTabRowCol = false;
        LoadListTable(kk, pTab, ref isNeedSaveXTabRowCol, rcId, wiId, isImport, 1);
        bool isNeedSaveXTabRowCol2 = false;
        LoadListTable(kk, pTab, ref isNeedSaveXTabRowCol2, rcId, wiId, isImport, 2);
        bool isNeedSaveXTabRowCol3 = false;
        // The body load never sets its flag, since LoadListTable sets it only for headMark above
        // 0.
        LoadListTable(kk, pTab, ref isNeedSaveXTabRowCol3, rcId, wiId, isImport);
        string text = "";
        cESParams paramsObj = new cESParams();
        // kk is bound three times to match the three ? markers of each update, in order: the
        // subquery, the outer where and the exists clause.
        DBHelper.SetCol(ref paramsObj, "kk", kk);
        DBHelper.SetCol(ref paramsObj, "kk2", kk);
        DBHelper.SetCol(ref paramsObj, "kk3", kk);
        if (isNeedSaveXTabRowCol)
        {
            // Each body row in T{Id}_0 whose rn equals a row header's rn0 takes that header's new
            // rn. The exists clause leaves rows with no matching header unchanged instead of
            // setting their rn to null. Example: a header with rn0 5 and new rn 2 turns body rn 5
            // into 2.
            text = "update T{0}_0 set rn=(select rn from T{0}_1 a where kk=? and a.rn0=T{0}_0.rn limit 1) where kk=? and exists(select * from T{0}_1 a where kk=? and a.rn0=T{0}_0.rn)";
            text = string.Format(text, pTab.Id);
            localDba.ExecSql(ref text, paramsObj);
        }
        if (isNeedSaveXTabRowCol2)
        {
            // The same remap for columns: body cn is matched against rn0 in T{Id}_2, whose rn was
            // read from the stored column number.
            text = "update T{0}_0 set cn=(select rn from T{0}_2 a where kk=? and a.rn0=T{0}_0.cn limit 1) where kk=? and exists(select * from T{0}_2 a where kk=? and a.rn0=T{0}_0.cn)";
            text = string.Format(text, pTab.Id);
            localDba.ExecSql(ref text, paramsObj);
        }
    }

    /// <summary>
    /// Builds and runs a select on m_oDba for the stored rows of one table: every non-virtual field
    /// aliased F{Id}, plus rn, and cn for a cross body. xTabHeadMark -1 selects all fields, while
    /// 0, 1 or 2 limit a cross table to fields with that HeadMark. LoadSimpleTable and
    /// LoadListTable dispose the returned recordset.
    /// </summary>
    private IESRecordset QueryStoredRows(ESRtTable pTab, string rcId, string wiId = "", int xTabHeadMark = -1)
    {
        string text = "";
        string text2 = "";
        string text3 = "";
        foreach (ESRtField field in pTab.Fields)
        {
            if (!field.IsVirtual && (pTab.Style != CESEnum_TabStyle.cross || xTabHeadMark < 0 || field.HeadMark == xTabHeadMark))
            {
                // Each column name is quoted for m_oDba's DBMS type through
                // SqlHelper.AddSquareBrackets before it is aliased.
                text3 = SqlHelper.AddSquareBrackets(field.RealName, m_oDba.DBMSType);
                Pubfunc.f_appItemToList($"dt.{text3} as F{field.Id}", ref text2);
            }
        }
        // If no column is selectable, because every field is virtual or none has the requested
        // HeadMark, error 53169 is raised.
        if (text2 == "")
        {
            ThrowError(53169);
        }
        if (pTab.Style == CESEnum_TabStyle.cross && xTabHeadMark > 0)
        {
            // distinct is applied to the header fields together with the rn appended below. Rows
            // with the same rn but different field values survive it, and LoadListTable keeps only
            // the first of those.
            text2 = $"distinct {text2}";
        }
        string text4 = "rn";
        if (pTab.Style != CESEnum_TabStyle.cross || xTabHeadMark != 2)
        {
            Pubfunc.f_appItemToList("dt.ExcelServerRN as rn", ref text2);
        }
        // For column headers the stored column number ExcelServerCN is read as rn, so
        // LoadListTable stores it in rn0 just like a row number.
        if (pTab.Style == CESEnum_TabStyle.cross && xTabHeadMark == 2)
        {
            Pubfunc.f_appItemToList("dt.ExcelServerCN as rn", ref text2);
        }
        // The cross body also reads ExcelServerCN as cn and sorts by rn,cn. Example for headMark
        // 0: select dt.X as F7, dt.ExcelServerRN as rn, dt.ExcelServerCN as cn from RefName dt
        // where dt.ExcelServerRcId=? and not dt.ExcelServerCN is null order by rn,cn.
        if (pTab.Style == CESEnum_TabStyle.cross && xTabHeadMark == 0)
        {
            Pubfunc.f_appItemToList("dt.ExcelServerCN as cn", ref text2);
            text4 = text4 + ",cn";
        }
        cESParams paramsObj = new cESParams();
        // Without a work item, rows come from the table's RefName filtered by ExcelServerRcId.
        // With one, they come from the table named Name plus _wi, filtered by ExcelServerWiId. The
        // {2} slot is always filled with an empty string.
        if (string.IsNullOrEmpty(wiId))
        {
            text = "select {0} from {1} dt {2} where dt.ExcelServerRcId=?";
            text = string.Format(text, text2, pTab.RefName, "");
            DBHelper.SetCol(ref paramsObj, "ExcelServerRcId", rcId);
        }
        else
        {
            text = "select {0} from {1} dt {2} where dt.ExcelServerWiId=?";
            text = string.Format(text, text2, SqlHelper.AddSquareBrackets(pTab.Name + "_wi", m_oDba.DBMSType), "");
            DBHelper.SetCol(ref paramsObj, "ExcelServerWiId", wiId);
        }
        if (pTab.Style == CESEnum_TabStyle.cross)
        {
            // Cross rows with a null ExcelServerCN are left out of all three parts.
            text += " and not dt.ExcelServerCN is null";
        }
        text = text + " order by " + text4;
        return m_oDba.ExecQuery(text, paramsObj);
    }

    /// <summary>
    /// rcIds is a comma list of case ids; wiIds is an optional comma list of work-item ids matched
    /// to it by position. On return both lists hold only the pairs that checked out, and the result
    /// is false if any failed. Example: rcIds 1,2,3 with 2 failing leaves rcIds 1,3 and returns
    /// false. openTime keeps the value from the last case checkout that read its row.
    /// </summary>
    public bool CheckOut(ref DateTime openTime, bool enableShareDoc, ref string rcIds, ref string wiIds, bool ignoreOpenState = false)
    {
        bool result;
        try
        {
            ClearErr();
            result = true;
            // A null or empty wiIds means case checkouts only; a null is replaced by an empty
            // string so the split below succeeds.
            bool flag = (string.IsNullOrEmpty(wiIds) ? false : true);
            if (wiIds == null)
            {
                wiIds = "";
            }
            string[] array = rcIds.Split(',');
            string[] array2 = wiIds.Split(',');
            string text = "";
            string text2 = "";
            for (int i = 0; i < array.Length; i++)
            {
                if (CheckOutOne(ref openTime, array[i], enableShareDoc, flag ? array2[i] : "", "", ignoreOpenState))
                {
                    Pubfunc.f_appItemToList(array[i], ref text, ",");
                    if (flag)
                    {
                        Pubfunc.f_appItemToList(array2[i], ref text2, ",");
                    }
                }
                else
                {
                    result = false;
                }
            }
            rcIds = text;
            wiIds = text2;
            return result;
        }
        catch (Exception ex)
        {
            SetErr("Error in cESM.CheckOut: " + ex.Message);
            return false;
        }
    }

    /// <summary>
    /// An empty rtId skips the template check, and CheckOut always passes an empty rtId. A
    /// work-item id routes to CheckOutWorkItem, which receives neither openTime nor
    /// ignoreOpenState.
    /// </summary>
    private bool CheckOutOne(ref DateTime openTime, string rcId, bool enableShareDoc, string wiId = "", string rtId = "", bool ignoreOpenState = false)
    {
        if (!string.IsNullOrEmpty(rtId) && !TmpNotCheckedOut(rtId))
        {
            return false;
        }
        if (string.IsNullOrEmpty(wiId))
        {
            return CheckOutCase(ref openTime, rcId, curOperator.UserId, curOperator.UserName, enableShareDoc, ignoreOpenState);
        }
        return CheckOutWorkItem(rcId, wiId, curOperator.UserId, curOperator.UserName, enableShareDoc);
    }

    /// <summary>
    /// Tries to claim case rcId for userId with one conditional update, then re-reads the row to
    /// see who holds it. enableShareDoc writes OpenState 2 instead of 1. openTime is set from the
    /// database clock on every path that finds the row, failures included.
    /// </summary>
    private bool CheckOutCase(ref DateTime openTime, string rcId, int userId, string userName, bool enableShareDoc, bool ignoreOpenState)
    {
        string text = "";
        text = (enableShareDoc ? "update a set OpenState=2,OpenBy=?,OpenByName=?,OpenBySesId=? from ES_RepCase a,ES_Tmp rt where a.RcId=?" : "update a set OpenState=1,OpenBy=?,OpenByName=?,OpenBySesId=? from ES_RepCase a,ES_Tmp rt where a.RcId=?");
        // A non-zero DBMSType2 switches to the update ... from form that names ES_RepCase as the
        // target directly.
        if (base.DBMSType2 != 0)
        {
            text = (enableShareDoc ? "update ES_RepCase a set OpenState=2,OpenBy=?,OpenByName=?,OpenBySesId=? from ES_Tmp rt where a.RcId=?" : "update ES_RepCase a set OpenState=1,OpenBy=?,OpenByName=?,OpenBySesId=? from ES_Tmp rt where a.RcId=?");
        }
        if (!ignoreOpenState)
        {
            // Unless ignoreOpenState is set, the claim applies only to a case that is closed (0),
            // already shared (2) when sharing, or held exclusively (1) by a session no longer
            // listed in ES_SesLog. With ignoreOpenState the current open state is not checked.
            text += $" and (a.openState = 0 or {(enableShareDoc ? " a.openState = 2 or " : "")}           (a.openState = 1            and not exists (select 1 from ESSystem..ES_SesLog ses where ses.sesId = a.openBySesId)))";
            if (m_oDba.DBMSType != 0)
            {
                text = text.Replace("ESSystem..", "ESSystem.");
            }
        }
        // In every mode the template must not be checked out (IfCheckout=0) and LockState must be
        // neither 1 nor 2. Parameters are bound in the order of the ? markers: OpenBy, OpenByName,
        // OpenBySesId, RcId.
        text += " and a.RtId=rt.RtId and rt.IfCheckout=0 and a.LockState<>1 and a.LockState<>2";
        cESParams cESParams = new cESParams();
        DBHelper.SetCol(ref cESParams, "OpenBy", userId);
        DBHelper.SetCol(ref cESParams, "OpenByName", userName);
        DBHelper.SetCol(ref cESParams, "OpenBySesId", m_oConnState.loginInfo.sesId);
        DBHelper.SetCol(ref cESParams, "RcId", rcId);
        m_oDba.ExecSql(ref text, cESParams);
        text = "select GetDate() as OpenTime, OpenState,OpenBy,OpenByName,LockState from ES_RepCase where RcId=?";
        if (m_oDba.DBMSType == CLDBCommon.DBMSTypes.DBMSType_Kdb || m_oDba.DBMSType == CLDBCommon.DBMSTypes.DBMSType_Vastbase)
        {
            text = text.Replace("GetDate()", "now()");
        }
        cESParams.Clear();
        DBHelper.SetCol(ref cESParams, "RcId", rcId);
        using (IESRecordset iESRecordset = m_oDba.CommitQuery(text, cESParams))
        {
            // No row means no case with rcId exists; false is returned without setting an error.
            if (iESRecordset.eof)
            {
                return false;
            }
            openTime = iESRecordset.get_fieldsDate("OpenTime");
            // Exclusive mode succeeds when the row shows OpenState 1 held by userId, which also
            // covers a case this user already had open.
            if (!enableShareDoc && iESRecordset.get_fieldsInt("OpenState") == 1 && iESRecordset.get_fieldsInt("OpenBy") == userId)
            {
                return true;
            }

            // When enableShareDoc is set, this branch is the only one that returns true. It needs
            // base.dba and ESCloudDocs encrypted-file use, and it records the shared checkout
            // through ESShareDocRepo.CheckOut with the openTime just read.
            if (base.dba != null && ESUtil.IsUseEncryptFile(m_oConnState, ESEnum_Suite.ESCloudDocs))
            {
                if (enableShareDoc && iESRecordset.get_fieldsInt("OpenState") == 2 && iESRecordset.get_fieldsInt("OpenBy") == userId)
                {
                    ESShareDocRepo eSShareDocRepo = new ESShareDocRepo();
                    eSShareDocRepo.Connect(base.dba);
                    eSShareDocRepo.CheckOut(rcId, userId, userName, openTime);
                    return true;
                }
            }

            // A locked case (LockState 1 or 2) reports 53148; any other outcome reports 53108 with
            // the name of whoever holds the case.
            if (iESRecordset.get_fieldsInt("LockState") == 1 || iESRecordset.get_fieldsInt("LockState") == 2)
            {
                SetErr(53148);
                return false;
            }

            SetErr(53108, iESRecordset.get_fieldsText("OpenByName"));
            return false;
        }
    }

    /// <summary>
    /// Claims work item wiId for userId, then marks its case open for the same user. Sharing writes
    /// work-item State 0 and case OpenState 2; exclusive use writes State 1 and OpenState 1. Unlike
    /// CheckOutCase, there is no ignoreOpenState and LockState is not checked.
    /// </summary>
    private bool CheckOutWorkItem(string rcId, string wiId, int userId, string userName, bool enableShareDoc)
    {
        string text = "";
        cESParams cESParams = new cESParams();
        text = ((m_oDba.DBMSType == CLDBCommon.DBMSTypes.DBMSType_Kdb || m_oDba.DBMSType == CLDBCommon.DBMSTypes.DBMSType_Vastbase) ? $"update ES_WorkItem a set State={(enableShareDoc ? 0 : 1)}, CheckoutBy=?, CheckoutByName=?, CheckoutBySesId=? from ES_WfTask t, ES_Tmp rt" : $"update a set State={(enableShareDoc ? 0 : 1)}, CheckoutBy=?, CheckoutByName=?, CheckoutBySesId=? from ES_WorkItem a, ES_WfTask t, ES_Tmp rt");
        // The work item is claimed only when it is free (State 0) or held by a session absent from
        // ES_SesLog, and only when its task's template is not checked out.
        text += " where a.WiId=? and (a.State=0 or       (a.State=1 and not exists (select 1 from ESSystem..ES_SesLog ses where ses.sesId = a.CheckoutBySesId))) and a.TId=t.TId and t.RtId=rt.RtId and rt.IfCheckout=0";
        if (m_oDba.DBMSType != 0)
        {
            text = text.Replace("ESSystem..", "ESSystem.");
        }
        DBHelper.SetCol(ref cESParams, "CheckoutBy", userId);
        DBHelper.SetCol(ref cESParams, "CheckoutByName", userName);
        DBHelper.SetCol(ref cESParams, "CheckoutBySesId", m_oConnState.loginInfo.sesId);
        DBHelper.SetCol(ref cESParams, "WiId", wiId);
        m_oDba.ExecSql(ref text, cESParams);
        text = ((m_oDba.DBMSType == CLDBCommon.DBMSTypes.DBMSType_Kdb || m_oDba.DBMSType == CLDBCommon.DBMSTypes.DBMSType_Vastbase) ? $"update ES_RepCase a set OpenState={(enableShareDoc ? 2 : 1)},OpenBy=?,OpenByName=?,OpenBySesId=? from ES_WorkItem wi, ES_Tmp rt" : $"update a set OpenState={(enableShareDoc ? 2 : 1)},OpenBy=?,OpenByName=?,OpenBySesId=? from ES_RepCase a,ES_WorkItem wi, ES_Tmp rt");
        // The case is updated only when the work item now shows the expected State and CheckoutBy
        // equals userId, so a failed first update leaves the case untouched; the case's current
        // OpenState is not checked. Parameters follow the ? order: OpenBy, OpenByName,
        // OpenBySesId, WiId, CheckoutBy.
        text = text + " where wi.WiId=? and wi.State=" + (enableShareDoc ? 0 : 1) + " and wi.CheckoutBy=? and a.RcId=wi.RcId and a.RtId=rt.RtId and rt.IfCheckout=0";
        cESParams.Clear();
        DBHelper.SetCol(ref cESParams, "OpenBy", userId);
        DBHelper.SetCol(ref cESParams, "OpenByName", userName);
        DBHelper.SetCol(ref cESParams, "OpenBySesId", m_oConnState.loginInfo.sesId);
        DBHelper.SetCol(ref cESParams, "WiId", wiId);
        DBHelper.SetCol(ref cESParams, "CheckoutBy", userId);
        m_oDba.ExecSql(ref text, cESParams);
        text = "select GetDate() as OpenTime, State,CheckoutBy,CheckoutByName from ES_WorkItem where WiId=?";
        if (m_oDba.DBMSType == CLDBCommon.DBMSTypes.DBMSType_Kdb || m_oDba.DBMSType == CLDBCommon.DBMSTypes.DBMSType_Vastbase)
        {
            text = text.Replace("GetDate()", "now()");
        }
        cESParams.Clear();
        DBHelper.SetCol(ref cESParams, "WiId", wiId);
        using (IESRecordset iESRecordset = m_oDba.CommitQuery(text, cESParams))
        {
            if (iESRecordset.eof)
            {
                return false;
            }
            // As in CheckOutCase, success is judged from the re-read row and not from the update counts.
            if (!enableShareDoc && iESRecordset.get_fieldsInt("State") == 1 && iESRecordset.get_fieldsInt("CheckoutBy") == userId)
            {
                return true;
            }

            if (base.dba != null && ESUtil.IsUseEncryptFile(m_oConnState, ESEnum_Suite.ESCloudDocs))
            {
                // Shared success needs the same base.dba and ESCloudDocs conditions as
                // CheckOutCase, plus State 0 and CheckoutBy equal to userId. The share record uses
                // the OpenTime read here.
                if (enableShareDoc && iESRecordset.get_fieldsInt("State") == 0 && iESRecordset.get_fieldsInt("CheckoutBy") == userId)
                {
                    ESShareDocRepo eSShareDocRepo = new ESShareDocRepo();
                    eSShareDocRepo.Connect(base.dba);
                    eSShareDocRepo.CheckOut(rcId, userId, userName, iESRecordset.get_fieldsDate("OpenTime"));
                    return true;
                }
            }

            SetErr(53108, iESRecordset.get_fieldsText("CheckoutByName"));
            return false;
        }
    }

    /// <summary>
    /// Returns true when no template id is given or when the template's IfCheckOut is not 1. A
    /// missing template row returns false without setting an error; a checked-out template reports
    /// 52808 with its name and the name of whoever checked it out.
    /// </summary>
    private bool TmpNotCheckedOut(string rtId)
    {
        if (string.IsNullOrEmpty(rtId))
        {
            return true;
        }
        string text = "select RtName,IfCheckOut,CheckoutBy,CheckOutByName from ES_Tmp where RtId = ? ";
        cESParams cESParams = new cESParams();
        DBHelper.SetCol(ref cESParams, "RtId", rtId);
        using (IESRecordset iESRecordset = m_oDba.CommitQuery(text, cESParams))
        {
            if (iESRecordset.eof)
            {
                return false;
            }
            if (iESRecordset.get_fieldsInt("IfCheckOut") != 1)
            {
                return true;
            }
            SetErr(52808, iESRecordset.get_fieldsText("RtName"), iESRecordset.get_fieldsText("CheckOutByName"));
            return false;
        }
    }

    /// <summary>
    /// Forwards to the full overload with a discarded openWordFiles and no share-document update
    /// stack.
    /// </summary>
    public bool CaseSave(string kk, string rtId, string rcId, ref string fldsHasAutoId, ref string prompt, ref string openIds, ref string wiIds, ref string reSaveRcIds, bool isNewCase = false, string wiId = "", int wftId = 0, string wftName = "", bool temporary = false, int userId = 0, string nextWfts = "", bool wiReadOnly = false, string formFile = "", string location = "", bool isCaxForm = false, DBAgent dbAgent = null)
    {
        string transOpenWordFiles = "";
        return CaseSave(kk, rtId, rcId, ref fldsHasAutoId, ref prompt, ref openIds, ref wiIds, ref transOpenWordFiles, ref reSaveRcIds, isNewCase, wiId, wftId, wftName, temporary, userId, nextWfts, wiReadOnly, formFile, location, isCaxForm, dbAgent, null);
    }

    /// <summary>
    /// Saves the case held under kk for template rtId and case rcId. The work runs inside one
    /// transaction tracked by flag2 and, when casePicRepo.BeginBatch returns true, inside a
    /// casePicRepo batch tracked by flag. Both are completed here only when isCaxForm is false. The
    /// output parameters are filled from the cSaveResult that SaveCase produces.
    /// </summary>
    public bool CaseSave(string kk, string rtId, string rcId, ref string fldsHasAutoId, ref string prompt, ref string openIds, ref string wiIds, ref string openWordFiles, ref string reSaveRcIds, bool isNewCase = false, string wiId = "", int wftId = 0, string wftName = "", bool temporary = false, int userId = 0, string nextWfts = "", bool wiReadOnly = false, string formFile = "", string location = "", bool isCaxForm = false, DBAgent dbAgent = null, ESShareDocUpdStack updStack = null)
    {
        tmpSession.Key = kk;
        bool flag = false;
        bool flag2 = false;
            
        cSaveResult cSaveResult = null;
        try
        {
            ClearWordTmpDir();
            ClearErr();
            // num2 from this first PerFormance.Count call is handed to the second call just before
            // returning true.
            int num2 = PerFormance.Count(ref m_oConnState, m_oConnState.db, rtId, (userId == 0) ? curOperator.UserId : userId);
            bool flag3 = !string.IsNullOrEmpty(wiId);
            ResetCaseState();
            ClearRuleCaches();
            // flag records whether a batch was started, so ApplyDelete, EndBatch and ClearBatch
            // are called only for a started batch.
            flag = casePicRepo.BeginBatch();
            // curRtTables is loaded before the save and reused afterwards for auto-id fields and
            // table reloads.
            curRtTables = GetRtTables(rtId);
            SetLockAndHiddenInf(rtId, wftId);
            bool isNormalSave = false;
            bool isStandSave = false;
            bool isCasePromiseSave = false;
            FindPicLinkSpecialFlds(ref isNormalSave, ref isStandSave, ref isCasePromiseSave, true);
            BeginTrans(ref flag2);

            // Rules run before saving only for an existing case outside a workflow step (wftId 0).
            // userId is filled from the current operator only here; on other paths SaveCase
            // receives the caller's userId, which may be 0.
            if (!isNewCase && wftId == 0)
            {
                CreateCalFld(rtId, rcId, 0, true, null, true);
                if (userId == 0)
                {
                    userId = curOperator.UserId;
                }
                ExecRules(rtId, rcId, kk, userId, 0, "", false, true, true, false, null, "");
            }
            if (!string.IsNullOrEmpty(formFile))
            {
                casePicRepo.SaveRcFile_(rtId, rcId, formFile);
            }
            cSaveResult = new cSaveResult();
            // A false result from SaveCase returns at once: neither RollbackTrans nor ClearBatch
            // is called, and only the finally block runs.
            if (!SaveCase(kk, rtId, rcId, ref cSaveResult, isNewCase, wiId, wftId, wftName, temporary, userId, nextWfts, wiReadOnly, isNormalSave, isStandSave, isCasePromiseSave, false, "", formFile, Enum_AutoCommitType.None))
            {
                return false;
            }

            openWordFiles = cSaveResult.OpenWordFiles;
            prompt = cSaveResult.sPrompt;
            fldsHasAutoId = cSaveResult.fldsHasAutoId;
            reSaveRcIds = cSaveResult.ReSaveRcIds;
            // New work-item ids are appended to whatever the caller passed in wiIds.
            Pubfunc.f_appItemToList(cSaveResult.newNormalWiIds, ref wiIds);
            ESStdAutoIdRepo eSStdAutoIdRepo = new ESStdAutoIdRepo();
            eSStdAutoIdRepo.JoinTrans(this);
            // Auto ids used by the case or work item are marked inside the open transaction; a
            // failure raises and the catch rolls the save back.
            if (!eSStdAutoIdRepo.MarkUsed(rcId, wiId))
            {
                ThrowError(eSStdAutoIdRepo.ErrInfo);
            }
            if (!string.IsNullOrEmpty(location))
            {
                ESLocationRepo eSLocationRepo = new ESLocationRepo();
                eSLocationRepo.JoinTrans(this);
                string[] array = location.Split('|');
                string[] array2 = null;
                ESLocation eSLocation = null;
                int longitude = 0;
                int latitude = 0;
                for (int i = 0; i < array.Length; i++)
                {
                    string text = array[i];
                    array2 = text.Split('@');
                    eSLocation = new ESLocation();
                    eSLocation.Address = array2[1];
                    eSLocation.Latitude = Convert.ToDouble(array2[2]);
                    eSLocation.Longitude = Convert.ToDouble(array2[3]);
                    eSLocation.RealLatitude = Convert.ToDouble(array2[4]);
                    eSLocation.RealLongitude = Convert.ToDouble(array2[5]);
                    longitude = int.Parse(array2[6]);
                    latitude = int.Parse(array2[7]);
                    eSLocation.Name = array2[8];
                    eSLocationRepo.SaveCaseLocation(eSLocation, rcId, longitude, latitude);
                }
            }
            PackDeletedRules(rulesCache);
            if (updStack != null)
            {
                ESShareDocRepo eSShareDocRepo = new ESShareDocRepo();
                eSShareDocRepo.Connect(m_oConnState);
                eSShareDocRepo.Save(updStack);
            }

            // With isCaxForm set, the commit, batch completion, auto-id release, notices and table
            // reloads below are skipped, and finally does not call EndTrans. CaseSaveCommitOutside
            // runs the same commit, work-item, notice and batch steps.
            if (!isCaxForm)
            {
                // If the commit step fails after casePicRepo.BeginBatch began, casePicRepo.ClearBatch is called before returning
                // false.
                if (!CommitCaseTrans(ref flag2, kk))
                {
                    if (flag)
                    {
                        casePicRepo.ClearBatch();
                    }
                    return false;
                }
                // A work-item commit failure returns false after the case transaction has already
                // been committed; the batch is not cleared on this path.
                if (!CommitDataWriterWorkItems(ref wiIds, false, false, dbAgent))
                {
                    return false;
                }
                if (flag)
                {
                    casePicRepo.ApplyDelete();
                    casePicRepo.EndBatch();
                }
                List<ESRtField> stdAutoIdFlds = curRtTables.GetStdAutoIdFlds();
                // Auto ids held for this case are released only after the commit; flag3 tells
                // FreeUsed_ whether this was a work-item save.
                eSStdAutoIdRepo.FreeUsed_(stdAutoIdFlds, rcId, flag3);
                if (msgOp != 0)
                {
                    cIMA.SendMsgNotify(st, msgOp);
                }
                // The notice list is wiIds with the saved work item's own id added.
                if (flag3 && CanSendToFw())
                {
                    string text2 = wiIds;
                    Pubfunc.f_appItemToList(wiId, ref text2);
                    QueueFwNotice(text2, wiId);
                }
                // Tables named T{Id} in cSaveResult.BigTableHasAutoId are reloaded from the
                // database under kk, and all their local rows then get Mark = 1. Simple tables are
                // not reloaded here.
                if (!string.IsNullOrEmpty(cSaveResult.BigTableHasAutoId))
                {
                    bool isNeedSaveXTabRowCol = false;
                    string text3 = "";
                    cESParams cESParams = new cESParams();
                    DBHelper.SetCol(ref cESParams, "kk", kk);
                    foreach (ESRtTable item in curRtTables)
                    {
                        if (!item.Created || !Pubfunc.f_itemExists($"T{item.Id}", cSaveResult.BigTableHasAutoId))
                        {
                            continue;
                        }
                        switch (item.Style)
                        {
                            case CESEnum_TabStyle.byRow:
                            case CESEnum_TabStyle.byCol:
                                LoadListTable(kk, item, ref isNeedSaveXTabRowCol, rcId, wiId);
                                text3 = string.Format("update T{0} set Mark = 1 where kk=?", item.Id);
                                localDba.ExecSql(ref text3, cESParams);
                                break;
                            case CESEnum_TabStyle.cross:
                                // A cross table reloads all three parts and marks the rows in
                                // T{Id}_0, T{Id}_1 and T{Id}_2.
                                LoadCrossTable(kk, item, rcId, wiId);
                                text3 = string.Format("update T{0}_0 set Mark = 1 where kk=?", item.Id);
                                localDba.ExecSql(ref text3, cESParams);
                                text3 = string.Format("update T{0}_1 set Mark = 1 where kk=?", item.Id);
                                localDba.ExecSql(ref text3, cESParams);
                                text3 = string.Format("update T{0}_2 set Mark = 1 where kk=?", item.Id);
                                localDba.ExecSql(ref text3, cESParams);
                                break;
                        }
                    }
                }
            }

            // Rule message notices are sent whether or not isCaxForm is set.
            if (HasMessageRules())
            {
                cIMA.SendMsgNotify(m_oConnState, CESEnum_IMesop.esopRuleMessageApply);
            }

            PerFormance.Count(ref m_oConnState, m_oConnState.db, num2, "", rtId);

            return true;
        }
        catch (Exception ex)
        {
            // On any exception the error is stored and logged to ces_cax_log.txt, a started batch
            // is cleared, and the transaction is rolled back, with isCaxForm set as well.
            SetErr("Error in cESM.CaseSave: " + ex.Message);
            CesDebug.UnitTest_DEBUG("cESM.CaseSave ex:" + ex.ToString(), "ces_cax_log.txt");
            if (flag)
            {
                casePicRepo.ClearBatch();
            }
            RollbackTrans(ref flag2);
            return false;
        }
        finally
        {
            if (!isCaxForm)
            {
                EndTrans(flag2);
            }
            if (cSaveResult != null)
            {
                // openIds is copied whenever a save result was created, including failure paths
                // after that point. The temp session key is cleared only in that case.
                openIds = cSaveResult.OpenIds;
                tmpSession.Key = "";
            }
        }
    }


    private bool CanSendToFw()
    {
        // The result is true when fwSetting is null, or when both FWSyscode and FWUrl are set.
        return
            fwSetting == null
            ||
            !string.IsNullOrEmpty(fwSetting.FWSyscode)
            &&
            !string.IsNullOrEmpty(fwSetting.FWUrl);
    }

    /// <summary>
    /// Runs CaseSave's commit steps by themselves: the case transaction under kk, data-writer work
    /// items, a forward notice, and completion of the casePicRepo batch. Unlike CaseSave it calls
    /// ApplyDelete and EndBatch without checking whether a batch was begun, passes no dbAgent, and
    /// uses wiIds both as the notice list and as the id given to QueueFwNotice.
    /// </summary>
    public bool CaseSaveCommitOutside(ref string wiIds, string kk)
    {
        bool flag = true;
        ClearErr();
        try
        {
            BeginTrans(ref flag);
            // The early false returns leave the batch as it is; only an exception calls
            // ClearBatch.
            if (!CommitCaseTrans(ref flag, kk))
            {
                return false;
            }
            if (!CommitDataWriterWorkItems(ref wiIds, false, false))
            {
                return false;
            }
            if (CanSendToFw())
            {
                QueueFwNotice(wiIds, wiIds);
            }
            casePicRepo.ApplyDelete();
            casePicRepo.EndBatch();
            return true;
        }
        catch (Exception ex)
        {
            SetErr("Error in cESM.CaseSave: " + ex.Message);
            casePicRepo.ClearBatch();
            return false;
        }
        finally
        {
            EndTrans(flag);
        }
    }
}
