/*
 * Holds one chart-statistics definition tied to a base query or rule through RtId, together with
 * its item list, data scope, filter and table-join settings, and turns it into a rule
 * specification string. GetSpec_ calls BuildSpec, which reads the base query when IsStdQry is
 * true, gathers tables and join conditions, fills a cRuleQry with grouping and aggregate entries
 * plus a filter derived from DataScope, and asks that rule for its spec. BuildSpec also merges the
 * rule's related tables, fields and rule items into the relation object. When replacement names
 * are given, _ReplaceNameInContent then rewrites the stored Dts, JoinCond, FilterSpec and
 * FilterDesc. RefreshByDB_ copies KPId into KPId_0 and marks the item as existing in the database.
 */
using System.Linq;

public class MbKpi : BOItem
{
    private int kpId;
    /// <summary>
    /// 图形统计ID
    /// </summary>
    public int KPId
    {
        get
        {
            return kpId;
        }
        set
        {
            kpId = value;
        }

    }

    /// <summary>
    /// Second copy of the ID; RefreshByDB_ sets it from KPId after a database load.
    /// </summary>
    private int kpId0;
    /// <summary>
    /// 图形统计ID_0
    /// </summary>
    public int KPId_0
    {
        get
        {
            return kpId0;
        }
        set
        {
            kpId0 = value;
        }

    }

    private string rtId;
    /// <summary>
    /// 基础查询/规则ID
    /// </summary>
    public string RtId
    {
        get
        {
            return rtId;
        }
        set
        {
            rtId = value;
        }

    }

    private string title;
    /// <summary>
    /// 图形统计标题
    /// </summary>
    public string Title
    {
        get
        {
            return title;
        }
        set
        {
            title = value;
        }

    }

    private string chartType;
    /// <summary>
    /// 统计图形式
    /// </summary>
    public string ChartType
    {
        get
        {
            return chartType;
        }
        set
        {
            chartType = value;
        }

    }

    private string dataScope;
    /// <summary>
    /// 数据范围
    /// </summary>
    public string DataScope
    {
        get
        {
            return dataScope;
        }
        set
        {
            dataScope = value;
        }

    }

    private string filterDesc;
    /// <summary>
    /// 过滤描述
    /// </summary>
    public string FilterDesc
    {
        get
        {
            return filterDesc;
        }
        set
        {
            filterDesc = value;
        }

    }

    private string filterSpec;
    /// <summary>
    /// 过滤设置(条件式)
    /// </summary>
    public string FilterSpec
    {
        get
        {
            return filterSpec;
        }
        set
        {
            filterSpec = value;
        }

    }

    private string rtName;
    /// <summary>
    /// RtName
    /// </summary>
    public string RtName
    {
        get
        {
            return rtName;
        }
        set
        {
            rtName = value;
        }

    }

    private string iconProp;
    /// <summary>
    /// IconProp
    /// </summary>
    public string IconProp
    {
        get
        {
            return iconProp;
        }
        set
        {
            iconProp = value;
        }

    }

    private string spec;
    /// <summary>
    /// 规则描述
    /// </summary>
    public string Spec
    {
        get
        {
            return spec;
        }
        set
        {
            spec = value;
        }

    }

    /// <summary>
    /// True unless RtId ends with ".1": "12" gives true and "12.1" gives false. RtId must be
    /// non-null here, or the call throws.
    /// </summary>
    public bool IsStdQry
    {
        get
        {
            return !RtId.EndsWith(".1");
        }
    }

    private string dts;
    /// <summary>
    /// 数据表集合
    /// </summary>
    public string Dts
    {
        get
        {
            return dts;
        }
        set
        {
            dts = value;
        }

    }

    private string joinCondition;
    /// <summary>
    /// 数据表关联条件
    /// </summary>
    public string JoinCond
    {
        get
        {
            return joinCondition;
        }
        set
        {
            joinCondition = value;
        }

    }

    /// <summary>
    /// Accumulates related tables, fields and rule items from every BuildSpec call through
    /// f_mergeSet; nothing here clears it, so repeated calls add to the same sets.
    /// </summary>
    private ESType_RuleRelation relation = new ESType_RuleRelation();
    /// <summary>
    /// 关联(ESTypeRelation)
    /// </summary>
    internal ESType_RuleRelation hnu
    {
        get
        {
            return relation;
        }
    }

    /// <summary>
    /// Entries with ItemType 2 become grouping columns and entries with ItemType 1 become
    /// aggregates in BuildSpec, which may also overwrite an entry's FullName.
    /// </summary>
    public System.Collections.Generic.List<MbKpiItem> Items = new System.Collections.Generic.List<MbKpiItem>();
    public MbKpi()
    {
    }
    /// <summary>
    /// Called after loading from the database so that KPId_0 matches the loaded KPId.
    /// </summary>
    internal override void RefreshByDB_()
    {
        KPId_0 = KPId;
        ExistsInDB = true;
    }

