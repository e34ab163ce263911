/*
 * Holds one query definition: a main data table (Ds) with its field list, optional sub tables that
 * each have their own fields and join condition, reminder and notice settings, and the generated
 * statement text. BuildSpec feeds the fields into one cRuleQry per statement (main, grouped main
 * when HasGrp, then one per sub table). It merges each rule's relation sets into mRelation and
 * applies any table or field renames passed in. The filter helpers read and rewrite XML filter
 * strings, resolving each rtfId against the main fields first and then the sub tables. cTmpRmd
 * adds reminder data and fills the tables and fields from the table repository.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.Xml.Serialization;

namespace ESCore3
{
    /// <summary>
    /// Main fields live in mFlds and sub tables in mSubTabs; each sub table carries its own field
    /// collection, join condition and generated Expr.
    /// </summary>
    public class cESQry : cBO
    {

        public Boolean AutoRmd;
        public int TaskId;
        /// <summary>
        /// Copy of TaskId taken in RefreshByDB_, so the value last loaded can be compared with
        /// later edits.
        /// </summary>
        internal int TaskId_0;
        public Boolean RmdByIm;
        public Boolean RmdByMail;
        public Boolean RmdBySm;
        /// <summary>
        /// DefaultNotice checks this for 0: 0 gives a row-count style message, any other value
        /// gives a body listing the query data detail.
        /// </summary>
        public int RmdCon;
        /// <summary>
        /// When true, BuildSpec also builds GrpSpec from the fields marked IsGrp; when false
        /// GrpSpec is reset to empty.
        /// </summary>
        public Boolean HasGrp;
        public Boolean ShowByFilter;
        public Boolean MbEnable;

        public ESSchedule Schedule
        {
            get
            {
                return this.mSchedule;
            }
            set
            {
                this.mSchedule = value;
            }
        }
        
        private int mId;
        public int Id
        {
            get
            {
                return this.mId;
            }
            internal set
            {
                this.mId = value;
            }
        }


        /// <summary>
        /// Backed by mSavedId; RefreshByDB_ sets it to Id, so it holds the Id as of the last
        /// database refresh.
        /// </summary>
        internal int Id_0
        {
            get
            {
                return this.mSavedId;
            }
            set
            {
                this.mSavedId = value;
            }
        }

        public CESType_StdDt Ds
        {
            get
            {
                return this.mDs;
            }
        }
        

        /// <summary>
        /// The constructor turns UseIsNull on; BuildMainSpec and BuildSubTabSpecs both pass that
        /// flag into every rule they build.
        /// </summary>
        private CESType_StdDt mDs = new CESType_StdDt();
        private Boolean mExport;
        public Boolean bExport
        {
            get
            {
                return this.mExport;
            }
            internal set
            {
                this.mExport = value;
            }
        }
        private Boolean mPrint;
        public Boolean bPrint
        {
            get
            {
                return this.mPrint;
            }
            internal set
            {
                this.mPrint = value;
            }
        }
        private ESSchedule mSchedule = new ESSchedule();

        public String ImSpec = "";
        public String EmailTitle = "";
        public String EmailBody = "";
        public String SmSpec = "";

        /// <summary>
        /// Spec receives the main statement from BuildMainSpec; GrpSpec receives the grouped
        /// variant, or empty when HasGrp is false.
        /// </summary>
        public String Spec = "";
        public String GrpSpec = "";

        private int mSavedId;
        private cESQryFlds mFlds = new cESQryFlds();
        private cESQrySubTabs mSubTabs = new cESQrySubTabs();
        private ESType_RuleRelation mRelation = new ESType_RuleRelation();
        /// <summary>
        /// Each build passes these relation sets by ref to Pubfunc.f_mergeSet after every cRuleQry
        /// it runs. Nothing in this class clears them, so repeated BuildSpec calls keep merging
        /// into the same sets.
        /// </summary>
        internal ESType_RuleRelation hlb
        {
            get
            {
                return this.mRelation;
            }
        }

        /// <summary>
        /// Marks the object as a query with operator op type. It also enables UseIsNull on the main
        /// table so generated rules use it unless a caller changes it.
        /// </summary>
        public cESQry()
        {
            this.ObjType = CESEnum_objType.objQry;
            this.OpType = CESEnum_opType.opOperator;

            this.Ds.UseIsNull = true;

        }

        /// <summary>
        /// Runs the base refresh first and then snapshots Id, Name and TaskId into their _0 copies.
        /// The snapshots therefore reflect the values present once the base refresh has finished.
        /// </summary>
        internal override void RefreshByDB_()
        {

            base.RefreshByDB_();

            this.Id_0 = this.Id;
            this.Name_0 = this.Name;
            this.TaskId_0 = this.TaskId;
        }

        /// <summary>
        /// Sub tables are keyed by DtName with DtId as a second key for ItemById. Adding a table
        /// whose DtName is already present is silently ignored, even if its DtId differs.
        /// </summary>
        public void AddSubTab(cESQrySubTab t)
        {
            if (this.mSubTabs.ContainsKey(t.DtName))
            {
                return;
            }
            this.mSubTabs.Add(t.DtName, t, t.DtId);
        }

        public int SubTabCount()
        {
            return this.mSubTabs.Count;
        }

        public cESQrySubTab GetSubTab(int i)
        {
            return this.mSubTabs.Item(i);
        }

        public cESQrySubTab GetSubTabByDtName(string dtName)
        {
            return this.mSubTabs.Item(dtName);
        }

        public cESQrySubTab GetSubTabByDtId(int dtId)
        {
            return this.mSubTabs.ItemById(dtId);
        }

        public void ClearSubTabs()
        {
            this.mSubTabs.Clear();
        }

        /// <summary>
        /// Precondition: a sub table with this DtId must already have been added, because the
        /// result of GetSubTabByDtId is used without a null check. The field is keyed by FldName
        /// with FldId as its id.
        /// </summary>
        public void AddSubTabFld(int dtId, cESQryFld f)
        {
            cESQrySubTab sub = this.GetSubTabByDtId(dtId);
            sub.Flds.Add(f.FldName, f, f.FldId);
        }

        public cESQrySubTabs SubTabs
        {
            get
            {
                return this.mSubTabs;
            }
        }

        public void AddFld(cESQryFld f)
        {
            this.mFlds.Add(f.FldName, f, f.FldId);
        }

        /// <summary>
        /// Zero is treated as no table and does nothing. The main table's DtId clears the main
        /// field list. Any other id clears the matching sub table's fields, and an unknown id does
        /// nothing.
        /// </summary>
        public void ClearFlds(int dtId)
        {
            if (dtId == 0)
            {
                return;
            }
            else if (dtId == this.Ds.DtId)
            {
                this.mFlds.Clear();
                return;
            }

            cESQrySubTab s = this.GetSubTabByDtId(dtId);
            if (s != null)
            {
                s.Flds.Clear();
            }
        }

        public int FldCount()
        {
            return this.mFlds.Count;
        }

        public cESQryFld Fld(int i)
        {
            return this.mFlds.Item(i);
        }

        /// <summary>
        /// The main collection is keyed by FldName (see AddFld), so the string is matched against
        /// field names.
        /// </summary>
        public cESQryFld Fld(string FFldId)
        {
            return this.mFlds.Item(FFldId);
        }

        /// <summary>
        /// The main table is matched by the query's own Name, yet the result is prefixed with
        /// Ds.DtName; sub tables are matched by their DtName. Example: Name "Q1", Ds.DtName
        /// "Orders", field "Amt" gives "Orders.Amt". If nothing matches, fullName and fldId keep
        /// their incoming values.
        /// </summary>
        public void Fld(string tabNameOrQryName, string fldName, ref string fullName, ref int fldId)
        {
            if (this.Name == tabNameOrQryName)
            {
                cESQryFld f = this.Flds.Item(fldName);
                fullName = this.Ds.DtName + "." + f.FldName;
                fldId = f.FldId;
                return;
            }

            foreach (cESQrySubTab s in this.SubTabs)
            {
                if (s.DtName != tabNameOrQryName) continue;

                cESQryFld f = s.Flds.Item(fldName);
                fullName = s.DtName + "." + f.FldName;
                fldId = f.FldId;
                break;
            }


        }

        /// <summary>
        /// Searches main fields first, then each sub table in order, and stops at the first FldId
        /// match. Main hits are prefixed with the query Name (not Ds.DtName) and return Ds.DtId;
        /// sub hits return the sub table's name and DtId. With no match both ref values are left as
        /// passed in.
        /// </summary>
        public void Fld(int fldId, ref string fullName, ref int dtId)
        {
            foreach (cESQryFld f in this.Flds)
            {
                if (f.FldId == fldId)
                {
                    fullName = this.Name + "." + f.FldName;
                    dtId = this.Ds.DtId;
                    return;
                }
            }

            foreach (cESQrySubTab s in this.SubTabs)
            {
                foreach (cESQryFld f in s.Flds)
                {
                    if (f.FldId == fldId)
                    {
                        fullName = s.DtName + "." + f.FldName;
                        dtId = s.DtId;
                        return;
                    }
                }
            }

        }


        /// <summary>
        /// Same search order as Fld(int, ...), but main fields are prefixed with Ds.DtName. Returns
        /// an empty string when no field has that id.
        /// </summary>
        public String GetFullName(int fldId)
        {
            foreach (cESQryFld f in this.Flds)
            {
                if (f.FldId == fldId)
                {
                    return this.Ds.DtName + "." + f.FldName;
                }
            }

            foreach (cESQrySubTab s in this.SubTabs)
            {
                foreach (cESQryFld f in s.Flds)
                {
                    if (f.FldId == fldId)
                    {
                        return s.DtName + "." + f.FldName;
                    }
                }
            }

            return "";
        }

        public cESQryFlds Flds
        {
            get
            {
                return this.mFlds;
            }
            set
            {
                this.mFlds = value;
            }
        }

        /// <summary>
        /// Runs last in BuildSpec, after every statement has been built. dsChgOldFullName is passed
        /// to RenameDt and ReplaceDtName on the main and every sub table. DtFilter is then
        /// rewritten with both values, even when only dsChgValue was given. dsChgValue is a
        /// comma-separated list whose items ParseChangdFldName splits into table name, field name
        /// and new name.
        /// </summary>
        private void ApplyFldNameChanges(String dsChgOldFullName = "", String dsChgValue = "")
        {
            if (String.IsNullOrEmpty(dsChgOldFullName) && String.IsNullOrEmpty(dsChgValue))
            {
                return;
            }

            if (!String.IsNullOrEmpty(dsChgOldFullName))
            {
                this.Ds.RenameDt(dsChgOldFullName, dsChgValue);
                for (int i = 0; i < this.SubTabCount(); i++)
                {
                    this.GetSubTab(i).ReplaceDtName(dsChgOldFullName, dsChgValue);
                }
            }


            if (!String.IsNullOrEmpty(this.Ds.DtFilter))
            {
                this.Ds.DtFilter = RulePubFunc.ReplaceNameInExpr(this.Ds.DtFilter, dsChgOldFullName, dsChgValue);
            }

            if (String.IsNullOrEmpty(dsChgValue))
            {
                return;
            }

            String temTName = "";
            String temFName = "";
            String newName = "";

            // Each item is matched against table names as they are after the renames above.
            String[] changFldArr = dsChgValue.Split(new char[] { ',' });

            cESQryFld dtf = null;
            cESQrySubTab stDt = null;
            for (int i = 0; i < changFldArr.Length; i++)
            {
                RulePubFunc.ParseChangdFldName(changFldArr[i], ref temTName, ref temFName, ref newName);

                // Only the first sub table that has this DtName and contains the field is renamed;
                // the loop then breaks. The same item is still checked against the main table
                // below.
                for (int j = 0; j < this.SubTabCount(); j++)
                {

                    stDt = this.GetSubTab(j);
                    if (temTName != stDt.DtName)
                    {
                        continue;
                    }

                    if (!stDt.Flds.ContainsKey(temFName))
                    {
                        continue;
                    }

                    dtf = stDt.Flds.Item(temFName);
                    dtf.FldName = newName;
                    break;



                }
                if (temTName != this.Ds.DtName)
                {
                    continue;
                }

                if (!this.Flds.ContainsKey(temFName))
                {
                    continue;
                }

                dtf = this.Flds.Item(temFName);
                dtf.FldName = newName;

            }


        }

        /// <summary>
        /// Public entry point that rebuilds all statements with no rename information.
        /// </summary>
        public void RefreshSpec(CESTypeConnState st)
        {
            this.BuildSpec(st);
        }

        /// <summary>
        /// Order matters: main spec, grouped spec, sub table specs, then ApplyFldNameChanges. Field
        /// renames for the matching table are applied inside each Build step before its rule is
        /// generated; table renames happen only at the end.
        /// </summary>
        internal void BuildSpec(CESTypeConnState conn, String dsChgOldFullName = "", String dsChgValue = "")
        {
            this.Spec = this.BuildMainSpec(conn, false, dsChgOldFullName, dsChgValue);
            if (this.HasGrp)
            {
                this.GrpSpec = this.BuildMainSpec(conn, true, dsChgOldFullName, dsChgValue);
            }
            else
            {
                this.GrpSpec = "";
            }

            this.BuildSubTabSpecs(conn, dsChgOldFullName, dsChgValue);
            this.ApplyFldNameChanges(dsChgOldFullName, dsChgValue);
        }

        /// <summary>
        /// With filterNullGrp true, only fields marked IsGrp are emitted and DISTINCT is forced on.
        /// dsChgOldFullName, when given, must contain a ':' separating the old and new table names,
        /// because itemArr[1] is read unconditionally.
        /// </summary>
        private String BuildMainSpec(CESTypeConnState conn, Boolean filterNullGrp = false, String dsChgOldFullName = "", String dsChgValue = "")
        {

            if (!String.IsNullOrEmpty(dsChgValue))
            {
                String temTName = "";
                String temFName = "";
                String newName = "";

                String[] itemArr = null;

                String orgName = "";
                String newDsName = "";
                // The table name that change items must carry is chosen here. Example: old/new
                // "T1:T2" with Ds.DtName "T1" gives "T2". If Ds.DtName is "T9", or no old/new pair
                // is given, the current Ds.DtName is used.
                if (!String.IsNullOrEmpty(dsChgOldFullName))
                {
                    itemArr = dsChgOldFullName.Split(new char[] { ':' });
                    orgName = itemArr[0];
                    newDsName = itemArr[1];

                    if (orgName != this.Ds.DtName)
                    {
                        newDsName = this.Ds.DtName;
                    }
                }
                else
                {
                    newDsName = this.Ds.DtName;
                }

                String[] changFldArr = dsChgValue.Split(new char[] { ',' });

                cESQryFld dtf = null;
                for (int i = 0; i < changFldArr.Length; i++)
                {
                    RulePubFunc.ParseChangdFldName(changFldArr[i], ref temTName, ref temFName, ref newName);
                    if (temTName != newDsName)
                    {
                        continue;
                    }

                    if (!this.Flds.ContainsKey(temFName))
                    {
                        continue;
                    }

                    dtf = this.Flds.Item(temFName);
                    dtf.FldName = newName;

                }

            }

            cRuleQry r = new cRuleQry();
            r.RuleType = Enum_RuleType.eRuleQrySimple;
            r.RuleName = this.Name;
            r.Dts = this.Ds.DtName;

            r.FilterCond = Ds.DtFilter;

            // The grouped pass always asks for distinct rows; the plain pass follows
            // Ds.IsDistinct.
            r.IsDistinct = filterNullGrp || this.Ds.IsDistinct;
            r.UseIsNull = this.Ds.UseIsNull;

            r.FillManner.Clear();

            cESQryFld f = null;
            for (int i = 0; i < this.FldCount(); i++)
            {
                f = this.Fld(i);

                // Output names use Alias when set, else FldName, while the source is always
                // "DtName.FldName". The position argument is the index in the full field list, so
                // in the grouped pass positions can skip numbers. Example: IsGrp only on fields 0
                // and 2 gives positions 0 and 2.
                if (filterNullGrp == false || f.IsGrp == true)
                {
                    r.FillManner.Add(f.FldId, String.IsNullOrEmpty(f.Alias) ? f.FldName : f.Alias,
                        Ds.DtName + "." + f.FldName, Enum_RuleFillOp.esFillOpSetVal, f.OrdType, i, false, CESEnum_BaseType.esBaseTypeString, 0); ;
                }

            }

            // The row id column is appended with id 0, output name "_rcId" and position
            // FldCount(). This happens only when DBHelper finds that system field in the main
            // table on this connection.
            String rcidFldName = this.Ds.DtName + "." + SqlHelper.SysFldName(CESEnum_SysFld.sysRcId);

            if (DBHelper.CheckFldExists(conn, Ds.DtName, SqlHelper.SysFldName(CESEnum_SysFld.sysRcId)))
            {
                r.FillManner.Add(0, "_rcId",
                     rcidFldName, Enum_RuleFillOp.esFillOpSetVal, CESEnum_OrdType.eOrderByNone, this.FldCount(), false, CESEnum_BaseType.esBaseTypeString, 0); ;
            }

            String spec = r.GetSpec_(conn, dsChgOldFullName, dsChgValue);
           

            // The generated statement is searched for the lower-cased plain "table.rcid" name and
            // that text is swapped for the bracketed table name plus the system field,
            // lower-cased, with double quotes written as &quot;. The swap only takes effect if
            // GetSpec_ returns that reference in lower case.
            spec = spec.Replace(rcidFldName.ToLower(), (SqlHelper.AddSquareBrackets(Ds.DtName,conn.dbmsType).Replace("\"", "&quot;")+"."+ SqlHelper.SysFldName(CESEnum_SysFld.sysRcId)).ToLower());

            // An empty result is reported through ThrowError with the rule's ErrInfo.
            if (String.IsNullOrEmpty(spec))
            {
                this.ThrowError(r.ErrInfo);
            }

            // The relation sets the rule collected are merged into this query's shared relation
            // object.
            Pubfunc.f_mergeSet(r.Rela.RelaDataTables, ref this.mRelation.RelaDataTables);
            Pubfunc.f_mergeSet(r.Rela.RelaDataFields, ref this.mRelation.RelaDataFields);

            Pubfunc.f_mergeSet(r.Rela.RelaRtts, ref this.mRelation.RelaRtts);
            Pubfunc.f_mergeSet(r.Rela.RelaRtfs, ref this.mRelation.RelaRtfs);

            return spec;
        }

        /// <summary>
        /// Builds one statement per sub table and stores it in that table's Expr. Rename handling
        /// mirrors BuildMainSpec but tests each item against the sub table's own (or new) name.
        /// </summary>
        private void BuildSubTabSpecs(CESTypeConnState conn, String dsChgOldFullName = "", String dsChgValue = "")
        {
            if (this.SubTabCount() == 0)
            {
                return;
            }

            for (int j = 0; j < this.SubTabCount(); j++)
            {
                cESQrySubTab stDt = this.GetSubTab(j);


                if (!String.IsNullOrEmpty(dsChgValue))
                {

                    String temTName = "";
                    String temFName = "";
                    String newName = "";

                    String[] itemArr = null;

                    String orgName = "";
                    String newDsName = stDt.DtName;
                    if (!String.IsNullOrEmpty(dsChgOldFullName))
                    {
                        itemArr = dsChgOldFullName.Split(new char[] { ':' });
                        orgName = itemArr[0];
                        newDsName = itemArr[1];

                        if (orgName != stDt.DtName)
                        {
                            newDsName = stDt.DtName;
                        }
                    }
                    else
                    {
                        newDsName = stDt.DtName;
                    }

                    String[] changFldArr = dsChgValue.Split(new char[] { ',' });

                    cESQryFld dtf = null;
                    for (int i = 0; i < changFldArr.Length; i++)
                    {
                        RulePubFunc.ParseChangdFldName(changFldArr[i], ref temTName, ref temFName, ref newName);
                        if (temTName != newDsName)
                        {
                            continue;
                        }

                        if (!stDt.Flds.ContainsKey(temFName))
                        {
                            continue;
                        }

                        dtf = stDt.Flds.Item(temFName);
                        dtf.FldName = newName;

                    }

                }

                cRuleQry r = new cRuleQry();
                r.RuleType = Enum_RuleType.eRuleQrySimple;
                r.RuleName = this.Name;
                // The rule sees both tables, main first, joined by the sub table's JoinCond. No
                // filter is applied to sub statements; UseIsNull comes from the main table and
                // IsDistinct from the sub table.
                r.Dts = this.Ds.DtName + "," + stDt.DtName;

                r.FilterCond = "";
                r.JoinCond = stDt.JoinCond;
                r.UseIsNull = this.Ds.UseIsNull;
                r.IsDistinct = stDt.IsDistinct;

                r.FillManner.Clear();

                cESQryFld f = null;
                for (int i = 0; i < stDt.Flds.Count; i++)
                {
                    f = stDt.Fld(i);
                    // All sub table fields are emitted, sourced from the sub table's name.
                    r.FillManner.Add(f.FldId, String.IsNullOrEmpty(f.Alias) ? f.FldName : f.Alias,
                        stDt.DtName + "." + f.FldName,
                        Enum_RuleFillOp.esFillOpSetVal, f.OrdType, i, false, CESEnum_BaseType.esBaseTypeString, 0);
                }

                String spec = r.GetSpec_(conn, dsChgOldFullName, dsChgValue);

                if (String.IsNullOrEmpty(spec))
                {
                    this.ThrowError(r.ErrInfo);
                }

                // Whatever JoinCond the rule holds after GetSpec_ is written back, so any change
                // GetSpec_ made to it stays on the sub table.
                stDt.JoinCond = r.JoinCond;


                Pubfunc.f_mergeSet(r.Rela.RelaDataTables, ref this.mRelation.RelaDataTables);
                Pubfunc.f_mergeSet(r.Rela.RelaDataFields, ref this.mRelation.RelaDataFields);

                Pubfunc.f_mergeSet(r.Rela.RelaRtts, ref this.mRelation.RelaRtts);
                Pubfunc.f_mergeSet(r.Rela.RelaRtfs, ref this.mRelation.RelaRtfs);

                stDt.Expr = spec;
            }
        }

        /// <summary>
        /// An empty input returns an empty condition object. No XmlResolver is set, so external
        /// entities referenced by the XML are not fetched. Each child element's rtfId is looked up
        /// among main fields first, then across sub tables, and children whose id matches no field
        /// are skipped.
        /// </summary>
        public CESType_DataFilterCond _DataFilterStr2Object(String filter)
        {
            CESType_DataFilterCond dfc = new CESType_DataFilterCond();
            if (string.IsNullOrEmpty(filter))
            {
                return dfc;
            }

            XmlDocument xd = new XmlDocument();
            xd.XmlResolver = null;
            xd.LoadXml(filter);

            XmlElement docE = xd.DocumentElement;

            CESType_DataFilterCondItem dfci = null;

            int fldId = 0;

            cESQryFld fld = null;

            String tName = "";
            foreach (XmlElement cn in docE.ChildNodes)
            {
                fldId = Pubfunc.getNodeAttr(cn, "rtfId", 0);

                dfci = new CESType_DataFilterCondItem();

                if (this.Flds.ContainsId(fldId))
                {
                    fld = this.Flds.ItemById(fldId);
                    tName = Ds.DtName;
                }
                else
                {
                    fld = this.mSubTabs.FldById(fldId);
                    if (fld == null)
                    {
                        continue;
                    }
                    // For a sub table field, the table name comes from the sub table whose DtId
                    // equals the field's DtId.
                    tName = this.GetSubTabByDtId(fld.DtId).DtName;
                }

                dfci.TName = tName;
                dfci.FName = fld.RealName;
                dfci.BaseType = fld.BaseType;


                // Attribute mapping: op1→op (default "="), v1→v, v2→v1, itemData→DateValueType
                // (default 0). The per-item logic defaults to the root's op attribute, or "and"
                // when the root has none.
                dfci.op = Pubfunc.getNodeAttr(cn, "op1", "=");

                dfci.v = Pubfunc.getNodeAttr(cn, "v1", "");
                dfci.v1 = Pubfunc.getNodeAttr(cn, "v2", "");

                dfci.DateValueType = (CesEnum_FilterDateType)Pubfunc.getNodeAttr(cn, "itemData", 0);

                dfci.TRealName = tName;
                dfci.LeftBracket = Pubfunc.getNodeAttr(cn, "leftBracket", "");
                dfci.RightBracket = Pubfunc.getNodeAttr(cn, "rightBracket", "");
                dfci.Logic = Pubfunc.getNodeAttr(cn, "logic", docE.GetAttribute("op") == "" ? "and" : docE.GetAttribute("op"));

                dfc.CondList.Add(dfci);
            }

            return dfc;

        }


        /// <summary>
        /// Only children with a non-empty "f" attribute are used. Its first character is dropped
        /// and the rest parsed as a field id, e.g. "x105" gives 105; a non-numeric remainder makes
        /// int.Parse throw FormatException. Only main fields are matched; other ids are skipped.
        /// Every item gets logic "and" and the main table name.
        /// </summary>
        public CESType_DataFilterCond _GrpFilterStr2Object(String filter)
        {
            CESType_DataFilterCond dfc = new CESType_DataFilterCond();
            if (string.IsNullOrEmpty(filter))
            {
                return dfc;
            }

            XmlDocument xd = new XmlDocument();
            xd.XmlResolver = null;
            xd.LoadXml(filter);

            XmlElement docE = xd.DocumentElement;

            CESType_DataFilterCondItem dfci = null;

            String f = "";
            int fldId = 0;

            cESQryFld fld = null;
            foreach (XmlElement cn in docE.ChildNodes)
            {
                f = Pubfunc.getNodeAttr(cn, "f", "");

                if(string.IsNullOrEmpty(f))
                {
                    continue;
                }

                fldId = int.Parse(f.Substring(1));

                dfci = new CESType_DataFilterCondItem();

                if (this.Flds.ContainsId(fldId))
                {
                    fld = this.Flds.ItemById(fldId);
                }
                else
                {
                    continue;
                }

                dfci.FName = fld.RealName;
                dfci.BaseType = fld.BaseType;


                dfci.op = Pubfunc.getNodeAttr(cn, "op", "=");

                dfci.Logic = "and";
                dfci.TName = Ds.DtName;
                dfci.TRealName = Ds.DtName;
                // A non-empty v is wrapped in double quotes, e.g. abc becomes "abc"; an empty v
                // stays empty.
                if (string.IsNullOrEmpty(Pubfunc.getNodeAttr(cn, "v", "")))
                {
                    dfci.v = "";
                }
                else
                {
                    dfci.v = string.Format("\"{0}\"", Pubfunc.getNodeAttr(cn, "v", ""));
                }


                dfc.CondList.Add(dfci);
            }

            return dfc;

        }



        /// <summary>
        /// Rebuilds the filter under a fresh root that keeps the op attribute. Each resolvable
        /// condition is cloned and stamped with its table name, display name (Alias or FldName) and
        /// numeric base type. Unresolvable conditions are dropped, and an empty string is returned
        /// when none survive.
        /// </summary>
        public String ReplaceFilterFlds(String dataFilter)
        {
            if (String.IsNullOrEmpty(dataFilter))
            {
                return "";
            }

            XmlDocument xd = new XmlDocument();
            xd.XmlResolver = null;
            xd.LoadXml(dataFilter);

            XmlElement xDoc = xd.DocumentElement;

            XmlElement root = xd.CreateElement("filter");

            if (xDoc.HasAttribute("op"))
            {
                root.SetAttribute("op", xDoc.GetAttribute("op"));
            }

            XmlElement cond = null;
            int fldId = 0;
            cESQryFld fld = null;
            String tName = "";
            foreach (XmlElement cn in xDoc.ChildNodes)
            {
                fldId = Pubfunc.getNodeAttr(cn, "rtfId", 0);

                if (this.Flds.ContainsId(fldId))
                {
                    fld = this.Flds.ItemById(fldId);
                    tName = Ds.DtName;
                }
                else
                {
                    fld = this.mSubTabs.FldById(fldId);
                    if (fld == null)
                    {
                        continue;
                    }
                    tName = this.GetSubTabByDtId(fld.DtId).DtName;
                }

                cond = (XmlElement)cn.Clone();
                cond.SetAttribute("rtTName", tName);
                cond.SetAttribute("rtfName", String.IsNullOrEmpty(fld.Alias) ? fld.FldName : fld.Alias);
                cond.SetAttribute("dataType", ((int)fld.BaseType).ToString());

                root.AppendChild(cond);
            }

            if (root.HasChildNodes)
            {
                return root.OuterXml;
            }
            else
            {
                return "";
            }

        }

        /// <summary>
        /// conds maps field id to the value for an equality condition. An empty dataFilter starts
        /// from an empty "and" filter. If no key resolves to a field, the original dataFilter is
        /// returned unchanged, which may be empty.
        /// </summary>
        public String AppendFilterConds(String dataFilter, Dictionary<int, String> conds)
        {
            String sFilter = dataFilter;
            if (String.IsNullOrEmpty(sFilter))
            {
                sFilter = "<filter op=\"and\"></filter>";
            }

            XmlDocument xd = new XmlDocument();
            xd.XmlResolver = null;
            xd.LoadXml(sFilter);

            List<XmlElement> appConds = new List<XmlElement>();

            foreach (int f in conds.Keys)
            {
                // tName is reassigned while scanning sub tables, but it is only used when a field
                // was found, so it always names the table that held the field.
                String tName = this.Ds.DtName;
                cESQryFld fld = this.Flds.ItemById(f);
                if (fld == null)
                {
                    foreach (cESQrySubTab s in this.SubTabs)
                    {
                        tName = s.DtName;
                        fld = s.Flds.ItemById(f);
                        if (fld != null)
                        {
                            break;
                        }
                    }
                }

                if (fld != null)
                {

                    XmlElement cond = xd.CreateElement("cond");
                    cond.SetAttribute("rtTName", tName);
                    cond.SetAttribute("rtfName", fld.FldName);
                    cond.SetAttribute("rttId", fld.DtId.ToString());
                    cond.SetAttribute("rtfId", fld.FldId.ToString());
                    cond.SetAttribute("type", "0");
                    cond.SetAttribute("op", "1");
                    cond.SetAttribute("op1", "=");
                    cond.SetAttribute("v1", conds[f]);
                    cond.SetAttribute("v2", "");
                    cond.SetAttribute("dataType", ((int)fld.BaseType).ToString());
                    cond.SetAttribute("itemData", "");
                    appConds.Add(cond);
                }



            }

            if (appConds.Count == 0)
            {
                return dataFilter;
            }

            XmlElement root = xd.DocumentElement;

            // Under an "and" root the new conditions are prepended as they are. Each PrependChild
            // puts the next one first, so ids added in order A, B end up as B, A ahead of the old
            // conditions.
            if (root.HasAttribute("op"))
            {
                if (root.GetAttribute("op") == "and")
                {
                    foreach (XmlElement cn in appConds)
                    {
                        root.PrependChild(cn);
                    }
                    return xd.OuterXml;
                }

                // For any other root op, the op is removed and every old condition gets empty
                // brackets and logic "or", reproducing the old combination item by item.
                root.RemoveAttribute("op");
                foreach (XmlElement cn in root.ChildNodes)
                {
                    cn.SetAttribute("leftBracket", "");
                    cn.SetAttribute("rightBracket", "");
                    cn.SetAttribute("logic", "or");
                }
            }

            // The old conditions are then enclosed in one bracket pair by adding "(" to the first
            // child and ")" to the last. This also runs when the root has no op attribute.
            if (root.HasChildNodes)
            {
                XmlElement fst = (XmlElement)root.FirstChild;
                fst.SetAttribute("leftBracket", "(" + fst.GetAttribute("leftBracket"));
                XmlElement lst = (XmlElement)root.LastChild;
                lst.SetAttribute("rightBracket", lst.GetAttribute("rightBracket") + ")");

            }

            // The new conditions are prepended with logic "and" and no brackets. Example: old c1,
            // c2 under "or" plus new n gives n, then (c1 or c2), with n marked "and".
            foreach (XmlElement cn in appConds)
            {
                cn.SetAttribute("leftBracket", "");
                cn.SetAttribute("rightBracket", "");
                cn.SetAttribute("logic", "and");

                root.PrependChild(cn);
            }

            return xd.OuterXml;

        }

        /// <summary>
        /// Returns the main table fields that the given sub table's join condition refers to. Each
        /// join child's "left" and "right" values are split on '.', and when the table part equals
        /// Ds.DtName the main fields with that name are collected. Example: left "Orders.CustId"
        /// adds main field CustId. A field referenced by several join items is added once per
        /// reference. Precondition: a sub table with dtId must exist.
        /// </summary>
        public List<cESQryFld> GetMainTabConfFld(int dtId)
        {
            cESQrySubTab stDt = this.mSubTabs.ItemById(dtId);
            List<cESQryFld> fldCol = new List<cESQryFld>();

            if (String.IsNullOrEmpty(stDt.JoinCond))
            {
                return fldCol;
            }

            XmlDocument xd = new XmlDocument();
            xd.XmlResolver = null;
            xd.LoadXml(stDt.JoinCond);

            XmlElement njoin = null;
            String joinKey = "";

            for (int i = 0; i < xd.DocumentElement.ChildNodes.Count; i++)
            {
                njoin = (XmlElement)xd.DocumentElement.ChildNodes[i];
                joinKey = njoin.GetAttribute("left");
                String[] names = joinKey.Split(new char[] { '.' });

                if (names[0] == this.Ds.DtName)
                {
                    for (int j = 0; j < this.Flds.Count; j++)
                    {
                        if (this.Flds[j].FldName == names[1])
                        {
                            fldCol.Add(this.Flds[j]);
                        }
                    }
                }

                joinKey = njoin.GetAttribute("right");
                names = joinKey.Split(new char[] { '.' });

                if (names[0] == this.Ds.DtName)
                {
                    for (int j = 0; j < this.Flds.Count; j++)
                    {
                        if (this.Flds[j].FldName == names[1])
                        {
                            fldCol.Add(this.Flds[j]);
                        }
                    }
                }

            }

            return fldCol;

        }

        /// <summary>
        /// Both outputs are reset first. For email, the title is message 54011 with each '@'
        /// replaced by the template-name token. Message 54010 must contain an '@', because IndexOf
        /// returns -1 otherwise and Substring throws.
        /// </summary>
        public void DefaultNotice(CESEnum_RmdNoticeType noticeType, ref String title, ref String spec)
        {
            title = "";
            spec = "";

            if (noticeType == CESEnum_RmdNoticeType.email)
            {
                title = GetErrMsg(54011).Replace("@", "[<" + RulePubFunc.cst_SysVar_tmpName + ">]");

                // With RmdCon 0 the body is message 54010: its first '@' becomes the template-name
                // token and any later '@' becomes the query row-count token.
                if (this.RmdCon == 0)
                {
                    spec = GetErrMsg(54010);
                    int posSep = spec.IndexOf("@");
                    spec = spec.Substring(0, posSep) + "[<" + RulePubFunc.cst_SysVar_tmpName + ">]" + spec.Substring(posSep + 1);
                    spec = spec.Replace("@", "[<" + RulePubFunc.cst_SysVar_QryRowCnt + ">]");
                    return;
                }



                // Otherwise the email body is the template-name token, a newline, then the query
                // data detail token.
                spec = "[<" + RulePubFunc.cst_SysVar_tmpName + ">]" + System.Environment.NewLine;
                spec = spec + "[<" + RulePubFunc.cst_SysVar_QryDataDetail + ">]";
                return;
            }

            // Every non-email notice gets an empty title and the same row-count style body as the
            // RmdCon 0 email case.
            spec = GetErrMsg(54010);
            int posSep1 = spec.IndexOf("@");
            spec = spec.Substring(0, posSep1) + "[<" + RulePubFunc.cst_SysVar_tmpName + ">]" + spec.Substring(posSep1 + 1);
            spec = spec.Replace("@", "[<" + RulePubFunc.cst_SysVar_QryRowCnt + ">]");


        }

        /// <summary>
        /// Flags are only ever set to true, never reset, so callers must pass them in as false.
        /// Main fields and then every sub table's fields are checked for picture and link base
        /// types.
        /// </summary>
        public void HasSpecialFld(ref Boolean hasPicFld, ref Boolean hasLinkFld)
        {
            cESQryFld f = null;
            for (int i = 0; i < FldCount(); i++)
            {
                f = Fld(i);
                if (!hasPicFld && f.BaseType == CESEnum_BaseType.esBaseTypePic)
                {
                    hasPicFld = true;
                }

                if(!hasLinkFld && f.BaseType == CESEnum_BaseType.esBaseTypeLink)
                {
                    hasLinkFld = true;
                }
            }

            cESQrySubTab s = null;
            for (int i = 0; i < SubTabCount(); i++)
            {
                s = GetSubTab(i);
                for(int j=0;j<s.Flds.Count;j++)
                {
                    f = s.Fld(j);
                    if (!hasPicFld && f.BaseType == CESEnum_BaseType.esBaseTypePic)
                    {
                        hasPicFld = true;
                    }

                    if (!hasLinkFld && f.BaseType == CESEnum_BaseType.esBaseTypeLink)
                    {
                        hasLinkFld = true;
                    }
                }
                
            }
            
        }

    }

    /// <summary>
    /// Reminder definition built on a query. Its TaskId field hides cESQry.TaskId, so code holding
    /// a cESQry reference reads the base field, not this one.
    /// </summary>
    public class cTmpRmd : cESQry
    {
        public int RmdId;
        internal int OldRmdId;
        internal int OldTaskId;
        public int TaskId;
        public int TriggerType;

        public int RtfId;

        public int RmdTimeType;
        public int RmdTimeNum;
        public int RmdTimeUnit;

        /// <summary>
        /// Does not call the base refresh, so Id_0, Name_0 and the base TaskId_0 are not updated
        /// here; only OldRmdId is snapshotted and ExistsInDB set.
        /// </summary>
        internal override void RefreshByDB_()
        {

            this.OldRmdId = this.RmdId;
            this.ExistsInDB = true;

        }

        /// <summary>
        /// Loads the tables for RtId from the repository and returns at once when RtId is empty.
        /// The first table returned becomes the main table and each later one a sub table. Name is
        /// overwritten per table, so it ends as the last table's RtName. Every table must have at
        /// least one field, since Fields[0] supplies its DtName.
        /// </summary>
        public void GetFlds(CESTypeConnState conn)
        {
            if (this.RtId == "")
            {
                return;
            }

            ESRtTableRepo st = new ESRtTableRepo();
            st.Connect(conn, "", "");

            ESRtTables rts = st.GetAll(new CESType_FilterRtTable() { RtId = this.RtId }, true, false, false, false);

            Int32 idx = 0;

            foreach (ESRtTable rt in rts)
            {
                this.Name = rt.RtName;
                if (idx == 0)
                {
                    this.Ds.DtName = rt.Fields[0].DtName;
                }

                // Sub tables take DtId from the table and DtName from its first field. A name
                // already present is ignored by AddSubTab.
                if (idx > 0)
                {
                    cESQrySubTab tmpSubDt = new cESQrySubTab();
                    tmpSubDt.DtId = rt.DtId;
                    tmpSubDt.DtName = rt.Fields[0].DtName;
                    this.AddSubTab(tmpSubDt);
                }



                foreach (ESRtField f in rt.Fields)
                {
                    cESQryFld fmain = new cESQryFld();
                    fmain.FldId = f.Id;
                    fmain.OrdType = f.OrdType;
                    fmain.Hidden = f.Hidden;
                    fmain.FldName = f.Name;
                    fmain.BaseType = f.BaseType;
                    fmain.RealName = f.RealName;
                    fmain.DtId = f.DtId;
                    fmain.DataFormat = f.DataFormat;
                    fmain.Alias = f.Alias;
                    fmain.StdId = f.StdId;
                    fmain.OpCondSpecLinkRt = f.OpCondSpecLinkRt;
                    fmain.SpecialBaseType = f.SpecialBaseType;

                    // Main table fields go to the main list; later fields go to the sub table
                    // whose DtId equals the field's DtId. That sub table must have been added
                    // above, or AddSubTabFld finds none.
                    if (idx == 0)
                    {
                        this.AddFld(fmain);
                    }
                    else
                    {
                        this.AddSubTabFld(fmain.DtId, fmain);
                    }

                }

                idx++;
            }
        }

        public String RmdName = "";
        internal String OldRmdName = "";

        public String RtId = "";
        public String Cond = "";
        public String Expr = "";

        public String TriggerCond = "";
        public String TriggerExpr = "";

        /// <summary>
        /// Defaults to the time at which the object is constructed.
        /// </summary>
        public DateTime RmdTimeVal = DateTime.Now;

        public String Title = "";
        public String Body = "";

        public Boolean Enable = true;

        public ESAutoTask Task = new ESAutoTask();

    }

}
