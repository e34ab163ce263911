/*
 * Handles two groups of component requests: guiding maps (load, save, access rights, delete,
 * system variables, URL parameters) and data-dictionary tables (listing, references, indexes, and
 * backup data). Every action follows the same path: it creates a repository or model, connects it
 * with st, loads or changes records, reports repository failures through EchoError, and wraps the
 * result with Api. Guiding maps go through a round trip: GetGuidingMap turns the stored XML spec
 * into attribute dictionaries with browser-ready colours, top-left positions and dynamic image
 * paths, and SaveGuidingMap reverses the image path and stores MapParam.ToXml as the new spec. The
 * private static projections at the end turn standard objects into anonymous records for JSON.
 */
using CLDBCommon;
using EsWeb.Models;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Xml;



namespace EsWeb.Controllers
{
    /// <summary>
    /// 组态部件
    /// </summary>
    public partial class ComponentController : ModuleController
    {
        #region 引导图相关处理方法

        /// <summary>
        /// 获取引导图，此方法EveryOne认证角色可用
        /// </summary>
        [Auth("EveryOne")]
        public ApiResult GetGuidingMap(int id)
        {
            // The repository has to be connected with st before GetOne or any other call is made
            // on it.
            cESMapRepo rep = new cESMapRepo();
            rep.Connect(st);
            // An id of 0 means a new map, so an empty cESMap is used and nothing is read from the
            // database.
            var map = id != 0 ? rep.GetOne(id) : new cESMap();
            if (map == null) EchoError(rep);

            // The designer list is loaded in every case, but it reaches the response only on the
            // branch where the caller may save.
            var designers = _GetAllDesigners();

            if (!string.IsNullOrEmpty(map.BGImg))
            {
                // The stored image path is turned into a dynamic path here; SaveGuidingMap
                // reverses this with Util.DeDynamicImgPath.
                map.BGImg = Util.DynamicImgPath(map.BGImg);
            }

            #region 动态替换图片地址

            // bgImgLayout is sent as the number of the enum in string form, and nodes and lines
            // stay empty when the map has no spec.
            var res = new { bgColor = map.BGColor, bgImg = map.BGImg, bgImgLayout = ((int)map.BGImgLayout).ToString(), nodes = new List<Dictionary<string, string>>(), lines = new List<Dictionary<string, string>>() };
            if (!string.IsNullOrEmpty(map.MapSpec))
            {
                XmlDocument doc = new XmlDocument();
                doc.LoadXml(map.MapSpec);

                // Every shape element, at any depth, becomes a dictionary of its attribute names
                // and values, so the client receives whatever attributes the spec holds.
                var shapeList = doc.SelectNodes("//shape").Cast<XmlNode>().Select((e) =>
                {
                    var item = new Dictionary<string, string>();
                    foreach (XmlAttribute a in e.Attributes) item.Add(a.Name, a.Value);
                    return item;
                }).ToList();

                var lineList = doc.SelectNodes("//line").Cast<XmlNode>().Select((e) =>
                {
                    var item = new Dictionary<string, string>();
                    foreach (XmlAttribute a in e.Attributes) item.Add(a.Name, a.Value);
                    return item;
                }).ToList();

                // Each shape's dictionary is completed in place: missing style keys get defaults,
                // colours are rewritten as hex strings, and x/y are moved from the centre to the
                // top-left corner.
                foreach (var item in shapeList)
                {
                    if (!string.IsNullOrEmpty(item["imgPath"]))
                    {
                        item["imgPath"] = Util.DynamicImgPath(item["imgPath"]);
                    }

                    // A missing textAlign or font defaults to "1", so the int.Parse of textAlign
                    // below always has a value.
                    if (!item.ContainsKey("textAlign")) item.Add("textAlign", "1");
                    if (!item.ContainsKey("font")) item.Add("font", "1");
                    // A colour is stored as a decimal integer, and 0 means no colour. Otherwise it
                    // is printed in hex and its first two hex digits are dropped; for example "-1"
                    // becomes "ffffffff", then "ffffff", then "#ffffff".
                    if (!item.ContainsKey("color")) item.Add("color", "");
                    else if (item["color"] == "0") item["color"] = "";
                    else item["color"] = string.Format("#{0}", Convert.ToString(Convert.ToInt32(item["color"]), 16).Substring(2));

                    // The background colour goes through the same conversion as color: a missing
                    // value or 0 gives an empty string, otherwise hex without the first two
                    // digits.
                    if (!item.ContainsKey("bgcolor")) item.Add("bgcolor", "");
                    else if (item["bgcolor"] == "0") item["bgcolor"] = "";
                    else item["bgcolor"] = string.Format("#{0}", Convert.ToString(Convert.ToInt32(item["bgcolor"]), 16).Substring(2));

                    // The spec stores a shape's centre. For example, x=100 and w=40 give a left
                    // edge of 100 - 40/2 = 80, and y is handled the same way with h.
                    var x = Util.ParseDftDouble(item["x"]);
                    var y = Util.ParseDftDouble(item["y"]);
                    var w = Util.ParseDftDouble(item["w"]);
                    var h = Util.ParseDftDouble(item["h"]);
                    item["x"] = Util.DftDoubleString(x - w / 2);
                    item["y"] = Util.DftDoubleString(y - h / 2);

                    // The text alignment from the spec is copied onto the matching node of the
                    // map, so the nodes projection below reports the same alignment the shape
                    // shows.
                    if (map.Nodes.ContainsKey(item["key"]))
                    {
                        var node = map.Nodes.Item(item["key"]);
                        if (node != null)
                        {
                            node.TextAlign = (CESEnum_TextAlign)int.Parse(item["textAlign"]);
                        }
                    }
                }

                // A line colour that is missing, 0, or not numeric becomes an empty string. Any
                // other value goes through the same hex conversion as the shape colours.
                foreach (var item in lineList)
                {
                    if (!item.ContainsKey("lColor")) item.Add("lColor", "");
                    else if (item["lColor"] == "0" || !Pubfunc.IsNumeric(item["lColor"])) item["lColor"] = "";
                    else item["lColor"] = string.Format("#{0}", Convert.ToString(Convert.ToInt32(item["lColor"]), 16).Substring(2));
                }

                res.nodes.AddRange(shapeList);
                res.lines.AddRange(lineList);
            }
            #endregion
            // The base response holds the map identity, its nodes projected through MapNodeParam,
            // and the display data built above. The branches below add access data to it.
            var data = new
            {
                mapName = map.MapName,
                mapId = map.MapId,
                nodes = map.Nodes.Select((n) => MapNodeParam.FromESMapNode(n)),
                res
            };


            //判断是否有保存权限
            bool hasAuth = (id == 0);     //如果是新建的引导图数据，直接允许保存
            //当前用户在设计者列表中，允许保存；
            if (map.BaseObj.DesignAcl.Exists((a) => a.DesignerId == st.loginInfo.userId)) hasAuth = true;

            //不允许保存的引导图，不返回角色授权信息；
            if (!hasAuth && !st.loginInfo.isAuthAdmin) return Api(data);
            // Each ACL entry is sent as its AuthBy kind plus its RoleId.
            var auths = map.BaseObj.Acl.AsEnumerable().Select((u) => new { act = u.AuthBy, id = u.RoleId });
            // An authority administrator who is not a designer gets the ACL but not the designer
            // list. A new map, or a designer of this map, gets the full response.
            if (!hasAuth)
                return Api(Util.Mixin(data, new { auths }));

            //返回设计者列表
            var designerList = designers.Select((d) => new
            {
                did = d.Id,
                desname = (!string.IsNullOrEmpty(d.Name)) ? d.Name + " (" + d.Id + ")" : "",
                dgn = map.BaseObj.DesignAcl.Exists((a) => a.DesignerId == d.Id)
            });

            // desname shows "name (id)" and is empty when the designer has no name. dgn marks
            // whether that designer is already in the map's DesignAcl.
            return Api(Util.Mixin(data, new { auths, designers = designerList }));
        }