    /// <summary>
    /// 取规则描述(apply)
    /// </summary>
    /// <param name="st">状态变量</param>
    /// <param name="replaceDtName">替换数据表名</param>
    /// <param name="replaceFldNames">替换字段名</param>
    public void GetSpec_(CESTypeConnState st, string replaceDtName = "", string replaceFldNames = "")
    {
        // 先调用build实现根据查询构造图分析规则
        Spec = BuildSpec(st, replaceDtName, replaceFldNames, Dts);
        // The spec is built first, already using the replacement names. Only after that are the
        // stored fields rewritten, so BuildSpec still sees the old names in Dts and JoinCond.
        if (!string.IsNullOrEmpty(replaceDtName) || !string.IsNullOrEmpty(replaceFldNames))
        {
            _ReplaceNameInContent(st, replaceDtName, replaceFldNames);
        }
    } // end of GetSpec_

    /// <summary>
    /// [取规则描述]中的替换名称
    /// </summary>
    /// <param name="st">状态变量</param>
    /// <param name="replaceDtNames">替换数据表名称</param>        
    /// <param name="replaceFldNames">替换字段名称</param>
    protected void _ReplaceNameInContent(CESTypeConnState st, string replaceDtNames = "", string replaceFldNames = "")
    {

        // 替换Dts中的数据表名称
        if (!string.IsNullOrEmpty(Dts)) {
            // Properties cannot be passed by ref, so each value is copied to a local, rewritten,
            // and assigned back.
            var dts = Dts;
            RulePubFunc.ChangDtNameWithNewOne_(ref dts, replaceDtNames);
            Dts = dts;
        }

        // 替换关联条件中的数据表名、字段名
        if (!string.IsNullOrEmpty(JoinCond))
        {
            var jc = JoinCond;
            RulePubFunc.ReplaceNameInJoinCondXml(ref jc, replaceDtNames, replaceFldNames);
            JoinCond = jc;
        }

        // "all" has no filter to rewrite, and "cond" keeps its whole expression in FilterSpec. Any
        // other scope (the date scopes) also keeps a display copy in FilterDesc, which is handled
        // below.
        if (DataScope == "all")
        { return; }
        if (DataScope == "cond")
        {
            FilterSpec = RulePubFunc.ReplaceNameInExpr(FilterSpec, replaceDtNames, replaceFldNames);
            return;
        }
        // 替换描述
        var oldFilterSpec = FilterSpec;
        FilterSpec = RulePubFunc.ReplaceNameInExpr(FilterSpec, replaceDtNames, replaceFldNames);
        // FilterDesc is touched only when the expression changed. For example, FilterSpec "A.d"
        // renamed to "B.d" turns the "/ A.d /" segment of FilterDesc into "/ B.d /"; text without
        // those exact slashes and spaces stays as it is.
        if (oldFilterSpec != FilterSpec)
        {
            FilterDesc = FilterDesc.Replace("/ " + oldFilterSpec + " /", "/ " + FilterSpec + " /");
        }
    } // end of _ReplaceNameInContent

