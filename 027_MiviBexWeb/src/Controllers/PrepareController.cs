/*
 * Serves the screens of a BI table designer: the main page, data previews, logic-table pickers,
 * the design workspace and its filter, relation, field and class-tree dialogs. Most actions read
 * numeric ids from Request, load an ES_BITableModel through ES_BITableBLL.Get, hang the results
 * and related lists on ViewBag and return a partial view for the page to insert. Nothing is kept
 * between calls; each request rebuilds its data from the BLL classes and from BaseInfo, which
 * supplies the current user's model and id. Index and Design check the session log cache first and
 * show the shared message page when it is empty.
 */
using MiviBex.BLL;
using MiviBex.Common;
using MiviBex.Model;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Web;
using System.Web.Mvc;
using System.Text.RegularExpressions;

namespace MiviBex.Web.Controllers
{
    public class PrepareController : BaseAuthController
    {
        /// <summary>
        /// 主界面
        /// </summary>
        /// <returns></returns>
        public ActionResult Index()
        {
            // The session-log check runs before the permission check, so a user who fails both
            // sees the licence message rather than the permission one.
            if (ES_SesLogBLL.GetByCache() == null)
            {
                ViewBag.Msg = LangHelper.GetString("R65521", ""); //已授权的电脑数已超出限制，无法登录！<br />如有疑问，请联系技术人员。
                return View("~/Views/Help/Msg.cshtml");
            }
            // Access is refused only when the user is neither an admin nor has the data-analysis
            // right; either one alone is enough.
            if (!ES_DtDesignAclBLL.IsAdmin(BaseInfo.UserModel) && !ES_SesLogBLL.CheckDataAnalysis(BaseInfo.UserModel))
            {
                ViewBag.Msg = LangHelper.GetString("R65536", ""); //<font color="red"><b>（1）您没有权限查看此主题<br />（2）遇到问题，请联系管理员</b></font>
                return View("~/Views/Help/Msg.cshtml");
            }

            // The user-agent test picks the view; the table tree is built only for the PC view, so
            // IndexPad never receives ViewBag.ZNodes.
            ViewBag.IsMobile = CommonHelper.IsMoblie(Request.UserAgent);
            if (!ViewBag.IsMobile)
                ViewBag.ZNodes = ES_BITableBLL.GetZNode(BaseInfo.UserModel);

            // IsAdmin is evaluated again here for the view, separate from the access check above.
            ViewBag.IsAdmin = ES_DtDesignAclBLL.IsAdmin(BaseInfo.UserModel);
            ViewBag.User = BaseInfo.UserModel;
            return View(ViewBag.IsMobile ? "IndexPad" : "IndexPC");
        }

        /// <summary>
        /// 载入数据表
        /// </summary>
        /// <returns></returns>
        public ActionResult GetTable()
        {
            // Request["tableId"] is looked up across query string, form, cookies and server
            // variables, so the id may come from any of them.
            int tableId = ConvertHelper.ToInt32(Request["tableId"]);
            ES_BITableModel tableModel = ES_BITableBLL.Get(new ES_BITableModel { TableId = tableId });
            // When no table matches, ViewBag.Table is never assigned and the partial view gets a
            // null model.
            if (tableModel != null)
            {
                ViewBag.BITable = tableModel;
                ViewBag.DesignAclList = ES_DtDesignAclBLL.GetList(new ES_DtDesignAclModel { TableId = tableId });
                ViewBag.DAUserList = ES_UserBLL.GetDAUserList();
                ViewBag.UserModel = ES_UserBLL.GetUserById(BaseInfo.UID);
                
                if (!string.IsNullOrWhiteSpace(tableModel.DataView))
                {
                    string errMsg = "";
                    // The in-memory DataView is rewritten with ToSqlTop(100) before querying, so
                    // GetTable receives the rewritten text and not the stored view text; the model
                    // is not saved here.
                    tableModel.DataView = tableModel.DataView.ToSqlTop(100);
                    ViewBag.Table = ES_BITableBLL.GetTable(tableModel, BaseInfo.UserModel, ref errMsg);
                    // Any query error is passed to the view next to the table, unlike
                    // LoadTableData, which switches to the _Msg view on error.
                    ViewBag.ErrMsg = errMsg;
                }
            }

            // ViewBag.Table doubles as the partial view's model.
            return PartialView("_Table", ViewBag.Table);
        }

