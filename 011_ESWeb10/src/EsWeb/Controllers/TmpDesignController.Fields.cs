/*
 * Server actions that edit a bill format's table design: they save a real field's properties,
 * create and edit attached fields (computed or join), report where a table or field is referenced,
 * and edit the group list, field order, index spec and a field's link settings. Most actions read
 * their inputs from Request and load the table design by its rttId through ESRtTableRepo. They
 * change the loaded objects and save them through a repository or cESM. On a failed save they pass
 * that object to EchoError. Connections come either from thisConn.m_stateForEsCore3 or from st.
 * Actions that change a table's layout finish with CacheHelper.ClearTmpCache, so later reads of
 * that format use the new design.
 */
#region 引用命名空间
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using CLDBCommon;
using EsWeb.Models;
using EsWeb.Utility;
using Newtonsoft.Json;
#endregion

namespace EsWeb.Controllers
{
    /// <summary>
    /// 单据格式控制器
    /// </summary>
    public partial class TmpDesignController : BaseApiController
    {
        #region 单据格式公共接口

        /// <summary>
        /// Updates one real field, picked by the RttId and RtfId request values, from posted form
        /// values plus the given property bindings. It saves through cESM.SaveTabFld and returns
        /// the field with an extra delp flag.
        /// </summary>
        public ApiResult SaveRTFieldProp(List<PropBindModel> propBinds)
        {
            int rttId = ConvertHelper.ToInt32(Request["RttId"]);
            ESRtTableRepo trepo = new ESRtTableRepo();
            trepo.Connect(thisConn.m_stateForEsCore3);
            ESRtTable mtb = trepo.GetOne(rttId);
            int rtfId = ConvertHelper.ToInt32(Request["RtfId"]);
            ESRtField f = mtb.Fields.FirstOrDefault(fld => fld.Id == rtfId);
            ESDataDomainRepo dmrepo = new ESDataDomainRepo();
            dmrepo.Connect(thisConn.m_stateForEsCore3);
            // All data domains are loaded so the posted DataType name can be resolved to its base
            // and inner types.
            ESDataDomains doms = dmrepo.GetAll();

            f.Name = Request["Name"];
            ESDataDomain dm = doms.FirstOrDefault(k => k.Name == Request["DataType"]);
            // An unknown DataType name leaves DataType, BaseType and InnerType unchanged, while
            // the other posted properties are still applied.
            if (dm != null)
            {
                f.DataType = dm.Name;
                f.BaseType = dm.BaseType;
                f.InnerType = dm.InnerType;
            }
            f.Alias = Request["Alias"];
            f.NotNull = ConvertHelper.ToBoolean(Request["notNull"]);
            f.Locked = ConvertHelper.ToBoolean(Request["Locked"]);
            f.IsMerge = ConvertHelper.ToBoolean(Request["IsMerge"]);
            f.MergeDependFld = ConvertHelper.ToInt32(Request["MergeDependFld"]);
            f.NoClear = ConvertHelper.ToBoolean(Request["NoClear"]);
            f.FldSpecial = ConvertHelper.ToBoolean(Request["FldSpecial"]);
            f.Hidden = ConvertHelper.ToBoolean(Request["Hidden"]);
            f.IsFindFld = ConvertHelper.ToBoolean(Request["IsFindFld"]);
            f.DateAutoPopup = ConvertHelper.ToBoolean(Request["DateAutoPopup"]);
            f.DataEncrypt = ConvertHelper.ToBoolean(Request["DataEncrypt"]);
            f.DataDecrypt = ConvertHelper.ToBoolean(Request["DataDecrypt"]);
            f.DispTotal = ConvertHelper.ToBoolean(Request["DispTotal"]);
            // RealName is kept equal to Name unless the table is on a linked server, where the
            // stored column name is left as it was.
            if (!mtb.InLinkServer)
            {
                f.RealName = f.Name;
            }

            cESM jo = new cESM();
            jo.Connect(st);
            // delp is true only for a picture field whose special type is pic and for which
            // HasPicData finds stored picture data. It is worked out before SaveTabFld runs and is
            // sent back to the caller.
            bool delp = f.BaseType == CESEnum_BaseType.esBaseTypePic && f.SpecialBaseType == CESEnum_SpecialBaseType.pic;
            if (delp)
                delp = jo.HasPicData(mtb, f.Name);

            // Bindings are replaced as a whole rather than merged, so a null or empty propBinds
            // list saves the field with no bindings.
            f.PropBinds.Clear();
            if (propBinds != null)
            {
                foreach (var bind in propBinds)
                {
                    f.PropBinds.Add(new ESRtFldPropBind { Type = bind.Type, BindRtfId = bind.BindRtfId });
                }
            }

            ESRtTableRepo rodrepo = new ESRtTableRepo();
            rodrepo.Connect(st);
            // Every table design of the field's format is loaded, because SaveTabFld takes the
            // whole set together with the field, both by ref.
            ESRtTables rtses = rodrepo.GetAll(f.RtId, true, false, false, true);
            if (!jo.SaveTabFld(ref rtses, ref f))
                EchoError(jo);

            // 弹出格式进行特殊处理
            CacheHelper.ClearTmpCache(f.RtId, st, Cache, f.RttId);

            return Api(Util.Mixin(f, new { delp }));
        }
        #endregion