        /// <summary>
        /// 保存图属性授权
        /// </summary>
        [Auth("AuthAdmin")]
        public ApiResult SaveGuidingMapAuth(int id, List<AuthParam> auths)
        {
            // The whole ACL of an existing map is replaced. Only callers with the AuthAdmin role
            // reach this action.
            var rep = new cESMapRepo();
            rep.Connect(st);
            var map = rep.GetOne(id);
            if (map == null) EchoError(rep);

            // The ACL is cleared first, so the saved ACL holds exactly the submitted entries and
            // nothing left over from before.
            map.BaseObj.Acl.Clear();
            foreach (AuthParam param in auths)
            {
                // AuthBy 0 fills the role fields and AuthBy 1 fills the user fields. Any other
                // AuthBy value leaves both ids at 0 and both names empty.
                map.BaseObj.Acl.Add(new cBOAci()
                {
                    AuthBy = param.AuthBy,
                    RoleId = param.AuthBy == 0 ? param.Id : 0,
                    RoleName = param.AuthBy == 0 ? param.Name : "",
                    UserId = param.AuthBy == 1 ? param.Id : 0,
                    UserName = param.AuthBy == 1 ? param.Name : "",
                });
            }
            // UpdAcl writes only the ACL of BaseObj, not the map spec or its nodes.
            if (!rep.UpdAcl(ref map.BaseObj)) EchoError(rep);

            return Api();
        }