        /// <summary>
        /// 载入逻辑表
        /// </summary>
        /// <returns></returns>
        public ActionResult LoadLogic()
        {
            int tableId = ConvertHelper.ToInt32(Request["tableId"]);
            ES_BITableModel tableModel = ES_BITableBLL.Get(new ES_BITableModel { TableId = tableId });
            if (tableModel != null)
            {
                ViewBag.BITable = tableModel;
                // Logic links are fetched for the whole loaded table model, not just its id.
                ViewBag.LogicList = ES_BITableLogicBLL.GetLogicList(tableModel);
            }

            return PartialView("_Logic");
        }

        /// <summary>
        /// 载入逻辑表字段
        /// </summary>
        /// <returns></returns>
        public ActionResult LoadLogicFld()
        {
            int tableId = ConvertHelper.ToInt32(Request["tableId"]);
            int desTableId = ConvertHelper.ToInt32(Request["desTableId"]);
            ES_BITableModel logicModel = ES_BITableBLL.Get(new ES_BITableModel { TableId = tableId });
            if (logicModel != null)
            {
                ViewBag.SrcBITable = logicModel;
                // With a destination id the destination table is loaded directly; without one the
                // view gets a table tree (built with no logic list) from which the user picks the
                // destination.
                if (desTableId > 0)
                {
                    ViewBag.DesBITable = ES_BITableBLL.Get(new ES_BITableModel { TableId = desTableId });
                }
                else
                {
                    ViewBag.ZNodes = ES_BITableBLL.GetZNode(BaseInfo.UserModel, null);
                }
            }

            return PartialView("_LogicFld");
        }

        /// <summary>
        /// 列出待选逻辑字段
        /// </summary>
        /// <returns></returns>
        public ActionResult WaitLogicFld()
        {
            int tableId = ConvertHelper.ToInt32(Request["tableId"]);
            int desTableId = ConvertHelper.ToInt32(Request["desTableId"]);
            // fromModel starts as an empty model and is replaced only when the table given by
            // tableId exists and desTableId is positive, so GetWaitLogicFld gets an empty model
            // rather than null when no destination is chosen.
            ES_BITableModel fromModel = new ES_BITableModel();
            ES_BITableModel toModel = ES_BITableBLL.Get(new ES_BITableModel { TableId = tableId });
            if (toModel != null && desTableId > 0)
            {
                fromModel = ES_BITableBLL.Get(new ES_BITableModel { TableId = desTableId });                        
            }
            // The table from tableId is shown as the source and the one from desTableId as the
            // destination, matching LoadLogicFld.
            ViewBag.SrcBITable = toModel;
            ViewBag.DesBITable = fromModel;
            ViewBag.Logic = ES_BITableLogicBLL.GetWaitLogicFld(toModel, fromModel);

            return PartialView("_WaitFld");
        }

        /// <summary>
        /// 设计工作界面
        /// </summary>
        /// <returns></returns>
        public ActionResult Design()
        {
            if (ES_SesLogBLL.GetByCache() == null)
            {
                ViewBag.Msg = LangHelper.GetString("R65521", ""); //已授权的电脑数已超出限制，无法登录！<br />如有疑问，请联系技术人员。
                return View("~/Views/Help/Msg.cshtml");
            }

            int tableId = ConvertHelper.ToInt32(Request["tableId"]);
            ES_BITableModel tableModel = ES_BITableBLL.Get(new ES_BITableModel { TableId = tableId });
            if (tableModel != null)
            { 
                ViewBag.BITable = tableModel;
                ViewBag.TableReNodeList = ES_BITableReNodeBLL.GetList(new ES_BITableReNodeModel { TableId = tableId });
                ViewBag.TableReGroupList = ES_BITableReGroupBLL.GetList(new ES_BITableReGroupModel { TableId = tableId });
                ViewBag.TableRelationList = ES_BITableRelationBLL.GetList(new ES_BITableRelationModel { TableId = tableId });

                // The guide settings are per user; on the first visit a row is created with both
                // guide flags on, and the value returned by Add is stored as the model's UserId.
                ES_BIGuideModel guideModel = ES_BIGuideBLL.Get(new ES_BIGuideModel { UserId = BaseInfo.UID });
                if (guideModel == null)
                {
                    guideModel = new ES_BIGuideModel { UserId = BaseInfo.UID, ShowDesignGuide = true, ShowGuide = true };
                    guideModel.UserId = ES_BIGuideBLL.Add(guideModel);
                }
                ViewBag.Guide = guideModel;

                // The table's logic links are passed into the tree builder so the workspace tree
                // is built with this table's links.
                List<ES_BITableLogicModel> logicList = ES_BITableLogicBLL.GetListByTableId(tableId);
                ViewBag.ZNodes = ES_BITableBLL.GetZNode(BaseInfo.UserModel, logicList);
            }

            return View("Design");
        }

