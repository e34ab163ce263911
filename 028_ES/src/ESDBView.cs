/*
 * Models a database view and turns its definition into a SELECT statement. _getSpec handles a view
 * in one of three ways: a direct-SQL view is left untouched, a simple view is one query over base
 * tables with a join condition and filter, and any other view is a union of per-table queries held
 * in UnionDefine. It builds cRuleQry objects from these settings, stores the resulting SQL in
 * SelectStmt and gathers the tables and fields used into a relation record. It can then rename a
 * name throughout the stored definition. ToXml writes the settings and fields as a View element,
 * and ESDBViews gathers many of these under one Views element.
 */
using System;
using System.Xml;
using System.IO;

public class ESDBView : cPureDt
{
    /// <summary>
    /// Sets the inherited flags so the object counts as an editable view that is not built in.
    /// </summary>
    public ESDBView()
    {
        IsView = true;
        BuiltIn = false;
        ReadOnly = false;
    }
    private string p_Description = null;
    public string Description
    {
        get
        {
            return p_Description;
        }
        set
        {
            p_Description=value;
        }
    }
    /// <summary>
    /// Copied onto every query that _getSpec builds, in both the simple and the union branch.
    /// </summary>
    public bool UseIsNull;

    public CESEnum_ViewDefineType DefineType;
    /// <summary>Whether the view is written as SQL as it stands (DefineType DirectSql), as the view designer
    /// (frmDgn_View) sets and reads it; clearing it makes a direct-SQL view simple.</summary>
    public bool DirectSql
    {
        get { return DefineType == CESEnum_ViewDefineType.DirectSql; }
        set
        {
            if (value) DefineType = CESEnum_ViewDefineType.DirectSql;
            else if (DefineType == CESEnum_ViewDefineType.DirectSql) DefineType = CESEnum_ViewDefineType.Simple;
        }
    }
    /// <summary>
    /// Read by _getSpec and Context_Replace only when DefineType is Union; each table's field list
    /// lines up by position with Fields.
    /// </summary>
    public UnionDefine UnionDefine = new UnionDefine();
    public string DefineData = "";

    /// <summary>
    /// Handed to the simple-view query as its data tables; Context_Replace can rename one item in
    /// it.
    /// </summary>
    public string BaseTables = "";
    public string JoinCond = "";
    public string Filter = "";
    public bool IsDistinct;
    public bool NotAddRcIdRel;

    /// <summary>
    /// Reads and writes the designer access list (Acl) as comma-separated user ids.
    /// </summary>
    public string AuthDesigners
    {
        get
        {
            string s = "";

            // Acl entries with UserIds 3 and 7 give "3,7"; an empty Acl gives an empty string.
            for (int i = 0; i < Acl.Count; i++)
            {
                if (i > 0)
                {
                    s += ",";
                }
                s += this.Acl[i].UserId;
            }
            return s;
        }
        set
        {
            // Setting replaces the whole list, and null or empty leaves it empty. Each item must
            // parse as an int, or int.Parse throws and leaves only the entries added before it.
            // Every new entry is granted Qry.
            this.Acl.Clear();
            if (!string.IsNullOrEmpty(value))
            {
                string[] s = value.Split(',');
                CESType_DtDesignerACI aci;

                for (int i = 0; i < s.Length; i++)
                {
                    aci = new CESType_DtDesignerACI();
                    aci.UserId = int.Parse(s[i]);
                    aci.Qry = true;
                    this.Acl.Add(aci);
                }
            }
        }
    }
    public int ClassId;
    public string ClassFullName = "";
    public string Path = "";
    public string Remark = "";

    private string p_CreateStmt;
    /// <summary>
    /// Can be set only inside the assembly; ToXml writes it out.
    /// </summary>
    public string CreateStmt
    {
        get
        {
            return p_CreateStmt;
        }
        internal set
        {
            p_CreateStmt=value;
        }
    } 
    /// <summary>
    /// Filled by _getSpec; left as it was for direct-SQL views.
    /// </summary>
    public string SelectStmt = "";