        /// <summary>
        /// 保存引导图信息，含引导图描述，节点信息
        /// </summary>
        public ApiResult SaveGuidingMap(int id, string name,
            List<MapNodeParam> nodes, MapParam map,
            List<AuthParam> auths, List<DgnAuthParam> designers
            )
        {
            // Saves a new map when id is 0 and updates an existing one otherwise. Only an existing
            // map is checked for design rights.
            cESMapRepo rep = new cESMapRepo();
            rep.Connect(st);
            // GetOne is called here with false as its second argument, unlike the single-argument
            // call in GetGuidingMap.
            cESMap obj = (id != 0) ? rep.GetOne(id, false) : new cESMap();
            if (obj == null) EchoError(rep);
            // An existing map may be saved only by an authority administrator or one of its
            // designers; otherwise error code -3 is reported.
            if (id != 0 && !HasDgnAuth(obj.BaseObj)) EchoError(-3, "");

            // The whole layout is serialized from the submitted MapParam, replacing the stored
            // spec that GetGuidingMap parses.
            obj.MapSpec = map.ToXml();

            // Nodes are replaced, not merged. A null nodes list leaves the map with no nodes.
            obj.Nodes.Clear();
            if (nodes != null)
            {
                foreach (MapNodeParam item in nodes)
                {
                    obj.Nodes.Add(item.ToESMapNode());
                }
            }

            var userList = _GetAllDesigners();

            obj.MapName = name;

            obj.BGColor = map.BgColor;
            // The dynamic image path the client received is turned back into its stored form, and
            // an empty value clears the background image.
            obj.BGImg = !string.IsNullOrEmpty(map.BgImg) ? Util.DeDynamicImgPath(map.BgImg) : "";
            // An empty layout defaults to Fill. Any other value must parse as an int and is cast
            // to CESEnum_BGImgLayout.
            if (string.IsNullOrEmpty(map.BgImgLayout)) obj.BGImgLayout = CESEnum_BGImgLayout.Fill;
            else obj.BGImgLayout = (CESEnum_BGImgLayout)int.Parse(map.BgImgLayout);

            // The base object takes the map name and unknown object and operation types.
            obj.BaseObj.Name = name;
            obj.BaseObj.ObjType = CESEnum_objType.objUnknown;
            obj.BaseObj.OpType = CESEnum_opType.opUnknown;

            // The ACL is rebuilt with the same role/user rule as SaveGuidingMapAuth.
            obj.BaseObj.Acl.Clear();
            foreach (AuthParam param in auths)
            {
                obj.BaseObj.Acl.Add(new cBOAci()
                {
                    AuthBy = param.AuthBy,
                    RoleId = param.AuthBy == 0 ? param.Id : 0,
                    RoleName = param.AuthBy == 0 ? param.Name : "",
                    UserId = param.AuthBy == 1 ? param.Id : 0,
                    UserName = param.AuthBy == 1 ? param.Name : "",
                });
            }

            // Only designers with Dgn set are stored, so unchecking a designer on the client
            // removes that designer.
            obj.BaseObj.DesignAcl.Clear();
            foreach (var param in designers)
            {
                if (param.Dgn)
                {
                    obj.BaseObj.DesignAcl.Add(new cBODesignAci()
                    {
                        DesignerId = param.DesignerId,
                        DesignerName = param.DesignerName,
                        Dgn = true
                    });
                }
            }

            // MapId decides between Add and Update, so a new cESMap must have MapId 0 to be
            // inserted.
            if (obj.MapId == 0)
            {
                if (!rep.Add(ref obj)) EchoError(rep);
            }
            else
            {
                if (!rep.Update(ref obj)) EchoError(rep);
            }

            // The submitted MapParam is echoed back as the response.
            return Api(map);
        }

