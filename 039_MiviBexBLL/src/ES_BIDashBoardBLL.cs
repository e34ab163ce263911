/*
 * Manages BI dashboard records, together with the business-object (BO) entry and the
 * access-control (ACL) rows tied to each one. It also builds JSON tree nodes of dashboards for a
 * user. Add allocates an id, writes the BO, then the dashboard row, then a default full-rights
 * grant for the creator. Delete removes these in reverse order, components first. Get, GetList and
 * the existence checks pass straight to ES_BIDashBoardDAL against the database named by
 * ES_ApplicationBLL.GetDBName(0). The two tree builders combine template classes, dashboards and,
 * optionally, components, and run each dashboard through CheckReadRight, which reads the ACL rows
 * that Add creates.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using MiviBex.DAL;
using MiviBex.Model;
using MiviBex.Common;

namespace MiviBex.BLL
{
    /// <summary>
    /// 仪表盘业务处理类
    /// </summary>
    public class ES_BIDashBoardBLL
    {

        #region 基础CURD

        /// <summary>
        /// 用于构造一个对象，并插入到对应的表格中
        /// </summary>
        /// <param name="model">对象内容</param>
        public static int Add(ES_BIDashBoardModel model)
        {
            //获取对象唯一码
            int objId = ES_SysIdDAL.GetSysId(CESEnum_SysId.DashBoard, 1, ES_ApplicationBLL.GetDBName(0));

            // The BO row uses the new objId and is written before the dashboard row, so the
            // dashboard and its BO carry the same id. ObjNo is the prefix plus that id; for
            // example, objId 57 gives "BIDASHBOARD_57".
            ES_BoBLL.Add(new ES_BOModel() { ObjId = objId, ObjNo = "BIDASHBOARD_" + objId,
                ObjType = (int)CESEnum_BOType.BIDashBoard, ClassId = model.ClassId, OpType = 1,
                ObjName = model.BoardName, QryOnly = 0, CreUId = model.CreateUserId, CreUName = model.CreateUser });

            model.ObjId = objId;
            // Null strings are replaced with empty ones before the insert. CreateTime and ThemeId
            // are always overwritten here, so any values the caller supplies for them are ignored.
            model.BoardName = model.BoardName ?? String.Empty;
            model.SharePublishUrl = model.SharePublishUrl ?? String.Empty;
            model.CreateUser = model.CreateUser ?? String.Empty;
            model.CreateTime = DateTime.Now;
            model.ThemeId = 1;
            var rs = ES_BIDashBoardDAL.Add(model, ES_ApplicationBLL.GetDBName(0));
            // The default grant is added only when the DAL insert reports a positive result. A
            // zero or negative result is returned to the caller and no ACL row is written.
            if (rs > 0)
            { //添加所有默认权限
                // Looks up the built-in role flagged as all rights. If it is absent, the dashboard
                // is still created but its creator gets no explicit grant, so CheckReadRight then
                // admits only admins or users whose role has an ACL entry.
                var role0 = ES_RoleBLL.Get(new ES_RoleModel() { BuiltInId = (int)CESEnum_DefaultRight.AllRight, BuiltIn = (int)CESEnum_BuiltIn.Yes });
                if (role0 != null)
                {
                    // The grant is per user (AuthTo_user), with read, export, create, update and
                    // delete all set to 1 and empty field lists. The user branch of CheckReadRight
                    // matches this row by UserId alone.
                    ES_AclBLL.Add(new ES_AclModel() { ObjId = rs, AuthBy = (int)CESEnum_AuthBy.AuthTo_user
                        , UserId = model.CreateUserId, RoleId = role0.RoleId, DeptIds = "", R = 1, Export = 1, C = 1, U = 1, D = 1, FillFlds = "", HiddenFlds = "", ByFlds = "", ExpDesc = "", ExpSpec = "" });
                }
            }
            return rs;
        }

        /// <summary>
        /// 用于更新一个仪表盘看板对应表格中的数据
        /// </summary>
        /// <param name="model">对象内容</param>
        public static int Update(ES_BIDashBoardModel model)
        {
            //更新归类的BO也刷新一下类型
            var bo = ES_BoBLL.Get(new ES_BOModel() { ObjId = model.ObjId });
            // The BO is touched only when the class changes. A rename without a class change
            // leaves the BO's ObjName as it was, and a missing BO is skipped silently.
            if (bo != null && bo.ClassId != model.ClassId)
            {
                bo.ClassId = model.ClassId;
                bo.UpdTime = DateTime.Now;
                //把BO的名称也一起更新
                bo.ObjName = model.BoardName;
                ES_BoBLL.Update(bo);
            }

            // The dashboard row itself is always updated, whatever happened to the BO.
            return ES_BIDashBoardDAL.Update(model, ES_ApplicationBLL.GetDBName(0));
        }

        /// <summary>
        /// 根据对象唯一码，从对应表格中删除数据
        /// </summary>
        /// <param name="objId">对象唯一码</param>
        public static int Delete(int objId)
        {
            //删除关联的组件
            var componentlist = ES_BIComponentBLL.GetList(new ES_BIComponentModel() { ObjId = objId }, false);
            // Components are removed one at a time through ES_BIComponentBLL.Delete, so whatever
            // that method does per component also runs. The BO, the ACL rows and finally the
            // dashboard row are deleted after them.
            foreach (var v in componentlist)
            {
                ES_BIComponentBLL.Delete(v.CId);
            }
            //删除bo
            ES_BoBLL.Delete(objId);
            //删除授权配置
            ES_AclBLL.DeleteByObjId(objId);
            // Only the DAL result for the dashboard row is returned; the results of the component,
            // BO and ACL deletions are not checked.
            return ES_BIDashBoardDAL.Delete(objId, ES_ApplicationBLL.GetDBName(0));
        }



        /// <summary>
        /// 从对应表主键或特殊条件中获取该对象实体
        /// </summary>
        /// <param name="model">获取仪表盘看板实体对象</param>
        /// <returns>仪表盘看板实体对象</returns>
        public static ES_BIDashBoardModel Get(ES_BIDashBoardModel model)
        {
            // Either a positive ObjId or a non-blank share URL must identify the board. With
            // neither, the method returns null without querying.
            if (model.ObjId < 1 && String.IsNullOrWhiteSpace(model.SharePublishUrl)) { return null; }

            string dbName = ES_ApplicationBLL.GetDBName(0);
            ES_BIDashBoardModel rs = ES_BIDashBoardDAL.Get(model, dbName);
            if (rs != null)
            {
                // Attaches the classification record so callers get the class along with the
                // board. A ClassId of 0 still triggers this lookup.
                rs.TmpClass = ES_TmpClassBLL.Get(new ES_TmpClassModel() { ClassId = rs.ClassId });
            }
            return rs;
        }

        /// <summary>
        /// 获取对应的序列对象
        /// </summary>
        /// <returns></returns>
        public static List<ES_BIDashBoardModel> GetList(ES_BIDashBoardModel model)
        {
            // A null model is passed straight to the DAL, and the tree builders rely on this to
            // fetch all dashboards.
            return ES_BIDashBoardDAL.GetList(model, ES_ApplicationBLL.GetDBName(0));
            
        }

        #endregion

        #region 业务相关


        /// <summary>
        /// 检查指定的名称是否已经存在了
        /// </summary>
        /// <param name="model">名称</param>
        /// <returns>存在返回true，否则false</returns>
        public static bool BoardNameIsExist(ES_BIDashBoardModel model)
        {
            // The DAL returns a matching record or null, so a non-null result means the name is
            // already taken.
            return (ES_BIDashBoardDAL.BoardNameIsExist(model, ES_ApplicationBLL.GetDBName(0))!=null);
        }

        /// <summary>
        /// 检查指定的分享地址是否已经存在了
        /// </summary>
        /// <param name="model">名称</param>
        /// <returns>存在返回true，否则false</returns>
        public static bool ShareUrlIsExist(ES_BIDashBoardModel model)
        {
            // Uses the same pattern as the name check, applied to the share URL.
            return (ES_BIDashBoardDAL.ShareUrlIsExist(model, ES_ApplicationBLL.GetDBName(0)) != null);
        }


        /// <summary>
        /// 检查用户是否具有读取仪表盘的权限
        /// </summary>
        /// <param name="user">取用户信息是为了解决admin权限的问题</param>
        /// <param name="objId">仪表盘编号</param>
        /// <param name="roles">用户读取权限</param>
        /// <returns>有权限返回true，否则false</returns>
        public static bool CheckReadRight(ES_SesLogModel user, int objId, BOList<ESUserRole> roles)
        {
            //检查是否具有读BO的权限
            var acllist = ES_AclBLL.GetList(new ES_AclModel() { ObjId = objId }, false);

            //超级管理员直接返回权限通道
            if (ES_DtDesignAclBLL.IsAdmin(user) || acllist.FirstOrDefault(o => o.AuthBy == (int)CESEnum_AuthBy.AuthTo_user && o.UserId == user.UserId) != null)
            {
                // Admins and users holding a direct user grant pass before any role is examined.
                // The ACL list is loaded first in either case.
                return true;
            }

            //遍历用户组关联的角色编号和BO
            foreach (var role in roles)
            {
                //指定读者角色读
                var acl = acllist.FirstOrDefault(o => o.AuthBy == (int)CESEnum_AuthBy.AuthTo_Role && o.RoleId == role.RoleId);
                //是否有成员读BO权限["全部用户","指定组织","指定角色","指定用户"
                if (acl != null && ((acl.DeptScope == 0 || role.DeptScope == 0 || acl.DeptIds.ToInt32Array(',').Intersect(role.DeptIds.ToInt32Array(',')).Count() > 0)))
                {
                    // A role grant passes when either side has DeptScope 0, or when the two
                    // comma-separated department lists share an id. For example, acl DeptIds "3,5"
                    // and role DeptIds "5,8" share 5 and pass, while "3" and "8" do not.
                    return true;
                }
            }

            // With no admin status, direct grant or matching role grant, read access is denied. An
            // empty roles list always ends here unless the user is an admin or has a direct grant.
            return false;
        }
        #endregion
        #region 获取仪表盘树结构

        /// <summary>
        /// 组树，用于获取数据集向导中的curBoId
        /// </summary>
        /// <param name="user">用户信息通过用户获取权限范围更安全，但不处理就是所有</param>
        /// <param name="bindComponent">是否绑定组件定义,不绑定情况下就是列出 仪表盘定义</param>
        /// <param name="curObjId">当前仪表盘定义编号，选择定义去掉自己，用于创建关系定义时候选择相关人</param>
        /// <param name="onlinePublish">是否控制定义成功已经发布了才去返回记录，绑定定义主要允许返回成员没发布定义，因为允许发起，并缓存数据上传</param>
        /// <param name="onlyCreate">只显示创建人的定义</param>
        /// <param name="onlyStatus">只显示在线定义</param>
        /// <returns>树节点的JSON</returns>
        public static string GetZNode(ES_SesLogModel user = null, bool bindComponent = false, int curObjId = 0, bool onlinePublish = true,bool onlyCreate=false,bool onlyStatus=true)
        {
            // Template classes become folder nodes whose id and pId are the class id and its
            // parent id.
            List<ES_TmpClassModel> tmplist = ES_TmpClassBLL.GetList(null);
            // Every node in this method is the same anonymous type, because all initializers use
            // identical property names, types and order. Adding or reordering a property in any
            // one of them makes retval.Add fail to compile.
            var zNodes = tmplist.Select(o => new { id = o.ClassId, pId = o.SuperId, name = o.ClassName, open = false, isldentify = false, icon = NodeIcon.FolderIcon, objId = 0, TypeId = 0, data = o.ClassName, navtype = 0 });
            // Without a user, only the folder tree is returned, with no dashboards and no rights
            // check.
            if (user == null) { return zNodes.ToJson(); }

            List<ES_BIDashBoardModel> bolist = (GetList(null));
            if (onlinePublish) { bolist = bolist.Where(b => b.OnlinePublish == true).ToList(); }
            var retval = zNodes.ToList();
            // Ids for dashboard and component nodes start above the largest class id so they never
            // clash with folder ids. With classes 1 to 12, the first board gets 13, its two
            // components get 14 and 15, and the next board gets 16.
            int tmpid = retval.Count <= 0 ? 0 : retval.Max(o => o.id);
            // Roles are loaded once and reused for every CheckReadRight call below.
            var roles = ES_UserBLL.GetUserById(user.UserId).Roles;
            var componentlist = bindComponent ? ES_BIComponentBLL.GetList(null, false) : null;
            //加入对象的内容
            foreach (var c in zNodes)
            {
                //查询出对象1
                var boarditems = bolist.Where(o => o.ClassId == c.id);
                foreach (var b in boarditems)
                {
                    // Filters apply in this order: inactive boards, the current board when binding
                    // components, boards by other creators when onlyCreate is set, and then the
                    // ACL check, which is the only one that queries the database.
                    if (onlyStatus && !b.Status) { continue; }
                    if (bindComponent && b.ObjId == curObjId) { continue; }
                    if (onlyCreate && b.CreateUserId != user.UserId) { continue; }
                    if (!CheckReadRight(user, b.ObjId, roles)) { continue; }
                    int pId = ++tmpid;
                    retval.Add(new { id = pId, pId = c.id, name = b.BoardName, open = false, isldentify = false, icon = NodeIcon.BIDashBoardIcon, objId = b.ObjId, 
                        TypeId = 0, data = b.BoardName, navtype = 0
                    });
                    // Component nodes hang under the board node just added, using its generated id
                    // as pId, with the component id in TypeId and its type in navtype.
                    if (componentlist != null && componentlist.Count > 0)
                    {
                        foreach (var v in componentlist.Where(o => o.ObjId == b.ObjId))
                        {
                            tmpid++;
                            retval.Add(new { id = tmpid, pId = pId, name = v.Title, open = false, isldentify = false, icon = NodeIcon.BIAnaysisIcon, 
                                objId = b.ObjId, TypeId = v.CId, data = v.Title, navtype = v.Type  });
                        }
                    }
                }
            }


            //将还没设置类型的仪表盘放到根目录下
            var objs = bolist.Where(b => b.ClassId ==0);
            // Boards with ClassId 0 go under the root (pId 0). A board whose ClassId is neither 0
            // nor a listed class gets no node at all.
            foreach (var b in objs)
            {
                if (onlyStatus && !b.Status) { continue; }
                if (bindComponent && b.ObjId == curObjId) { continue; }
                if (onlyCreate && b.CreateUserId != user.UserId) { continue; }
                if (!CheckReadRight(user, b.ObjId, roles)) { continue; }
                int pId = ++tmpid;
                retval.Add(new { id = pId, pId = 0, name = b.BoardName, open = false, isldentify = false, icon = NodeIcon.BIDashBoardIcon, 
                    objId = b.ObjId, TypeId = 0, data = b.BoardName, navtype = 0
                });
                if (componentlist != null && componentlist.Count > 0)
                {
                    foreach (var v in componentlist.Where(o => o.ObjId == b.ObjId))
                    {
                        tmpid++;
                        retval.Add(new { id = tmpid, pId = pId, name = v.Title, open = false, isldentify = false, icon = NodeIcon.BIAnaysisIcon, 
                            objId = b.ObjId, TypeId = v.CId, data = v.Title, navtype = v.Type});
                    }
                }
            }
            
            // Sorting by id puts all folders first, because every class id is at or below the
            // starting counter, followed by boards and components in the order they were numbered.
            retval = retval.OrderBy(o => o.id).ToList();//按编号顺序排列
            return retval.ToJson();
        }


        /// <summary>
        /// 组树，用于创建链接的时候显示BO
        /// </summary>
        /// <param name="user">用户信息通过用户获取权限范围更安全，但不处理就是所有</param>
        /// <param name="bindComponent">是否绑定组件定义</param>
        /// <param name="curObjId">当前仪表盘定义编号</param>
        /// <param name="onlinePublish">是否控制定义成功已经发布了才去返回记录</param>
        /// <returns>树节点的JSON</returns>
        public static string GetHomeZNode(ES_SesLogModel user = null, bool bindComponent = false, int curObjId = 0, bool onlinePublish = true)
        {
            // Builds the same node shape as GetZNode, but shows only folders that lead to at least
            // one visible board, and always skips inactive boards.
            List<ES_TmpClassModel> tmplist = (ES_TmpClassBLL.GetList(null));
            var zNodes = tmplist.Select(o => new { id = o.ClassId, pId = o.SuperId, name = o.ClassName, open = false, isldentify = false, icon = NodeIcon.FolderIcon, 
                objId = 0, TypeId = 0, data = o.ClassName, navtype = 0
            });
            if (user == null) { return zNodes.ToJson(); }
            List<ES_BIDashBoardModel> bolist = (GetList(null));
            if (onlinePublish) { bolist = bolist.Where(b => b.OnlinePublish == true).ToList(); }
            var retval = zNodes.ToList();
            int tmpid = retval.Count <= 0 ? 0 : retval.Max(o => o.id);
            // tmpid is taken from the full folder list before clearing, so generated ids still
            // stay above every class id even though folders are now added back only when needed.
            retval.Clear();  //控制类型树重新加载问题，为此需要加控制

            var roles = ES_UserBLL.GetUserById(user.UserId).Roles;
            var componentlist = bindComponent ? ES_BIComponentBLL.GetList(null, false) : null;
            //加入对象的内容
            foreach (var c in zNodes)
            {
                //查询出对象1
                var boarditems = bolist.Where(o => o.ClassId == c.id && o.Status == true);
                foreach (var b in boarditems)
                {
                    if (bindComponent && b.ObjId == curObjId) { continue; }
                    if (!CheckReadRight(user, b.ObjId, roles)) { continue; }

                    int pId = ++tmpid;
                    retval.Add(new { id = pId, pId = c.id, name = b.BoardName, open = false, isldentify = false, icon = NodeIcon.BIDashBoardIcon, 
                        objId = b.ObjId, TypeId = 0, data = b.BoardName, navtype = 0
                    });
                    // After a board is added, its folder is added if it is not present yet.
                    var retnode1 = retval.FirstOrDefault(o => o.id == c.id);
                    if (retnode1 == null) { retval.Add(c); }
                    var pid = c.pId;
                    // Climbs the SuperId chain, adding each missing ancestor, until it reaches a
                    // parent id of 0 or an id with no class. For example, a board in class 7 whose
                    // parent is 3, with 3 under the root, adds folders 7 and then 3.
                    while (pid > 0)
                    {
                        var pnode = zNodes.FirstOrDefault(o => o.id == pid);
                        pid = pnode != null ? pnode.pId : 0;
                        if (pnode != null && retval.FirstOrDefault(o => o.id == pnode.id) == null) { retval.Add(pnode); }
                        if (pid == 0) { break; }
                    }
                    if (componentlist != null && componentlist.Count > 0)
                    {
                        foreach (var v in componentlist.Where(o => o.ObjId == b.ObjId))
                        {
                            tmpid++;
                            retval.Add(new { id = tmpid, pId = pId, name = v.Title, open = false, isldentify = false, icon = NodeIcon.BIAnaysisIcon, 
                                objId = b.ObjId, TypeId = v.CId, data = v.Title, navtype = v.Type
                            });
                        }
                    }
                }
            }


            //将还没设置类型的仪表盘放到根目录下
            var objs = bolist.Where(b => b.ClassId == 0 && b.Status == true);
            foreach (var b in objs)
            {
                if (bindComponent && b.ObjId == curObjId) { continue; }
                if (!CheckReadRight(user, b.ObjId, roles)) { continue; }
                int pId = ++tmpid;
                retval.Add(new { id = pId, pId = 0, name = b.BoardName, open = false, isldentify = false, icon = NodeIcon.BIDashBoardIcon, 
                    objId = b.ObjId, TypeId = 0, data = b.BoardName, navtype = 0
                });
                if (componentlist != null && componentlist.Count > 0)
                {
                    foreach (var v in componentlist.Where(o => o.ObjId == b.ObjId))
                    {
                        tmpid++;
                        retval.Add(new { id = tmpid, pId = pId, name = v.Title, open = false, isldentify = false, icon = NodeIcon.BIAnaysisIcon, 
                            objId = b.ObjId, TypeId = v.CId, data = v.Title , navtype = v.Type});
                    }
                }
            }

            // Unlike GetZNode, this list is not sorted, so a folder may appear after the board
            // that first pulled it in.
            return retval.ToJson();
        }

        #endregion
        #region 其他UPD的帮助功能

        /// <summary>
        /// 修理无效的类型使用
        /// </summary>
        /// <returns></returns>
        public static int FixInvalidClassId()
        {
            // Delegates entirely to the DAL and returns its integer result.
            return ES_BIDashBoardDAL.FixInvalidClassId(ES_ApplicationBLL.GetDBName(0));
        }
        #endregion
    }
}
