/*
 * Maintains a template's rule expressions, its index expression and its picture files, and lists
 * templates under different filters. Lock, lock-delete and hide expressions go through
 * cRuleChgFormState._MakeRowForRuleSpec, which rewrites the expression, table list and join
 * condition in place and exposes the tables and fields it touches in Rela. The results are copied
 * back either onto a cTmp or onto MainTable rows that are then written to the database. The index
 * expression is scanned token by token, rewritten to ID form, cleared of tokens whose tables or
 * fields are gone, and given a readable description. Every list method follows the same order:
 * ClearValuesAndFilter, set filters on MainTable and sub-tables, GetList, then LoadTmp for each
 * row. Filters live on the repository's shared tables, so each method has to reset them before it
 * adds its own.
 */
using System;
using System.Collections.Generic;
using CLDBCommon;
using System.IO;

public partial class cTmpRepo : cBORepo
{
    #region ParseRuleExp

    /// <summary>
    /// For each of the three expression kinds, either blanks the five stored fields or parses the
    /// text through the overload below and copies the results back onto pWrItem. Either way it adds
    /// one relation entry to pSpec, so pSpec always gets exactly the keys eRefInLockExp,
    /// eRefInLockDeleteExp and eRefInHidExp. Dictionary.Add throws if a key is already present, so
    /// pSpec must not hold any of these three keys on entry.
    /// </summary>
    private void ParseRuleExp(ref cTmp pWrItem, ref Dictionary<Enum_DataRef_RefType, ESType_RuleRelation> pSpec)
    {
        string exp = "";
        string dts = "";
        string joinCond = "";

        string sp = "";
        bool dp = false;

        // One FormState serves all three parses. The overload sets Usage, FilterCond, Dts and
        // JoinCond before each build, so those inputs never carry over from the previous kind.
        // Rela is read right after each parse.
        cRuleChgFormState FormState = new cRuleChgFormState();
        FormState.RtId = pWrItem.RtId;
        FormState.Dts = pWrItem.LockDts;

        ESType_RuleRelation sr;
        ESType_RuleRelation sr2;

        if (!pWrItem.IfLockByExp)
        {
            // When the flag is off, any stale expression text, spec and date flag are discarded,
            // so a disabled expression never keeps an old spec.
            pWrItem.LockExpText = "";
            pWrItem.LockDts = "";
            pWrItem.LockJoinCond = "";
            pWrItem.LockExpSpec = "";
            pWrItem.LockExpDependDate = false;
            // An empty relation is still added, so the lock entry is present in pSpec even when no
            // expression is used.
            sr = new ESType_RuleRelation();
            sr.RelaRtts = "";
            sr.RelaRtfs = "";
            sr.RelaDataTables = "";
            sr.RelaDataFields = "";
            pSpec.Add(Enum_DataRef_RefType.eRefInLockExp, sr);
        }
        else
        {
            exp = pWrItem.LockExpText;
            dts = pWrItem.LockDts;
            joinCond = pWrItem.LockJoinCond;
            // The overload passes any parse failure on through ThrowError. The same exp, dts,
            // joinCond and dp variables are reused for all three kinds, and each call overwrites
            // them.
            sp = ParseRuleExp(FormState,pWrItem.RtId, Enum_esExpUseFor.esLockExp, ref exp, ref dts, ref joinCond, ref dp);

            pWrItem.LockExpText = exp;
            pWrItem.LockDts = dts;
            pWrItem.LockJoinCond = joinCond;
            pWrItem.LockExpSpec = sp;
            pWrItem.LockExpDependDate = dp;
            // The four relation strings are copied into a new object. The pSpec entry therefore
            // keeps the values from this parse, whatever the next parse does to FormState.Rela.
            sr2 = new ESType_RuleRelation();
            sr2.RelaRtts = FormState.Rela.RelaRtts;
            sr2.RelaRtfs = FormState.Rela.RelaRtfs;
            sr2.RelaDataTables = FormState.Rela.RelaDataTables;
            sr2.RelaDataFields = FormState.Rela.RelaDataFields;
            pSpec.Add(Enum_DataRef_RefType.eRefInLockExp, sr2);
        }
        if (!pWrItem.IfLockDeleteByExp)
        {
            pWrItem.LockDeleteExpText = "";
            pWrItem.LockDeleteDts = "";
            pWrItem.LockDeleteJoinCond = "";
            pWrItem.LockDeleteExpSpec = "";
            pWrItem.LockDeleteExpDependDate = false;
            sr = new ESType_RuleRelation();
            sr.RelaRtts = "";
            sr.RelaRtfs = "";
            sr.RelaDataTables = "";
            sr.RelaDataFields = "";
            pSpec.Add(Enum_DataRef_RefType.eRefInLockDeleteExp, sr);
        }
        else
        {
            exp = pWrItem.LockDeleteExpText;
            dts = pWrItem.LockDeleteDts;
            joinCond = pWrItem.LockDeleteJoinCond;
            // The usage passed here selects the same error code as the lock case when the parse
            // fails.
            sp = ParseRuleExp(FormState, pWrItem.RtId, Enum_esExpUseFor.eslockDeleteExp, ref exp, ref dts, ref joinCond, ref dp);

            pWrItem.LockDeleteExpText = exp;
            pWrItem.LockDeleteDts = dts;
            pWrItem.LockDeleteJoinCond = joinCond;
            pWrItem.LockDeleteExpSpec = sp;
            pWrItem.LockDeleteExpDependDate = dp;
            sr2 = new ESType_RuleRelation();
            sr2.RelaRtts = FormState.Rela.RelaRtts;
            sr2.RelaRtfs = FormState.Rela.RelaRtfs;
            sr2.RelaDataTables = FormState.Rela.RelaDataTables;
            sr2.RelaDataFields = FormState.Rela.RelaDataFields;
            pSpec.Add(Enum_DataRef_RefType.eRefInLockDeleteExp, sr2);
        }
        if (!pWrItem.IfHidByExp)
        {
            pWrItem.HidExpText = "";
            pWrItem.HidDts = "";
            pWrItem.HidJoinCond = "";
            pWrItem.HidExpSpec = "";
            pWrItem.HidExpDependDate = false;

            sr = new ESType_RuleRelation();
            sr.RelaRtts = "";
            sr.RelaRtfs = "";
            sr.RelaDataTables = "";
            sr.RelaDataFields = "";
            pSpec.Add(Enum_DataRef_RefType.eRefInHidExp, sr);
        }
        else
        {
            exp = pWrItem.HidExpText;
            dts = pWrItem.HidDts;
            joinCond = pWrItem.HidJoinCond;
            // A failed hide parse gets an error code of its own in the overload.
            sp = ParseRuleExp(FormState, pWrItem.RtId, Enum_esExpUseFor.esHidExp, ref exp, ref dts, ref joinCond, ref dp);

            pWrItem.HidExpText = exp;
            pWrItem.HidDts = dts;
            pWrItem.HidJoinCond = joinCond;
            pWrItem.HidExpSpec = sp;
            pWrItem.HidExpDependDate = dp;
            sr2 = new ESType_RuleRelation();
            sr2.RelaRtts = FormState.Rela.RelaRtts;
            sr2.RelaRtfs = FormState.Rela.RelaRtfs;
            sr2.RelaDataTables = FormState.Rela.RelaDataTables;
            sr2.RelaDataFields = FormState.Rela.RelaDataFields;
            pSpec.Add(Enum_DataRef_RefType.eRefInHidExp, sr2);
        }
    }

 