        #region 附加字段接口

        /// <summary>
        /// 返回附加字段
        /// </summary>
        /// <param name="id">附加字段ID</param>
        /// <param name="rttId">单据表设计ID</param>
        /// <param name="type">附加字段类型：1 一般附加字段 2 连网附加字段 3 单据组合字段</param>
        /// <returns>应答包</returns>
        public ApiResult GetAttchField(int id, int rttId, int type = 0)
        {
            // Returns one attached field for editing, or a new unsaved one of the given type when
            // id is 0. It also returns the names it must not clash with, the string-typed real
            // fields, and for non-computed types the other join fields and the parsed join
            // conditions.
            ESRtTableRepo trepo = new ESRtTableRepo();
            trepo.Connect(st);
            ESRtTable tb = trepo.GetOne(rttId);

            var repo = new ESAttchFieldRepo();
            repo.Connect(st);
            // The attached fields are loaded before tb.AttchFields is searched below; the return
            // value of GetAll is not used.
            repo.GetAll(tb);

            ESAttchField it = null;
            if (id == 0)
            {
                it = new ESAttchField();
                it.RttId = rttId;
                // type is cast straight to the enum, so the default of 0 gives whatever member has
                // value 0.
                it.AttchType = (CESEnum_AttchFldType)type;
            }
            else
                it = tb.AttchFields.FirstOrDefault(fld => fld.Id == id);
            List<string> names = new List<string>();
            List<ESAttchField> flds = null;
            List<LinkCondParam> conds = null;
            IEnumerable<int> otherBinds = null;
            // A computed field gets names from all real fields and from non-join attached fields,
            // and returns null for flds and conds. The other branch also fills those two from the
            // other join fields and from the field's own JoinCond.
            if (it.AttchType == CESEnum_AttchFldType.ComputeFld)
            {
                names.AddRange(tb.Fields.Select(f => f.Name));
                names.AddRange(tb.AttchFields.Where(f => f.Id != it.Id && f.AttchType != CESEnum_AttchFldType.JoinFld).Select(f => f.Name));
                otherBinds = tb.AttchFields.Where(f => f.Id != it.Id && f.AttchType == CESEnum_AttchFldType.JoinFld).Select(f => f.Id);
            }
            else
            {
                flds = new List<ESAttchField>();
                flds.AddRange(tb.AttchFields.Where(f => f.Id != it.Id && f.AttchType == CESEnum_AttchFldType.JoinFld));
                names.AddRange(tb.Fields.Select(f => f.Name));
                names.AddRange(tb.AttchFields.Where(f => f.Id != it.Id && f.AttchType != CESEnum_AttchFldType.JoinFld).Select(f => f.Name));
                conds = LinkCondParam.FromXml(it.JoinCond);
                otherBinds = tb.AttchFields.Where(f => f.Id != it.Id && f.AttchType != CESEnum_AttchFldType.JoinFld).Select(f => f.Id);
            }

            // String-typed real fields only, sent as id/name pairs.
            var selfRefs = tb.Fields.Where(f => f.BaseType == CESEnum_BaseType.esBaseTypeString).Select(f =>
                new { id = f.Id, name = f.Name });

            return Api(new { tableName = tb.Name, names = names, fld = it, flds = flds, conds = conds, selfRefs = selfRefs });
        }