    /// <summary>
    /// 按照基础查询构造图形统计规则描述
    /// </summary>
    /// <param name="st">ESTypeConnState</param>
    /// <param name="replaceDtName">替换数据表名</param>
    /// <param name="replaceFldNames">替换字段名</param>
    /// <param name="dtfullNames">需要指定范围的数据表名集合</param>
    /// <returns>图形统计规则描述</returns>
    private string BuildSpec(CESTypeConnState st, string replaceDtName = "", string replaceFldNames = "", string dtfullNames = "")
    {
        string joinCond = "", ignIsNullCond = "";
        bool isDistinct = false;
        bool useIsNull = false;
        // For a standard query, RtId must parse as an integer, or int.Parse throws.
        if (IsStdQry)
        {
            // 组合关联条件
            var rt = GetQry(st, int.Parse(RtId));
            // Callers pass Dts here, so the table list is built only when Dts is empty: first the
            // sub-table names joined by commas, then the main table appended through
            // f_appItemToList.
            if (string.IsNullOrEmpty(dtfullNames))
            {
                dtfullNames = string.Join(",", rt.SubTabs.Select(x => x.DtName));
                Pubfunc.f_appItemToList(rt.Ds.DtName, ref dtfullNames, ",");
            }
            ignIsNullCond = rt.Ds.DtFilter;
            isDistinct = rt.Ds.IsDistinct;
            useIsNull = rt.Ds.UseIsNull;
            var jcDt = "";
            string fldname = "";
            // Each item's FullName is expected as "table.field". When it has no dot, it is
            // resolved from FldId through the query and written back. The table part of every item
            // is collected into jcDt.
            foreach (var item in Items)
            {
                string[] fullNames = item.FullName.Split('.');
                if (fullNames.Length < 2)
                {
                    fldname = rt.GetFullName(item.FldId);
                    item.FullName = fldname;
                    fullNames = fldname.Split('.');
                }
                Pubfunc.f_appItemToList(fullNames[0], ref jcDt, ",");
            }
            foreach (var sub in rt.SubTabs)
            {
                if (!string.IsNullOrEmpty(sub.JoinCond))
                {
                    // 从【基础查询】=>【表关联】复制的，需要用【数据关联条件】中取关
                    // 在【基础查询】=>【表定义】定义的关联关系
                    if (Pubfunc.f_itemExists(sub.DtName, jcDt) || !(JoinCond ?? "").Contains("\"" + sub.DtName + "."))
                    {
                        Pubfunc.f_appItemToList(sub.JoinCond.Replace("<joins>", "").Replace("</joins>", ""), ref joinCond, "");
                    }
                }
            }
            if (!string.IsNullOrEmpty(joinCond))
            {
                joinCond = "<joins>" + joinCond + "</joins>";
            }
        }
        // With no joins from the query, the user's JoinCond is used as it is. When both exist,
        // they are merged into one <joins> element.
        if (string.IsNullOrEmpty(joinCond))
        {
            // 采用用户自己指定的关联条件
            joinCond = JoinCond;
        }
        else
        {
            if (!string.IsNullOrEmpty(JoinCond))
            {
                joinCond = MergeJoinCond(joinCond, JoinCond);
            }
        }

        var rule = new cRuleQry();
        rule.RuleType = Enum_RuleType.eRuleQrySimple;
        rule.RuleName = KPId.ToString();
        rule.RtId = RtId;
        rule.Dts = dtfullNames;
        rule.IsDistinct = isDistinct;
        rule.UseIsNull = useIsNull;
        rule.JoinCond = joinCond;
        rule.FillManner.Clear();
        // 数据分述
        var sets = Items.Where(x => x.ItemType == 2).ToArray();
        int i = 0;
        foreach (var item in sets)
        {
            var fldSpec = "{0}";
            if (item.GrpType == 1)
            {
                fldSpec = "转文字({0},'YYYY-MM-DD')";
            }
            else if (item.GrpType == 2)
            {
                fldSpec = "年份值({0})*100+月份值({0})";
            }
            else if (item.GrpType == 3)
            {
                fldSpec = "年份值({0})";
            }
            else if (item.GrpType == 4)
            {
                fldSpec = "季度值({0})";
            }
            // Every {0} in the chosen template is replaced with the item's FullName.
            fldSpec = string.Format(fldSpec, item.FullName);
            rule.FillManner.Add(item.FldId, item.FullName,
                        fldSpec, Enum_RuleFillOp.esFillOpSetVal, item.OrdType,
                        i);
            i++;
        }

        // 统计描述
        System.Collections.Generic.Dictionary<int, string> CalType =
            new System.Collections.Generic.Dictionary<int, string>();
        {
            // Aggregate codes 1 to 5 map to sum, average, maximum, minimum and count.
            CalType.Add(1, "合计");
            CalType.Add(2, "平均");
            CalType.Add(3, "最大值");
            CalType.Add(4, "最小值");
            CalType.Add(5, "计数");
        }
        sets = Items.Where(x => x.ItemType == 1).ToArray();
        foreach (var item in sets)
        {
            // StaticType 19 becomes a row count of (1). Any other code must be 1 to 5, or the
            // dictionary lookup throws. Aggregates carry on the position counter and use it as
            // their field id: two grouping items at 0 and 1 put the aggregates at 2, 3 and so on.
            var expr = item.StaticType == 19 ? CalType[5] + "(1)" : string.Format("{0}({1})", CalType[item.StaticType], item.FullName);
            rule.FillManner.Add(i, expr, expr,
                        Enum_RuleFillOp.esFillOpSetVal, item.OrdType, i);
            i++;
        }

        // "all" sets no filter, and "cond" uses FilterSpec as the condition. For a single letter
        // y, q, m, w or d, FilterSpec names a date field that is compared with the current date
        // for the same year, quarter, month, week or day. Any other value leaves FilterCond unset.
        if (DataScope == "all")
        { }
        else if (DataScope == "cond")
        {
            rule.FilterCond = FilterSpec;
        }
        else if (DataScope.Length == 1 && "yqmwd".IndexOf(DataScope) != -1)
        {
            if (DataScope == "y")
            {
                rule.FilterCond = string.Format("年份值({0}) = 年份值(系统变量.当前日期)", FilterSpec);
            }
            if (DataScope == "q")
            {
                rule.FilterCond = string.Format("年份值({0}) = 年份值(系统变量.当前日期) 并且 季度值({0}) = 季度值(系统变量.当前日期)", FilterSpec);
            }
            if (DataScope == "m")
            {
                rule.FilterCond = string.Format("年份值({0}) = 年份值(系统变量.当前日期) 并且 月份值({0}) = 月份值(系统变量.当前日期)", FilterSpec);
            }
            if (DataScope == "w")
            {
                // Each date is moved back by its weekday number to a week start, so two dates
                // match when they share that start.
                rule.FilterCond = string.Format("日期值(日期加减(dd, -星期({0}),{0})) = 日期值(日期加减(dd, -星期(系统变量.当前日期),系统变量.当前日期))", FilterSpec);
            }
            if (DataScope == "d")
            {
                rule.FilterCond = string.Format("日期值({0}) = 日期值(系统变量.当前日期)", FilterSpec);
            }
        }
        // The query's own table filter is appended with the localized "and" (resource 6306). If
        // FilterCond was unset, the table filter alone becomes the condition.
        if (IsStdQry)
        {
            // 设置与表设置的相关之和
            if (!string.IsNullOrEmpty(ignIsNullCond))
            {
                var flt = rule.FilterCond;
                Pubfunc.f_appItemToList(ignIsNullCond, ref flt, " " + ResourceExternal.LoadResString(6306, "并且") + " ");
                rule.FilterCond = flt;
            }
        }

        // An empty spec from the rule is treated as failure, and the rule's ErrInfo is raised.
        var sepc = rule.GetSpec_(st, replaceDtName, replaceFldNames, true);
        if (string.IsNullOrEmpty(sepc)) {
            ThrowError(rule.ErrInfo);
        }
        // Merges the rule's comma-separated relation sets into this item's relation, adding only
        // to the existing sets.
        Pubfunc.f_mergeSet(rule.Rela.RelaDataTables, ref relation.RelaDataTables, ',');
        Pubfunc.f_mergeSet(rule.Rela.RelaDataFields, ref relation.RelaDataFields, ',');
        Pubfunc.f_mergeSet(rule.Rela.RelaRtts, ref relation.RelaRtts, ',');
        Pubfunc.f_mergeSet(rule.Rela.RelaRtfs, ref relation.RelaRtfs, ',');
        return sepc;
    } // end of BuildSpec

