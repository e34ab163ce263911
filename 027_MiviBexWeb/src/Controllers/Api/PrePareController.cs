/*
 * Serves the HTTP API behind a BI table designer. It covers syncing with an external data system,
 * the class-tree navigation menu and per-user design and analysis flags. It also creates, copies,
 * saves and deletes BI tables, and edits the diagram of related tables (nodes, groups and
 * relations) together with the table's field list and formulas. Each action reads its parameters
 * through GetRequest, loads the table through ES_BITableBLL.Get, writes changes through the
 * matching BLL class and wraps the reply with ConvertHelper.ToResMsg. Many edits are followed by
 * ES_BITableBLL.GenSQLTxt, which returns the table's view SQL and reports problems through its ref
 * errMsg string; some actions use that message to undo the change they just wrote. Diagram
 * elements arrive as strings such as "nodeId_9" or "groupId_4", whose prefix is stripped before
 * conversion, and where an action deletes related rows itself it removes children before parents.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Net.Http;
using System.Web;
using System.Web.Http;
using Newtonsoft.Json;
using MiviBex.BLL;
using MiviBex.Common;
using MiviBex.Model;
using System.Web.Http.ModelBinding;

namespace MiviBex.Web.Controllers.Api
{
    /// <summary>
    /// Actions return their result as a message built by ConvertHelper.ToResMsg, either a plain
    /// boolean, a RetInfo carrying an error code and text, or a RetModel wrapping a payload object.
    /// Ownership checks compare the current user with the table's CreateUserId, and a user holding
    /// a role whose RoleId is 2 (the code calls this isAdmin) passes in place of the creator.
    /// </summary>
    [Area("api")]
    public class PrePareController : BaseApiController
    {
        /// <summary>
        /// 与外部数据系统同步
        /// </summary>
        /// <param />
        /// <returns>
        /// 返回结果：成功
        /// </returns>
        [HttpPost]
        public object Sync()
        {
            //获取参数
            var req = GetRequest();

            //判断用户是否登陆
            if (BaseInfo.UserModel == null || BaseInfo.UID < 1)
            {
                // A request with no user model or a UID below 1 counts as not logged in: the base
                // info is logged and a localized err_other message is returned before any admin
                // check runs.
                LogHelper.Info(BaseInfo);
                return ConvertHelper.ToResMsg(new RetInfo(ErrCode.err_other, LangHelper.GetString("R65561")));
            }

            // The admin test here is ES_DtDesignAclBLL.IsAdmin, not the RoleId 2 check used by the
            // other actions, so the two rules can differ for the same user.
            if (!ES_DtDesignAclBLL.IsAdmin(BaseInfo.UserModel))
            {
                return ConvertHelper.ToResMsg(new RetInfo(ErrCode.err_not_admin, EnumExtensions.GetDescription(ErrCode.err_not_admin)));
            }

            // The sync runs under the current user model, and the endpoint answers true once the
            // call returns without throwing.
            ES_BITableBLL.Sync(BaseInfo.UserModel);
            return ConvertHelper.ToResMsg(true);
        }

        /// <summary>
        /// 获取导航菜单
        /// </summary>
        /// <param />
        /// <returns>
        /// 返回结果：导航菜单列表数据
        /// </returns>
        public HttpResponseMessage GetNavMenu()
        {
            //获取参数
            var req = GetRequest();
            // A classId of 0 asks for the top level of the menu; any other value asks for the
            // children of that class.
            var classId = ConvertHelper.ToInt32(req["classId"]);

            // lc is the full working set of menu nodes. The synthetic nodes below are added to it
            // so that the breadcrumb lookup further down can find them as well as real template
            // classes.
            var lc = ES_TmpClassBLL.GetList();

            #region 添加临时的菜单节点

            // Synthetic root entries use their ClassId as OrdNum. With data sources numbered
            // 2000000 + DsId, the sort by OrdNum puts them between these two roots. For example,
            // DsId 3 gives 2000003, which falls between 1000000 and 5000000.
            lc.Add(new ES_TmpClassModel()
            {
                ClassId = 1000000,
                ClassName = LangHelper.GetString("R65573"),
                SuperId = 0,
                OrdNum = 1000000
            });

            lc.Add(new ES_TmpClassModel()
            {
                ClassId = 5000000,
                ClassName = LangHelper.GetString("R65784", "系统数据表"),
                SuperId = 0,
                OrdNum = 5000000
            });

            #endregion

            var list = new List<ES_TmpClassModel>();
            // Only the nodes directly under the requested level are returned; deeper descendants
            // are not included.
            if (classId == 0)
            {
                list = lc.Where(o => o.SuperId == 0).ToList();
            }
            else
            {
                list = lc.Where(o => o.SuperId == classId).ToList();
            }

            #region 添加数据源

            //获取数据源列表
            var dsList = ES_DataSourceBLL.GetList();
            // Every data source becomes a pseudo class with SuperId 0. It is always added to lc,
            // and it is added to the returned list only when the top level was requested.
            foreach (var ds in dsList)
            {
                var dsModel = new ES_TmpClassModel()
                {
                    ClassId = 2000000 + ds.DsId,
                    ClassName = ds.DsName,
                    SuperId = 0,
                    OrdNum = 2000000 + ds.DsId
                };
                // Keeping the data-source node in lc lets a later request with classId = 2000000 +
                // DsId resolve it as the current class and put it in the breadcrumb.
                lc.Add(dsModel);
                if (classId == 0)
                    list.Add(dsModel);
            }

            #endregion

            //添加原classId下面的表格列表
            var tableList = ES_BITableBLL.GetList().Where(o => o.ClassId == classId).OrderBy(o => o.TableId).ToList();

            //过滤表格列表
            tableList = ES_BITableBLL.GetAnalysisTableList(tableList, BaseInfo.UserModel);

            //添加classId下面的分类
            list = list.OrderBy(o => o.OrdNum).ToList();

            //联动选择
            var superId = -1;
            // The breadcrumb is built by walking up the parent chain and pushing each class.
            // Because a Stack enumerates last-pushed first, the serialized path runs from the
            // topmost ancestor down to the current class.
            var classPathList = new Stack<ES_TmpClassModel>();
            // For the top level, superId stays -1 and the path stays empty. An unknown classId
            // gives superId 0 and an empty path.
            if (classId > 0)
            {
                var currClass = lc.FirstOrDefault(o => o.ClassId == classId);
                superId = currClass == null ? 0 : currClass.SuperId;
                // The first class comes from lc, so a synthetic node can start the path; its
                // ancestors are then fetched one by one through ES_TmpClassBLL.Get by SuperId
                // until Get returns null. Example: class 12 under class 4 under the root pushes 12
                // and then 4, and serializes as [4, 12].
                while (currClass != null)
                {
                    classPathList.Push(currClass);
                    currClass = ES_TmpClassBLL.Get(new ES_TmpClassModel { ClassId = currClass.SuperId });
                }
            }

            // The anonymous object's property names (superId, list, tableList, classPathList) are
            // the keys the client receives.
            var retMsg = new RetModel<dynamic>(new
            {
                superId,
                list,
                tableList,
                classPathList
            });
            return ConvertHelper.ToResMsg(retMsg);
        }

        /// <summary>
        /// 表格数据分析权限设置
        /// </summary>
        /// <param />
        /// <returns>
        /// 返回结果：成功
        /// </returns>
        [HttpPost]
        public HttpResponseMessage OpAcl()
        {
            //获取参数
            var req = GetRequest();
            var tableId = ConvertHelper.ToInt32(req["tableId"]);

            //获取BI表格信息
            var tableInfo = ES_BITableBLL.Get(new ES_BITableModel { TableId = tableId });
            // The error text is "BI " followed by two localized strings joined without a space.
            if (tableInfo == null)
            {
                return ConvertHelper.ToResMsg(new RetInfo(ErrCode.err_other, "BI " + LangHelper.GetString("R65060") + LangHelper.GetString("R65566")));
            }

            // Only the table's creator, or a user with RoleId 2, may change the access flags of
            // other users on this table.
            var currUser = ES_UserBLL.GetUserById(BaseInfo.UID);
            if (currUser.UserId != tableInfo.CreateUserId)
            {
                var isAdmin = currUser.Roles.FirstOrDefault(o => o.RoleId == 2) != null;
                if (!isAdmin)
                {
                    return ConvertHelper.ToResMsg(new RetInfo(ErrCode.err_cur_user_not_authoried, EnumExtensions.GetDescription(ErrCode.err_cur_user_not_authoried)));
                }
            }

            // Without an fld parameter the action changes nothing and still answers true.
            if (req["fld"] != null)
            {
                // fld picks the flag to set: "dgn" sets Dgn, and any other value sets Analysis.
                // value is the new flag value, and dauid is the user whose access row is changed.
                var fld = ConvertHelper.ToString(req["fld"]); //分析配置
                var value = ConvertHelper.ToInt32(req["value"]); //开关
                var dauid = ConvertHelper.ToInt32(req["dauid"]); //user_id
                //更新数据
                var aclInfo = ES_DtDesignAclBLL.Get(new ES_DtDesignAclModel { UserId = dauid, TableId = tableId });
                // The access row is keyed by the pair (user, table): an existing row is updated in
                // place, and otherwise a new row is inserted.
                if (aclInfo != null)
                {
                    if (fld == "dgn") { aclInfo.Dgn = value; }
                    else { aclInfo.Analysis = value; }
                    ES_DtDesignAclBLL.Update(aclInfo);
                }
                else
                {
                    // A new row sets only the chosen flag; the other flags keep the model's
                    // default values.
                    aclInfo = new ES_DtDesignAclModel { UserId = dauid, TableId = tableId };
                    if (fld == "dgn") { aclInfo.Dgn = value; }
                    else { aclInfo.Analysis = value; }
                    ES_DtDesignAclBLL.Add(aclInfo);
                }
            }

            return ConvertHelper.ToResMsg(true);
        }

        /// <summary>
        /// 复制BI表格信息
        /// </summary>
        /// <param />
        /// <returns>
        /// 返回结果：成功
        /// </returns>
        [HttpPost]
        public HttpResponseMessage CopyBITable()
        {
            //获取参数
            var req = GetRequest();
            var tableId = ConvertHelper.ToInt32(req["tableId"]);
            var errMsg = "";

            // CopyDataSet returns the id of the new table, or a value of 0 or less when the copy
            // did not happen, in which case errMsg may carry the reason.
            var tableIdM = ES_BITableBLL.CopyDataSet(tableId, BaseInfo.UserModel, ref errMsg);
            // The user who makes the copy gets every flag on the new table (query, design,
            // analysis, map, rewrite) so that they can open and edit it at once.
            if (tableIdM > 0)
            {
                ES_DtDesignAclBLL.Add(new ES_DtDesignAclModel { UserId = BaseInfo.UID, DtId = 0, TableId = tableIdM, Qry = 1, Dgn = 1, Analysis = 1, Map = 1, Rewrite = 1 });
            }

            // The id and errMsg are both returned even on failure, so the client can tell a failed
            // copy (id of 0 or less) from a successful one.
            var retMsg = new RetModel<dynamic>(new
            {
                tableId = tableIdM,
                errMsg
            });
            return ConvertHelper.ToResMsg(retMsg);
        }

        /// <summary>
        /// 新建空白BI表格
        /// </summary>
        /// <param />
        /// <returns>
        /// 返回结果：成功
        /// </returns>
        [HttpPost]
        public HttpResponseMessage CreateBITable()
        {
            //获取参数
            var req = GetRequest();
            // The new table is empty, with no data view or source object, and it is filed under
            // the class given in the "ClassId" parameter, written here with a capital C. The name
            // uses the 12-hour clock: 14:05:09 gives "table_020509".
            var tableIdT = ES_BITableBLL.Add(new ES_BITableModel
            {
                BuiltIn = 0,
                ClassId = ConvertHelper.ToInt32(req["ClassId"]),
                CreateUser = BaseInfo.UserModel.UserName,
                CreateUserId = BaseInfo.UserModel.UserId,
                DataView = "",
                DtId = 0,
                ObjId = 0,
                TableName = "table_" + DateTime.Now.ToString("hhmmss")
            });

            // As with a copy, the creator receives every access flag on the new table.
            if (tableIdT > 0)
            {
                ES_DtDesignAclBLL.Add(new ES_DtDesignAclModel { UserId = BaseInfo.UID, DtId = 0, TableId = tableIdT, Qry = 1, Dgn = 1, Analysis = 1, Map = 1, Rewrite = 1 });
            }

            var retMsg = new RetModel<dynamic>(new
            {
                tableId = tableIdT,
            });
            return ConvertHelper.ToResMsg(retMsg);
        }

        /// <summary>
        /// 删除BI表格
        /// </summary>
        /// <param />
        /// <returns>
        /// 返回结果：成功
        /// </returns>
        [HttpPost]
        public HttpResponseMessage DelTable()
        {
            //获取参数
            var req = GetRequest();
            var tableId = ConvertHelper.ToInt32(req["tableId"]);
            // An unknown tableId is not an error; the action answers true without deleting
            // anything.
            var tableInfo = ES_BITableBLL.Get(new ES_BITableModel { TableId = tableId });
            if (tableInfo != null)
            {
                // Tables with BuiltIn above 0 are system tables and are refused with
                // err_sys_table_cannt_delete.
                if (tableInfo.BuiltIn > 0)
                {
                    //系统内置表格，无法删除
                    return ConvertHelper.ToResMsg(new RetInfo(ErrCode.err_sys_table_cannt_delete));
                }
                // Apart from system tables, only the creator or a RoleId 2 user may delete a
                // table.
                var currUser = ES_UserBLL.GetUserById(BaseInfo.UID);
                if (currUser.UserId != tableInfo.CreateUserId)
                {
                    var isAdmin = currUser.Roles.FirstOrDefault(o => o.RoleId == 2) != null;
                    if (!isAdmin)
                    {
                        return ConvertHelper.ToResMsg(new RetInfo(ErrCode.err_cur_user_not_authoried, EnumExtensions.GetDescription(ErrCode.err_cur_user_not_authoried)));
                    }
                }

                ES_BITableBLL.Delete(tableInfo);
            }

            return ConvertHelper.ToResMsg(true);
        }

        /// <summary>
        /// 更新表格关联
        /// </summary>
        /// <param />
        /// <returns>
        /// 返回结果：成功
        /// </returns>
        [HttpPost]
        public HttpResponseMessage UpdateLogic()
        {
            //获取参数
            var req = GetRequest();
            var tableId = ConvertHelper.ToInt32(req["tableId"]);

            var tableInfo = ES_BITableBLL.Get(new ES_BITableModel { TableId = tableId });
            if (tableInfo != null)
            {
                // LogicModel is a JSON object whose FldList holds the field pairs of the table
                // link. The same model is first used to look up an existing link and then to
                // insert one.
                var tableLogicModel = ConvertHelper.ToJsonObj<ES_BITableLogicModel>(req["LogicModel"]);
                // An empty field list leaves any stored link untouched. No view SQL is regenerated
                // in this action.
                if (tableLogicModel.FldList.Count > 0)
                {
                    var tableLogicInfo = ES_BITableLogicBLL.Get(tableLogicModel);
                    if (tableLogicInfo == null)
                    {
                        // A new link row is inserted first, so that its LogicId can be stamped on
                        // each field row. If Add returns 0 or less, no field rows are written.
                        var logicIdT = ES_BITableLogicBLL.Add(tableLogicModel);
                        if (logicIdT > 0)
                        {
                            foreach (var item in tableLogicModel.FldList)
                            {
                                item.LogicId = logicIdT;
                                ES_BITableLogicFldBLL.Add(item);
                            }
                        }
                    }
                    else
                    {
                        //先删除旧的
                        ES_BITableLogicFldBLL.Delete(tableLogicInfo.LogicId);

                        //添加新的表格关联配置字段
                        foreach (var item in tableLogicModel.FldList)
                        {
                            // For an existing link, the field set is replaced as a whole: all old
                            // field rows go first and the submitted ones are re-inserted under the
                            // same LogicId.
                            item.LogicId = tableLogicInfo.LogicId;
                            ES_BITableLogicFldBLL.Add(item);
                        }
                    }
                }
            }

            return ConvertHelper.ToResMsg(true);
        }

        /// <summary>
        /// 删除表格关联
        /// </summary>
        /// <param />
        /// <returns>
        /// 返回结果：成功
        /// </returns>
        [HttpPost]
        public HttpResponseMessage DelLogicTable()
        {
            //获取参数
            var req = GetRequest();
            var tableId = ConvertHelper.ToInt32(req["tableId"]);
            var desTableId = ConvertHelper.ToInt32(req["desTableId"]);

            var tableInfo = ES_BITableBLL.Get(new ES_BITableModel { TableId = tableId });
            if (tableInfo != null)
            {
                // The link is looked up with tableId as both TableId and SrcTableId, so only links
                // that start from this table and end at desTableId are matched.
                var tableLogicInfo = ES_BITableLogicBLL.Get(new ES_BITableLogicModel
                {
                    TableId = tableInfo.TableId,
                    SrcTableId = tableInfo.TableId,
                    DesTableId = desTableId
                });
                if (tableLogicInfo != null)
                {
                    // Field rows are removed before the link row they reference.
                    ES_BITableLogicFldBLL.Delete(tableLogicInfo.LogicId);
                    ES_BITableLogicBLL.Delete(tableLogicInfo.LogicId);
                }
            }

            return ConvertHelper.ToResMsg(true);
        }

        /// <summary>
        /// 重置表格关联
        /// </summary>
        /// <param />
        /// <returns>
        /// 返回结果：成功
        /// </returns>
        [HttpPost]
        public HttpResponseMessage ResetLogic()
        {
            //获取参数
            var req = GetRequest();
            var tableId = ConvertHelper.ToInt32(req["tableId"]);

            var tableInfo = ES_BITableBLL.Get(new ES_BITableModel { TableId = tableId });
            if (tableInfo != null)
            {
                var tableLogicModel = new ES_BITableLogicModel { TableId = tableId };
                // Every link of the table has its field rows cleared first; then all link rows of
                // the table are removed in one call by table id.
                var tableLogicList = ES_BITableLogicBLL.GetList(tableLogicModel);

                foreach (var tableLogicInfo in tableLogicList)
                {
                    ES_BITableLogicFldBLL.Delete(tableLogicInfo.LogicId);
                }

                ES_BITableLogicBLL.DeleteByTableId(tableId);
            }

            return ConvertHelper.ToResMsg(true);
        }

        /// <summary>
        /// 更新过滤条件
        /// </summary>
        /// <param />
        /// <returns>
        /// 返回结果：成功
        /// </returns>
        [HttpPost]
        public HttpResponseMessage UpdateFilter()
        {
            //获取参数
            var req = GetRequest();
            var tableId = ConvertHelper.ToInt32(req["tableId"]);
            // groupId comes as "groupId_<n>". A missing value is turned into an empty string
            // before the prefix is stripped, and a resulting id of 0 or less edits the table's own
            // filter instead of a group's filter.
            var groupId = ConvertHelper.ToInt32((req["groupId"] ?? "").Replace("groupId_", ""));

            var tableInfo = ES_BITableBLL.Get(new ES_BITableModel { TableId = tableId });
            if (tableInfo != null)
            {
                var currUser = ES_UserBLL.GetUserById(BaseInfo.UID);
                // Editing filters is allowed for the creator, for a user with design access on
                // this table (AclOfDgn), or for a RoleId 2 user.
                if (currUser.UserId != tableInfo.CreateUserId && !ES_DtDesignAclBLL.AclOfDgn(tableId, BaseInfo.UserModel))
                {
                    var isAdmin = currUser.Roles.FirstOrDefault(o => o.RoleId == 2) != null;
                    if (!isAdmin)
                    {
                        return ConvertHelper.ToResMsg(new RetInfo(ErrCode.err_cur_user_not_authoried, EnumExtensions.GetDescription(ErrCode.err_cur_user_not_authoried)));
                    }
                }

                // A group id that matches no stored group makes the action do nothing and answer
                // true.
                if (groupId > 0)
                {
                    //更新分组
                    var reGroupInfo = ES_BITableReGroupBLL.Get(new ES_BITableReGroupModel { GroupId = groupId });
                    if (reGroupInfo != null)
                    {
                        //备用还原分组过滤条件
                        var oldFilterCond = reGroupInfo.FilterCond;
                        // The old filter values are kept so that they can be written back if the
                        // new ones make the view SQL fail.
                        var oldRuleSpec = reGroupInfo.RuleSpec;

                        reGroupInfo.FilterCond = ConvertHelper.ToString(req["FilterCond"]);
                        reGroupInfo.RuleSpec = ConvertHelper.ToString(req["RuleSpec"]);
                        ES_BITableReGroupBLL.Update(reGroupInfo);

                        var errMsg = "";
                        // GenSQLTxt acts as the validator here. A non-blank errMsg means the new
                        // filter produces bad SQL, so the saved group is restored to its previous
                        // FilterCond and RuleSpec before the error is returned.
                        tableInfo.DataView = ES_BITableBLL.GenSQLTxt(tableInfo, BaseInfo.UserModel, ref errMsg);
                        if (!string.IsNullOrWhiteSpace(errMsg))
                        {
                            reGroupInfo.FilterCond = oldFilterCond;
                            reGroupInfo.RuleSpec = oldRuleSpec;
                            ES_BITableReGroupBLL.Update(reGroupInfo);
                            return ConvertHelper.ToResMsg(new RetInfo(ErrCode.err_other, errMsg));
                        }
                    }
                }
                else
                {
                    //备用还原过滤条件
                    var oldFilterCond = tableInfo.FilterCond;
                    // The table-level filter follows the same pattern as the group one: save the
                    // new values, test them with GenSQLTxt, and on error write the old values
                    // back.
                    var oldRuleSpec = tableInfo.RuleSpec;

                    tableInfo.FilterCond = ConvertHelper.ToString(req["FilterCond"]);
                    tableInfo.RuleSpec = ConvertHelper.ToString(req["RuleSpec"]);
                    ES_BITableBLL.Update(tableInfo);

                    var errMsg = "";
                    tableInfo.DataView = ES_BITableBLL.GenSQLTxt(tableInfo, BaseInfo.UserModel, ref errMsg);
                    if (!string.IsNullOrWhiteSpace(errMsg))
                    {
                        tableInfo.FilterCond = oldFilterCond;
                        tableInfo.RuleSpec = oldRuleSpec;
                        ES_BITableBLL.Update(tableInfo);
                        return ConvertHelper.ToResMsg(new RetInfo(ErrCode.err_other, errMsg));
                    }
                }
            }

            return ConvertHelper.ToResMsg(true);
        }

        /// <summary>
        /// 更新字段排序
        /// </summary>
        /// <param />
        /// <returns>
        /// 返回结果：成功
        /// </returns>
        [HttpPost]
        public HttpResponseMessage UpdateOrder()
        {
            //获取参数
            var req = GetRequest();
            var tableFldId = ConvertHelper.ToInt32(req["TableFldId"]);
            var tableId = ConvertHelper.ToInt32(req["tableId"]);
            var order = ConvertHelper.ToInt32(req["order"]);
            var tableInfo = ES_BITableBLL.Get(new ES_BITableModel { TableId = tableId });
            if (tableInfo != null)
            {
                var errMsg = "";
                // The field must belong to the loaded table; an unknown TableFldId changes
                // nothing. OrderType is saved first and then restored if the view SQL cannot be
                // built with it.
                var fld = tableInfo.FieldList.FirstOrDefault(o => o.TableFldId == tableFldId);
                if (fld != null)
                {
                    var oldOrder = fld.OrderType;

                    fld.OrderType = order;
                    ES_BITableFieldBLL.Update(fld);

                    tableInfo.DataView = ES_BITableBLL.GenSQLTxt(tableInfo, BaseInfo.UserModel, ref errMsg);
                    if (!string.IsNullOrWhiteSpace(errMsg))
                    {
                        fld.OrderType = oldOrder;
                        ES_BITableFieldBLL.Update(fld);
                        return ConvertHelper.ToResMsg(new RetInfo(ErrCode.err_other, errMsg));
                    }
                }
            }

            return ConvertHelper.ToResMsg(true);
        }

        /// <summary>
        /// 添加关联表格
        /// </summary>
        /// <param />
        /// <returns>
        /// 返回结果：成功
        /// </returns>
        [HttpPost]
        public HttpResponseMessage AddReNode()
        {
            //获取参数
            var req = GetRequest();
            var tableId = ConvertHelper.ToInt32(req["tableId"]); //目标表格ID
            var addTableId = ConvertHelper.ToInt32(req["addTableId"]); //需要添加的表格ID
            var margin = ConvertHelper.ToString(req["margin"]); //节点位置坐标

            // The table that is checked is the one being added as a node (addTableId); the target
            // table (tableId) is only stored on the new node.
            var tableInfo = ES_BITableBLL.Get(new ES_BITableModel { TableId = addTableId });
            if (tableInfo != null)
            {
                // The returned model carries the full added table as NodeTable, plus the new
                // NodeId and NodeTableId, so the client can draw the node without a second
                // request.
                var reNodeModel = new ES_BITableReNodeModel
                {
                    NodeTable = tableInfo,
                };

                //添加到tableId的关联节点
                reNodeModel.NodeId = ES_BITableReNodeBLL.Add(new ES_BITableReNodeModel
                {
                    GroupId = 0,
                    NodeTableId = addTableId,
                    TableId = tableId,
                    Margin = margin,
                });
                // New nodes start with GroupId 0, which means they are not in any group. margin is
                // the node's position string from the diagram.
                reNodeModel.NodeTableId = addTableId;

                var logicList = ES_BITableLogicBLL.GetListByReNode(tableId);
                // After each node change, the tree JSON is rebuilt from the target table's node
                // links and returned with the model.
                var treeJson = ES_BITableBLL.GetZNode(BaseInfo.UserModel, logicList);
                //返回结果
                var retMsg = new RetModel<dynamic>(new
                {
                    model = reNodeModel,
                    znodes = treeJson
                });
                return ConvertHelper.ToResMsg(retMsg);
            }

            // false is returned when addTableId does not exist.
            return ConvertHelper.ToResMsg(false);
        }

        /// <summary>
        /// 添加新关联组
        /// </summary>
        /// <param />
        /// <returns>
        /// 返回结果：成功
        /// </returns>
        [HttpPost]
        public HttpResponseMessage AddNewReGroup()
        {
            //获取参数
            var req = GetRequest();
            var tableId = ConvertHelper.ToInt32(req["tableId"]); //目标表格ID
            var margin = ConvertHelper.ToString(req["margin"]); //节点位置坐标
            // Unlike groupId in UpdateFilter, these node ids are not null-coalesced before
            // Replace, so the request must carry srcNodeId and desNodeId.
            var srcNodeId = ConvertHelper.ToInt32(req["srcNodeId"].Replace("nodeId_", ""));
            var srcNodeMargin = ConvertHelper.ToString(req["srcNodeMargin"]);
            var desNodeId = ConvertHelper.ToInt32(req["desNodeId"].Replace("nodeId_", ""));
            var desNodeMargin = ConvertHelper.ToString(req["desNodeMargin"]);

            var tableInfo = ES_BITableBLL.Get(new ES_BITableModel { TableId = tableId });
            if (tableInfo != null)
            {
                // The new group starts with an empty filter and rule. Its GroupId is then written
                // onto both the source node and the destination node, together with their new
                // positions, which makes the two nodes its first members.
                var reGroupModel = new ES_BITableReGroupModel();
                //添加到tableId的关联节点
                reGroupModel.GroupId = ES_BITableReGroupBLL.Add(new ES_BITableReGroupModel
                {
                    TableId = tableId,
                    FilterCond = "",
                    RuleSpec = "",
                    Margin = margin,
                });

                //更新关联节点的分组ID
                ES_BITableReNodeBLL.Update(new ES_BITableReNodeModel { GroupId = reGroupModel.GroupId, NodeId = srcNodeId, Margin = srcNodeMargin });
                ES_BITableReNodeBLL.Update(new ES_BITableReNodeModel { GroupId = reGroupModel.GroupId, NodeId = desNodeId, Margin = desNodeMargin });

                //返回结果
                var retMsg = new RetModel<dynamic>(reGroupModel);
                return ConvertHelper.ToResMsg(retMsg);
            }

            return ConvertHelper.ToResMsg(false);
        }

        /// <summary>
        /// 添加关联节点到关联组
        /// </summary>
        /// <param />
        /// <returns>
        /// 返回结果：成功
        /// </returns>
        [HttpPost]
        public HttpResponseMessage AddToReGroup()
        {
            //获取参数
            var req = GetRequest();
            var tableId = ConvertHelper.ToInt32(req["tableId"]); //目标表格ID
            var groupId = ConvertHelper.ToInt32(req["groupId"].Replace("groupId_", ""));
            var srcNodeId = ConvertHelper.ToInt32(req["srcNodeId"].Replace("nodeId_", ""));
            var srcNodeMargin = ConvertHelper.ToString(req["srcNodeMargin"]);

            var tableInfo = ES_BITableBLL.Get(new ES_BITableModel { TableId = tableId });
            if (tableInfo != null)
            {
                //删除源关联节点对应的所有关联关系
                var reModel = new ES_BITableRelationModel();
                //删除源节点作为左节点的所有关联关系
                reModel.LNodeId = srcNodeId;
                // A node that moves into a group loses every relation it had, first those where it
                // is the left end and then those where it is the right end, each with its field
                // rows removed first.
                var reList = ES_BITableRelationBLL.GetList(reModel);
                foreach (var reInfo in reList)
                {
                    ES_BITableReFldBLL.Delete(reInfo.ReId);
                    ES_BITableRelationBLL.Delete(reInfo.ReId);
                }

                //删除源节点作为右节点的所有关联关系
                reModel = new ES_BITableRelationModel();
                reModel.RNodeId = srcNodeId;
                // Once the relations are gone, the node's GroupId and position are updated to the
                // target group.
                reList = ES_BITableRelationBLL.GetList(reModel);
                foreach (var reInfo in reList)
                {
                    ES_BITableReFldBLL.Delete(reInfo.ReId);
                    ES_BITableRelationBLL.Delete(reInfo.ReId);
                }

                //移动源关联节点的分组ID
                ES_BITableReNodeBLL.Update(new ES_BITableReNodeModel { GroupId = groupId, NodeId = srcNodeId, Margin = srcNodeMargin });

                //返回结果
                return ConvertHelper.ToResMsg(true);
            }

            return ConvertHelper.ToResMsg(false);
        }

        /// <summary>
        /// 删除关联节点
        /// </summary>
        /// <param />
        /// <returns>
        /// 返回结果：成功
        /// </returns>
        [HttpPost]
        public HttpResponseMessage DelReNode()
        {
            //获取参数
            var req = GetRequest();
            var tableId = ConvertHelper.ToInt32(req["tableId"]); //目标表格ID
            var nodeId = ConvertHelper.ToInt32(req["nodeId"].Replace("nodeId_", ""));

            var tableInfo = ES_BITableBLL.Get(new ES_BITableModel { TableId = tableId });
            if (tableInfo != null)
            {
                //删除源关联节点对应的所有关联关系
                var reModel = new ES_BITableRelationModel();
                //删除源节点作为左节点的所有关联关系
                reModel.LNodeId = nodeId;
                // Relations touching the node are removed in both directions before the node
                // itself, so that no relation is left pointing at a missing node.
                var reList = ES_BITableRelationBLL.GetList(reModel);
                foreach (var reInfo in reList)
                {
                    ES_BITableReFldBLL.Delete(reInfo.ReId);
                    ES_BITableRelationBLL.Delete(reInfo.ReId);
                }

                //删除源节点作为右节点的所有关联关系
                reModel = new ES_BITableRelationModel();
                reModel.RNodeId = nodeId;
                reList = ES_BITableRelationBLL.GetList(reModel);
                foreach (var reInfo in reList)
                {
                    ES_BITableReFldBLL.Delete(reInfo.ReId);
                    ES_BITableRelationBLL.Delete(reInfo.ReId);
                }

                //获取节点信息
                var nodeModel = ES_BITableReNodeBLL.GetList(new ES_BITableReNodeModel { NodeId = nodeId }).FirstOrDefault();
                // The node row is read before it is deleted, because its id is needed to drop the
                // calculated fields created on it and the row is returned to the client. It may be
                // null if the id was unknown.
                if (nodeModel != null)
                {
                    //删除关联节点上创建的所有计算列
                    ES_BITableFieldBLL.DeleteByTableId(tableId, nodeModel.NodeId);
                }

                //删除关联节点
                ES_BITableReNodeBLL.Delete(nodeId);

                //重新排列表格的字段序号
                tableInfo = ES_BITableBLL.Get(new ES_BITableModel { TableId = tableId });
                // The table is reloaded so that FieldList no longer holds the fields just dropped.
                // Bound fields (SrcTableFldId above 0) are then renumbered 1..n in their current
                // order: orders 2, 5, 9 become 1, 2, 3. Calculated fields keep their numbers.
                var order = 1;
                var tmpOrder = tableInfo.FieldList.Where(o => o.SrcTableFldId > 0).OrderBy(o => o.OrderNum).ToList();
                foreach (var fld in tmpOrder)
                {
                    fld.OrderNum = order;
                    order++;
                    ES_BITableFieldBLL.Update(fld);
                }

                //生成和保存视图SQL
                var errMsg = "";
                tableInfo.DataView = ES_BITableBLL.GenSQLTxt(tableInfo, BaseInfo.UserModel, ref errMsg);
                // A view SQL error is reported only when more than one bound field remains. With
                // zero or one field the error is ignored and the updated tree is returned.
                if (tmpOrder.Count() > 1 && !string.IsNullOrWhiteSpace(errMsg))
                {
                    return ConvertHelper.ToResMsg(new RetInfo(ErrCode.err_other, errMsg));
                }

                //生成treejson格式
                var logicList = ES_BITableLogicBLL.GetListByReNode(tableId);
                var treeJson = ES_BITableBLL.GetZNode(BaseInfo.UserModel, logicList);

                //返回结果
                var retMsg = new RetModel<dynamic>(new
                {
                    model = nodeModel,
                    znodes = treeJson
                });
                return ConvertHelper.ToResMsg(retMsg);
            }

            return ConvertHelper.ToResMsg(false);
        }

        /// <summary>
        /// 删除关联组
        /// </summary>
        /// <param />
        /// <returns>
        /// 返回结果：成功
        /// </returns>
        [HttpPost]
        public HttpResponseMessage DelReGroup()
        {
            //获取参数
            var req = GetRequest();
            var tableId = ConvertHelper.ToInt32(req["tableId"]); //目标表格ID
            var groupId = ConvertHelper.ToInt32(req["groupId"].Replace("groupId_", ""));

            var tableInfo = ES_BITableBLL.Get(new ES_BITableModel { TableId = tableId });
            if (tableInfo != null)
            {
                #region 逻辑先清除分组内的所有节点

                //清除分组内的所有节点
                var reNodeList = ES_BITableReNodeBLL.GetList(new ES_BITableReNodeModel { GroupId = groupId });
                // Each node of the group is torn down in the same order DelReNode uses: relations
                // in both directions, then its calculated fields, then the node row.
                foreach (var node in reNodeList)
                {
                    //删除源关联节点对应的所有关联关系
                    var reModel = new ES_BITableRelationModel();
                    //删除源节点作为左节点的所有关联关系
                    reModel.LNodeId = node.NodeId;
                    var reList = ES_BITableRelationBLL.GetList(reModel);
                    foreach (var reInfo in reList)
                    {
                        ES_BITableReFldBLL.Delete(reInfo.ReId);
                        ES_BITableRelationBLL.Delete(reInfo.ReId);
                    }

                    //删除源节点作为右节点的所有关联关系
                    reModel = new ES_BITableRelationModel();
                    reModel.RNodeId = node.NodeId;
                    reList = ES_BITableRelationBLL.GetList(reModel);
                    foreach (var reInfo in reList)
                    {
                        ES_BITableReFldBLL.Delete(reInfo.ReId);
                        ES_BITableRelationBLL.Delete(reInfo.ReId);
                    }

                    //删除关联节点上创建的所有计算列
                    ES_BITableFieldBLL.DeleteByTableId(tableId, node.NodeId);

                    //删除关联节点
                    ES_BITableReNodeBLL.Delete(node.NodeId);
                }

                #endregion

                #region 逻辑再清除分组与分组之间的连线

                //清除分组与其他分组之间的连线
                var groupReModel = new ES_BITableRelationModel();
                // Relations can also join groups directly, so relations with this group at either
                // end are removed next. The group row is deleted last, after nothing refers to it.
                groupReModel.LGroupId = groupId;
                var groupReList = ES_BITableRelationBLL.GetList(groupReModel);
                foreach (var reInfo in groupReList)
                {
                    ES_BITableReFldBLL.Delete(reInfo.ReId);
                    ES_BITableRelationBLL.Delete(reInfo.ReId);
                }

                groupReModel = new ES_BITableRelationModel();
                groupReModel.RGroupId = groupId;
                groupReList = ES_BITableRelationBLL.GetList(groupReModel);
                foreach (var reInfo in groupReList)
                {
                    ES_BITableReFldBLL.Delete(reInfo.ReId);
                    ES_BITableRelationBLL.Delete(reInfo.ReId);
                }

                #endregion

                //最后清除分组信息
                ES_BITableReGroupBLL.Delete(groupId);

                //重新排列表格的字段序号
                tableInfo = ES_BITableBLL.Get(new ES_BITableModel { TableId = tableId });
                // The same renumbering and error rule as DelReNode follow, with the reply holding
                // only the rebuilt tree.
                var order = 1;
                var tmpOrder = tableInfo.FieldList.Where(o => o.SrcTableFldId > 0).OrderBy(o => o.OrderNum).ToList();
                foreach (var fld in tmpOrder)
                {
                    fld.OrderNum = order;
                    order++;
                    ES_BITableFieldBLL.Update(fld);
                }

                //生成和保存视图SQL
                var errMsg = "";
                tableInfo.DataView = ES_BITableBLL.GenSQLTxt(tableInfo, BaseInfo.UserModel, ref errMsg);
                if (tmpOrder.Count() > 1 && !string.IsNullOrWhiteSpace(errMsg))
                {
                    return ConvertHelper.ToResMsg(new RetInfo(ErrCode.err_other, errMsg));
                }

                //生成treejson格式
                var logicList = ES_BITableLogicBLL.GetListByReNode(tableId);
                var treeJson = ES_BITableBLL.GetZNode(BaseInfo.UserModel, logicList);

                //返回结果
                var retMsg = new RetModel<dynamic>(new
                {
                    znodes = treeJson
                });
                return ConvertHelper.ToResMsg(retMsg);
            }

            return ConvertHelper.ToResMsg(false);
        }

        /// <summary>
        /// 将关联节点移出关联组
        /// </summary>
        /// <param />
        /// <returns>
        /// 返回结果：成功
        /// </returns>
        [HttpPost]
        public HttpResponseMessage RemoveFromReGroup()
        {
            //获取参数
            var req = GetRequest();
            var tableId = ConvertHelper.ToInt32(req["tableId"]); //目标表格ID
            var groupId = ConvertHelper.ToInt32(req["groupId"].Replace("groupId_", ""));
            var srcNodeId = ConvertHelper.ToInt32(req["srcNodeId"].Replace("nodeId_", ""));
            var srcNodeMargin = ConvertHelper.ToString(req["srcNodeMargin"]);

            var tableInfo = ES_BITableBLL.Get(new ES_BITableModel { TableId = tableId });
            if (tableInfo != null)
            {
                //删除源关联节点对应的所有关联关系
                var reModel = new ES_BITableRelationModel();
                //删除源节点作为左节点的所有关联关系
                reModel.LNodeId = srcNodeId;
                // Leaving a group has the same effect on relations as joining one: all relations
                // of the node in both directions are removed before its GroupId is reset to 0.
                var reList = ES_BITableRelationBLL.GetList(reModel);
                foreach (var reInfo in reList)
                {
                    ES_BITableReFldBLL.Delete(reInfo.ReId);
                    ES_BITableRelationBLL.Delete(reInfo.ReId);
                }

                //删除源节点作为右节点的所有关联关系
                reModel = new ES_BITableRelationModel();
                reModel.RNodeId = srcNodeId;
                reList = ES_BITableRelationBLL.GetList(reModel);
                foreach (var reInfo in reList)
                {
                    ES_BITableReFldBLL.Delete(reInfo.ReId);
                    ES_BITableRelationBLL.Delete(reInfo.ReId);
                }

                //移动源关联节点的分组ID
                ES_BITableReNodeBLL.Update(new ES_BITableReNodeModel { GroupId = 0, NodeId = srcNodeId, Margin = srcNodeMargin });

                //返回结果
                return ConvertHelper.ToResMsg(true);
            }

            return ConvertHelper.ToResMsg(false);
        }

        /// <summary>
        /// 更新图形节点位置
        /// </summary>
        /// <param />
        /// <returns>
        /// 返回结果：成功
        /// </returns>
        [HttpPost]
        public HttpResponseMessage UpdateMargin()
        {
            //获取参数
            var req = GetRequest();
            var tableId = ConvertHelper.ToInt32(req["tableId"]); //目标表格ID
            // srcId names a diagram element as "groupId_<n>" or "nodeId_<n>". A value with neither
            // prefix updates nothing and still answers true.
            var srcId = ConvertHelper.ToString(req["srcId"]); //目标表格关联图形节点ID
            var srcMargin = ConvertHelper.ToString(req["srcMargin"]); //位置

            var tableInfo = ES_BITableBLL.Get(new ES_BITableModel { TableId = tableId });
            if (tableInfo != null)
            {
                //判断是分组还是关联节点
                if (srcId.Contains("groupId_"))
                {
                    // Only the Margin of the loaded group, or of the loaded node, is replaced; the
                    // row is then written back whole.
                    var reGroupModel = ES_BITableReGroupBLL.Get(new ES_BITableReGroupModel { GroupId = ConvertHelper.ToInt32(srcId.Replace("groupId_", "")) });
                    reGroupModel.Margin = srcMargin;
                    ES_BITableReGroupBLL.Update(reGroupModel);
                }
                else if (srcId.Contains("nodeId_"))
                {
                    var reNodeModel = ES_BITableReNodeBLL.Get(new ES_BITableReNodeModel { NodeId = ConvertHelper.ToInt32(srcId.Replace("nodeId_", "")) });
                    reNodeModel.Margin = srcMargin;
                    ES_BITableReNodeBLL.Update(reNodeModel);
                }

                //返回结果
                return ConvertHelper.ToResMsg(true);
            }

            return ConvertHelper.ToResMsg(false);
        }

        /// <summary>
        /// 更新关联字段
        /// </summary>
        /// <param />
        /// <returns>
        /// 返回结果：成功
        /// </returns>
        [HttpPost]
        public HttpResponseMessage UpdateRelation()
        {
            //获取参数
            var req = GetRequest();

            var tableId = ConvertHelper.ToInt32(req["tableId"]); //目标表格ID
            var reId = ConvertHelper.ToInt32(req["reId"]);
            // tableReFldList is a JSON array of field pairs. When it is missing or cannot be read
            // as a list, nothing is written and false is returned.
            var tableReFldList = ConvertHelper.ToJsonObj<List<ES_BITableReFldModel>>(req["tableReFldList"]);
            var tableInfo = ES_BITableBLL.Get(new ES_BITableModel { TableId = tableId });
            var reType = ConvertHelper.ToInt32(req["reType"]);

            if (tableInfo != null && tableReFldList != null)
            {
                // Pairs with no right-hand field (RTableFldId of 0 or less) are dropped before
                // anything is saved.
                var tableReFldListT = tableReFldList.Where(o => o.RTableFldId > 0).ToList();

                // A positive reId edits an existing relation; otherwise a new relation is created
                // between srcId and desId.
                if (reId > 0)
                {
                    var relationInfo = ES_BITableRelationBLL.Get(new ES_BITableRelationModel { ReId = reId });
                    if (relationInfo != null)
                    {
                        // The join type is updated first. Field pairs are replaced only when the
                        // relation exists and at least one usable pair was sent, so an empty list
                        // keeps the old pairs. The re-added pairs keep whatever ReId they carry in
                        // the request.
                        relationInfo.ReType = reType;
                        ES_BITableRelationBLL.Update(relationInfo);
                    }

                    //更新关联字段
                    if (relationInfo != null && tableReFldListT.Count > 0)
                    {
                        //先清除
                        ES_BITableReFldBLL.Delete(reId);
                        //再添加关联字段
                        foreach (var reFld in tableReFldListT)
                        {
                            ES_BITableReFldBLL.Add(reFld);
                        }
                    }

                    //生成和保存视图SQL
                    var errMsg = "";
                    // By the time errMsg is checked, the relation and its fields have already been
                    // written; the error is only reported.
                    tableInfo.DataView = ES_BITableBLL.GenSQLTxt(tableInfo, BaseInfo.UserModel,ref errMsg);

                    if (!string.IsNullOrWhiteSpace(errMsg))
                    {
                        return ConvertHelper.ToResMsg(new RetInfo(ErrCode.err_other, errMsg));
                    }

                    //返回结果
                    return ConvertHelper.ToResMsg(true);
                }
                else
                {
                    //添加关联
                    var srcId = ConvertHelper.ToString(req["srcId"]); //图形节点关联节点ID
                    // Each end is either a group or a node. "groupId_4" as srcId gives LGroupId 4
                    // and LNodeId 0, and "nodeId_9" gives LNodeId 9 and LGroupId 0. The same
                    // applies to the right end through desId.
                    var desId = ConvertHelper.ToString(req["desId"]); //图形节点关联节点ID

                    //添加关联关系
                    var relationInfo = new ES_BITableRelationModel
                    {
                        LGroupId = srcId.Contains("groupId_") ? ConvertHelper.ToInt32(srcId.Replace("groupId_", "")) : 0,
                        LNodeId = srcId.Contains("nodeId_") ? ConvertHelper.ToInt32(srcId.Replace("nodeId_", "")) : 0,
                        RGroupId = desId.Contains("groupId_") ? ConvertHelper.ToInt32(desId.Replace("groupId_", "")) : 0,
                        RNodeId = desId.Contains("nodeId_") ? ConvertHelper.ToInt32(desId.Replace("nodeId_", "")) : 0,
                        ReType = reType,
                        TableId = tableInfo.TableId
                    };
                    // The id returned by Add is stamped on every field pair before it is inserted,
                    // and the relation with its new ReId is returned to the client.
                    relationInfo.ReId = ES_BITableRelationBLL.Add(relationInfo);

                    //更新关联字段
                    foreach (var reFld in tableReFldListT)
                    {
                        reFld.ReId = relationInfo.ReId;
                        ES_BITableReFldBLL.Add(reFld);
                    }

                    //生成和保存视图SQL
                    var errMsg = "";
                    tableInfo.DataView = ES_BITableBLL.GenSQLTxt(tableInfo, BaseInfo.UserModel, ref errMsg);

                    if (!string.IsNullOrWhiteSpace(errMsg))
                    {
                        return ConvertHelper.ToResMsg(new RetInfo(ErrCode.err_other, errMsg));
                    }

                    //返回结果
                    return ConvertHelper.ToResMsg(new RetModel<dynamic>(relationInfo));
                }               
            }

            return ConvertHelper.ToResMsg(false);
        }

        /// <summary>
        /// 删除关联关系
        /// </summary>
        /// <param />
        /// <returns>
        /// 返回结果：成功
        /// </returns>
        [HttpPost]
        public HttpResponseMessage DelRelation()
        {
            //获取参数
            var req = GetRequest();
            var tableId = ConvertHelper.ToInt32(req["tableId"]); //目标表格ID
            var reId = ConvertHelper.ToInt32(req["reId"]);

            var tableInfo = ES_BITableBLL.Get(new ES_BITableModel { TableId = tableId });
            if (tableInfo != null)
            {
                // The relation's field pairs are removed before the relation row. An unknown table
                // skips the delete and still answers true.
                ES_BITableReFldBLL.Delete(reId);
                ES_BITableRelationBLL.Delete(reId);

                //生成和保存视图SQL
                var errMsg = "";
                tableInfo.DataView = ES_BITableBLL.GenSQLTxt(tableInfo, BaseInfo.UserModel, ref errMsg);
                if (!string.IsNullOrWhiteSpace(errMsg))
                {
                    return ConvertHelper.ToResMsg(new RetInfo(ErrCode.err_other, errMsg));
                }
            }
            return ConvertHelper.ToResMsg(true);
        }

        /// <summary>
        /// 绑定表格字段
        /// </summary>
        /// <param />
        /// <returns>
        /// 返回结果：成功
        /// </returns>
        [HttpPost]
        public HttpResponseMessage BindTableFld()
        {
            //获取参数
            var req = GetRequest();
            var tableId = ConvertHelper.ToInt32(req["tableId"]);
            // tfids is a comma-separated list of source field ids, and nodeid is the diagram node
            // they come from. ischeck 1 binds the fields to the table; any other value unbinds
            // them.
            var tfids = ConvertHelper.ToInt32Array(req["tfids"], ',');
            var nodeid = ConvertHelper.ToInt32(req["nodeid"]);
            var ischeck = ConvertHelper.ToInt32(req["ischeck"]);

            //获取BI表格对象
            var tableInfo = ES_BITableBLL.Get(new ES_BITableModel { TableId = tableId });
            if (tableInfo != null)
            {
                foreach (var srcfid in tfids)
                {
                    // sortNum restarts at 1 for each source field, because every pass renumbers
                    // from the start.
                    var sortNum = 1;
                    // A bound field is matched on both source field and node, so the same source
                    // field reached through two nodes counts as two separate bindings.
                    var fld = tableInfo.FieldList.FirstOrDefault(o => o.SrcTableFldId == srcfid && o.SrcReNodeId == nodeid);

                    //生成和保存视图SQL
                    var errMsg = "";

                    //选中
                    if (ischeck == 1)
                    {
                        // A new binding first renumbers the existing bound fields 1..n in order
                        // and then inserts a copy of the source field with order n+1, retargeted
                        // to this table and tagged with its source field and node. Example: three
                        // bound fields become 1, 2, 3, and the new one gets 4.
                        if (fld == null)
                        {
                            //获取源字段信息
                            var srcfldInfo = ES_BITableFieldBLL.Get(new ES_BITableFieldModel { TableFldId = srcfid });
                            if (srcfldInfo != null)
                            {
                                //重新排序其他字段顺序号
                                foreach (var oFld in tableInfo.FieldList.Where(o => o.SrcTableFldId > 0).OrderBy(o => o.OrderNum))
                                {
                                    oFld.OrderNum = sortNum;
                                    sortNum++;
                                    ES_BITableFieldBLL.Update(oFld);
                                }

                                //添加字段信息
                                srcfldInfo.OrderNum = sortNum;
                                srcfldInfo.TableId = tableId;
                                srcfldInfo.SrcTableFldId = srcfid;
                                srcfldInfo.SrcReNodeId = nodeid;
                                ES_BITableFieldBLL.Add(srcfldInfo);
                            }
                        }
                        else
                        {
                            //重新排序其他字段顺序号
                            foreach (var oFld in tableInfo.FieldList.Where(o => o.SrcTableFldId > 0 && !(o.SrcTableFldId == srcfid)).OrderBy(o => o.OrderNum))
                            {
                                oFld.OrderNum = sortNum;
                                sortNum++;
                                ES_BITableFieldBLL.Update(oFld);
                            }

                            fld.OrderNum = sortNum;
                            ES_BITableFieldBLL.Update(fld);
                        }

                        // The SQL is rebuilt after each field. The first error stops the loop,
                        // while the fields handled before it stay saved.
                        tableInfo.DataView = ES_BITableBLL.GenSQLTxt(tableInfo, BaseInfo.UserModel, ref errMsg);
                        if (!string.IsNullOrWhiteSpace(errMsg))
                        {
                            return ConvertHelper.ToResMsg(new RetInfo(ErrCode.err_other, errMsg));
                        }
                    }
                    else
                    {
                        //重新排序其他字段顺序号
                        var tmpOrder = tableInfo.FieldList.Where(o => o.SrcTableFldId > 0 && o.SrcTableFldId != srcfid && o.SrcReNodeId == nodeid).OrderBy(o => o.OrderNum).ToList();
                        foreach (var oFld in tmpOrder)
                        {
                            oFld.OrderNum = sortNum;
                            sortNum++;
                            ES_BITableFieldBLL.Update(oFld);
                        }

                        if (fld != null)
                        {
                            ES_BITableFieldBLL.Delete(fld.TableFldId);
                        }

                        tableInfo.DataView = ES_BITableBLL.GenSQLTxt(tableInfo, BaseInfo.UserModel, ref errMsg);
                        // As in DelReNode, an SQL error is reported only when more than one field
                        // of that node remains.
                        if (tmpOrder.Count() > 1 && !string.IsNullOrWhiteSpace(errMsg))
                        {
                            return ConvertHelper.ToResMsg(new RetInfo(ErrCode.err_other, errMsg));
                        }
                    }
                }
            }
            return ConvertHelper.ToResMsg(true);
        }

        /// <summary>
        /// 保存表格
        /// </summary>
        /// <param />
        /// <returns>
        /// 返回结果：成功
        /// </returns>
        [HttpPost]
        public HttpResponseMessage SaveTable()
        {
            //获取参数
            var req = GetRequest();
            var tableId = ConvertHelper.ToInt32(req["tableId"]);
            // saveAs 0 saves in place and saveAs 1 saves a copy under the new name. Any other
            // value skips both branches and goes straight to view generation.
            var saveAs = ConvertHelper.ToInt32(req["saveAs"]); //0-保存；1-另存为
            var tableName = ConvertHelper.ToString(req["tableName"]);
            var genDataView = ConvertHelper.ToBoolean(req["genDataView"]);

            var table = ES_BITableBLL.Get(new ES_BITableModel { TableId = tableId });
            if (table != null)
            {
                // A blank name and a name containing "-" are both refused before any permission
                // check or write.
                if (string.IsNullOrWhiteSpace(tableName))
                {
                    return ConvertHelper.ToResMsg(new RetInfo(ErrCode.err_other, LangHelper.GetString("R65062")));
                }
                else if (tableName.Contains("-"))
                {
                    //表格名称不能带有 - 号
                    return ConvertHelper.ToResMsg(new RetInfo(ErrCode.err_other, LangHelper.GetString("R65574")));
                }

                // Only the creator or a RoleId 2 user may save; the check covers both save and
                // save-as.
                var currUser = ES_UserBLL.GetUserById(BaseInfo.UID);
                if (currUser.UserId != table.CreateUserId)
                {
                    var isAdmin = currUser.Roles.FirstOrDefault(o => o.RoleId == 2) != null;
                    if (!isAdmin)
                    {
                        return ConvertHelper.ToResMsg(new RetInfo(ErrCode.err_cur_user_not_authoried, EnumExtensions.GetDescription(ErrCode.err_cur_user_not_authoried)));
                    }
                }

                #region 保存表格

                // The old name is kept so that the data view stored under it can be dropped after
                // the rename has been saved.
                var oldName = table.TableName;
                table.TableName = tableName;
                table.GenDataView = genDataView;
                var tableIdTo = 0;
                if (saveAs == 0)
                {
                    // A non-null result from TableNameIsExist means the name is already in use.
                    if (ES_BITableBLL.TableNameIsExist(table) != null)
                    {
                        return ConvertHelper.ToResMsg(new RetInfo(ErrCode.err_table_name_db_exist, EnumExtensions.GetDescription(ErrCode.err_table_name_db_exist)));
                    }

                    // When the view is switched off, the view link is removed and DtId is cleared
                    // before Update, so the cleared link is stored with the table.
                    if (!table.GenDataView)
                    {
                        ES_BITableBLL.DelViewInfo(table);
                        table.DtId = 0;
                    }
                    
                    ES_BITableBLL.Update(table);
                    ES_BITableBLL.DropDataView(oldName);
                }
                else if (saveAs == 1)
                {
                    // The name check runs with TableId 0, the id of a table that is not stored
                    // yet. The source id is then put back before Add, and CopyAs receives the
                    // saved model and the new id.
                    table.TableId = 0;
                    if (ES_BITableBLL.TableNameIsExist(table) != null)
                    {
                        return ConvertHelper.ToResMsg(new RetInfo(ErrCode.err_table_name_db_exist, EnumExtensions.GetDescription(ErrCode.err_table_name_db_exist)));
                    }

                    table.TableId = tableId;
                    tableIdTo = ES_BITableBLL.Add(table);
                    if (tableIdTo > 0)
                    {
                        ES_BITableBLL.CopyAs(table, tableIdTo);
                    }
                }

                #endregion

                #region 生成视图

                // A view is built only when it is enabled and the table has view SQL. The save
                // above has already been written when any of the checks below fails.
                if (table.GenDataView && !string.IsNullOrWhiteSpace(table.DataView))
                {
                    //检查是否包含可替换变量
                    if (table.DataView.Contains("sysVar."))
                    {
                        // View SQL that still contains "sysVar." placeholders is refused as a
                        // view.
                        return ConvertHelper.ToResMsg(new RetInfo(ErrCode.err_other, LangHelper.GetString("R65744")));
                    }

                    var dtModel = new ES_DataTableModel
                    {
                        DtName = table.TableName,
                    };
                    var dtList = ES_DataTableBLL.GetList(dtModel);
                    // A data table with the same name counts as a clash only when its DtId differs
                    // from this table's. A table whose existing view has DtId 15 may keep the name
                    // of data table 15.
                    if (dtList != null && dtList.Where(o => !(o.DtId == table.DtId)).Count() > 0)
                    {
                        return ConvertHelper.ToResMsg(new RetInfo(ErrCode.err_check_name_db_exist, EnumExtensions.GetDescription(ErrCode.err_check_name_db_exist)));
                    }
                    // For a save-as, the new copy is reloaded and its DtId cleared, so the view is
                    // generated for the copy rather than being attached to the source table's
                    // view.
                    if (tableIdTo > 0)
                    {
                        table = ES_BITableBLL.Get(new ES_BITableModel { TableId = tableIdTo });
                        table.DtId = 0;
                    }
                    // The login session stored under "LoginSession" is passed to GenDataView
                    // together with the user id. A non-blank retMsg means generation failed.
                    var sesLogModel = GetHttpContext().Session.Get<ES_SesLogModel>("LoginSession");
                    var retMsg = "";
                    ES_BITableBLL.GenDataView(table, BaseInfo.UID, sesLogModel,ref retMsg);

                    if (!string.IsNullOrWhiteSpace(retMsg))
                    {
                        return ConvertHelper.ToResMsg(new RetInfo(ErrCode.err_other, retMsg));
                    }
                }
                #endregion

                // A save-as replies with the new table id; a save in place replies true.
                if (tableIdTo > 0)
                {
                    return ConvertHelper.ToResMsg(new RetModel<dynamic>(new { tableId = tableIdTo }));
                }
            }

            return ConvertHelper.ToResMsg(true);
        }

        /// <summary>
        /// 重命名字段
        /// </summary>
        /// <param />
        /// <returns>
        /// 返回结果：成功
        /// </returns>
        [HttpPost]
        public HttpResponseMessage RenameFld()
        {
            //获取参数
            var req = GetRequest();
            var tableId = ConvertHelper.ToInt32(req["tableId"]);
            var tfid = ConvertHelper.ToInt32(req["tfid"]);
            // The new display name is trimmed and then compared with the Rename of every other
            // field of the table using exact, case-sensitive string equality.
            var rename = ConvertHelper.ToString(req["rename"]).Trim();

            var tableInfo = ES_BITableBLL.Get(new ES_BITableModel{TableId = tableId});
            if(tableInfo!=null)
            {
                var fld = tableInfo.FieldList.FirstOrDefault(o => o.TableFldId == tfid);
                if (fld != null)
                {
                    //检查显示名称是否存在
                    foreach (var pModel in tableInfo.FieldList)
                    {
                        if (pModel.TableFldId != fld.TableFldId)
                        {
                            if (pModel.Rename == rename)
                            {
                                return ConvertHelper.ToResMsg(new RetInfo(ErrCode.err_other, string.Format(LangHelper.GetString("R65575"), rename)));
                            }
                        }
                    }

                    // SqlFilter runs after the duplicate check, so the stored name is the filtered
                    // form of the value that was checked. A failed SQL rebuild is reported but not
                    // undone.
                    fld.Rename = RegexHelper.SqlFilter(rename);
                    ES_BITableFieldBLL.Update(fld);

                    //生成和保存视图SQL
                    var errMsg = "";
                    tableInfo.DataView = ES_BITableBLL.GenSQLTxt(tableInfo, BaseInfo.UserModel, ref errMsg);
                    if (!string.IsNullOrWhiteSpace(errMsg))
                    {
                        return ConvertHelper.ToResMsg(new RetInfo(ErrCode.err_other, errMsg));
                    }
                }
            }
            
            return ConvertHelper.ToResMsg(true);
        }

        /// <summary>
        /// 删除选择的计算字段
        /// </summary>
        /// <param />
        /// <returns>
        /// 返回结果：成功
        /// </returns>
        [HttpPost]
        public HttpResponseMessage DelSelectFld()
        {
            //获取参数
            var req = GetRequest();
            var tableId = ConvertHelper.ToInt32(req["tableId"]);
            var tfid = ConvertHelper.ToInt32(req["tfid"]);

            var tableInfo = ES_BITableBLL.Get(new ES_BITableModel { TableId = tableId });
            if (tableInfo != null)
            {
                var fld = tableInfo.FieldList.FirstOrDefault(o => o.TableFldId == tfid);
                if (fld != null)
                {
                    ES_BITableFieldBLL.Delete(fld.TableFldId);

                    var order = 1;
                    // After the delete, every remaining field with an OrderNum above 0 is
                    // renumbered from 1, calculated fields included, while fields with an order of
                    // 0 or less keep their value.
                    foreach (var pfld in tableInfo.FieldList.Where(o => o.OrderNum > 0 && !(o.TableFldId == fld.TableFldId)).OrderBy(o => o.OrderNum))
                    {
                        pfld.OrderNum = order;
                        order++;

                        ES_BITableFieldBLL.Update(pfld);
                    }

                    //生成和保存视图SQL
                    var errMsg = "";
                    tableInfo.DataView = ES_BITableBLL.GenSQLTxt(tableInfo, BaseInfo.UserModel, ref errMsg);
                    if (!string.IsNullOrWhiteSpace(errMsg))
                    {
                        return ConvertHelper.ToResMsg(new RetInfo(ErrCode.err_other, errMsg));
                    }
                }
            }

            return ConvertHelper.ToResMsg(true);
        }

        /// <summary>
        /// 新增公式
        /// </summary>
        /// <param />
        /// <returns>
        /// 返回结果：成功
        /// </returns>
        [HttpPost]
        public HttpResponseMessage AddFormula()
        {
            //获取结果
            var req = GetRequest();
            var tableId = ConvertHelper.ToInt32(req["tableId"]);
            var formula = ConvertHelper.ToInt32(req["formula"]); //简易公式或者可编辑公式，0-简易公式
            var tfid = ConvertHelper.ToInt32(req["tfid"]);
            var tableInfo = ES_BITableBLL.Get(new ES_BITableModel { TableId = tableId });
            if (tableInfo != null)
            {
                // The FilterCond and RuleSpec parameters carry the two halves of a formula. They
                // are stored joined by "$$$$", so "A" and "B" become "A$$$$B". fldname is used
                // only when a new field is created.
                var desTables = ConvertHelper.ToString(req["FilterCond"]);
                var desFlds = ConvertHelper.ToString(req["RuleSpec"]);

                var fldname = ConvertHelper.ToString(req["fldname"]); //字段别名

                //更新
                if (tfid > 0)
                {
                    var fld = tableInfo.FieldList.FirstOrDefault(o => o.TableFldId == tfid);
                    if (fld != null)
                    {
                        //备用还原值
                        var oldformat = fld.CalFormula;

                        // An empty first half clears the formula entirely. In both cases SumMode
                        // is derived again from the new formula.
                        if (!string.IsNullOrWhiteSpace(desTables))
                        {
                            fld.CalFormula = desTables + "$$$$" + desFlds;
                            fld.SumMode = ES_BITableFieldBLL.GetSumModeByCalFormula(fld);
                        }
                        else
                        {
                            fld.CalFormula = "";
                            fld.SumMode = ES_BITableFieldBLL.GetSumModeByCalFormula(fld);
                        }
                        ES_BITableFieldBLL.Update(fld);

                        //生成和保存视图SQL
                        var errMsg = "";
                        tableInfo.DataView = ES_BITableBLL.GenSQLTxt(tableInfo, BaseInfo.UserModel, ref errMsg);
                        if (!string.IsNullOrWhiteSpace(errMsg))
                        {
                            //数据还原
                            fld.CalFormula = oldformat;
                            // On an SQL error, the previous formula text is written back before
                            // the error is returned.
                            ES_BITableFieldBLL.Update(fld);
                            return ConvertHelper.ToResMsg(new RetInfo(ErrCode.err_other, errMsg));
                        }
                    }
                }
                else
                {
                    //新增
                    var maxOrder = tableInfo.FieldList.Select(o => o.OrderNum).DefaultIfEmpty(0).Max() + 1;
                    var fld = new ES_BITableFieldModel
                    {
                        TableId = tableId,
                        CalFormula = desTables + "$$$$" + desFlds,
                        FldId = 0,
                        GeoType = 0,
                        Rename = fldname,
                        SrcTableFldId = 0,
                        SumMode = 0,
                        OrderNum = maxOrder,
                        SrcReNodeId = 0
                    };
                    fld.SumMode = ES_BITableFieldBLL.GetSumModeByCalFormula(fld);

                    // The id of the inserted field is kept so that the field can be deleted again
                    // if the view SQL cannot be built with it.
                    tfid = ES_BITableFieldBLL.Add(fld);
                    //生成和保存视图SQL
                    var errMsg = "";
                    tableInfo.DataView = ES_BITableBLL.GenSQLTxt(tableInfo, BaseInfo.UserModel, ref errMsg);
                    if (!string.IsNullOrWhiteSpace(errMsg))
                    {
                        //删除之前的字段
                        ES_BITableFieldBLL.Delete(tfid);
                        return ConvertHelper.ToResMsg(new RetInfo(ErrCode.err_other, errMsg));
                    }
                }
            }

            return ConvertHelper.ToResMsg(true);
        }

        /// <summary>
        /// 计算结果集设置
        /// </summary>
        /// <param />
        /// <returns>
        /// 返回结果：成功
        /// </returns>
        [HttpPost]
        public HttpResponseMessage SumMode()
        {
            //获取参数
            var req = GetRequest();
            var tableId = ConvertHelper.ToInt32(req["tableId"]);
            var summode = ConvertHelper.ToInt32(req["summode"]);
            var tfid = ConvertHelper.ToInt32(req["tfid"]);

            var tableInfo = ES_BITableBLL.Get(new ES_BITableModel { TableId = tableId });
            // Both an existing table and a positive tfid are needed. An unknown field changes
            // nothing; an SQL error is reported but the new mode stays saved.
            if (tableInfo != null && tfid > 0)
            {
                var fld = tableInfo.FieldList.FirstOrDefault(o => o.TableFldId == tfid);
                if (fld != null)
                {
                    fld.SumMode = summode;
                    ES_BITableFieldBLL.Update(fld);

                    //生成和保存视图SQL
                    var errMsg = "";
                    tableInfo.DataView = ES_BITableBLL.GenSQLTxt(tableInfo, BaseInfo.UserModel, ref errMsg);
                    if (!string.IsNullOrWhiteSpace(errMsg))
                    {
                        return ConvertHelper.ToResMsg(new RetInfo(ErrCode.err_other, errMsg));
                    }
                }
            }

            return ConvertHelper.ToResMsg(true);
        }

        /// <summary>
        /// 更新字段顺序号
        /// </summary>
        /// <param />
        /// <returns>
        /// 返回结果：成功
        /// </returns>
        [HttpPost]
        public HttpResponseMessage UpdateOrderNum()
        {
            //获取参数
            var req = GetRequest();

            var tableId = ConvertHelper.ToInt32(req["tableId"]);
            // orderList is a JSON array of field models from which only TableFldId and OrderNum
            // are read. When the table exists, it must be a list, because its Count is read.
            var orderList = ConvertHelper.ToJsonObj<List<ES_BITableFieldModel>>(req["orderList"]);

            var tableInfo = ES_BITableBLL.Get(new ES_BITableModel { TableId = tableId });

            //更新字段顺序号
            if (tableInfo != null && orderList.Count > 0)
            {
                foreach (var pfld in orderList)
                {
                    // Entries whose TableFldId is not among the table's fields are skipped, and
                    // the SQL is rebuilt once after all updates.
                    var fld = tableInfo.FieldList.FirstOrDefault(o => o.TableFldId == pfld.TableFldId);
                    if (fld != null)
                    {
                        fld.OrderNum = pfld.OrderNum;
                        ES_BITableFieldBLL.Update(fld);
                    }
                }

                //生成和保存视图SQL
                var errMsg = "";
                tableInfo.DataView = ES_BITableBLL.GenSQLTxt(tableInfo, BaseInfo.UserModel, ref errMsg);
                if (!string.IsNullOrWhiteSpace(errMsg))
                {
                    return ConvertHelper.ToResMsg(new RetInfo(ErrCode.err_other, errMsg));
                }
            }

            return ConvertHelper.ToResMsg(true);
        }

        /// <summary>
        /// 关闭设计引导
        /// </summary>
        /// <param />
        /// <returns>
        /// 返回结果：成功
        /// </returns>
        [HttpPost]
        public HttpResponseMessage ShowDesignGuide()
        {
            //获取参数
            var req = GetRequest();

            // Closing the guide clears ShowDesignGuide on the current user's guide record. A user
            // without a record gets true and nothing is stored.
            var guideModel = ES_BIGuideBLL.Get(new ES_BIGuideModel { UserId = BaseInfo.UID });
            if (guideModel != null)
            {
                guideModel.ShowDesignGuide = false;
                ES_BIGuideBLL.Update(guideModel);
            }

            return ConvertHelper.ToResMsg(true);
        }

        /// <summary>
        /// 绑定BI表格分类Id
        /// </summary>
        /// <param />
        /// <returns>
        /// 返回结果：成功
        /// </returns>
        [HttpPost]
        public HttpResponseMessage TableBindClass()
        {
            //获取参数
            var req = GetRequest();
            var tableId = ConvertHelper.ToInt32(req["tableId"]);
            var classId = ConvertHelper.ToInt32(req["classId"]);

            var tableInfo = ES_BITableBLL.Get(new ES_BITableModel { TableId = tableId });
            // Only tables with BuiltIn equal to 0 can be moved to another class; a system table
            // leaves the request with no effect and still answers true.
            if (tableInfo != null && tableInfo.BuiltIn == 0)
            {
                tableInfo.ClassId = classId;
                ES_BITableBLL.Update(tableInfo);
            }

            return ConvertHelper.ToResMsg(true);
        }
    }
}