        /// <summary>
        /// 保存附加字段顺序
        /// </summary>
        /// <param name="rttId">单据表设计ID</param>
        /// <param name="ords">附加字段前端顺序</param>
        /// <returns>应答包</returns>
        public ApiResult SaveAttchFieldOrds(int rttId, List<AttchFldInfo> ords)
        {
            // Writes the posted order number and IsFindFld onto attached fields matched by Id.
            // Posted Ids with no match are skipped, and UpdateNameNos is handed every attached
            // field of the table, changed or not.
            ESRtTableRepo trepo = new ESRtTableRepo();
            trepo.Connect(st);
            ESRtTable tb = trepo.GetOne(rttId);

            var repo = new ESAttchFieldRepo();
            repo.Connect(st);
            repo.GetAll(tb);

            foreach (var it in ords)
            {
                ESAttchField f = tb.AttchFields.Find(ff => ff.Id == it.Id);
                if (f != null)
                {
                    f.No = it.No;
                    f.IsFindFld = it.IsFindFld;
                }
            }
            if (!repo.UpdateNameNos(tb.AttchFields))
                EchoError(repo);
            return Api();
        }

        /// <summary>
        /// 保存附加表达式字段
        /// </summary>
        /// <param name="id">附加字段ID</param>
        /// <param name="rttId">单据表设计ID</param>
        /// <param name="name">附加字段名</param>
        /// <param name="expr">附加计算公式</param>
        /// <param name="bindRtfId">绑定字段ID</param>
        /// <returns>应答包</returns>
        public ApiResult SaveAttchComputeField(int id, int rttId, string name, string expr, int bindRtfId = 0)
        {
            // Creates (id 0) or updates a computed attached field. A new or renamed field must not
            // clash, ignoring case, with any real field's name or alias or with any attached
            // field's name. On a clash it returns -1 with a formatted message and saves nothing.
            ESAttchFieldRepo arepo = new ESAttchFieldRepo();
            arepo.Connect(st);
            ESAttchField f = null;
            if (id == 0)
                f = new ESAttchField();
            else
            {
                f = arepo.GetOne(id);
                if (f == null)
                    EchoError(arepo);
            }
            // The table and its attached fields are loaded only when a new field needs its owner
            // and number, or when a rename needs the clash check.
            if (id == 0 || f.Name != name)
            {
                ESRtTableRepo trepo = new ESRtTableRepo();
                trepo.Connect(st);
                ESRtTable mtb = trepo.GetOne(rttId);
                arepo.GetAll(mtb);
                // 修改名称一定是修改表达式字段
                if (f.Name != name)
                {
                    bool hasFld = mtb.Fields.Exists(rf => String.Compare(rf.Name, name, StringComparison.CurrentCultureIgnoreCase) == 0 ||
                        String.Compare(rf.Alias, name, StringComparison.CurrentCultureIgnoreCase) == 0);
                    if (!hasFld) hasFld = mtb.AttchFields.Exists(rf => String.Compare(rf.Name, name, StringComparison.CurrentCultureIgnoreCase) == 0);
                    if (hasFld)
                    {
                        // 一个单据表内，附加字段跟实际字段存在同名的时候，需要特殊处理
                        return Api(-1, Util.FmtRes(Util.GetString(mRm, "R83646", "字段名 @ 在数据表 @ 上已定义成其他字段或者别名，请重新输入名称。"), new string[] { name, mtb.Name }));
                    }
                }
                if (id == 0)
                {
                    f.RtId = mtb.RtId;
                    f.RttId = mtb.Id;
                    // A new field is numbered after everything already on the table: with 10 real
                    // and 3 attached fields it gets No 14.
                    f.No = mtb.Fields.Count + mtb.AttchFields.Count + 1;
                    f.AttchType = CESEnum_AttchFldType.ComputeFld;
                }
            }
            f.Name = name;
            f.AttchExpr = expr;
            f.BindRtfId = bindRtfId;
            if (!arepo.Save(f))
                EchoError(arepo);
            return Api(f);
        }