    /// <summary>
    /// 取基础查询指定表名称的ESRtTables
    /// </summary>
    /// <param name="st">状态变量</param>
    /// <param name="rtids">基础查询ID</param>
    /// <returns>指定表名称的数据表定义集</returns>
    private ESRtTables GetRtTables(CESTypeConnState st, string rtids)
    {
        // Connects a new repository with the given state and returns every table definition for
        // the listed query IDs.
        var repo = new ESRtTableRepo();
        repo.Connect(st, "", "");
        var data = repo.GetAll(rtids);
        return data;
    } // end of GetRtTables

    /// <summary>
    /// 取基础查询
    /// </summary>
    /// <param name="st">状态变量</param>
    /// <param name="rtid">基础查询ID</param>        
    /// <returns>一个基础查询</returns>
    private cESQry GetQry(CESTypeConnState st, int rtid)
    {
        // Connects a new repository with the given state and loads one base query by its numeric
        // ID.
        var repo = new ESQryRepo();
        repo.Connect(st, "", "");
        return repo.GetOne(rtid);
    } // end of GetQry

    /// <summary>
    /// 数据转换逻辑组合
    /// </summary>
    /// <param name="old">原始数据转换逻辑&lt;joins&gt;XX&lt;/joins&gt;</param>
    /// <param name="join">附带的定制转换逻辑</param>     
    /// <returns>组合数据</returns>
    private string MergeJoinCond(string old, string join)
    {
        // Both strings are parsed as XML with the resolver disabled, so no external resources are
        // fetched. The children of the second root are appended to the first root:
        // "<joins><a/></joins>" and "<joins><b/></joins>" give "<joins><a/><b/></joins>".
        System.Xml.XmlDocument oldxml = new System.Xml.XmlDocument();
        oldxml.XmlResolver = null;
        oldxml.LoadXml(old);
        System.Xml.XmlNode root = oldxml.FirstChild;
        System.Xml.XmlDocument joinxml = new System.Xml.XmlDocument();
        joinxml.XmlResolver = null;
        joinxml.LoadXml(join);
        root.InnerXml = root.InnerXml +
            joinxml.FirstChild.InnerXml;
        return root.OuterXml;
    }
} // end of MbKpi
