/*
 * Describes dropdown "standards", lists and loads them from the ES_FillStd table, and serializes
 * dropdown definitions to XML. GetAll turns a CESType_FilterDropdown into filters on the
 * repository's main table, runs one or two GetList queries, and converts each resulting row into a
 * StdBase through getBo. GetNoRefInfo finds unreferenced standard ids with raw SQL, then loads
 * them by passing the ids to GetAll as a comma-separated Id filter. ESStdDropdown keeps its value
 * source in a CESType_StdDt. Its getExpSpec builds a distinct simple-query rule from that source,
 * stores the rule's spec and relation, and then renames table and field names through addBaseTable
 * and CESType_StdDt.RenameDt. Its toXml exports the definition, and it adds the static ESStdValSet
 * only when the dataset type is 0.
 */
using System;
using System.Linq;

namespace ES
{
    /// <summary>
    /// 放置较简单的标准类型可直接存放类型数据的去重值
    /// (当前仅用于报表字段的下拉特殊标准：如企业联络人，按个人账户某月份汇总的对象名)
    /// </summary>
    public class CESType_StdDt
    {
        /// <summary>
        ///  数据集类型（0-不在数据集，1-查询，2-实体）
        /// </summary>
        public int DsType;

        public int DtId;

        /// <summary>
        /// 子模块(报表子套表除外)存入的是表名（实，虚）；怎么获取
        /// </summary>
        public string DtName = "";
        /// <summary>
        /// 存放过滤条件，里面可能会有外层的字段，比如在企业关联中关于企业的字段
        /// </summary>
        public string DtFilter = "";
        /// <summary>
        /// 特殊数据集过滤条件
        /// </summary>
        public String DtFilterSpec = "";
        
        /// <summary>
        /// 数据集是否需要对返回的值进行枚举
        /// </summary>
        public bool UseIsNull =false;

        /// <summary>
        /// 别名
        /// </summary>
        public string Alias="";
        public bool IsDistinct = false;
        /// <summary>
        /// Renames the dataset by a mapping. realToAlias is expected in the form "name:newName"; if
        /// DtName equals the part before the colon, it becomes the part after, so "T1:A1" turns a
        /// DtName of "T1" into "A1". The filter expression is rewritten through
        /// RulePubFunc.ReplaceNameInExpr with both mapping strings.
        /// </summary>
        internal void RenameDt(string realToAlias = "", string relaToReal = "")
        {
            // With both mappings empty there is nothing to rename, so DtName and DtFilter stay
            // unchanged.
            if (string.IsNullOrEmpty(realToAlias)&&string.IsNullOrEmpty(relaToReal))
                return;

            if(!string.IsNullOrEmpty( realToAlias))
            {
                string[] sps = realToAlias.Split(':');
                if(DtName ==sps[0])
                    DtName = sps[1];
            }
            // This step runs whenever either mapping is given, so the filter is rewritten even
            // when only relaToReal is supplied and DtName stays the same.
            if(!string.IsNullOrEmpty(  DtFilter))
            {
                DtFilter = RulePubFunc.ReplaceNameInExpr(DtFilter, realToAlias, relaToReal);
            }
        }


    }

    /// <summary>
    /// 下拉数据过滤使用
    /// </summary>
    public class CESType_FilterDropdown
    {
        /// <summary>
        /// 下拉数据类型
        /// </summary>
        public CESEnum_StdType stdType = CESEnum_StdType.unknown;
        /// <summary>
        /// ESID列表
        /// </summary>
        public string Id = "";
        /// <summary>
        /// 名称
        /// </summary>
        public string Name = "";
        /// <summary>
        /// 设计器标识，0-非设计器,否则为系统管理员Id
        /// </summary>
        public int DesignerId = 0;
        /// <summary>
        /// 只从数据库获取，内置不过滤
        /// </summary>
        public bool FromDbOnly = false;

