/*
 * Holds a list definition: its source table (Ds), its columns (Flds), and display and paging
 * flags. GenSql turns these into a cRuleQry and produces SQL in one of two modes: the plain query
 * stored in ExpSpec, and, for self-grouped lists, a distinct query over the group columns stored
 * in GrpSpec. Each run merges the query's table, field and rule relations into _Rela, which
 * accumulates across calls. ValidateAllDesigners_ drives generation and then applies any table
 * rename to Ds, and GetSql is the public entry point. ToXml and ToExportDesc write the settings
 * and columns as a "std" element, optionally embedding the linked trees.
 */
using System.Collections.Generic;
using Microsoft.Win32;
using System.Xml;

using System.DirectoryServices.Protocols;
using System.DirectoryServices;

using CLModel;
using CLDBCommon;


namespace ECLBO
{
    public class ESStdList : StdBase
    {
        #region 公共属性
        /// <summary>
        /// 是否对列表进行列级过滤
        /// </summary>
        public bool ShowByFilter = false;

        /// <summary>
        /// 要进行数据重复性过滤
        /// </summary>
        public bool Distinct = false;

        /// <summary>
        /// 对于分组列表该属性是会在生成列表时进行一次预编从而节省第二次的打开时间而针对其它列表，该属性就不起作用
        /// </summary>
        public CESEnum_ListGrpType GrpType = CESEnum_ListGrpType.GrpNone;   //GrpType=True，表示是分组列表

        public bool NoPage = false;    //不分页
        public bool RepeatSel = false;    //是否允许同条数据重复选择进来

        public CESEnum_StdListQryType QryType = CESEnum_StdListQryType.Like;

        public bool ThumbShowInGrid = false;    //在表格中显示图缩略图
        public bool MouseEnterShowPic = false;  //当鼠标停留时，显示图片
        #endregion

        #region 定制List时候要使用的属性和方法

        /// <summary>
        /// 依据的表的信息
        /// </summary>
        public CESType_StdDt Ds
        {
            get
            {
                return _Ds;
            }
        }

        public string DtName
        {
            get
            {
                return Ds.DtName;
            }
            set
            {
                Ds.DtName = value;
            }
        }

        /// <summary>
        /// 返回是否包括分组判断在内的表达式
        /// </summary>
        public bool HasGrp
        {
            get
            {
                // Only GrpSelf counts; GrpOther lists report false here, so no GrpSpec is
                // generated for them.
                return GrpType == CESEnum_ListGrpType.GrpSelf;
            }

        }


        public int PageSize = 50;

        //要使用的字段
        public ListFlds Flds
        {
            get
            {
                return _Flds;
            }
        }

        //获得本列表相关的PE_RuleRelation对象
        internal ESType_RuleRelation hmf
        {
            // Returns the relation sets that GenSql has merged so far, so this is empty until SQL
            // has been generated at least once.
            get
            {
                //此时需要被使用在相关的列表，所以返回的是_Rela
                return _Rela;
            }
        }
        #endregion

        #region 标准属性

        public CESEnum_StdType StdType
        {
            get
            {
                return CESEnum_StdType.stdList;
            }
            set
            {
                value = CESEnum_StdType.stdList;
            }
        }
        #endregion

        #region 各种子类型的List自身需要的属性和方法

        //生成的表达式
        public string ExpSpec = "";

        //分组列表的运行表达式
        public string GrpSpec = "";

        public int CountListFld
        {
            get
            {
                return _Flds.Count;
            }
        }

        /// <summary>
        /// The key is the FldId text, so a second column with the same FldId is ignored and the
        /// first one is kept. For example, adding two columns with FldId 12 leaves only the first
        /// in Flds.
        /// </summary>
        public void AddListFld(CESType_ListFld f)
        {
            string w = f.FldId.ToString();
            if (!_Flds.ContainsKey(w))
                _Flds.Add(w, f, 0);
        }

        /// <summary>
        /// Positions run from 0 to CountListFld - 1, the range that GenSql and ToXml loop over.
        /// </summary>
        public CESType_ListFld ListFld(int i)
        {
            return _Flds.Item(i);
        }