        /// <summary>
        /// 保存附加链接字段
        /// </summary>
        /// <param name="id">附加字段ID</param>
        /// <param name="rttId">单据表设计ID</param>
        /// <param name="dt">数据表</param>
        /// <param name="conds">链接条件</param>
        /// <param name="flds">字段列表</param>
        /// <returns>应答包</returns>
        public ApiResult SaveAttchJoinFields(int id, int rttId, string dt, List<LinkCondParam> conds, List<AttchFldParam> flds)
        {
            // Saves a group of join attached fields that share one data table and one join
            // condition. Each posted item becomes a new ESAttchField carrying dt and the XML of
            // conds, and UpdateFlds receives the old group together with the new items.
            ESRtTableRepo trepo = new ESRtTableRepo();
            trepo.Connect(st);
            ESRtTable mtb = trepo.GetOne(rttId);

            var arepo = new ESAttchFieldRepo();
            arepo.Connect(st);
            arepo.GetAll(mtb);

            List<string> names = new List<string>();
            // names collects every name the posted items may not reuse. Real field names are
            // always included, and attached names are added below depending on whether an existing
            // entry is being edited.
            names.AddRange(mtb.Fields.Select(f => f.Name));

            ESAttchField it = mtb.AttchFields.FirstOrDefault(f => f.Id == id);
            // When an existing link entry is edited, the link fields sharing its table and join
            // condition go into udfs. For a new entry udfs stays empty.
            List<ESAttchField> udfs = new List<ESAttchField>(); // 删除的各项，修改则存储在Id里面
            List<ESAttchField> ufs = new List<ESAttchField>(); // 新增的各项，修改则不存储在此
            // 计算连接条件
            string joinCond = LinkCondParam.ToXml(conds);
            // When editing, names from the entry's own link group are left out so the group's
            // items can keep their names; for a new entry every attached name counts.
            if (it != null)
            {
                names.AddRange(mtb.AttchFields.Where(f => !IsSameLinkGroup(f, it)).Select(f => f.Name));
                udfs.AddRange(mtb.AttchFields.Where(f => IsSameLinkGroup(f, it)));
            }
            else
                names.AddRange(mtb.AttchFields.Select(f => f.Name));
            // 编辑更新项目
            foreach (var fp in flds)
            {
                // Only unbound items (BindRtfId 0) are checked, using List.Contains, which
                // compares case-sensitively. The first clash returns -1 before anything is saved.
                if (fp.BindRtfId == 0 && names.Contains(fp.Name))
                {
                    return Api(-1, Util.FmtRes(Util.GetString(mRm, "R83646", "字段名 @ 在数据表 @ 上已定义成其他字段或者别名，请重新输入名称。"), new string[] { fp.Name, mtb.Name }));
                }
                ufs.Add(new ESAttchField
                {
                    Dt = dt,
                    RtId = mtb.RtId,
                    RttId = rttId,
                    AttchType = CESEnum_AttchFldType.JoinFld,
                    JoinCond = joinCond,
                    Name = fp.Name,
                    AttchExpr = fp.Expr,
                    BindRtfId = fp.BindRtfId,
                });
            }
            // 更新顺序号
            int no = mtb.Fields.Count + mtb.AttchFields.Count;
            // Only unbound items whose name is not already in the old group get a new number,
            // continuing after the current count. With 10 real and 4 attached fields, a new
            // unbound item B gets No 15; an item named like an old group member keeps the default
            // No.
            foreach (var fp in ufs)
            {
                if (!udfs.Exists(f => String.Compare(f.Name, fp.Name) == 0) && fp.BindRtfId == 0)
                    fp.No = ++no;
            }
            if (!arepo.UpdateFlds(udfs, ufs))
                EchoError(arepo);

            return Api();
        }

        /// <summary>
        /// Two attached fields are in the same link group if they have the same Id, or if both are
        /// join fields with equal Dt and JoinCond. String.Equals is ordinal here and treats two
        /// nulls as equal.
        /// </summary>
        private static bool IsSameLinkGroup(ESAttchField f, ESAttchField it)
        {
            return f.Id == it.Id || (f.AttchType == CESEnum_AttchFldType.JoinFld && it.AttchType == CESEnum_AttchFldType.JoinFld &&
                String.Equals(f.Dt, it.Dt) && String.Equals(f.JoinCond, it.JoinCond));
        }
        #endregion

