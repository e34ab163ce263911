/*
 * Describes a tree-shaped standard: the table it reads, its display style, and the fields that
 * give each node's key, parent key, code and display text. Style picks which fields are used:
 * keylens uses the code and display fields, selfprop uses the key, parent key and display fields,
 * and multiflds uses the ordered grade-field list managed through AddGradeFld and GradeFld.
 * BuildExpSpec turns these settings into a simple query rule and stores the spec in ExpSpec and
 * the relation in Rela; GetSql rebuilds it on every call. GetXml and ToExportDesc write the
 * settings out as a std element. _OnDataTabRename keeps the table name, filter and field names in
 * step with renames.
 */
using System;
using System.Xml;

/// <summary>
/// ESStdTree
/// </summary>
public class ESStdTree : StdBase
{
    /// <summary>
    /// 只能子节点
    /// </summary>
    public bool LeafOnly = false;
    /// <summary>
    /// 显示风格
    /// </summary>
    public CESEnum_TreeStyle Style;
    /// <summary>
    /// 排序方式
    /// </summary>
    public CESEnum_TreeOrderBy OrdBy;
    /// <summary>
    /// 排序规则
    /// </summary>
    public CESEnum_OrdType OrdType;
    /// <summary>
    /// 显示字段
    /// </summary>
    public int DispFldId = 0;
    /// <summary>
    /// 是否去重
    /// </summary>
    public bool Distinct = false;
    public int KeyFldId;
    /// <summary>
    /// 父节点FldNam、FldId
    /// </summary>
    public int FKeyFldId;
    public int CodeFldId;

    /// <summary>
    /// SplitChar, CodeLen and the name fields are held as plain strings and written unchanged into
    /// the XML export.
    /// </summary>
    public string SplitChar = ",";
    public string DispFldName = "";
    public string SortFlds = "";
    public string KeyFldName = "";
    public string FKeyFldName = "";
    public string CodeFldName = "";
    public string CodeLen = "";
    public string ExpSpec = "";

    /// <summary>
    /// BuildExpSpec replaces m_rela with the relation of the query it built.
    /// </summary>
    private ESType_RuleRelation m_rela = new ESType_RuleRelation();
    private CESType_StdDt m_ds = new CESType_StdDt();
    private ESStdValSet m_valSet = new ESStdValSet();
    /// <summary>
    /// Grade fields in list order; BuildExpSpec and GetXml read them only when Style is multiflds.
    /// </summary>
    private ListFlds m_listFlds = new ListFlds();

    #region 属性

    /// <summary>
    /// Ds
    /// </summary>
    public CESType_StdDt Ds { get { return m_ds; } }
    /// <summary>
    /// DtName
    /// </summary>
    public string DtName 
    { 
        get 
        { 
            return m_ds.DtName; 
        } 
        set 
        { 
            m_ds.DtName = value; 
        } 
    }

    /// <summary>
    /// ESStdType.esStdTree
    /// </summary>
    public new CESEnum_StdType StdType
    {
        // Always reports stdTree, whatever the base StdType holds.
        get { return CESEnum_StdType.stdTree; }
        set { value = CESEnum_StdType.stdTree; }
    }

    /// <summary>
    /// ValSet
    /// </summary>
    public ESStdValSet ValSet { get { return m_valSet; } }

    internal ESType_RuleRelation Rela { get { return m_rela; } }
    #endregion

    #region 公共方法

    /// <summary>
    /// 增加分级字段
    /// </summary>
    /// <param name="i">m_listFlds.Items[i]</param>
    /// <param name="fldId"></param>
    /// <param name="fldName"></param>
    /// <param name="ordType"></param>
    public void AddGradeFld(int i, int fldId, string fldName, CESEnum_OrdType ordType = CESEnum_OrdType.eOrderByNone)
    {
        // Appends a new entry at the end of the list; entries are read back by position through
        // GradeFld.
        CESType_ListFld aFldInfo = new CESType_ListFld();
        aFldInfo.FldId = fldId;
        aFldInfo.FldName = fldName;
        aFldInfo.OrdType = ordType;
        this.m_listFlds.Add(aFldInfo);
    }