        public CESType_ListFld ListFld(string fldId)
        {
            return _Flds.Item(fldId);
        }

        public void ClearListFld()
        {
            _Flds.Clear();
        }

        /// <summary>
        /// 查找树链接字段的字段名
        /// </summary>
        public string TreeLinkFldName()
        {
            // The tree link column is only looked up for GrpOther lists; every other group type
            // gets the empty name.
            if (GrpType != CESEnum_ListGrpType.GrpOther)
                return "";
            // The first column with a non-zero TreeId wins, and its RealName is returned rather
            // than FldName.
            foreach (CESType_ListFld f in _Flds)
            {
                if (f.TreeId != 0)
                {
                    return f.RealName;
                }
            }
            return "";
        }

        /// <summary>
        /// Uses the same search as TreeLinkFldName but returns that column's BaseType cast to the
        /// enum, with string as the fallback.
        /// </summary>
        public CESEnum_BaseType TreeLinkFldBaseType()
        {
            if (GrpType != CESEnum_ListGrpType.GrpOther)
                return CESEnum_BaseType.esBaseTypeString;
            foreach (CESType_ListFld f in _Flds)
            {
                if (f.TreeId != 0)
                {
                    return (CESEnum_BaseType)(f.BaseType);
                }
            }
            return CESEnum_BaseType.esBaseTypeString;
        }

        #endregion

        /// <summary>
        /// 依据传入的表名，修改和替换各种表达式属性表名或者字段名称
        /// 暂时保留该方法
        /// </summary>
        /// <param name="odtName"></param>
        /// <param name="ndtName"></param>
        private void _MapDtFldName(string odtName = "", string ndtName = "")
        {
            // Does nothing when both names are empty. The table is renamed only when an old name
            // is given, but the filter replacement still runs whenever DtFilter is non-empty.
            if (string.IsNullOrEmpty(odtName) && string.IsNullOrEmpty(ndtName))
                return;
            if (!string.IsNullOrEmpty(odtName))
                this.Ds.RenameDt(odtName, ndtName);

            if (!string.IsNullOrEmpty(this.Ds.DtFilter))
            {
                this.Ds.DtFilter = RulePubFunc.ReplaceNameInExpr(this.Ds.DtFilter, odtName, ndtName);
            }
        }

        //生成一条语句的SQL
        internal void ValidateAllDesigners_(CESTypeConnState st, string Cnstr = "", string Server = "", string odtName = "", string ndtName = "")
        {
            //此时需要生成表达式
            if (this.Ds.DsType == 1)
                this.ExpSpec = GenSql(st, false, Cnstr, Server, odtName, ndtName);
            //需要重新炼就分组表达式
            if (this.HasGrp)
                this.GrpSpec = GenSql(st, true, Cnstr, Server, odtName, ndtName);
            // Runs after both GenSql calls, so SQL generation sees the old table name in Ds and
            // receives the names as arguments, and only afterwards is Ds itself renamed.
            _MapDtFldName(odtName, ndtName);
        }