        #region 字段引用设置相关接口
        /// <summary>
        /// 返回表的引用统计
        /// </summary>
        /// <returns>应答包</returns>
        public ApiResult GetTableRef()
        {
            // Lists where the table design is referenced. It asks cESM.getRefInfo with the key
            // "tableId:DtId" and the flag true, and checks ErrNumber because the call returns no
            // status.
            int rttId = ConvertHelper.ToInt32(Request["RttId"]);
            ESRtTableRepo trepo = new ESRtTableRepo();
            trepo.Connect(thisConn.m_stateForEsCore3);
            ESRtTable mtb = trepo.GetOne(rttId);

            cESM jo = new cESM();
            jo.Connect(thisConn.m_stateForEsCore3);
            IESRecordset ds = jo.getRefInfo(mtb.Id + ":" + mtb.DtId, true);
            if (jo.ErrNumber != 0)
                EchoError(jo);

            List<object> refs = new List<object>();
            // The recordset is walked by row count, and MoveNext is required each time; without it
            // the first row would be read rowCount times. Missing columns come back as empty
            // strings.
            for (int i = 0; i < ds.rowCount; i ++)
            {
                refs.Add(new
                {
                    refTypeName = ds.get_fields("refTypeName", ""),
                    rtName = ds.get_fields("rtName", ""),
                    objName = ds.get_fields("objName", ""),
                    UserName = ds.get_fields("UserName", ""),
                });
                ds.MoveNext();
            }
            return Api(new { name = mtb.Name, refs = refs });
        }

        /// <summary>
        /// 返回表字段的引用统计
        /// </summary>
        /// <returns>应答包</returns>
        public ApiResult GetTableFldRef()
        {
            // The same as GetTableRef for one field, keyed by "fieldId:BaseFldId" and without the
            // true flag.
            int rtfId = ConvertHelper.ToInt32(Request["RtfId"]);
            int rttId = ConvertHelper.ToInt32(Request["RttId"]);
            ESRtTableRepo trepo = new ESRtTableRepo();
            trepo.Connect(thisConn.m_stateForEsCore3);
            ESRtTable mtb = trepo.GetOne(rttId);
            ESRtField f = mtb.Fields.FirstOrDefault(rf => rf.Id == rtfId);

            cESM jo = new cESM();
            jo.Connect(thisConn.m_stateForEsCore3);
            IESRecordset ds = jo.getRefInfo(f.Id + ":" + f.BaseFldId);
            if (jo.ErrNumber != 0)
                EchoError(jo);

            List<object> refs = new List<object>();
            for (int i = 0; i < ds.rowCount; i ++)
            {
                refs.Add(new
                {
                    refTypeName = ds.get_fields("refTypeName", ""),
                    rtName = ds.get_fields("rtName", ""),
                    objName = ds.get_fields("objName", ""),
                    UserName = ds.get_fields("UserName", ""),
                });
                ds.MoveNext();
            }
            return Api(new { name = f.Name, refs = refs });
        }
        #endregion

        #region 调整分组
        /// <summary>
        /// 返回分组列表
        /// </summary>
        /// <returns>应答包</returns>
        public ApiResult GetGrpList()
        {
            int rttId = ConvertHelper.ToInt32(Request["RttId"]);

            ESRtTableRepo repo = new ESRtTableRepo();
            repo.Connect(thisConn.m_stateForEsCore3);
            ESRtTable tb = repo.GetOne(rttId);
            // 输出时可以预先组装排序字段
            List<object> flds = new List<object>();
            // Each group field's sort fields are parsed from its GrpSortFlds XML only when it
            // isn't blank. Otherwise an empty list, not null, is sent.
            for (int i = 0; i < tb.GrpFields.Count; ++i)
            {
                ESRtField f = tb.GrpFields[i];
                List<SortFldParam> sortFlds = new List<SortFldParam>();
                if (!String.IsNullOrWhiteSpace(f.GrpSortFlds))
                    sortFlds.AddRange(SortFldParam.FromXml(f.GrpSortFlds));
                flds.Add(new
                {
                    id = f.Id,
                    name = f.Name,
                    sortFlds = sortFlds,
                });
            }

            return Api(new { name = tb.Name, flds = flds });
        }