	/// <summary>
	/// 获得分级字段信息
	/// </summary>
	/// <param name="i"> m_listFlds.Items[i]</param>
	/// <param name="fldId"></param>
	/// <param name="fldName"></param>
	/// <param name="ordType"></param>
	/// <returns></returns>
	public bool GradeFld(int i, ref int fldId, ref string fldName, ref CESEnum_OrdType ordType)
    {
        try
        {
            // An index outside 0 to GradeFldsCount()-1 throws here, before any ref argument is
            // set. The exception is recorded through SetErr and turned into false, so the caller's
            // ref values stay as they were.
            CESType_ListFld aFldInfo = this.m_listFlds[i];
            fldId = aFldInfo.FldId;
            fldName = aFldInfo.FldName;
            ordType = aFldInfo.OrdType;

            return true;
        }
        catch (Exception e)
        {
            this.SetErr("Error in StdTree.GradeFld: " + e.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
    }

    /// <summary>
    /// 清空分级字段
    /// </summary>
    public void ClearGradeFlds()
    {
        this.m_listFlds.Clear();
    }

	public int GradeFldsCount()
    {
        return this.m_listFlds.Count;
    }
    #endregion

    #region 私有方法
    /// <summary>
    /// 处理DataTab变化的内容
    /// </summary>
    /// <param name="oldTabName"></param>
    /// <param name="NewTabName"></param>
    private void _OnDataTabRename(string oldTabName = "", string NewTabName = "")
    {
        //如果都是字符串则返回
        if (string.IsNullOrEmpty(oldTabName) && string.IsNullOrEmpty(NewTabName))
        {
            return;
        }

        //表格不为空的处理
        if (!string.IsNullOrEmpty(oldTabName))
        {
            Ds.RenameDt(oldTabName, NewTabName);
        }

        //Filter的处理
        if (!String.IsNullOrEmpty(Ds.DtFilter))
        {
            this.Ds.DtFilter = RulePubFunc.ReplaceNameInExpr(this.Ds.DtFilter, oldTabName, NewTabName);
        }

        //只有Table和Filter为空的处理
        if (string.IsNullOrEmpty(NewTabName))
        {
            return;
        }

        string tabName = "";//table名
        string oldFldName = "";//配置文件里的属性名
        string newFldName = "";//新的field名，新建对象返回的field名
        // NewTabName is split on commas, and ParseChangdFldName parses each piece into a table
        // name, an old field name and a new field name. Only pieces whose table matches Ds.DtName
        // are applied.
        string[] arrFlds = NewTabName.Split(',');
        foreach (string onePropfldName in arrFlds)
        {

            RulePubFunc.ParseChangdFldName(onePropfldName, ref tabName, ref oldFldName, ref newFldName);

            // the field name belong to current DispDataTab and it is changed
            if (tabName != this.Ds.DtName)
            {
                continue;
            }

            // Only the fields the current style uses are renamed. A field equal to oldFldName
            // takes newFldName; multiflds and unlisted styles change nothing.
            switch (this.Style)
            {
                case CESEnum_TreeStyle.multiflds://那个并没有这些属性
                    continue;

                case CESEnum_TreeStyle.keylens://目录级结果集
                    if (this.CodeFldName == oldFldName)
                    {
                        this.CodeFldName = newFldName;
                    }

                    if (this.DispFldName == oldFldName)
                    {
                        this.DispFldName = newFldName;
                    }

                    break;

                case CESEnum_TreeStyle.selfprop://自我描述型
                    if (this.KeyFldName == oldFldName)
                    {
                        this.KeyFldName = newFldName;
                    }

                    if (this.FKeyFldName == oldFldName)
                    {
                        this.FKeyFldName = newFldName;
                    }

                    if (this.DispFldName == oldFldName)
                    {
                        this.DispFldName = newFldName;
                    }

                    break;

                default:
                    break;
            }
        }
    }

    /// <summary>
    /// BuildExpSpec
    /// </summary>
    /// <param name="st"></param>
    /// <param name="strRuleId"></param>
    /// <param name="dtFilter"></param>
    /// <param name="selFlds"></param>
    /// <param name="selFldsTypes"></param>
    internal void BuildExpSpec(CESTypeConnState st, string strRuleId = "", string dtFilter = "", string selFlds = "", string selFldsTypes = "")
    {
        //根据不同规则配置表对象
        cRuleQry ruleQry = new cRuleQry();
        // RtId is set only when a rule id is given; otherwise the query keeps its own default.
        if (!String.IsNullOrEmpty(strRuleId))
        {
            ruleQry.RtId = strRuleId;
        }

        ruleQry.RuleName = this.Name;
        ruleQry.RuleType = Enum_RuleType.eRuleQrySimple;
        ruleQry.Dts = this.Ds.DtName;
        ruleQry.FilterCond = this.Ds.DtFilter;
        // An extra filter is wrapped in parentheses and, if a filter already exists, joined to it
        // by the text of GetErrMsg(6306). For example, DtFilter "a>1" with dtFilter "b<2" gives
        // "a>1", that text, then "(b<2)".
        if (!String.IsNullOrEmpty(dtFilter))
        {
            if (!String.IsNullOrEmpty(ruleQry.FilterCond))
            {
                ruleQry.FilterCond += " " + GetErrMsg(6306) + " ";
            }

            ruleQry.FilterCond += "(" + dtFilter + ")";
        }

        ruleQry.UseIsNull = this.Ds.UseIsNull;

        int fldId = 0;
        string fldName = "";
        string tableName = this.Ds.DtName;
        CESEnum_OrdType ordType = CESEnum_OrdType.eOrderByNone;

        // 填充规则：非固定类型
        ruleQry.FillManner.Clear();
        switch (this.Style)
        {
            case CESEnum_TreeStyle.multiflds://多字段
                // Each grade field becomes one fill entry with its own sort order, added in list
                // order.
                for (int i = 0; i < GradeFldsCount(); i++)
                {
                    //填充
                    GradeFld(i, ref fldId, ref fldName, ref ordType);
                    ruleQry.FillManner.Add(fldId, fldName, tableName + "." + fldName, Enum_RuleFillOp.esFillOpSetVal, ordType, 1);
                }
                break;
            case CESEnum_TreeStyle.keylens:
                // The k entry takes OrdType only when OrdBy is classFld, and the v entry only when
                // OrdBy is ShowFld; the other entry gets eOrderByNone, so at most one of the two
                // sorts.
                ruleQry.FillManner.Add(1, "k", tableName + "." + this.CodeFldName, Enum_RuleFillOp.esFillOpSetVal, (this.OrdBy == CESEnum_TreeOrderBy.classFld) ? this.OrdType : CESEnum_OrdType.eOrderByNone, 1);
                ruleQry.FillManner.Add(2, "v", tableName + "." + this.DispFldName, Enum_RuleFillOp.esFillOpSetVal, (this.OrdBy == CESEnum_TreeOrderBy.ShowFld) ? this.OrdType : CESEnum_OrdType.eOrderByNone, 2);
                break;
            case CESEnum_TreeStyle.selfprop:
                // The parent key fk never sorts; k and v follow the same OrdBy rule as keylens.
                ruleQry.FillManner.Add(1, "fk", tableName + "." + this.FKeyFldName, Enum_RuleFillOp.esFillOpSetVal, CESEnum_OrdType.eOrderByNone, 1);
                ruleQry.FillManner.Add(2, "k", tableName + "." + this.KeyFldName, Enum_RuleFillOp.esFillOpSetVal, (this.OrdBy == CESEnum_TreeOrderBy.classFld) ? this.OrdType : CESEnum_OrdType.eOrderByNone, 2);
                ruleQry.FillManner.Add(3, "v", tableName + "." + this.DispFldName, Enum_RuleFillOp.esFillOpSetVal, (this.OrdBy == CESEnum_TreeOrderBy.ShowFld) ? this.OrdType : CESEnum_OrdType.eOrderByNone, 3);
                break;
        }

        // SortFlds goes into the query and is read back after GetSpec_, so this field ends up
        // holding whatever sort list the query has after building.
        ruleQry.SortFlds = SortFlds;
        string strSpec = ruleQry.GetSpec_(st, selFlds, selFldsTypes);
        SortFlds = ruleQry.SortFlds;
        // An empty spec is passed to ThrowError with the query's ErrInfo before Rela and ExpSpec
        // are assigned.
        if (string.IsNullOrEmpty(strSpec))
        {
            ThrowError(ruleQry.ErrInfo);
        }

        this.m_rela = ruleQry.Rela;
        ExpSpec = strSpec;
    }

    /// <summary>
    /// GetSql
    /// </summary>
    /// <param name="st"></param>
    /// <returns></returns>
    public string GetSql(CESTypeConnState st)
    {
        // Each call rebuilds with no rule id, extra filter or selected fields, overwriting
        // ExpSpec, Rela and SortFlds.
        this.BuildExpSpec(st);
        return ExpSpec;
    }

    /// <summary>
    /// 返回 Xml格式信息
    /// </summary>
    /// <param name="oDoc"></param>
    /// <returns></returns>
    internal XmlElement GetXml(XmlDocument oDoc)
    {
        XmlElement aStdElm = oDoc.CreateElement("std");
        // The type is CESEnum_StdType.stdTree, not the StdType property.
        aStdElm.SetAttribute("StdType", ((int)CESEnum_StdType.stdTree).ToString());
        aStdElm.SetAttribute("Name", this.Name);
        // Booleans are written as "1" or "0", and enums as their integer values.
        aStdElm.SetAttribute("otherCanDesign", (this.OtherCanDesign == true ? "1" : "0"));
        aStdElm.SetAttribute("BuiltIn", (this.BuiltIn == true ? "1" : "0"));
        aStdElm.SetAttribute("BuiltInId", this.BuiltInId.ToString());
        aStdElm.SetAttribute("codeFldName", this.CodeFldName);
        aStdElm.SetAttribute("codeLen", this.CodeLen);
        aStdElm.SetAttribute("dispFldName", this.DispFldName);
        aStdElm.SetAttribute("DTName", this.Ds.DtName);
        aStdElm.SetAttribute("dsType", this.Ds.DsType.ToString());
        aStdElm.SetAttribute("dtFilter", this.Ds.DtFilter);
        aStdElm.SetAttribute("FkeyFldName", this.FKeyFldName);
        aStdElm.SetAttribute("keyFldName", this.KeyFldName);
        aStdElm.SetAttribute("leafOnly", this.LeafOnly ? "1" : "0");
        aStdElm.SetAttribute("SplitChar", this.SplitChar);
        aStdElm.SetAttribute("ordBy", ((int)this.OrdBy).ToString());
        aStdElm.SetAttribute("OrdType", ((int)this.OrdType).ToString());
        aStdElm.SetAttribute("style", ((int)this.Style).ToString());
        aStdElm.SetAttribute("useIsNull", (this.Ds.UseIsNull == true ? "1" : "0"));
        aStdElm.SetAttribute("classFullName", ClassFullName);
        aStdElm.SetAttribute("Distinct", (this.Distinct == true ? "1" : "0"));
        aStdElm.SetAttribute("SortFlds", SortFlds);

        // DsType 0 exports the value set. Any other DsType exports the grade fields only for
        // multiflds; other styles add no child element.
        if (Ds.DsType == 0)
        {
            aStdElm.AppendChild(ValSet.toXml(oDoc));
        }
        else if (this.Style == CESEnum_TreeStyle.multiflds)
        {
            // 输出数据源为多键排序字段
            XmlElement aXmlNode = oDoc.CreateElement("StdVals");
            aStdElm.AppendChild(aXmlNode);
            // 分级键
            int fldId = 0;
            string fldName = "";
            CESEnum_OrdType ordType = CESEnum_OrdType.eOrderByNone;
            XmlElement aValUnitEle = null;
            for (int i = 0; i < GradeFldsCount(); i++)
            {
                // Each grade field becomes one StdVal holding its name and integer sort order;
                // FldId is not written.
                GradeFld(i, ref fldId, ref fldName, ref ordType);
                aValUnitEle = oDoc.CreateElement("StdVal");
                aXmlNode.AppendChild(aValUnitEle);
                aValUnitEle.SetAttribute("FldName", fldName);
                aValUnitEle.SetAttribute("OrdType", ((int)ordType).ToString());
            }
        }

        return aStdElm;
    }

    /// <summary>
    /// 返回xml格式信息
    /// </summary>
    /// <returns></returns>
    internal string ToExportDesc()
    {
        // The element is created from a new document but never appended to it; only its OuterXml
        // is returned.
        XmlDocument oDoc = new System.Xml.XmlDocument();
        XmlElement aStdElm = this.GetXml(oDoc);
        return (aStdElm.OuterXml);
    }
    #endregion
}