        ///需要注意的是odtName仅仅是替换，不带有前缀_的意思,并且是DtFilter和字段Name的替换
        ///具体的替换生成是在生成rule的时候由dataTable和DataField对象名字
        private string GenSql(CESTypeConnState st, bool isGrp = false, string RtId = "", string Server = "", string odtName = "", string ndtName = "")
        {
            cRuleQry r = new cRuleQry();
            if (!string.IsNullOrEmpty(RtId))
                r.RtId = RtId;
            r.RuleName = this.Name;
            r.RuleType = Enum_RuleType.eRuleQrySimple;
            r.FilterCond = Ds.DtFilter;

            // A server condition is appended in parentheses. When a filter already exists, that
            // filter is also parenthesised and joined by the text returned from GetErrMsg(6306).
            // For example, filter "a>1" and server "b=2" give "(a>1) " + that text + " (b=2)".
            if (!string.IsNullOrEmpty(Server))
            {
                if (!string.IsNullOrEmpty(r.FilterCond))
                    r.FilterCond = "(" + r.FilterCond + ") " + GetErrMsg(6306) + " ";
                r.FilterCond += "(" + Server + ")";
            }

            r.Dts = Ds.DtName;
            r.UseIsNull = Ds.UseIsNull;

            // Grouped queries are always distinct, and the Distinct flag only affects the plain
            // query.
            r.IsDistinct = isGrp || Distinct;
            r.FillManner.Clear();

            string OrderFlds = "";
            List<CESType_ListFld> srtflds = new List<CESType_ListFld>();
            CESType_ListFld f = null;
            string s = "";

            for (int i = 0; i < this.CountListFld; i++)
            {
                f = this.ListFld(i);
                // In grouped mode only IsGrp columns are output, and they carry no ordering. In
                // plain mode every column is output with its own OrdType, and the loop index gives
                // its position.
                if (!isGrp || f.IsGrp)
                {
                    r.FillManner.Add(
                        f.FldId,
                        f.DispName,
                        Ds.DtName + "." + f.FldName,
                        Enum_RuleFillOp.esFillOpSetVal,
                        isGrp ? CESEnum_OrdType.eOrderByNone : f.OrdType,
                        i,
                        false,
                        CESEnum_BaseType.esBaseTypeString,
                        0
                        );
                }

                // Sorted columns are collected in both modes, but they are only used below for a
                // grouped GrpSelf query.
                if (f.OrdType != CESEnum_OrdType.eOrderByNone)
                {
                    Pubfunc.f_appItemToList(f.FldId.ToString(), ref OrderFlds, ",", false);
                    srtflds.Add(f);
                }
            }

            // The grouped query's order is passed as XML in SortFlds. For example, columns 5
            // (ascending) and 7 (descending) on table T give <sorts><sort fld="T.name5"/><sort
            // fld="T.name7" desc="1"/></sorts>, with the names read from the field repository by
            // FldId.
            if (isGrp && this.GrpType == CESEnum_ListGrpType.GrpSelf && !string.IsNullOrEmpty(OrderFlds))
            {
                ESDBFieldRepo rd = new ESDBFieldRepo();
                //如果是自身分组的类型的列表，那么要设置SortFlds属性
                rd.Connect(st, "", "");
                ESDBFields flds = rd.GetList(OrderFlds);

                XmlDocument doc = new XmlDocument();
                XmlElement r_flds = doc.CreateElement("sorts");
                foreach (CESType_ListFld f2 in srtflds)
                {
                    s = Ds.DtName + "." + flds.ItemById(f2.FldId).Name;
                    XmlElement e = doc.CreateElement("sort");
                    e.SetAttribute("fld", s);
                    if (f2.OrdType == CESEnum_OrdType.eOrderByDesc)
                        e.SetAttribute("desc", "1");
                    r_flds.AppendChild(e);
                }
                r.SortFlds = r_flds.OuterXml;
            }

            // An empty result is treated as failure and raised with the query's ErrInfo.
            string sql = r.GetSpec_(st, odtName, ndtName, false);
            if (string.IsNullOrEmpty(sql))
                ThrowError(r.ErrInfo);

            // Merges the query's relations into the list's own sets instead of replacing them, so
            // relations from the plain query and the grouped query add up in _Rela.
            Pubfunc.f_mergeSet(r.Rela.RelaDataTables, ref this._Rela.RelaDataTables, ',');
            Pubfunc.f_mergeSet(r.Rela.RelaDataFields, ref this._Rela.RelaDataFields, ',');
            Pubfunc.f_mergeSet(r.Rela.RelaRtts, ref this._Rela.RelaRtts, ',');
            Pubfunc.f_mergeSet(r.Rela.RelaRtfs, ref this._Rela.RelaRtfs, ',');

            return sql;
        }