        /// <summary>
        /// 保存分组列表
        /// </summary>
        /// <returns>应答包</returns>
        public ApiResult SaveGrpList()
        {
            int rttId = ConvertHelper.ToInt32(Request["RttId"]);
            // postGrp is a JSON list of group fields. Each becomes "Id:sortXml" and is appended to
            // grpInfo by f_appItemToList. An empty list passes "" to UpdateGrp.
            List<GrpFldParam> grps = ConvertHelper.ToJsonObj<List<GrpFldParam>>(Request["postGrp"]);
            string grpInfo = "";
            if (grps.Count > 0)
            {
                for (int i = 0; i < grps.Count; ++i)
                {
                    Pubfunc.f_appItemToList(String.Format("{0}:{1}", grps[i].Id, SortFldParam.ToXml(grps[i].GrpSortFlds)), ref grpInfo);
                }
            }

            ESRtTableRepo repo = new ESRtTableRepo();
            repo.Connect(thisConn.m_stateForEsCore3);
            ESRtTable tb = repo.GetOne(rttId);
            if (!repo.UpdateGrp(tb, grpInfo))
                EchoError(repo);

            CacheHelper.ClearTmpCache(tb.RtId, st, Cache, rttId);
            return Api();
        }
        #endregion

        #region 调整顺序
        /// <summary>
        /// 返回顺序列表
        /// </summary>
        /// <returns>应答包</returns>
        public ApiResult GetOrderList()
        {
            int rttId = ConvertHelper.ToInt32(Request["RttId"]);

            ESRtTableRepo repo = new ESRtTableRepo();
            repo.Connect(thisConn.m_stateForEsCore3);
            ESRtTable tb = repo.GetOne(rttId);
            // System fields for bill number and its parts, bill sequence number, entry id, ID and
            // SecId are left out of the order list. The rest are sorted by No.
            List<ESRtField> flds = tb.Fields.Where(f => !(f.SysType == CESEnum_SysField.BillNo ||
                f.SysType == CESEnum_SysField.BillNoPartA || f.SysType == CESEnum_SysField.BillNoPartB ||
                f.SysType == CESEnum_SysField.BillNoPartC || f.SysType == CESEnum_SysField.BillSeqNo ||
                f.SysType == CESEnum_SysField.EntryId || f.SysType == CESEnum_SysField.ID ||
                f.SysType == CESEnum_SysField.SecId)).OrderBy(f => f.No).ToList();

            ESTmpWordRepo wrepo = new ESTmpWordRepo();
            wrepo.Connect(st);
            // isWord is true only when a word template exists for the format's RtId; an empty RtId
            // skips the lookup and gives false.
            ESTmpWord wd = !String.IsNullOrEmpty(tb.RtId) ? wrepo.GetOne(tb.RtId, CESEnum_KeyName.esById) : null;
            return Api(new { name = tb.Name, fields = flds, ord = tb.SysFldOrd, isWord = wd!=null });
        }

        /// <summary>
        /// 保存顺序列表
        /// </summary>
        /// <returns>应答包</returns>
        public ApiResult SaveOrderList()
        {
            int rttId = ConvertHelper.ToInt32(Request["RttId"]);
            // 除去后面的逗号内容
            string ord = Request["postOrd"];
            // All trailing commas are removed, so "3,1,2,," becomes "3,1,2"; leading and inner
            // commas are kept.
            string afterOrd = ord.TrimEnd(new char[] { ',' });

            ESRtTableRepo repo = new ESRtTableRepo();
            repo.Connect(thisConn.m_stateForEsCore3);
            ESRtTable tb = repo.GetOne(rttId);
            if (!repo.UpdateOrd(tb, afterOrd))
                EchoError(repo);

            CacheHelper.ClearTmpCache(tb.RtId, st, Cache, rttId);
            return Api();
        }
        #endregion

        #region 表达式部分
        /// <summary>
        /// 获取系统变量
        /// </summary>
        /// <returns>应答包</returns>
        public ApiResult GetSysVar()
        {
            cExpressionWrapper jo = new cExpressionWrapper();
            string vName = null;
            string vComm = null;
            // Both strings are filled through ref arguments and returned as they are.
            jo.GetSysVar(ref vName, ref vComm, true);
            return Api(new { vName = vName, vComm = vComm });
        }
        #endregion