        /// <summary>
        /// 载入查找字段界面
        /// </summary>
        /// <returns></returns>
        public ActionResult LoadFldFind()
        {
            int tableId = ConvertHelper.ToInt32(Request["tableId"]);
            int findTableId = ConvertHelper.ToInt32(Request["findTableId"]);
            ES_BITableModel tableModel = ES_BITableBLL.Get(new ES_BITableModel { TableId = tableId });
            ES_BITableModel findTableModel = ES_BITableBLL.Get(new ES_BITableModel { TableId = findTableId });
            int nodeId = ConvertHelper.ToInt32(Request["nodeId"]);
            if (tableModel != null && findTableModel != null)
            {
                // The field list is narrowed to fields whose SrcReNodeId equals the requested
                // node, so the dialog shows only that node's fields; only the in-memory model
                // changes.
                tableModel.FieldList = tableModel.FieldList.Where(o => o.SrcReNodeId == nodeId).ToList();

                ViewBag.BITable = tableModel;
                ViewBag.FindTable = findTableModel;
            }
                        
            return PartialView("_DgnFldFind");
        }

        /// <summary>
        /// 载入筛选界面
        /// </summary>
        /// <returns></returns>
        public ActionResult LoadFilter()
        {
            int tableId = ConvertHelper.ToInt32(Request["tableId"]);
            // The group id arrives as e.g. "groupId_12"; the prefix is stripped to give 12, and a
            // missing value becomes "" before conversion.
            int groupId = ConvertHelper.ToInt32((Request["groupId"] ?? "").Replace("groupId_", ""));
            int formula = ConvertHelper.ToInt32(Request["formula"]);
            ES_BITableModel tableModel = ES_BITableBLL.Get(new ES_BITableModel { TableId = tableId });
            if (tableModel != null)
            {
                // A positive formula flag wins over a group id, and a group id wins over the
                // table-level filter.
                if (formula > 0)
                {
                    ViewBag.ZNodes = ES_BITableBLL.GetZNodeWithFldByTableId(tableModel.TableId);
                    int tfid = ConvertHelper.ToInt32(Request["tfid"]);
                    if (tfid > 0)
                    {
                        ES_BITableFieldModel fieldModel = tableModel.FieldList.FirstOrDefault(o => o.TableFldId == tfid);
                        ViewBag.TFld = fieldModel;
                        // A calculated field's formula keeps its filter condition before "$$$$";
                        // e.g. "A>1$$$$SUM(x)" splits into "A>1" and "SUM(x)" and the first part
                        // is used. Regex.Escape is needed because $ is a regex anchor.
                        if (fieldModel.CalFormula.Contains("$$$$"))
                            ViewBag.FilterCond = Regex.Split(fieldModel.CalFormula, Regex.Escape("$$$$"), RegexOptions.IgnoreCase)[0];
                    }
                }
                else if (groupId > 0)
                {
                    ES_BITableReGroupModel groupModel = ES_BITableReGroupBLL.Get(new ES_BITableReGroupModel { GroupId = groupId });
                    if (groupModel != null)
                    {
                        ViewBag.FilterCond = groupModel.FilterCond; 
                    }
                    // In group mode the field tree is limited to the group, and the group's own
                    // filter condition is shown.
                    ViewBag.ZNodes = ES_BITableBLL.GetZNodeWithFldByGroupId(groupId);
                }
                else
                {
                    ViewBag.ZNodes = ES_BITableBLL.GetZNodeWithFldByTableId(tableId);
                    // Table mode shows the table-wide filter condition with a tree of all its
                    // fields.
                    ViewBag.FilterCond = tableModel.FilterCond;
                }
                
                ViewBag.BITable = tableModel;
            }

            return PartialView("_DgnFilter");
        }