        //生成XML脚本
        internal XmlElement ToXml(XmlDocument doc, ESStdTrees trees = null)
        {
            // Booleans are written as "1"/"0" and enums as their integer values. The attribute
            // names, including the mixed case, form the XML format of the definition, so they must
            // stay as they are for anything that reads it.
            XmlElement r = doc.CreateElement("std");
            r.SetAttribute("StdType", ((int)this.StdType).ToString());
            r.SetAttribute("Name", this.Name);
            r.SetAttribute("otherCanDesign", this.OtherCanDesign ? "1" : "0");
            r.SetAttribute("BuiltIn", this.BuiltIn ? "1" : "0");
            r.SetAttribute("BuiltInId", this.BuiltInId.ToString());

            r.SetAttribute("Distinct", this.Distinct ? "1" : "0");
            r.SetAttribute("DTName", this.Ds.DtName);
            r.SetAttribute("dsType", this.Ds.DsType.ToString());
            r.SetAttribute("dtFilter", this.Ds.DtFilter);
            r.SetAttribute("hasGrp", ((int)this.GrpType).ToString());
            r.SetAttribute("showByFilter", ShowByFilter ? "1" : "0");

            r.SetAttribute("useIsNull", this.Ds.UseIsNull ? "1" : "0");

            r.SetAttribute("classFullName", this.ClassFullName);
            r.SetAttribute("NoPage", NoPage ? "1" : "0");
            r.SetAttribute("RepeatSel", RepeatSel ? "1" : "0");

            r.SetAttribute("PageSize", this.PageSize.ToString());

            r.SetAttribute("QryType", ((int)QryType).ToString());

            r.SetAttribute("ThumbShowInGrid", ThumbShowInGrid ? "1" : "0");
            r.SetAttribute("MouseEnterShowPic", MouseEnterShowPic ? "1" : "0");

            XmlElement ite = doc.CreateElement("ListFlds");
            XmlElement it = null;

            ESStdTree tre = null;

            r.AppendChild(ite);
            CESType_ListFld f = null;
            // Each column keeps FldName, display, grouping, order and tree settings; FldId,
            // RealName, TreeId and BaseType are not written.
            for (int i = 0; i < this.CountListFld; i++)
            {
                f = this.ListFld(i);
                it = doc.CreateElement("ListFld");
                ite.AppendChild(it);
                it.SetAttribute("FldName", f.FldName);
                it.SetAttribute("dispName", f.DispName);
                it.SetAttribute("Hidden", f.Hidden ? "1" : "0");
                it.SetAttribute("isGrp", f.IsGrp ? "1" : "0");
                it.SetAttribute("isReturnText", f.IsReturnText ? "1" : "0");

                it.SetAttribute("OrdType", ((int)f.OrdType).ToString());
                it.SetAttribute("TreeName", f.TreeName);
                it.SetAttribute("TreeFldId", f.TreeFldId.ToString());

                it.SetAttribute("dispTotal", f.DispTotal ? "1" : "0");

                // The linked tree is found by TreeId, but it is only embedded when TreeName is set
                // and a tree collection was passed; a missing tree is skipped without error.
                if (!string.IsNullOrEmpty(f.TreeName) && trees != null)
                {
                    tre = trees.ItemById(f.TreeId);
                    if (tre != null)
                        it.AppendChild(tre.GetXml(doc));
                }
            }

            return r;
        }

        //获得XML脚本
        internal string ToExportDesc(ESStdTrees trees = null)
        {
            XmlDocument doc = new XmlDocument();
            XmlElement e = ToXml(doc, trees);
            return e.OuterXml;
        }

        //生成一条语句的SQL
        public string GetSql(CESTypeConnState st)
        {
            // Called with no connection string, server or rename, so for lists whose DsType is not
            // 1 this returns whatever ExpSpec already held, possibly the empty string. It also
            // regenerates GrpSpec for self-grouped lists.
            ValidateAllDesigners_(st);
            return this.ExpSpec;
        }

        /// <summary>
        /// Returns the live collection, not a copy, so changes made by the caller affect later SQL
        /// and XML generation.
        /// </summary>
        public ListFlds GetStdFlds()
        {
            return this._Flds;
        }

        private CESType_StdDt _Ds = new CESType_StdDt();

        private ListFlds _Flds = new ListFlds();

        private ESType_RuleRelation _Rela = new ESType_RuleRelation();
    }

    // 标准列表的集合，仅仅存放列表
    public class ESStdLists : BOList<ESStdList>
    {
        public ESStdLists()
            : base()
        {
        }
    }

}