        /// <summary>Whether the user may design obj: an authority administrator, or one of its designers.</summary>
        private bool HasDgnAuth(cBO obj)
        {
            return st.loginInfo.isAuthAdmin || obj.DesignAcl.Exists((a) => a.DesignerId == st.loginInfo.userId);
        }

        /// <summary>
        /// 删除引导图
        /// </summary>
        public ApiResult DeleteGuidingMap(int id)
        {
            // The map is loaded first so its design ACL can be checked before it is deleted.
            cESMapRepo rep = new cESMapRepo();
            rep.Connect(st);
            var map = rep.GetOne(id);
            if (map == null) EchoError(rep);

            if (!HasDgnAuth(map.BaseObj)) EchoError(-3, "");

            if (!rep.Delete(id)) EchoError(rep);
            return Api();
        }

        /// <summary>
        /// 获取系统变量列表，包括标准函数与引导图专用函数
        /// </summary>
        public ApiResult GetSysVarList()
        {
            cExpressionWrapper exp = new cExpressionWrapper();
            string stdFuncs = "";
            string commonFuncs = "";
            // GetSysVar fills both strings through ref parameters.
            exp.GetSysVar(ref stdFuncs, ref commonFuncs, false);

            // The crypt function names are a fixed list and are not read from the expression
            // wrapper.
            string cryptFuncs = "MD5(),BASE64()";
            return Api(new { std = stdFuncs, common = commonFuncs, crypt = cryptFuncs });
        }

        /// <summary>
        /// 生成url
        /// </summary>
        public ApiResult MakeMapUrlParam(string param)
        {
            cESMapRepo rep = new cESMapRepo();
            rep.Connect(st);

            string url = "";
            // The repository builds the URL from param into url, which stays empty if MakeParam
            // fails.
            if (!rep.MakeParam(param, ref url)) EchoError(rep);

            return Api(url);
        }
        #endregion

        #region 数据字典
        /// <summary>
        /// 根据类型获取数据表
        /// type：(1)用户表;(2)用户视图;(3)用户实体表
        /// </summary>
        public ApiResult GetDbTable(int type)
        {
            // Type 1 reads a record set directly; types 2 and 3 go through the filtered table
            // list.
            var rep = new ESDBTableRepo();
            rep.Connect(st);
            var list = new List<object>();
            if (type == 1)
            {
                var recs = rep.GetUserDBTableInfo(false);
                // The record set is read as a cursor: each row is copied, then MoveNext is called
                // until eof, and Close runs after the loop.
                while (!recs.eof)
                {
                    list.Add(new
                    {
                        id = recs.get_fieldsInt("DtId"),
                        name = recs.get_fieldsText("DtName"),
                        cre = recs.get_fieldsDate("CreDate"),
                        rt = recs.get_fieldsText("MapByRtNames"),
                        sz = recs.get_fieldsDouble("UsedMB")
                    });
                    recs.MoveNext();
                }
                recs.Close();
            }
            else
            {
                // Only created tables are listed, and views are left out unless type is 3. Entries
                // from this branch have no sz size field.
                var tabs = rep.GetAll(new CESType_FilterTable { createdOnly = true, noView = (type != 3), tableType = type });
                foreach (var tab in tabs)
                    list.Add(new { id = tab.Id, name = tab.Name, cre = tab.CreTime, rt = tab.MapByRtNames });
            }
            return Api(new { list });
        }