        /// <summary>
        /// 插入自定义类别，部分下拉列表过滤多个指定类型
        /// </summary>
        public string Ids = "";
        /// <summary>
        /// Comma-separated integer type codes. GetAll turns them into an "in" filter on StdType.
        /// </summary>
        public string StdTypes = "";
        public string Names = "";
        public bool NotMultiFlds = false;
        /// <summary>
        /// When true, GetAll filters with StdType "&lt;&gt;" stdType instead of "=". It has no
        /// effect for unknown and for stdNotQry.
        /// </summary>
        public bool StdTypeIsExcludeFilter = false;
        /// <summary>
        /// 子模块扩展，发布需用到
        /// </summary>
        public int ClassId = 0;
        
    }

    /// <summary>
    /// GetAll fills this collection and keys each entry "K" plus the standard's Id.
    /// </summary>
    public class ESFillStds : BOList<StdBase>
    {
        
    }

    /// <summary>
    /// 实体填充数据表的操作，对应  ES_FillStd
    /// </summary>
    public class ESFillStdRepo : BOSet
    {
        /// <summary>
        /// Init_ must run before any query, because it registers the main table, its fields and the
        /// ES_v_StdRef sub table that the other methods read.
        /// </summary>
        public ESFillStdRepo():base()
        {
            Init_();
        }