    /// <summary>
    /// Loads the expression inputs into FormState and asks _MakeRowForRuleSpec for the spec string.
    /// A null or empty result counts as failure. Lock and lock-delete report 52811, hide reports
    /// 52841, and any other usage reports FormState.ErrInfo. It then writes the builder's possibly
    /// rewritten expression, table list and join condition back through the ref parameters, and
    /// sets dp from TimeRelated. kkGuid and clientGuid are only passed through to the builder.
    /// </summary>
    private string ParseRuleExp(cRuleChgFormState FormState, string rtId, Enum_esExpUseFor usage, ref string exp, ref string dts, ref string joinCond, ref bool dp, string kkGuid = "", string clientGuid = "")
    {
        string sp = "";

        FormState.Usage = usage;
        FormState.FilterCond = exp;
        FormState.Dts = dts;
        FormState.JoinCond = joinCond;

        sp = FormState._MakeRowForRuleSpec(m_oConnState, kkGuid, clientGuid);
        if (string.IsNullOrEmpty(sp))
        {
            if (usage == Enum_esExpUseFor.esLockExp || usage == Enum_esExpUseFor.eslockDeleteExp)
            {
                // Both lock usages share one code, and FormState.ErrDescription supplies the
                // detail text.
                ThrowError(52811, FormState.ErrDescription);
            }
            else if (usage == Enum_esExpUseFor.esHidExp)
            {
                ThrowError(52841, FormState.ErrDescription);
            }
            else
            {
                ThrowError(FormState.ErrInfo);
            }
        }
        // These values are read back from FormState rather than reused from the inputs, because
        // the builder may rewrite them.
        exp = FormState.FilterCond;
        dts = FormState.Dts;
        joinCond = FormState.JoinCond;
        dp = FormState.TimeRelated;
        return sp;
    }

    #endregion