        /// <summary>
        /// 获取数据表与资源表、实体表的引用关系
        /// </summary>
        public ApiResult GetDtRef(int id)
        {
            cESM esm = new cESM();
            esm.Connect(st);
            DataTable dt = null;
            // The reference key is "0:" followed by the table id. The record set is converted
            // inside the using block, so it is disposed once the DataTable exists.
            using (var recs = esm.getRefInfo("0:" + id, true))
            {
                dt = Util.ToDataTable(recs);
            }
            return Api(dt);
        }

        /// <summary>
        /// 获取数据表的所有索引及索引字段，普通字段
        /// </summary>
        public ApiResult GetDtIndex(int id)
        {
            var rep = new ESDBIndexRepo();
            rep.Connect(st);
            var list = rep.GetAll(id);

            // Each index is sent with its flags and its fields as id/order pairs in their stored
            // order.
            var idxes = list.Select(t => new
            {
                id = t.Id,
                name = t.Name,
                unique = t.IsUnique,
                clustered = t.IsClustered,
                flds = t.IdxFlds.Select(f => new { fdid = f.FldId, order = f.OrderBy })
            });

            var dbFieldRep = new ESDBFieldRepo();
            dbFieldRep.Connect(st);
            var fields = dbFieldRep.GetAllSimple(id);
            // Virtual fields are left out, so only real columns are offered for indexes.
            var fieldList = fields.Where(f => !f.IsVirtual).Select(f => new { id = f.Id, name = f.Name });

            return Api(new { idxes, fields = fieldList });
        }

        /// <summary>
        /// 保存数据表队所有索引及索引字段
        /// </summary>
        /// <param name="id">数据表ID</param>
        /// <param name="list">索引模型数据</param>
        /// <returns></returns>
        public ApiResult SaveDtIndex(int id, List<DBIndexModel> list)
        {
            #region 保存索引
            var rep = new ESDBIndexRepo();
            rep.Connect(st);
            // The stored indexes are matched against the submitted list: missing ones are marked
            // for deletion, new ones are added, and changed ones are rewritten. Everything is then
            // passed to rep.Save in one call.
            var idxes = rep.GetAll(id);

            var repTable = new ESDBTableRepo();
            repTable.Connect(st);

            // The table is loaded so that new indexes get its name and index fields get their
            // column names.
            var tableItem = repTable.GetOne(id, true);
            // A null list is treated as empty, so every stored index is marked for deletion.
            if (list == null) list = new List<DBIndexModel>();

            //将删除部分的数据索引模型放入到list中
            var deletedIndexs = idxes.Where((i) => { return !list.Exists(c => c.Id == i.Id); });
            // Stored indexes whose Id is not in the submitted list get IsDelete and are added to
            // idxes.
            foreach (var didx in deletedIndexs) { didx.IsDelete = true; idxes.Add(didx); }

            //逐一处理索引（添加、更改）
            ESDBIndex newIdx = null;
            foreach (var fastIdx in list)
            {
                // A submitted Id of 0 means a new index, marked IsChange so it is built and saved.
                if (fastIdx.Id == 0)
                {
                    newIdx = new ESDBIndex();
                    newIdx.DtId = id;
                    newIdx.DtName = tableItem.Name;
                    newIdx.IsIndex = true;
                    newIdx.IsChange = true;
                    newIdx.Name = fastIdx.Name;
                    newIdx.IsClustered = fastIdx.IsClustered;
                    newIdx.IsUnique = fastIdx.IsUnique;
                    idxes.Add(newIdx);
                }
                else
                {
                    // For an existing index, a change in name, clustered or unique flag sets
                    // IsChange.
                    newIdx = idxes.ItemById(fastIdx.Id);
                    if (newIdx.Name != fastIdx.Name || newIdx.IsClustered != fastIdx.IsClustered || newIdx.IsUnique != fastIdx.IsUnique)
                    {
                        newIdx.Name = fastIdx.Name;
                        newIdx.IsClustered = fastIdx.IsClustered;
                        newIdx.IsUnique = fastIdx.IsUnique;
                        newIdx.IsChange = true;
                    }
                    // The field lists are compared as ordered "FldId-OrderBy" keys, for example
                    // "5-0,7-1" against "5-0". A different order, field or direction counts as a
                    // change.
                    string keyIdx1 = string.Join(",", newIdx.IdxFlds.Select(f => string.Format("{0}-{1}", f.FldId, (int)f.OrderBy)));
                    string keyIdx2 = string.Join(",", fastIdx.IdxFlds.Select(f => string.Format("{0}-{1}", f.FldId, (int)f.OrderBy)));
                    
                    newIdx.IsChange = newIdx.IsChange || (keyIdx1 != keyIdx2);
                }

                // Only changed indexes have their field list rebuilt; unchanged ones keep their
                // stored fields.
                if (newIdx.IsChange)
                {
                    newIdx.IdxFlds.Clear();
                    int seq = 0;
                    foreach (var fastFld in fastIdx.IdxFlds)
                    {
                        // FldNo runs from 1 in the submitted order. FldName is looked up in the
                        // table's fields and is null when no field matches.
                        newIdx.IdxFlds.Add(new CESType_IdxFld()
                        {
                            FldId = fastFld.FldId,
                            FldName = tableItem.Fields.Where(f => f.Id == fastFld.FldId).Select(f => f.Name).FirstOrDefault(),
                            OrderBy = fastFld.OrderBy,
                            FldNo = ++seq
                        });
                    }
                }
            }

            if (!rep.Save(ref idxes)) EchoError(rep);
            #endregion

            return Api();
        }
    