    /// <summary>
    /// Rewrites the stored definition so a name changes everywhere it appears. When context is
    /// given, it has the form "table:newTable". It is passed with replacement to ReplaceNameInExpr
    /// for the filter and every field expression, to the join-condition XML, and for union views to
    /// each table's filter and field expressions. With both arguments empty, nothing changes.
    /// </summary>
    private void Context_Replace(string context = "", string replacement = "")
    {
        if (string.IsNullOrEmpty(context) && string.IsNullOrEmpty(replacement))
        {
            return;
        }
        if (!string.IsNullOrEmpty(context) && !string.IsNullOrEmpty(this.BaseTables))
        {
            // context must contain a colon, because contexts[1] is read.
            string[] contexts = context.Split(':');
            string tName = contexts[0];
            string tRrepTName = contexts[1];
            Pubfunc.f_replaceItemInList(tName, tRrepTName, ref this.BaseTables);
        }

        if (!string.IsNullOrEmpty(this.Filter))
        {
            this.Filter = RulePubFunc.ReplaceNameInExpr(this.Filter, context, replacement);
        }
        ESDBField fld = null;
        for (int iFld = 0; iFld < this.Fields.Count; iFld++)
        {
            fld = this.Fields[iFld];
            fld.Expr = RulePubFunc.ReplaceNameInExpr(fld.Expr, context, replacement);
        }
        RulePubFunc.ReplaceNameInJoinCondXml(ref this.JoinCond, context, replacement);
        if (this.DefineType == CESEnum_ViewDefineType.Union)
        {
            string tName = "",tRrepTName="";
            if (!string.IsNullOrEmpty(context))
            {
                string[] contexts = context.Split(':');
                tName = contexts[0];
                tRrepTName = contexts[1];
            }
            UnionDefineFld uFld = null;
            // A union table is renamed only when its name exactly equals the part before the
            // colon.
            foreach (UnionDefineTab rTab in this.UnionDefine.Tables)
            {
                if (!string.IsNullOrEmpty(context) && tName==rTab.Name)
                {
                    rTab.Name = tRrepTName;
                }
                rTab.Filter = RulePubFunc.ReplaceNameInExpr(rTab.Filter, context, replacement);
                for (int i = 0; i < rTab.Flds.Count; i++)
                {
                    uFld = rTab.Flds[i];
                    uFld.Exp = RulePubFunc.ReplaceNameInExpr(uFld.Exp, context, replacement);
                }
            }
        }
    }
    /// <summary>
    /// Builds SelectStmt and fills Rela with the tables and fields the view depends on. It returns
    /// false, with the error recorded through SetErr, when a query fails or an exception occurs.
    /// context and replacement go into each query's GetSpec_ and, after the SQL is stored, into
    /// Context_Replace, so a call that passes them also changes this view's own definition.
    /// </summary>
    internal bool _getSpec(CESTypeConnState st,ref ESType_RuleRelation Rela,string context="",string replacement="")
    {
        try
        {
            // Direct-SQL views report success without touching SelectStmt or Rela.
            if (this.DefineType == CESEnum_ViewDefineType.DirectSql)
            {
                return true;
            }
            cRuleQry qry = new cRuleQry();
            qry.RuleName = this.Name;
            qry.RuleType = Enum_RuleType.eRuleQrySimple;

            string sel = "", tSel;
            if (this.DefineType == CESEnum_ViewDefineType.Simple)
            {
                qry.Dts = this.BaseTables;
                qry.FilterCond = this.Filter;
                qry.JoinCond = this.JoinCond;
                qry.UseIsNull = this.UseIsNull;
                qry.IsDistinct = this.IsDistinct;
                qry.NotAddRcIdRel = this.NotAddRcIdRel;

                qry.FillManner.Clear();
                ESDBField fld=null;

                // One fill entry per view field, in order, as a set-value operation with no
                // ordering; the field name becomes the output column.
                for (int i = 0; i < this.Fields.Count; i++)
                {
                    fld = this.Fields[i];
                    qry.FillManner.Add(i
                     , fld.Name
                     , fld.Expr
                     , Enum_RuleFillOp.esFillOpSetVal
                     , CESEnum_OrdType.eOrderByNone
                     ,1
                     ,false
                     , fld.BaseType
                   ,0
                    );
                }
                tSel = qry.GetSpec_(st,context, replacement);
                // GetSpec_ signals failure with an empty result, and the query's error text is
                // copied to this view.
                if (string.IsNullOrEmpty(tSel))
                {
                    SetErr(qry.ErrInfo);
                    return false;
                }
                Rela=qry.Rela;
                // The statement is read from the sql attribute of the returned spec, defaulting to
                // an empty string.
                sel = Pubfunc.getNodeAttr(tSel, "sql", "");
            }
            else
            {
                //append each table's spec of qry
                UnionDefineFld fld=null;
                string sCurr = "";
                // Each union table gets its own query. Output column names come from this.Fields
                // by index, so table field i must match view field i. A table with more fields
                // than the view throws and ends in the catch.
                foreach (UnionDefineTab tab in this.UnionDefine.Tables)
                {
                    qry = new cRuleQry();
                    qry.RuleName=this.Name;
                    qry.RuleType=Enum_RuleType.eRuleQrySimple;
                    qry.Dts=tab.Name;
                    qry.FilterCond=tab.Filter;
                    qry.UseIsNull = this.UseIsNull;
                    qry.IsDistinct =this.IsDistinct;

                    qry.FillManner.Clear();
                    for (int i = 0; i < tab.Flds.Count; i++)
                    {
                        fld = tab.Flds[i];
                        qry.FillManner.Add(i
                        , this.Fields[i].Name
                        , fld.Exp
                        , Enum_RuleFillOp.esFillOpSetVal
                        , CESEnum_OrdType.eOrderByNone
                        , 1
                        , false
                        , fld.BaseType
                      , 0
                        );
                    }
                    tSel = qry.GetSpec_(st, context, replacement);
                    if (string.IsNullOrEmpty(tSel))
                    {
                        SetErr(qry.ErrInfo);
                        return false;
                    }
                    sCurr = Pubfunc.getNodeAttr(tSel, "sql", "");
                    // Per-table statements are joined with " union all ".
                    Pubfunc.f_appItemToList(sCurr, ref sel, " union all ");

                    // Each table's relation sets are merged into Rela, so the caller sees every
                    // table's dependencies together.
                    Pubfunc.f_mergeSet(qry.Rela.RelaRtts, ref Rela.RelaRtts);
                    Pubfunc.f_mergeSet(qry.Rela.RelaRtfs, ref Rela.RelaRtfs);
                    Pubfunc.f_mergeSet(qry.Rela.RelaDataTables, ref Rela.RelaDataTables);
                    Pubfunc.f_mergeSet(qry.Rela.RelaDataFields, ref Rela.RelaDataFields);
                }
                // Two tables yielding A and B, with IsDistinct set, give "select distinct * from
                // (A union all B) t"; without it the result is "select  * from (A union all B) t".
                sel = String.Format("select {0} * from ({1}) t", IsDistinct ? "distinct" : "", sel);
            }
            // The {vNow} and {vDate} placeholders become the current date-time and date functions
            // for st.dbmsType, in both simple and union SQL.
            sel=sel.Replace("{vNow}"
                , SqlHelper.dbFuncSpec(CESEnum_dbFunc.dbfSysDateTime, st.dbmsType));
            sel = sel.Replace("{vDate}"
                , SqlHelper.dbFuncSpec(CESEnum_dbFunc.dbfSysDate, st.dbmsType));
            this.SelectStmt = sel;

            // Renaming runs last, after the SQL has been built from the definition as it stood.
            Context_Replace(context, replacement);
            return true;
        }
        catch (Exception err)
        {
            SetErr("Error in ESDBView._getSpec: " + err.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        
    }

    /// <summary>
    /// Writes the view as one View element. Booleans become "1" or "0", DefineType becomes its
    /// integer value, and each field adds a child under flds through its own ToXmlElement. On
    /// failure xml is left unchanged and the full exception text is recorded.
    /// </summary>
    public bool ToXml(ref string xml)
    {
        XmlDocument doc;
        XmlElement node, ndAllFlds;
        int i;

        try
        {
            doc = new XmlDocument();
            node = doc.CreateElement("View");
            node.SetAttribute("Name", Name);
            node.SetAttribute("UseIsNull", UseIsNull ? "1" : "0");
            node.SetAttribute("Description", this.Description);
            node.SetAttribute("BaseTables", this.BaseTables);
            node.SetAttribute("JoinCond", this.JoinCond);
            node.SetAttribute("Filter", Filter);
            node.SetAttribute("SelectStmt", SelectStmt);
            node.SetAttribute("CreateStmt", CreateStmt);
            node.SetAttribute("DefineType", ((int)DefineType).ToString());
            node.SetAttribute("DefineData", DefineData);
            node.SetAttribute("ClassId", ClassId.ToString());
            node.SetAttribute("Remark", Remark);
            node.SetAttribute("ClassFullName", this.ClassFullName);
            node.SetAttribute("IsDistinct", IsDistinct ? "1" : "0");
            node.SetAttribute("NotAddRcIdRel", NotAddRcIdRel ? "1" : "0");

            ndAllFlds = doc.CreateElement("flds");
            node.AppendChild(ndAllFlds);
            for (i = 0; i < Fields.Count; i++)
            {
                ndAllFlds.AppendChild(Fields[i].ToXmlElement(doc));
            }

            xml = node.OuterXml;
            return true;
        }
        catch (Exception err)
        {
            SetErr("Error in ESDBView.ToXml: " + err.ToString(), CESEnum_ErrType.Customed, "");
            return false;
        }
    }

    /// <summary>
    /// Regenerates SelectStmt with no renaming, so Context_Replace returns at once; the relation
    /// record is built and then discarded.
    /// </summary>
    public bool RefreshSpec(CESTypeConnState st)
    {
        ESType_RuleRelation Rela = new ESType_RuleRelation();
        return _getSpec(st, ref Rela);
    }
}
					
/// <summary>
/// Combines every view's View element under one Views root. Each LoadXml replaces the shared
/// document's content, and its root is then moved under allVs, which the same document created, so
/// no import is needed. The method returns true whenever no exception escapes.
/// </summary>
public class ESDBViews:BOList<ESDBView>
{
    public bool ToXml(ref string xml)
    {
        XmlDocument doc = new XmlDocument();

        XmlElement allVs = doc.CreateElement("Views");

        string sDef="";

        for (int i = 0; i < this.Count; i++)
        {
            this[i].ToXml(ref sDef);
            doc.LoadXml(sDef);
            allVs.AppendChild(doc.DocumentElement);
        }
        xml=allVs.OuterXml;
        return true;
    }
}