        /// <summary>
        /// 载入关系界面
        /// </summary>
        /// <returns></returns>
        public ActionResult LoadRelation()
        {
            int tableId = ConvertHelper.ToInt32(Request["tableId"]);
            int reId = ConvertHelper.ToInt32(Request["reId"]);
            ES_BITableModel tableModel = ES_BITableBLL.Get(new ES_BITableModel { TableId = tableId });
            if (tableModel != null)
            {
                List<ES_BITableReNodeModel> nodeList = ES_BITableReNodeBLL.GetList(new ES_BITableReNodeModel { TableId = tableModel.TableId });
                // Relations are ordered by ReId, so each FirstOrDefault below picks the match with
                // the lowest ReId.
                var relationList = ES_BITableRelationBLL.GetList(new ES_BITableRelationModel { TableId = tableModel.TableId }).OrderBy(o => o.ReId);                
                ViewBag.BITable = tableModel;
                // A positive reId opens an existing relation; otherwise a new relation between the
                // two clicked nodes is prepared from srcId, desId and reType.
                if (reId > 0) //载入关系
                {
                    var relation = ES_BITableRelationBLL.Get(new ES_BITableRelationModel {ReId = reId });
                    ViewBag.TableRelation = relation;
                    ViewBag.TableReFldList = ES_BITableReFldBLL.GetList(new ES_BITableReFldModel { ReId = reId });
                    List<ES_BITableModel> srcList = new List<ES_BITableModel>(), desList = new List<ES_BITableModel>();
                    List<ES_BITableReNodeModel> nList = new List<ES_BITableReNodeModel>();
                    // A group side offers every table of the group, unless one of its nodes is the
                    // left end of a relation with ReType 10; then only that node's table is
                    // offered. E.g. group 5 with nodes 7 and 8, where a type-10 relation has
                    // LNodeId 8, gives a source list of one table.
                    if (relation.LGroupId > 0)
                    {
                        nList = nodeList.Where(o => o.GroupId == relation.LGroupId).ToList();
                        foreach (var node in nList) //如果最终数据表是核心表，则只选该表
                        {
                            var rModel = relationList.FirstOrDefault(o => o.LNodeId == node.NodeId);
                            if (rModel != null && rModel.ReType == 10)
                            {
                                // Clearing the list inside the foreach is followed at once by
                                // break, so the enumerator is never advanced after the change and
                                // no collection-modified exception is raised.
                                nList.Clear();
                                nList.Add(node);
                                break;
                            }
                        }
                    }
                    else
                        nList = nodeList.Where(o => o.NodeId == relation.LNodeId).ToList();
                    // Each chosen node is turned into its full table model through NodeTableId,
                    // one Get call per node.
                    foreach (var item in nList)
                    {
                        srcList.Add(ES_BITableBLL.Get(new ES_BITableModel { TableId = item.NodeTableId }));
                    }
                    ViewBag.SrcList = srcList;

                    // The right side repeats the rule using RNodeId, so a node is narrowed on only
                    // when it is the right end of a type-10 relation.
                    if (relation.RGroupId > 0)
                    {
                        nList = nodeList.Where(o => o.GroupId == relation.RGroupId).ToList();
                        foreach (var node in nList) //如果最终数据表是核心表，则只选该表
                        {
                            var rModel = relationList.FirstOrDefault(o => o.RNodeId == node.NodeId);
                            if (rModel != null && rModel.ReType == 10)
                            {
                                nList.Clear();
                                nList.Add(node);
                                break;
                            }
                        }
                    }
                    else
                        nList = nodeList.Where(o => o.NodeId == relation.RNodeId).ToList();
                    foreach (var item in nList)
                    {
                        desList.Add(ES_BITableBLL.Get(new ES_BITableModel { TableId = item.NodeTableId }));
                    }
                    ViewBag.DesList = desList;
                }
                else //选择两个节点之间的关系
                {
                    // srcId and desId are either "groupId_N" for a group or "nodeId_N" for a
                    // single node; the prefix decides which lookup follows.
                    string srcId = ConvertHelper.ToString(Request["srcId"]);
                    string desId = ConvertHelper.ToString(Request["desId"]);
                    string rType = ConvertHelper.ToString(Request["reType"]);

                    // A new relation gets ReType 1 when reType is "join" and 10 for any other
                    // value, including a missing one.
                    ViewBag.TableRelation = new ES_BITableRelationModel { ReType = rType == "join" ? 1 : 10 };

                    List<ES_BITableModel> srcList = new List<ES_BITableModel>();
                    List<ES_BITableReNodeModel> nList = new List<ES_BITableReNodeModel>();
                    if (srcId.Contains("groupId_"))
                    {
                        nList = nodeList.Where(o => o.GroupId == ConvertHelper.ToInt32(srcId.Replace("groupId_", ""))).ToList();
                        foreach (var node in nList) //如果最终数据表是核心表，则只选该表
                        {
                            var rModel = relationList.FirstOrDefault(o => o.LNodeId == node.NodeId);
                            if (rModel != null && rModel.ReType == 10)
                            {
                                nList.Clear();
                                nList.Add(node);
                                break;
                            }
                        }
                    }
                    else
                        nList = nodeList.Where(o => o.NodeId == ConvertHelper.ToInt32(srcId.Replace("nodeId_", ""))).ToList();
                    foreach (var item in nList)
                    {
                        srcList.Add(ES_BITableBLL.Get(new ES_BITableModel { TableId = item.NodeTableId }));
                    }
                    ViewBag.SrcList = srcList;

                    List<ES_BITableModel> desList = new List<ES_BITableModel>();
                    // The destination side follows the same group and node rules as the source
                    // side, matching groups by RNodeId.
                    if (desId.Contains("groupId_"))
                    {
                        nList = nodeList.Where(o => o.GroupId == ConvertHelper.ToInt32(desId.Replace("groupId_", ""))).ToList();
                        foreach (var node in nList) //如果最终数据表是核心表，则只选该表
                        {
                            var rModel = relationList.FirstOrDefault(o => o.RNodeId == node.NodeId);
                            if (rModel != null && rModel.ReType == 10)
                            {
                                nList.Clear();
                                nList.Add(node);
                                break;
                            }
                        }
                    }
                    else
                        nList = nodeList.Where(o => o.NodeId == ConvertHelper.ToInt32(desId.Replace("nodeId_", ""))).ToList();
                    foreach (var item in nList)
                    {
                        desList.Add(ES_BITableBLL.Get(new ES_BITableModel { TableId = item.NodeTableId }));
                    }
                    ViewBag.DesList = desList;
                }
            }

            return PartialView("_DgnRelation");
        }