        /// <summary>
        /// 获取数据背景数据
        /// </summary>
        public ApiResult GetBakData(int dtId, int page = 1, int size = 0, string sort = "", int order = 0)
        {
            var repDt = new ESDBTableRepo();
            repDt.Connect(st);
            var dt = repDt.GetOne(dtId, true);

            //获取数据表背景数据
            var mdl = new cGetData();
            mdl.Connect(st);
            int count = 0;
            // A size of 0 means the default page size of 50. GetDataBak fills count with the total
            // number of rows through its ref parameter.
            if (size == 0) size = 50;
            var recs = mdl.GetDataBak(dt, ref count, size, page, sort, (CESEnum_OrdType)order);

            var data = Util.ToDataTable(recs);
            // The record set is closed only after it has been converted, and only when it is not
            // null.
            if (recs != null) recs.Close();

            var result = Util.MakeDataPage(data, page, size, count);
            // The paged result gets the backup table's display name, which is the table name with
            // "_bak" added.
            return Api(Util.Mixin(result, new { dtname = dt.Name + "_bak" }));
        }

        /// <summary>
        /// 删除数据背景数据：支持多选一起删除
        /// </summary>
        public ApiResult DelBakData(int dtId, List<Dictionary<string, string>> list)
        {
            var repDt = new ESDBTableRepo();
            repDt.Connect(st);
            var dt = repDt.GetOne(dtId, true);
            // DelBakData is called once for each dictionary in list, and a failure is reported
            // through EchoError.
            foreach (var rec in list)
            {
                if (!repDt.DelBakData(dt, rec)) EchoError(repDt);
            }
            return Api(new { });
        }

        /// <summary>
        /// 按条件删除数据背景数据
        /// </summary>
        public ApiResult DelBakDataByDate(int dtId, int type, int num, string date)
        {
            // The cutoff is found from type: 0 goes back num days from now, 1 goes back num
            // months, 2 parses date, and any other type is rejected. For example, type 0 with num
            // 7 gives now minus seven days.
            DateTime d = DateTime.Now;
            
            if(type == 2)
            {
                // A date that cannot be parsed returns code -1 with the R84054 resource message.
                if (!DateTime.TryParse(date, out d)) return Api(-1, mRm.GetString("R84054"));
            }
            else if(type == 0)
            {
                d = d.AddDays(-num);
            }
            else if(type == 1)
            {
                d = d.AddMonths(-num);
            }
            else
            {
                return Api(-1, mRm.GetString("R84054"));
            }
            
            var repDt = new ESDBTableRepo();
            repDt.Connect(st);
            var dt = repDt.GetOne(dtId, true);

            // The overload with a DateTime deletes backup data by the computed cutoff.
            repDt.DelBakData(dt, d);
            return Api();
        }