        #region 索引部分
        /// <summary>
        /// 保存单据格式索引信息
        /// </summary>
        /// <returns>应答包</returns>
        public ApiResult SaveTmpIndex()
        {
            // The description comes URL-encoded in IndexDescEncode. It is decoded and stored
            // before IndexSpec is built from it by Desc2Spec_, so the spec always matches the
            // saved description.
            string rtId = Request["RtId"];
            var repo = new cTmpRepo();
            repo.Connect(thisConn.m_stateForEsCore3);
            cTmp tp = repo.GetOne(rtId);
            tp.IndexType = ConvertHelper.ToInt32(Request["IndexType"]);
            tp.IndexDesc = HttpUtility.UrlDecode(Request["IndexDescEncode"]);
            tp.IndexSpec = Desc2Spec_(0, rtId, tp.IndexDesc, true);
            if (!repo.UpdateProp(ref tp, true, false, true, false))
                EchoError(repo);
            // This cache clear passes no rttId, unlike the table-level saves above.
            CacheHelper.ClearTmpCache(tp.RtId, st, Cache);
            return Api();
        }
        #endregion

        #region 连网字段设计
        /// <summary>
        /// 设置连网动态字段，如果连接所有都为空，则表示无连接关系
        /// </summary>
        /// <returns>应答包</returns>
        public ApiResult SetRtfLink()
        {
            // A blank postJson removes the field's link through RemoveLink. Otherwise the posted
            // field's LinkType, decoded OpCondSpecLinkRt and FldLinks replace the stored ones. The
            // cache is cleared and the field returned in both cases.
            string postJson = Request["postJson"];
            int rttId = ConvertHelper.ToInt32(Request["RttId"]);
            ESRtTableRepo repo = new ESRtTableRepo();
            repo.Connect(thisConn.m_stateForEsCore3);
            ESRtTable tb = repo.GetOne(rttId);
            int rtfId = ConvertHelper.ToInt32(Request["RtfId"]);
            ESRtField f = tb.Fields.FirstOrDefault(fld => fld.Id == rtfId);
            if (String.IsNullOrWhiteSpace(postJson))
            {
                // 解除连接
                var rrepo = new ESRtFieldRepo();
                rrepo.Connect(thisConn.m_stateForEsCore3);
                if (!rrepo.RemoveLink(ref f))
                    EchoError(rrepo);
            }
            else
            {
                // 保存连网动态字段
                ESRtField rtf = ConvertHelper.ToJsonObj<ESRtField>(postJson);
                foreach (var fl in rtf.FldLinks)
                {
                    // Each link's OpCond arrives URL-encoded and is decoded before saving, as is
                    // OpCondSpecLinkRt below.
                    fl.OpCond = HttpUtility.UrlDecode(fl.OpCond);
                }
                f.LinkType = rtf.LinkType;
                f.OpCondSpecLinkRt = HttpUtility.UrlDecode(rtf.OpCondSpecLinkRt);
                f.FldLinks.Clear();
                // The links are replaced as a whole, so links left out of the post are dropped.
                f.FldLinks.AddRange(rtf.FldLinks);

                var rrepo = new ESRtFieldRepo();
                rrepo.Connect(thisConn.m_stateForEsCore3);
                if (!rrepo.SaveLink(ref f))
                    EchoError(rrepo);
            }
            CacheHelper.ClearTmpCache(tb.RtId, st, Cache, rttId);
            return Api(f);
        }

        /// <summary>
        /// 获取连接单据设计中的字段
        /// </summary>
        /// <returns>应答包</returns>
        public ApiResult GetLinkRTFields()
        {
            string rtId = Request["RtId"];
            ESRtTableRepo repo = new ESRtTableRepo();
            repo.Connect(thisConn.m_stateForEsCore3);
            // The table designs of the format are listed by RtId, and the Id of the first one is
            // used. That table is then loaded again with GetOne, and its Fields are returned.
            ESRtTables rts = repo.GetAll(new CESType_FilterRtTable { RtId = rtId }, true, false, false, false);
            int rttId = rts.FirstOrDefault().Id;
            ESRtTableRepo trepo = new ESRtTableRepo();
            trepo.Connect(thisConn.m_stateForEsCore3);
            ESRtTable rt = trepo.GetOne(rttId);
            return Api(rt.Fields);
        }
        #endregion
    }
}