        protected override void Init_()
        {
            
            SetMainTable("ES_FillStd", "ES_v_FillStd");
            AddFldInMain("StdId", CLDBCommon.ESDataTypes.adInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "");
            AddFldInMain("StdName", CLDBCommon.ESDataTypes.adVarChar, GetDisplayName(Enum_DispName.ES_FillStd_StdName), "", 100, false, CESEnum_SysId.none, false, "");
            AddFldInMain("StdType", CLDBCommon.ESDataTypes.adInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInMain("BuiltIn", CLDBCommon.ESDataTypes.adInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInMain("BuiltInId", CLDBCommon.ESDataTypes.adInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));

            AddFldInMain("DsType", CLDBCommon.ESDataTypes.adInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInMain("DtId", CLDBCommon.ESDataTypes.adInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInMain("Filter", CLDBCommon.ESDataTypes.adVarChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1500);
            AddFldInMain("Expr", CLDBCommon.ESDataTypes.adVarChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id),"",0,false,CESEnum_SysId.none,false,"");

            AddFldInMain("CreUId", CLDBCommon.ESDataTypes.adInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInMain("CreUName", CLDBCommon.ESDataTypes.adVarChar, GetDisplayName(Enum_DispName.ES_FillStd_CreUName), "", 50);
            AddFldInMain("CreTime", CLDBCommon.ESDataTypes.adDate, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInMain("UpdUId", CLDBCommon.ESDataTypes.adInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInMain("UpdUName", CLDBCommon.ESDataTypes.adVarChar, GetDisplayName(Enum_DispName.ES_FillStd_UpdUName), "", 50);
            AddFldInMain("UpdTime", CLDBCommon.ESDataTypes.adDate, GetDisplayName(Enum_DispName.ES_FillStd_UpdTime));
            AddFldInMain("OtherCanUpd", CLDBCommon.ESDataTypes.adInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            AddFldInMain("UseIsNull", CLDBCommon.ESDataTypes.adInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));

            AddFldInMain("ClassId", CLDBCommon.ESDataTypes.adInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            // getBo reads ClassFullName, DtName and Path from this group of columns. Each of them
            // passes true in the eighth argument, where the columns above pass false or leave it
            // out.
            AddFldInMain("ClassName", CLDBCommon.ESDataTypes.adVarChar, "", "", 0, false, CESEnum_SysId.none, true, "");
            AddFldInMain("Path", CLDBCommon.ESDataTypes.adVarChar, "", "", 0, false, CESEnum_SysId.none, true, "");
            AddFldInMain("ClassFullName", CLDBCommon.ESDataTypes.adVarChar, "", "", 0, false, CESEnum_SysId.none, true, "");
            AddFldInMain("Level", CLDBCommon.ESDataTypes.adInteger, "", "", 0, false, CESEnum_SysId.none, true, "");
            AddFldInMain("OrdNum", CLDBCommon.ESDataTypes.adInteger, "", "", 0, false, CESEnum_SysId.none, true, "");
            AddFldInMain("OrdPath", CLDBCommon.ESDataTypes.adVarChar, "", "", 0, false, CESEnum_SysId.none, true, "");
            AddFldInMain("DtName", CLDBCommon.ESDataTypes.adVarChar, "", "", 0, false, CESEnum_SysId.none, true, "");
            MainTable.AddAk("StdName,StdType");


            // Reference rows for standards, related one-to-many with save action none. GetRefInfo
            // reads them filtered by StdId.
            AddSubTable("ES_v_StdRef", "", "", "", false, Enum_SaveAction.none,
                Enum_RelaType.One2Many);
            AddFldInSub("ES_v_StdRef", "ObjType", CLDBCommon.ESDataTypes.adInteger);
            AddFldInSub("ES_v_StdRef", "RtName", CLDBCommon.ESDataTypes.adVarChar);
            AddFldInSub("ES_v_StdRef", "ObjName", CLDBCommon.ESDataTypes.adVarChar);
            AddFldInSub("ES_v_StdRef", "StdId", CLDBCommon.ESDataTypes.adInteger);
        }

        /// <summary>
        /// Loading a single object through this base hook is not supported; objects are built from
        /// rows with getBo instead.
        /// </summary>
        protected override void GetBO_()
        {
            throw new NotSupportedException();
        }
        /// <summary>
        /// 从主表记录集中返回对象
        /// </summary>
        /// <param name="index"></param>
        /// <returns></returns>
        StdBase getBo(int index = 0)
        {
            // Builds a StdBase from row index of MainTable's current records. ExistsInDB is set,
            // and Id and Name are copied into Id_0 and Name_0 as the values as loaded.
            var bo = new StdBase();
            bo.ExistsInDB = true;
            bo.Id = MainTable.GetFldValue<int>("StdId", index);
            bo.Id_0 = bo.Id;
            bo.Name = MainTable.GetFldValue<String>("StdName", index);
            bo.Name_0 =bo.Name;
            bo.StdType = (CESEnum_StdType)MainTable.GetFldValue<int>("StdType", index);
            // BuiltIn is stored as an integer: only 1 gives true, and any other value, 0 included,
            // gives false. OtherCanUpd below is read the same way.
            bo.BuiltIn = MainTable.GetFldValue<int>("BuiltIn",index)==1;
            bo.BuiltInId = MainTable.GetFldValue<int>("BuiltInId", index);
            
            bo.CreUid = MainTable.GetFldValue<int>("CreUId", index);
            bo.CreUName = MainTable.GetFldValue<String>("CreUName", index);
            bo.CreTime = MainTable.GetFldValue<DateTime>("CreTime", index);

            bo.UpdUid = MainTable.GetFldValue<int>("UpdUId", index);
            bo.UpdUName = MainTable.GetFldValue<String>("UpdUName", index);
            bo.UpdTime = MainTable.GetFldValue<DateTime>("UpdTime", index);

            bo.OtherCanDesign = MainTable.GetFldValue<int>("OtherCanUpd", index) == 1;

            bo.ClassId = MainTable.GetFldValue<int>("ClassId", index);
            bo.ClassFullName = MainTable.GetFldValue<String>("ClassFullName", index);
            bo.DtName = MainTable.GetFldValue<String>("DtName", index);
            bo.Path = MainTable.GetFldValue<String>("Path", index);
            return bo;
        }

        /// <summary>
        /// Saving through this base hook is not supported either.
        /// </summary>
        protected override void SetBO_()
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// 获取所有用户设置里的下拉类型
        /// </summary>
        /// <returns></returns>
        public ESFillStds GetAll(CESType_FilterDropdown filter)
        {
            ESFillStds stds = new ESFillStds();
            try
            {
                // Clears values and filters left by an earlier call, so that one call's criteria
                // do not carry over into the next.
                ClearValuesAndFilter();
                if (filter.stdType != CESEnum_StdType.unknown)
                {
                    // stdNotQry does not match a stored type. It is turned into "every type except
                    // stdQry".
                    if (filter.stdType == CESEnum_StdType.stdNotQry)
                        MainTable.SetFilter("StdType", (int)CESEnum_StdType.stdQry, "<>");
                    else
                        MainTable.SetFilter("StdType",(int)filter.stdType,filter.StdTypeIsExcludeFilter? "<>":"=");
                }
                // The name filter is applied only when a name is given; an empty name puts no
                // limit on StdName.
                if (!String.IsNullOrEmpty(filter.Name))
                {
                    MainTable.SetFilter("StdName", filter.Name);
                }
                if (!String.IsNullOrEmpty(filter.Id))
                {
                    // Id holds comma-separated integers. The first one opens an "in" filter and
                    // the rest are added to it, so "3,7,9" gives StdId in (3,7,9). A non-numeric
                    // entry makes int.Parse throw, which the catch below turns into an error and a
                    // null result.
                    string[] ids = filter.Id.Split(',');
                    MainTable.SetFilter("StdId", (int.Parse(ids[0])), "in");
                    for (int i = 1; i < ids.Length; i++)
                    {
                        MainTable.AddValue2Filter("StdId", (int.Parse(ids[i])));
                    }
                }
                // Built the same way as the Id list, but on StdType, e.g. "1,4" gives StdType in
                // (1,4).
                if (!String.IsNullOrEmpty(filter.StdTypes))
                {
                    string[] sts = filter.StdTypes.Split(',');
                    MainTable.SetFilter("StdType", (int.Parse(sts[0])), "in");
                    for (int i = 1; i < sts.Length; i++)
                    {
                        MainTable.AddValue2Filter("StdType", (int.Parse(sts[i])));
                    }
                }

                // DesignerId 0 means the caller is not a designer, so one query with the filters
                // above is enough.
                if (filter.DesignerId == 0)
                {
                    if (!GetList())
                        return null;
                }
                else
                {   
                    // For a designer there are two passes: first the standards that others may
                    // edit (OtherCanUpd 1), then the designer's own records with OtherCanUpd 0.
                    // The second GetList passes (true, true), and the loop below reads whatever
                    // MainTable holds afterwards.
                    MainTable.SetFilter("OtherCanUpd", 1);
                    if (!GetList())
                        return null;
                    if (filter.DesignerId != 0)
                    {
                        MainTable.SetFilter("OtherCanUpd", 0);
                        MainTable.SetFilter("CreUId", filter.DesignerId);
                    }
                    if (!GetList(true, true))
                        return null;
                }
                StdBase bo = null;
                // Each row becomes a StdBase keyed "K" plus its Id, so Id 12 is stored under
                // "K12".
                for (int i = 0; i < MainTable.RecordNum; i++)
                {
                    bo = getBo(i);
                    stds.Add("K" + bo.Id.ToString(), bo, bo.Id);
                }
                return stds;
            }
            catch (Exception ex)
            {
                // On failure the error text is recorded with SetErr and null is returned, which
                // callers can tell apart from an empty collection.
                SetErr("Error in ESFillStdRepo.GetAll: " + ex.Message);
            }
            return null;
        }
        /// <summary>
        /// 返回标准类型的引用信息（无引用的表示可删除
        /// </summary>
        /// <param name="stdId"></param>
        /// <returns></returns>
        public CLDBCommon.IESRecordset GetRefInfo(int stdId)
        {
            // Per the summary, an empty recordset means the standard has no references. Null is
            // returned if the query throws.
            var subTable = SubTable("ES_v_StdRef");
            subTable.ClearValuesAndFilter();
            subTable.SetFilter("StdId", stdId);
            CLDBCommon.IESRecordset rs = null;
            try
            {
                rs = subTable.GetRs();
                return rs;
            }
            catch (Exception ex)
            {

                SetErr("Error in ESFillStdRepo.getRefInfo: " + ex.Message);
                return null;
            }
        }
        /// <summary>
        /// 取非引用实体数据集
        /// </summary>
        /// <param name="stdType"></param>
        /// <returns></returns>
        public ESFillStds GetNoRefInfo(CESEnum_StdType stdType)
        {
            // Selects the standards that no listed reference table points to. Built-in rows and
            // StdType 6 are left out.
            string sql = "select StdId from ES_FillStd where not exists (select 1 from es_rtfs where es_rtfs.StdId = ES_FillStd.StdId) ";
            sql += " and not exists (select 1 from ES_RTF_STD join es_rtfs on ES_RTF_STD.rtfId = es_rtfs.rtfId and ES_FillStd.StdId = ES_RTF_STD.StdId) ";
            sql += " and not exists (select 1 from ES_StdFld join ES_FillStd fillStd on fillStd.StdId = ES_StdFld.StdId and ES_StdFld.TreeId = ES_FillStd.StdId and ES_StdFld.TreeId <> 0) ";
            sql += " and not exists (select 1 from ES_UserAddPropSetting where ES_FillStd.StdId = ES_UserAddPropSetting.StdId) ";
            sql += " and not exists (select 1 from ES_DeptAddPropSetting where ES_FillStd.StdId = ES_DeptAddPropSetting.StdId) ";
            sql += " and not exists (select 1 from ES_WordParam where ES_WordParam.StdId = ES_FillStd.StdId ) ";
            sql += " and builtin<>1 and stdtype<>6 ";
            if (stdType != CESEnum_StdType.unknown)
            {
                // unknown adds no type condition; any other type is appended as its integer value.
                sql += " and StdType = " + ((int)stdType).ToString();
            }
            try
            {
                var rs = m_oDba.ExecQuery(sql);
                var ids = "";
                // The ids are gathered with Pubfunc.f_appItemToList and handed to GetAll as the Id
                // filter, which splits them on commas.
                while (!rs.eof)
                {
                    Pubfunc.f_appItemToList(rs.get_fieldsInt(0).ToString(), ref ids);
                    rs.MoveNext();
                }
                // This check is needed because GetAll skips the Id filter when Id is empty.
                // Without it, finding no unreferenced ids would return every standard instead of
                // none.
                if (String.IsNullOrEmpty(ids))
                {
                    return new ESFillStds();
                }

                var filterClass = new CESType_FilterDropdown();
                filterClass.Id = ids;
                return GetAll(filterClass);
            }
            catch (Exception ex)
            {
                SetErr("Error in ESFillStdRepo.GetNoRefInfo: " + ex.Message);

                return null;
            }
        }

    }

    /// <summary>
    /// 静态下拉的一行
    /// </summary>
    public class CESType_StdValItem
    {
        /// <summary>
        /// 值
        /// </summary>
        public string Val;
        /// <summary>
        /// 标识
        /// </summary>
        public string Key;
        /// <summary>
        /// 联动标识
        /// </summary>
        public string Fkey;
    }

    /// <summary>
    /// 静态下拉的类型列表
    /// </summary>
    public class ESStdValSet : BOList<CESType_StdValItem>
    {
        /// <summary>
        /// Key and Fkey default to empty strings, so a value-only row exports empty key and fkey
        /// attributes.
        /// </summary>
        public void Add(String v, String k = "", String fk = "")
        {
            CESType_StdValItem item = new CESType_StdValItem();
            item.Val = v;
            item.Key = k;
            item.Fkey = fk;
            base.Add(item);
        }
        /// <summary>
        /// 静态下拉
        /// </summary>
        /// <param name="doc"></param>
        internal System.Xml.XmlElement toXml(System.Xml.XmlDocument doc)
        {
            // Writes a StdVals element with one StdVal child per item, in list order, each
            // carrying fkey, key and val attributes. fromXml reads this shape back.
            var xeStdVals = doc.CreateElement("StdVals");
            System.Xml.XmlElement xeStdVal = null;
            foreach (var stdVal in this)
            {
                xeStdVal = doc.CreateElement("StdVal");
                xeStdVals.AppendChild(xeStdVal);
                xeStdVal.SetAttribute("fkey", stdVal.Fkey);
                xeStdVal.SetAttribute("key", stdVal.Key);
                xeStdVal.SetAttribute("val", stdVal.Val);
            }
            return xeStdVals;
        }

        /// <summary>
        /// XML中解析出来
        /// </summary>
        /// <param name="xe"></param>
        /// <returns></returns>
        internal void fromXml(System.Xml.XmlElement xe)
        {
            // Replaces the current items. The foreach casts every child node to XmlElement, so it
            // expects the element to contain only element children.
            Clear();
            foreach (System.Xml.XmlElement child in xe.ChildNodes)
            {
                Add(Pubfunc.getNodeAttr(child, "val"), Pubfunc.getNodeAttr(child, "key"),
                    Pubfunc.getNodeAttr(child, "fkey"));
            }
        }
    }

    /// <summary>
    /// 下拉数据集
    /// </summary>
    public class ESStdDropdown:StdBase
    {
        /// <summary>
        /// 值域字段
        /// </summary>
        public int VFldId = 0;

        /// <summary>
        /// 排序字段
        /// </summary>
        public int OrderFldId = 0;
        /// <summary>
        /// 值域字段
        /// </summary>
        public string VFldName = "";

        /// <summary>
        /// 排序字段
        /// </summary>
        public string OrderFldName = "";

        /// <summary>
        /// 排序规则
        /// </summary>
        public CESEnum_OrdType OrderType = CESEnum_OrdType.eOrderByNone;
        /// <summary>
        /// 规则表达式
        /// </summary>
        private string  _ExpSpec;
        /// <summary>
        /// getExpSpec sets this to the rule spec generated for the dropdown.
        /// </summary>
        public string ExpSpec
        {
            get { return _ExpSpec; }
            set { _ExpSpec = value; }
        }
        /// <summary>
        /// 值域数据集
        /// </summary>
        private CESType_StdDt _ds = new CESType_StdDt();
        /// <summary>
        /// The dataset descriptor is created once and never replaced. DtName below reads and writes
        /// its DtName.
        /// </summary>
        public CESType_StdDt Ds
        {
            get
            {
                return _ds;
            }
        }

        /// <summary>
        /// Static values, used when the dropdown has no dataset; toXml exports them only when
        /// Ds.DsType is 0.
        /// </summary>
        private ESStdValSet _valSet = new ESStdValSet();
        public ESStdValSet ValSet
        {
            get
            {
                return _valSet;
            }
        }


        /// <summary>
        /// getExpSpec replaces this with the relation of the rule it builds.
        /// </summary>
        private ESType_RuleRelation _rela = new ESType_RuleRelation();
        internal ESType_RuleRelation Relation
        {
            get
            {
                return _rela;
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
                Ds.DtName=value;
            }
        }

        /// <summary>
        /// Marks the object as stored and snapshots Id and Name into Id_0 and Name_0, matching what
        /// getBo does for loaded rows.
        /// </summary>
        internal override void RefreshByDB_()
        {
            this.ExistsInDB = true;
            this.Id_0 = this.Id;
            this.Name_0 = this.Name;
        }

        public ESStdDropdown()
        {

        }

        /// <summary>
        /// 替换基表
        /// </summary>
        /// <param name="realToAlias"></param>
        /// <param name="relaToReal"></param>
        private void addBaseTable(String realToAlias="",string relaToReal="")
        {
            // realToAlias goes to Ds.RenameDt. relaToReal entries are parsed into table, source
            // field and destination field. Only entries whose table equals Ds.DtName are used to
            // rename VFldName and OrderFldName. RenameDt runs first, so entries are compared
            // against the already renamed table name.
            if (String.IsNullOrEmpty(realToAlias)&&String.IsNullOrEmpty(relaToReal))
                return;
            if(!String.IsNullOrEmpty(realToAlias))
            {
                Ds.RenameDt(realToAlias, relaToReal);
            }
            if(!String.IsNullOrEmpty(relaToReal))
            {
                bool findVFld = false;
                // With no order field there is nothing to rename, so that search counts as done
                // from the start.
                bool findOrderFld = String.IsNullOrEmpty( OrderFldName);

                String dt = "";
                String srcFld = "";
                String dstFld = "";
                string[] infos = relaToReal.Split(',');
                foreach (var info in infos)
                {
                    // Once both fields have been found, the rest of the entries are skipped.
                    if (findVFld)
                    {
                        if (findOrderFld)
                            return;
                    }
                    RulePubFunc.ParseChangdFldName(info, ref dt, ref srcFld, ref dstFld);
                    if (dt != Ds.DtName)
                        continue;
                    if (VFldName == srcFld)
                    {
                        VFldName = dstFld;
                        findVFld = true;
                    }
                    if (OrderFldName == srcFld)
                    {
                        OrderFldName = dstFld;
                        findOrderFld = true;
                    }
                }
            }
        }
        /// <summary>
        /// Builds a simple-query rule named after the dropdown over Ds.DtName with its filter,
        /// distinct values and the dataset's UseIsNull flag. The value field is column 0; the order
        /// field is column 1 only when it is a different field. An empty spec throws
        /// ESProgException with the rule's error text. getExpSpec passes its own relaToReal as
        /// addBaseTable's realToAlias and colTreeToReal as addBaseTable's relaToReal.
        /// </summary>
        internal void getExpSpec(CESTypeConnState connState, String relaToReal = "", String colTreeToReal = "")
        {
            //构建规则发布所需要的规则体
            cRuleQry rule = new cRuleQry();
            rule.RuleName = this.Name;
            rule.RuleType = Enum_RuleType.eRuleQrySimple;
            rule.Dts = Ds.DtName;
            rule.FilterCond = Ds.DtFilter;
            rule.IsDistinct = true; //无类型数据集去重值
            rule.UseIsNull = Ds.UseIsNull;
            var ordType = CESEnum_OrdType.eOrderByNone;
            // The sort goes on the value column only when the value field is also the order field.
            // For example, VFldName "Code" with OrderFldName "Code" sorts column 0 by OrderType.
            // With OrderFldName "Seq", column 0 is unsorted and column 1 carries OrderType.
            if (VFldName == OrderFldName)
                ordType = OrderType;
            rule.FillManner.Add(0,
                VFldName, Ds.DtName + "." + VFldName, Enum_RuleFillOp.esFillOpSetVal, ordType,
                1, false, CESEnum_BaseType.esBaseTypeString);
            if (!string.IsNullOrEmpty(OrderFldName) && OrderFldName != VFldName)
            {
                rule.FillManner.Add(1,
                    OrderFldName, Ds.DtName + "." + OrderFldName, Enum_RuleFillOp.esFillOpSetVal, OrderType,
                    1, false, CESEnum_BaseType.esBaseTypeString);
            }
            string expSpec = rule.GetSpec_(connState, relaToReal, colTreeToReal);
            if (String.IsNullOrEmpty(expSpec))
            {
                throw new ESProgException(rule.ErrDescription);
            }
            _rela = rule.Rela;
            ExpSpec = expSpec;
            // The renaming runs after the spec is generated, so the spec uses the names as they
            // were. Ds, VFldName and OrderFldName keep the renamed values for later calls such as
            // toXml.
            this.addBaseTable(relaToReal, colTreeToReal);
        }


        /// <summary>
        /// Writes a "std" element whose StdType attribute is always "3". OrderFldName, OrderType
        /// and ExpSpec are not written.
        /// </summary>
        internal System.Xml.XmlElement toXml(System.Xml.XmlDocument doc)
        {
            System.Xml.XmlElement xe = doc.CreateElement("std");
            xe.SetAttribute("StdType", "3");
            xe.SetAttribute("Name", Name);
            xe.SetAttribute("otherCanDesign", OtherCanDesign?"1":"0");
            xe.SetAttribute("BuiltIn", BuiltIn?"1":"0");
            xe.SetAttribute("BuiltInId", BuiltInId.ToString());

            xe.SetAttribute("DTName", Ds.DtName);
            xe.SetAttribute("dsType", Ds.DsType.ToString());
            xe.SetAttribute("dtFilter", Ds.DtFilter);
            xe.SetAttribute("vfldName", VFldName);
            xe.SetAttribute("useIsNull", Ds.UseIsNull ? "1" : "0");
            xe.SetAttribute("classFullName", ClassFullName);
            // Static values are exported only for DsType 0, which the DsType comment defines as
            // not in a dataset.
            if(Ds.DsType==0)
            {
                xe.AppendChild(_valSet.toXml(doc));
            }
            return xe;
        }

        /// <summary>
        /// Serializes through a new XmlDocument and returns the element's outer XML as the export
        /// text.
        /// </summary>
        internal String ToExportDesc()
        {
            var doc = new System.Xml.XmlDocument();
            var xe = toXml(doc);
            return xe.OuterXml;
        }
    }

    public class ESStdDropdowns : BOList<ESStdDropdown> {
    }
}