        /// <summary>
        /// 清空数据背景数据
        /// </summary>
        public ApiResult ClrBakData(int dtId)
        {
            var repDt = new ESDBTableRepo();
            repDt.Connect(st);
            var dt = repDt.GetOne(dtId, true);
            // The overload with only the table clears that table's backup data.
            repDt.DelBakData(dt);
            return Api();
        }
        #endregion
    
        #region 封装记录对象方法
        /// <summary>
        ///  对StdBase对象进行的公共属性的封装
        /// </summary>
        #region  Static StdBaseObj Variable(s)
        private static Func<StdBase, object> StdBaseObj = (t) => new
        {
            id = t.Id,
            name = t.Name,
            type = t.StdType,
            builtIn = t.BuiltIn,
            builtInId = t.BuiltInId,
            classFullName = t.ClassFullName,
            classId = t.ClassId,
            createdBy = t.CreUName,
            updatedBy = t.UpdUName,
            updateTime = t.UpdTime,
            dtname = t.DtName
        };
        #endregion
        #region  Static ESStdAutoId Variable(s)

        /// <summary>
        /// The type is fixed to stdAutoId and builtIn to false, whatever the object holds. Reuse
        /// keeps its capital R in the output.
        /// </summary>
        private static Func<ESStdAutoId, object> ESStdAutoId = (t) => new
        {
            id = t.Id,
            name = t.Name,
            type = CESEnum_StdType.stdAutoId,
            builtIn = false,
            pattern = t.Pattern,
            Reuse = t.Reuse,
            classFullName = t.ClassFullName,
            classId = t.ClassId,
            createdBy = t.CreUName,
            updatedBy = t.UpdUName,
            updateTime = t.UpdTime
        };
        #endregion
        #region  Static ESStdDropdown Variable(s)

        /// <summary>
        /// The type is fixed to stdDropdown. BuiltIn is projected under its own property name, so
        /// this record has BuiltIn with a capital B, unlike the other projections.
        /// </summary>
        private static Func<ESStdDropdown, object> ESStdDropdown = (t) => new
        {
            id = t.Id,
            name = t.Name,
            type = CESEnum_StdType.stdDropdown,
            t.BuiltIn,
            dtname = t.DtName,
            classFullName = t.ClassFullName,
            classId = t.ClassId,
            createdBy = t.CreUName,
            updatedBy = t.UpdUName,
            updateTime = t.UpdTime
        };
        #endregion
        #region  Static ESStdTree Variable(s)

        /// <summary>
        /// Tree records take their type from t.StdType and carry dtname, just like StdBaseObj but
        /// without builtInId.
        /// </summary>
        private static Func<ESStdTree, object> ESStdTree = (t) => new
        {
            id = t.Id,
            name = t.Name,
            builtIn = t.BuiltIn,
            type = t.StdType,
            dtname = t.DtName,
            classFullName = t.ClassFullName,
            classId = t.ClassId,
            createdBy = t.CreUName,
            updatedBy = t.UpdUName,
            updateTime = t.UpdTime
        };
        #endregion
        #region  Static ESStdList Variable(s)

        /// <summary>
        /// List records use the same shape as the tree projection, taking their type from
        /// t.StdType.
        /// </summary>
        private static Func<ESStdList, object> ESStdList = (t) => new
        {
            id = t.Id,
            name = t.Name,
            builtIn = t.BuiltIn,
            type = t.StdType,
            dtname = t.DtName,
            classFullName = t.ClassFullName,
            classId = t.ClassId,
            createdBy = t.CreUName,
            updatedBy = t.UpdUName,
            updateTime = t.UpdTime
        };
        #endregion
        #endregion
    }
}