        /// <summary>
        /// 加载工作界面数据
        /// </summary>
        /// <returns></returns>
        public ActionResult LoadTableData()
        {
            int tableId = ConvertHelper.ToInt32(Request["tableId"]);
            ES_BITableModel tableModel = ES_BITableBLL.Get(new ES_BITableModel { TableId = tableId });
            // ViewBag.BITable is set before the null check, so the view sees null when the table
            // does not exist.
            ViewBag.BITable = tableModel;
            if (tableModel != null)
            {
                if (!string.IsNullOrWhiteSpace(tableModel.DataView))
                {
                    string errMsg = "";
                    // Only the first 100 rows are requested by rewriting the in-memory DataView,
                    // as in GetTable.
                    tableModel.DataView = tableModel.DataView.ToSqlTop(100);
                    ViewBag.Table = ES_BITableBLL.GetTable(tableModel, BaseInfo.UserModel, ref errMsg);
                    // A query error replaces the whole data view with the _Msg partial carrying
                    // the error text.
                    if (!string.IsNullOrWhiteSpace(errMsg))
                    {
                        ViewBag.Msg = errMsg;
                        return PartialView("_Msg");
                    }
                }
            }

            return PartialView("_DgnTableData");
        }

        /// <summary>
        /// 加载字段属性界面
        /// </summary>
        /// <returns></returns>
        public ActionResult LoadFldProp()
        {
            int tableId = ConvertHelper.ToInt32(Request["tableId"]);
            // The field is matched on TableFldId against the tfid request value; ViewBag.TFld is
            // null when no field has that id.
            ES_BITableModel tableModel = ES_BITableBLL.Get(new ES_BITableModel { TableId = tableId });
            //加载字段属性
            ViewBag.TFld = tableModel.FieldList.FirstOrDefault(o => o.TableFldId == ConvertHelper.ToInt32(Request["tfid"]));
            
            return PartialView("_DgnFldProp");
        }

        /// <summary>
        /// 加载字段重命名界面
        /// </summary>
        /// <returns></returns>
        public ActionResult LoadFldRename()
        {
            // Loads the same field as LoadFldProp by tableId and tfid, but for the rename dialog.
            int tableId = ConvertHelper.ToInt32(Request["tableId"]);
            ES_BITableModel tableModel = ES_BITableBLL.Get(new ES_BITableModel { TableId = tableId });
            //加载字段属性
            ViewBag.TFld = tableModel.FieldList.FirstOrDefault(o => o.TableFldId == ConvertHelper.ToInt32(Request["tfid"]));

            return PartialView("_DgnFldRename");
        }

        /// <summary>
        /// 加载类别树
        /// </summary>
        /// <returns></returns>
        public ActionResult LoadTree()
        {
            // The class tree needs no request values; it is built solely by
            // ES_TmpClassBLL.GetZNode.
            ViewBag.ZNodes = ES_TmpClassBLL.GetZNode();
            return PartialView("_ClassTree");
        }
    }
}