    /// <summary>
    /// Re-parses the lock, lock-delete and hide expressions of the given templates
    /// </summary>
    /// <param name="rtIds"></param>
    /// <param name="kkGuid"></param>
    /// <param name="clientGuid"></param>
    internal void RefreshExpByRtIds(string rtIds, string kkGuid = "", string clientGuid = "")
    {
        // rtIds is a comma-separated list of template IDs. A null or empty list does nothing.
        if (string.IsNullOrEmpty(rtIds))
            return;

        // Clears earlier filters and values on the repository's tables, so the filter built below
        // is the only one applied.
        ClearValuesAndFilter();

        // The IDs are not trimmed. The first one creates an "in" filter and the rest are added to
        // it, so "5,7,9" becomes RtId in (5,7,9).
        string[] rtIdArray = rtIds.Split(',');
        MainTable.SetFilter("RtId", rtIdArray[0], "in");
        for (int i = 1; i < rtIdArray.Length; i++)
        {
            MainTable.AddValue2Filter("RtId", rtIdArray[i]);
        }
        // flds holds the key and the three enable flags, which are only read. opfld holds every
        // column that is rewritten below and saved by Update2DB. A column changed in the loop must
        // be listed in opfld or it is not saved.
        string flds = "RtId,IfLockByExp,IfLockDeleteByExp";
        string opfld = "LockExpText,LockExpSpec,LockDependDate,LockDts,LockJoinCond,LockDeleteExpText,LockDeleteExpSpec,LockDeleteDependDate,LockDeleteDts,LockDeleteJoinCond";

        flds += ",IfHidByExp";
        opfld += ",HidExpText,HidExpSpec,HidDependDate,HidDts,HidJoinCond";

        // The select list is flds plus opfld, so each row carries both the flags and the current
        // expression columns.
        if (!MainTable.GetList(false, flds + "," + opfld))
        {
            ThrowError(MainTable.ErrInfo);
        }
        if (MainTable.RecordNum == 0)
            return;

        // x is joined to m_oDba before any SetDataRef call, so the relation writes go through the
        // same accessor as this repository's tables.
        ESDataRef x = new ESDataRef();
        x.JoinTrans(m_oDba);

        // One frmState is reused for every row and every kind. RtId is set once per row, and each
        // block sets Usage, FilterCond, Dts and JoinCond before building.
        cRuleChgFormState frmState = new cRuleChgFormState();
        string sp = "";
        string exp = "";
        string joinCond = "";
        string dts = ""; 

        string rtId = "";

        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            rtId = MainTable.GetFldText("RtId", i);
            frmState.RtId = rtId;

            //lock
            if (MainTable.GetFldValue<int>("IfLockByExp", i) == 1)
            {
                exp = MainTable.GetFldText("LockExpText", i);
                joinCond = MainTable.GetFldText("LockJoinCond", i);
                dts = MainTable.GetFldText("LockDts", i);

                frmState.Usage = Enum_esExpUseFor.esLockExp;
                frmState.FilterCond = exp;
                frmState.Dts = dts;
                frmState.JoinCond = joinCond;

                // Unlike the ParseRuleExp overload, a failure here is reported with
                // frmState.ErrInfo for every kind.
                sp = frmState._MakeRowForRuleSpec(m_oConnState, kkGuid, clientGuid);
                if (string.IsNullOrEmpty(sp))
                {
                    ThrowError(frmState.ErrInfo);
                }

                MainTable.SetFldValue("LockExpText", frmState.FilterCond, i);
                MainTable.SetFldValue("LockJoinCond", frmState.JoinCond, i);
                MainTable.SetFldValue("LockDts", frmState.Dts, i);

                MainTable.SetFldValue("LockExpSpec", sp, i);
                // TimeRelated is stored as 1 or 0 in the date-dependency column.
                MainTable.SetFldValue("LockDependDate", (frmState.TimeRelated ? 1 : 0), i);

                // The relations found by this parse are stored under the lock reference type for
                // this template ID.
                x.SetDataRef(Enum_DataRef_RefType.eRefInLockExp, rtId, frmState.Rela.RelaRtts, frmState.Rela.RelaRtfs, frmState.Rela.RelaDataTables, frmState.Rela.RelaDataFields, "");
            }
            //lock delete
            if (MainTable.GetFldValue<int>("IfLockDeleteByExp", i) == 1)
            {
                exp = MainTable.GetFldText("LockDeleteExpText", i);
                joinCond = MainTable.GetFldText("LockDeleteJoinCond", i);
                dts = MainTable.GetFldText("LockDeleteDts", i);

                frmState.Usage = Enum_esExpUseFor.eslockDeleteExp;
                frmState.FilterCond = exp;
                frmState.Dts = dts;
                frmState.JoinCond = joinCond;

                sp = frmState._MakeRowForRuleSpec(m_oConnState, kkGuid, clientGuid);
                if (string.IsNullOrEmpty(sp))
                {
                    ThrowError(frmState.ErrInfo);
                }

                MainTable.SetFldValue("LockDeleteExpText", frmState.FilterCond, i);
                MainTable.SetFldValue("LockDeleteJoinCond", frmState.JoinCond, i);
                MainTable.SetFldValue("LockDeleteDts", frmState.Dts, i);

                MainTable.SetFldValue("LockDeleteExpSpec", sp, i);
                MainTable.SetFldValue("LockDeleteDependDate", (frmState.TimeRelated ? 1 : 0), i);

                // Same pattern as the lock block, using the lock-delete columns and reference
                // type.
                x.SetDataRef(Enum_DataRef_RefType.eRefInLockDeleteExp, rtId, frmState.Rela.RelaRtts, frmState.Rela.RelaRtfs, frmState.Rela.RelaDataTables, frmState.Rela.RelaDataFields, "");
            }
            //hide
            if (MainTable.GetFldValue<int>("IfHidByExp",i) ==1)
            {
                exp = MainTable.GetFldText("HidExpText", i);
                joinCond = MainTable.GetFldText("HidJoinCond", i);
                dts = MainTable.GetFldText("HidDts", i);

                frmState.Usage = Enum_esExpUseFor.esHidExp;
                frmState.FilterCond = exp;
                frmState.Dts = dts;
                frmState.JoinCond = joinCond;

                sp = frmState._MakeRowForRuleSpec(m_oConnState, kkGuid, clientGuid);
                if (string.IsNullOrEmpty(sp))
                {
                    ThrowError(frmState.ErrInfo);
                }

                MainTable.SetFldValue("HidExpText", frmState.FilterCond, i);
                MainTable.SetFldValue("HidJoinCond", frmState.JoinCond, i);
                MainTable.SetFldValue("HidDts", frmState.Dts, i);

                MainTable.SetFldValue("HidExpSpec", sp, i);
                MainTable.SetFldValue("HidDependDate", (frmState.TimeRelated ? 1 : 0), i);

                // Same pattern again, using the hide columns and reference type.
                x.SetDataRef(Enum_DataRef_RefType.eRefInHidExp, rtId, frmState.Rela.RelaRtts, frmState.Rela.RelaRtfs, frmState.Rela.RelaDataTables, frmState.Rela.RelaDataFields, "");
            }
        }
        //update to db
        if (!MainTable.Update2DB(-1, "RtId", opfld))
        {
            // The save covers all loaded rows and only the opfld columns, matched on RtId.
            ThrowError(MainTable.ErrInfo);
        }
    }

    /// <summary>
    /// 刷新索引表达式
    /// </summary>
    /// <param name="rtId"></param>
    /// <param name="sysKeys"></param>
    /// <param name="sysSpecs"></param>
    public void RefreshIndexSpec(string rtId, string sysKeys, string sysSpecs)
    {
        // isBeginTrans records whether this call opened the transaction. CommitTrans runs only at
        // the end of a successful pass, and EndTrans in finally runs on every exit, including the
        // early returns below.
        bool isBeginTrans = false;
        try
        {
            BeginTrans(ref isBeginTrans);

            // The check comes after BeginTrans, so an empty rtId still goes through the finally
            // block.
            if (string.IsNullOrEmpty(rtId))
            {
                return;
            }

            //获取索引模式
            BOTable btmp = SubTable("ES_Tmp");
            btmp.ClearValuesAndFilter();
            btmp.SetFilter("RtId", rtId);
            // Reads indexSpec and indexType for the single row of this template. A missing row
            // means there is nothing to refresh.
            if (!btmp.GetOne("indexSpec,indexType"))
            {
                ThrowError(btmp.ErrInfo);
            }
            if (btmp.RecordNum == 0)
                return;

            // When indexType is "0", the stored index expression is left untouched.
            if (btmp.GetFldText("indexType", 0) == "0")
            {
                return;
            }
            //
            // 获取配置界面中的所有关联的表,初始化一个“子对象”的动态查询器
            //

            CESType_FilterRtTable fltRt = new CESType_FilterRtTable();
            // Loads the template's tables and their fields with these filter settings. Rtts is the
            // set that tokens are resolved and checked against, and it is later used for the
            // description.
            fltRt.RtId = rtId;
            fltRt.Style = 1;
            fltRt.CreatedOnly = true;

            // A separate repository is connected to the same m_oDba as this one.
            var rt = new ESRtTableRepo();
            rt.Connect(m_oDba);
            var Rtts = rt.GetAll(fltRt, true);

            //
            // 分析索引表达式, 找出其中涉及的表ID
            //
            var keyIds = new Dictionary<int, string>();
            // The same text is kept twice. ixSp is the scan cursor and is cut after each token.
            // ixExp is the full expression that collects every rewrite and is finally saved.
            string ixSp = btmp.GetFldText("indexSpec",0);
            var ixExp =btmp.GetFldText("indexSpec", 0);

            int tmpRttId = 0, tmpFldId = 0;
            string strRttId = "", strFldId = "";
            // Tokens are the text between '<' and '>'. For example, "<T3.F5>+<Orders.Amount>"
            // yields "T3.F5" and then "Orders.Amount".
            int pos = ixSp.IndexOf('<');
            while (pos >= 0)
            {
                // A '<' with no later '>' ends the scan, and the rest of the text is kept as it
                // is.
                int end = ixSp.IndexOf('>', pos + 1);
                if (end < 0)
                    break;

                string tmp = ixSp.Substring(pos + 1, end - pos - 1);
                // Tokens starting with '{' are neither rewritten nor recorded. The cursor simply
                // moves past them.
                if (tmp.Substring(0, 1) != "{")
                {
                    // The token is split at its first '.', so "T3.F5" gives strRttId "T3" and
                    // strFldId "F5".
                    var tp = tmp.IndexOf('.');
                    strRttId = tmp.Substring(0, tp);
                    strFldId = tmp.Substring(tp+1);

                    // A token whose part after the first character is not numeric is treated as a
                    // table.field name and looked up in Rtts.
                    if (!Pubfunc.IsNumeric(strRttId.Substring(1)))
                    {
                        ESRtField rf = Rtts.FindFld(strRttId, strFldId);
                        if (rf != null)
                        {
                            // A token found by name is rewritten everywhere to ID form in both
                            // strings. For example, table 3 and field 8 turn <Orders.Amount> into
                            // <T3.F8>. The ID parts are then fed to the code below, and end is
                            // recomputed because ixSp has changed length.
                            ixSp = ixSp.Replace("<" + tmp + ">", "<T" + rf.RttId + ".F" +rf.Id + ">");
                            ixExp = ixExp.Replace("<" + tmp + ">", "<T" + rf.RttId + ".F" + rf.Id + ">");
                            //重新获取表达式
                            strRttId = "T" + rf.RttId;
                            strFldId = "F" + rf.Id;

                            //重新调整下位置
                            end = ixSp.IndexOf('>', pos + 1);
                        }
                        else
                        {
                            // A token that matches no field is looked up in sysSpecs. sysSpecs and
                            // sysKeys are parallel comma lists, so with sysSpecs "A,B" and sysKeys
                            // "1,2", <B> becomes <2>. System tokens are not recorded in keyIds.
                            if (Pubfunc.f_itemExists(tmp, sysSpecs))
                            {
                                int index = Array.IndexOf(sysSpecs.Split(','), tmp);
                                string id = sysKeys.Split(',')[index];

                                ixSp = ixSp.Replace("<" + tmp + ">", "<" + id + ">");
                                ixExp = ixExp.Replace("<" + tmp + ">", "<" + id + ">");

                                end = ixSp.IndexOf('>', pos + 1);
                                ixSp = ixSp.Substring(end + 1);
                                pos = ixSp.IndexOf('<');
                                continue;
                            }

                            // A name that is neither a field nor in sysSpecs stays in the
                            // expression unchanged, and the scan continues after it.
                            ixSp = ixSp.Substring(end + 1);
                            pos = ixSp.IndexOf('<');
                            continue;
                        }
                            
                    }

                        // This point is reached by ID tokens and by names resolved above. The
                        // first character is dropped, so "T3" gives 3 and "F8" gives 8.
                        tmpRttId = int.Parse(strRttId.Substring(1));

                        tmpFldId = int.Parse(strFldId.Substring(1));

                        // keyIds maps each table ID to a comma list of its field IDs. <T3.F5> and
                        // <T3.F8> give {3: "5,8"}, and a repeated field is appended again.
                        if (!keyIds.ContainsKey(tmpRttId))
                        {
                            keyIds.Add(tmpRttId, tmpFldId.ToString());
                        }
                        else
                        {
                            keyIds[tmpRttId] = keyIds[tmpRttId] + "," + tmpFldId.ToString();
                        }
                    
                }
                // Moves the cursor past the current token, so the next '<' search starts after it.
                ixSp = ixSp.Substring(end + 1);
                pos = ixSp.IndexOf('<');
            }



            
            //
            // 确定涉及的字段是否还在子对象列表,不存在进行清理, 存在的话检查它们的字段是否还存在，不存在进行清理
            //

            String fldIds = "";
            string[] ids;
            // Cleans up ixExp against the current table set. Every token of a table missing from
            // Rtts is removed, and for a table that is present, only tokens for fields it no
            // longer has are removed. Removal deletes just the token text and leaves the
            // surrounding text in place.
            foreach (var id in keyIds.Keys)
            {
                fldIds = keyIds[id];
                ids = fldIds.Split(',');
                if (!Rtts.ContainsId(id))
                {
                    for (int i = 0; i < ids.Length; i++)
                    {
                        ixExp = ixExp.Replace("<T" + id + ".F" + ids[i] + ">", "");
                    }
                }
                else
                {
                    ESRtTable rtt = Rtts.ItemById(id);
                    for (int i = 0; i < ids.Length; i++)
                    {
                        // Field IDs are stored as strings in keyIds, so they are converted back to
                        // numbers for the check.
                        if (!rtt.Fields.ContainsId(Convert.ToInt32(ids[i])))
                            ixExp = ixExp.Replace("<T" + id + ".F" + ids[i] + ">", "");
                    }
                }
            }

            //
            // 生成新的索引的描述并更新索引表达式、索引的描述
            //

            string ixDesc = refreshIndexDesc(rtId, ixExp, Rtts, sysKeys,  sysSpecs);
            btmp.SetFldValue("RtId", rtId, rtId);
            // indexSpec is stored in ID form and indexDesc in name form.
            btmp.SetFldValue("indexSpec", ixExp, 0);
            btmp.SetFldValue("indexDesc", ixDesc, 0);

            if (!btmp.Update2DB(-1, "RtId", "indexDesc,indexSpec"))
            {
                ThrowError(btmp.ErrInfo);
            }


            CommitTrans(ref isBeginTrans);
        }
        catch (Exception ex)
        {
            // Any exception, including one raised through ThrowError inside the try, is passed on
            // as its message only. The finally block still ends the transaction.
            ThrowError(ex.Message);
        }
        finally
        {
            EndTrans(isBeginTrans);
        }
    }

    /// <summary>
    /// Turns an ID-form index expression into a readable one. System keys go back to their sysSpecs
    /// names by position, then every &lt;T{table id}.F{field id}&gt; for a table and field in Rtts
    /// becomes &lt;TableName.FieldName&gt;. For example, &lt;T3.F8&gt; becomes
    /// &lt;Orders.Amount&gt;. sysSpecs is expected to have at least as many entries as sysKeys.
    /// </summary>
    private string refreshIndexDesc(string rtId, string ixExp, ESRtTables Rtts, string sysKeys, string sysSpecs)
    {
        string ixDesc = ixExp;

        var ids = sysKeys.Split(',');
        var names = sysSpecs.Split(',');
        for (int i = 0; i < ids.Length; i++)
        {
            ixDesc = ixDesc.Replace("<" + ids[i] + ">", "<" + names[i] + ">");
        }

        //替换“基础表达式” + "基础数据库表达式";
        foreach (var Rtt in Rtts)
        {
            foreach (var fld in Rtt.Fields)
            {
                ixDesc = ixDesc.Replace("<T" + Rtt.Id + ".F" + fld.Id + ">", "<" + Rtt.Name + "." + fld.Name + ">");
            }
        }
        return ixDesc;
    }



    /// <summary>
    /// 查詢模板
    /// </summary>
    /// <param name="rtNames">模板名稱</param>
    /// <param name="classId">分類ID</param>
    /// <param name="rtIds">模板ID</param>
    /// <param name="selectMainOnly">僅主表</param>
    /// <returns></returns>
    public cTmps GetAll(string rtNames = "", Int32 classId = 0, string rtIds = "", bool selectMainOnly = true)
    {
        // Each non-empty argument adds one filter. With every default, only the template-type
        // filter applies.
        ClearValuesAndFilter();
        // Only template objects (objRt) are templates. Every list method below filters by this type
        // first.
        MainTable.SetFilter("ObjType", (int)CESEnum_objType.objRt, "=");
        if (!string.IsNullOrEmpty(rtNames))
        {
            // rtNames and rtIds are comma lists matched as sets.
            MainTable.SetFilterIn("ObjName", rtNames, false, ',');
        }
        if (!string.IsNullOrEmpty(rtIds))
        {
            MainTable.SetFilterIn("RtId", rtIds, false, ',');
        }
        if (classId != 0)
        {
            MainTable.SetFilter("ClassId", classId, "=");
        }
        string strClLrs = "OrdPath,OrdNum,TmpOrdNum,ObjNo";
        // Returns null on a read failure instead of throwing, as the other list methods do.
        // strClLrs gives the row order.
        if (!GetList(true, false, strClLrs, selectMainOnly))
        {
            return null;
        }
        cTmps tmps = new cTmps();
        cTmp tmp = null;
        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            tmp = LoadTmp(i);
            // Templates are keyed by RtId here, while several other list methods use the
            // single-argument Add.
            tmps.Add(tmp.RtId, tmp);
        }
        return tmps;
    }


    /// <summary>
    /// 查詢模板名稱
    /// </summary>
    /// <param name="rtIds"></param>
    /// <returns></returns>
    public Dictionary<string, string> GetRtNames(string rtIds)
    {
        // Reads ID and name pairs straight from the ES_Tmp sub-table. Dictionary.Add throws if the
        // same RtId comes back twice. Returns null on a read failure.
        ClearValuesAndFilter();
        BOTable tmpRt = SubTable("ES_Tmp");
        tmpRt.SetFilterIn("RtId", rtIds, false, ',');

        if (!tmpRt.GetList(false, "RtId,RtName"))
        {
            return null;
        }
        Dictionary<string, string> id_rtName_Pairs = new Dictionary<string, string>();

        for (int i = 0; i < tmpRt.RecordNum; i++)
        {
            id_rtName_Pairs.Add(tmpRt.GetFldValue<string>("RtId", i), tmpRt.GetFldValue<string>("RtName", i));
        }
        return id_rtName_Pairs;
    }


    /// <summary>
    /// 查詢模板是否可回填
    /// </summary>
    /// <param name="rtIds"></param>
    /// <returns></returns>
    public Dictionary<string, bool> GetWebFillable(string rtIds = "")
    {
        ClearValuesAndFilter();
        BOTable tmpRt = SubTable("ES_TmpProp");

        // An empty rtIds applies no filter, so every ES_TmpProp row is returned.
        if (!string.IsNullOrEmpty(rtIds))
        {
            tmpRt.SetFilterIn("RtId", rtIds, false, ',');
        }

        if (!tmpRt.GetList(false, "RtId,WebFillable"))
        {
            return null;
        }
        Dictionary<string, bool> id_rtName_Pairs = new Dictionary<string, bool>();

        for (int i = 0; i < tmpRt.RecordNum; i++)
        {
            // Only a WebFillable value of exactly 1 maps to true.
            id_rtName_Pairs.Add(tmpRt.GetFldValue<string>("RtId", i), tmpRt.GetFldValue<int>("WebFillable", i) == 1);
        }
        return id_rtName_Pairs;
    }

    public cTmps GetAll_WithWorkflow()
    {
        ClearValuesAndFilter();
        MainTable.SetFilter("ObjType", (int)CESEnum_objType.objRt, "=");

        // Limits the result through the ES_WorkFlow sub-table to templates with a non-empty RtId
        // there.
        BOTable tmpWf = SubTable("ES_WorkFlow");
        tmpWf.SetFilter("RtId", "", "<>");

        string orderFields = "OrdPath,OrdNum,TmpOrdNum,ObjNo";
        if (!GetList(false,false,orderFields))
        {
            return null;
        }
        cTmps tmps = new cTmps();
        cTmp tmp = null;
        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            tmp = LoadTmp(i);
            tmps.Add(tmp.RtId, tmp);
        }
        return tmps;
    }
    public cTmps GetAll_WithoutWorkflow()
    {
        ClearValuesAndFilter();

        // Each call resets the filters on its own, so the two queries do not affect each other.
        // The result is all templates minus those with a workflow, removed by RtId.
        cTmps tmpsWithWf = GetAll_WithWorkflow();
        cTmps tmpsAll = GetAll();
        foreach (var item in tmpsWithWf)
            tmpsAll.Remove(item.RtId);

        return tmpsAll;

    }
    public cTmps GetAll_HasData(int userId)
    {
        ClearValuesAndFilter();
        MainTable.SetFilter("ObjType", (int)CESEnum_objType.objRt, "=");
        // Templates are limited through the ES_v_TmpUserData view to rows for this user.
        BOTable acl = SubTable("ES_v_TmpUserData");
        acl.SetFilter("UserId", userId, "=");

        string orderFields = "OrdPath,OrdNum,TmpOrdNum,ObjNo";
        if (!GetList(false,false,orderFields))
        {
            return null;
        }
        cTmps tmps = new cTmps();
        cTmp tmp = null;
        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            tmp = LoadTmp(i);
            tmps.Add(tmp);
        }
        return tmps;
    }

    public cTmps GetAll(int userId,int agentId=0, bool canFill = false, bool canDownLoad = false, bool initData = false)
    {
        ClearValuesAndFilter();
        MainTable.SetFilter("ObjType", (int)CESEnum_objType.objRt, "=");

        // Filters build up on ES_v_TmpAclUser. acl is then pointed at other sub-tables for the
        // agent and download options, and the earlier ACL filters stay in force. Any option turns
        // selMainOnly off, and that value is passed as GetList's first argument.
        BOTable acl = null;
        bool selMainOnly = true;
        acl = SubTable("ES_v_TmpAclUser");
        acl.SetFilter("UserId", userId, "=");
        #region 权限处理
        if (canFill)
        {
            acl.SetFilter("c", 1, "=");
            selMainOnly = false;
        }
        if (initData)
        {
            acl.SetFilter("InitData", 1, "=");
            selMainOnly = false;
        }
        if (agentId!=0)
        {
            // With an agent, both the user and the agent user must match in ES_v_ValidAgent.
            acl = SubTable("ES_v_ValidAgent");
            acl.SetFilter("UserId", userId, "=");
            acl.SetFilter("AgentUserId", agentId, "=");
            selMainOnly = false;
        }

        if (canDownLoad)
        {
            acl = SubTable("ES_TmpProp");
            acl.SetFilter("CanDownload", 1, "=");
            selMainOnly = false;
        }
        #endregion
        string orderFields = "OrdPath,OrdNum,TmpOrdNum,ObjNo";
        if (!GetList(selMainOnly, false, orderFields,true))
        {
            return null;
        }
        cTmps tmps = new cTmps();
        cTmp tmp = null;
        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            tmp = LoadTmp(i);
            tmps.Add(tmp);
        }
        return tmps;
    }

    public cTmps GetAll_ExistPicOrLink()
    {
        ClearValuesAndFilter();
        // No template-type filter is set. Templates are chosen only by having a field whose
        // BaseType is in (6, 7).
        BOTable rtf = SubTable("ES_v_Rtfs");
        rtf.SetFilter("BaseType", 6, "in");//6 图片
        rtf.AddValue2Filter("BaseType", 7);//7 连接

        if (!GetList(false,false,"",true, "RtId,ObjNo,ObjName,ClassName","",true))//只能有一个表，关联去重
        {
            return null;
        }
        cTmps tmps = new cTmps();
        cTmp tmp = null;
        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            tmp = LoadTmp(i);
            tmps.Add(tmp);
        }
        return tmps;
    }

    public cTmps GetAllByUserAuth(Int32 userId, bool R = false, bool C = false,
        bool U = false, bool D = false, string rtId="")
    {
        // Each true flag requires that permission column to be 1. A false flag adds no condition,
        // so it does not require 0.
        ClearValuesAndFilter();
        MainTable.SetFilter("ObjType", (int)CESEnum_objType.objRt, "=");
        BOTable acl = null;
        acl = SubTable("ES_v_TmpAclUser");
        acl.SetFilter("UserId", userId, "=");
        if (R)
        {
            acl.SetFilter("R", 1, "=");
        }
        if (C)
        {
            acl.SetFilter("C", 1, "=");
        }
        if (U)
        {
            acl.SetFilter("U", 1, "=");
        }
        if (D)
        {
            acl.SetFilter("D", 1, "=");
        }

        if (!string.IsNullOrEmpty(rtId))
        {
            acl.SetFilter("RtId", rtId, "=");
        }

        if (!GetList(false, false))
        {
            return null;
        }
        cTmps tmps = new cTmps();
        cTmp tmp = null;
        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            tmp = LoadTmp(i);
            tmps.Add(tmp);
        }
        return tmps;
    }

    public cTmps GetAllForDesigner(int userId, bool dgn = false, bool qry = false, bool rewrite = false, bool map = false, bool simple = false, bool withWorkflow = false)
    {
        // The same pattern as GetAllByUserAuth, using ES_DesignAcl columns. simple and
        // withWorkflow each add a filter on a further sub-table.
        ClearValuesAndFilter();
        MainTable.SetFilter("ObjType", (int)CESEnum_objType.objRt, "=");
        BOTable acl = SubTable("ES_DesignAcl");
        acl.SetFilter("UserId", userId, "=");
        if (dgn)
        {
            acl.SetFilter("Dgn", 1, "=");
        }
        if (qry)
        {
            acl.SetFilter("Qry", 1, "=");
        }
        if (rewrite)
        {
            acl.SetFilter("Rewrite", 1, "=");
        }
        if (map)
        {
            acl.SetFilter("Map", 1, "=");
        }
        if (simple)
        {
            acl = SubTable("ES_Rtts");
            acl.SetFilter("Style", (int)CESEnum_TabStyle.simple, "=");
        }
        if (withWorkflow)
        {
            acl = SubTable("ES_WorkFlow");
            acl.SetFilter("RtId", "", "<>");
        }
        string orderFields = "OrdPath,OrdNum,TmpOrdNum,ObjNo";
        if (!GetList(false, false, orderFields))
        {
            return null;
        }
        cTmps tmps = new cTmps();
        cTmp tmp = null;
        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            tmp = LoadTmp(i);
            tmps.Add(tmp);
        }
        return tmps;
    }

    public cTmps GetAll_UseByUser(int userId)
    {
        // The template-type filter is set on the ES_v_UserMenu view rather than on MainTable,
        // together with the user and the item types TR, TRWC and TRW.
        ClearValuesAndFilter();

        BOTable tableUm = SubTable("ES_v_UserMenu");
        tableUm.SetFilter("UserId", userId, "=");
        tableUm.SetFilterIn("ItmType", "TR,TRWC,TRW", false, ',');
        tableUm.SetFilter("ObjType", (int)CESEnum_objType.objRt, "=");

        if (!GetList(false,false,"",true, "ObjId,ObjName,RtId,ObjNo,FullName,Path,ClassId"))
        {
            return null;
        }
        cTmps tmps = new cTmps();
        cTmp tmp = null;
        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            tmp = LoadTmp(i);
            tmps.Add(tmp);
        }
        return tmps;
    }


    /// <summary>
    /// 通过用户权限和cax文档类型进行数据库表过滤
    /// </summary>
    /// <param name="userId"></param>
    /// <param name="caxDocType"></param>
    /// <returns></returns>
    public cTmps GetAll_Cax(Int32 userId, int caxDocType)
    {
        ClearValuesAndFilter();
        MainTable.SetFilter("ObjType", (int)CESEnum_objType.objRt, "=");
        BOTable acl = null;
        acl = SubTable("ES_v_TmpAclUser");
        acl.SetFilter("UserId", userId, "=");

        acl.SetFilter("c", 1, "=");

        acl = SubTable("ES_TMP_CAXPROP");
        // LIKE with wildcards on both sides is a substring match, so a caxDocType of 1 also
        // matches a stored value that contains 12.
        acl.SetFilter("BIND_CAXDOCTYPE", "%" + caxDocType.ToString() + "%", "like");

        // Only ObjId, ObjName and RtId are selected, and both filtered views are named for the
        // query.
        if (!GetList(false, false, "", false, "ObjId,ObjName,RtId", "ES_v_TmpAclUser,ES_TMP_CAXPROP"))
        {
            return null;
        }
        cTmps tmps = new cTmps();
        cTmp tmp = null;
        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            tmp = LoadTmp(i);
            tmps.Add(tmp);
        }
        return tmps;
    }

    #region Template pictures

    /// <summary>
    /// Reads the picture rows for rtId through dba, which is the local accessor when none is given.
    /// Each row gets a file from filePath as its Img blob. The rows are then joined to m_oDba,
    /// deleted and added back with Img. The read has to happen before JoinTrans switches the
    /// accessor.
    /// </summary>
    internal void SaveTmpPics(string rtId, string filePath, IDBAccessor dba = null)
    {
        BOTable temPic = SubTable("ES_TmpPic");
        temPic.ClearValuesAndFilter();
        temPic.SetFilter("RtId", rtId);
        if (dba == null)
            dba = GetLocalDba();
        temPic.Connect(dba);
        string orderFlds = "RtId,PicNo,FileType,H,W,L,T,Sh,R,C,IsNew,UseType,IsMove";
        if (!temPic.GetList(false, orderFlds))
        {
            ThrowError(temPic.ErrInfo);
        }

        string picName = "";
        for (int i = 0; i < temPic.RecordNum; i++)
        {
            // FileType is appended with no added dot. For example, "/x" with PicNo "p1" and
            // FileType ".png" gives "/x/p1.png" on a '/' system.
            picName = filePath + Path.DirectorySeparatorChar + temPic.GetFldText("PicNo", i) + temPic.GetFldText("FileType", i);
            temPic.SetFldBlob("Img", picName, i);
        }
        temPic.JoinTrans(m_oDba);
        if (!temPic.Delete(true))
            ThrowError(temPic.ErrInfo);
        if (!temPic.Add2DB(-1, orderFlds + ",Img"))
            ThrowError(temPic.ErrInfo);
    }

    #endregion



    internal void MoveTmpPics(string rtId)
    {
        BOTable btmPic = SubTable("ES_TmpPic");
        // SourceFilePath is set to the work folder before the rows are loaded. It is also the
        // folder the pictures are copied into below.
        btmPic.SourceFilePath = DBHelper.GetKKWkDir(m_oConnState);
        btmPic.ClearValuesAndFilter();
        btmPic.SetFilter("RtId", rtId);

        if (!btmPic.GetList())
        {
            ThrowError(btmPic.ErrInfo);
        }

        string sourcePath = "";
        string nweFilePath = "";

        string picNO = "";
        string fileType = "";


        for (int i = 0; i < btmPic.RecordNum; i++)
        {
            picNO = btmPic.GetFldValue<string>("PicNo", i);
            fileType = btmPic.GetFldValue<string>("FileType", i);
            sourcePath = (string)btmPic.GetFldSource("Img", i);
            // The target name is built like the one in SaveTmpPics: folder, separator, PicNo, then
            // FileType.
            nweFilePath = btmPic.SourceFilePath + Path.DirectorySeparatorChar + picNO + fileType;

            // A file already in the work folder is left in place. When the copy fails the source
            // is kept; delete errors are ignored.
            if (nweFilePath != sourcePath)
            {
                try
                {
                    // The copy overwrites any existing file at the target. The source is deleted
                    // only after the copy succeeds.
                    File.Copy(sourcePath, nweFilePath, true);

                }
                catch
                {
                    continue;
                }
                try
                {
                    File.Delete(sourcePath);
                }
                catch
                {

                }
            }
        }
    }

}
