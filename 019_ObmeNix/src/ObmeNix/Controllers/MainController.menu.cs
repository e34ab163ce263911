/*
 * Maintains the custom menu of one WeChat account. ManageMenu renders the menu tree. SaveMenu,
 * DeleteMenu and OrderMenu change rows and reply with JSON holding the error fields plus a tree
 * rebuilt by TvNodeMenuManager.GetTreeVeiwList: the tree list goes in data and the string-keyed
 * menu dictionary in data2. CreateMenu turns the stored rows into WeChat's menu JSON and sends it
 * through StateManager.wxApiCaller. SaveMenu rebuilds LinkUrl for menu types 1 and 2 from the
 * account's WxAccount and the menu's LinkObjId before storing the row.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.Mvc;
using ESCore;
using BriroDor.Models;
using BriroDor.ValueObject;
using BriroDor.Public;
using ClESRule;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using ObmeNix.Models;
using CLDBCommon;

namespace ObmeNix.Controllers
{
    public partial class MainController : _BaseController
    {
        //显示菜单树
        public ActionResult ManageMenu(int mpId)
        {
            ViewBag.SuccessInfo = "";
            ViewBag.MpId = mpId;
            Dictionary<string, EsWxMenu> nodes;
            CESTypeConnState connState = CurrentEsConnState();
            if (connState.assigned == 0)
            {
                SetErrorIntoViewBag(m_err);
                nodes = new Dictionary<string, EsWxMenu>();
                return View(nodes);
            }

            //先获取树视图
            TvNodeMenuManager menuTree = new TvNodeMenuManager();
            nodes = new Dictionary<string, EsWxMenu>();
            // GetTreeVeiwList returns the tree nodes for the view and fills nodes with the menu
            // rows keyed by string.
            IList<TvNodeMenu> nodeMenus  = menuTree.GetTreeVeiwList(connState.db, mpId, out nodes);
            ViewBag.TreeView = nodeMenus;
            ViewBag.NodeMenus = null;

            //然后将第一个菜单的属性的菜单显示出来
            if (nodes !=null && nodes.Count > 0)
            {
                // The properties panel starts on whichever menu the dictionary enumerates first.
                ViewBag.NodeMenus = nodes.ElementAt(0).Value;
            }

            //其次将模板类型信息添加
            ESTmpClassRepo tmpCs = new ESTmpClassRepo();
            tmpCs.Connect(connState, "", "");
            ESTmpClasss lst = tmpCs.GetAll(0);
            // Template classes are read with parent id 0 and turned into one nested JSON string
            // for the client-side tree.
            ViewBag.TempClsNodesJsonString = _GetTmpClassJsonString(lst,0, true);
            return View(nodes);
        }

        /// <summary>
        /// Returns the partial view with no model.
        /// </summary>
        public PartialViewResult ChildNode()
        {
            return PartialView();
        }

        //添加菜单到微信平台
        [HttpPost]
        public string CreateMenu(int mpId)
        {
            CESTypeConnState connState = CurrentEsConnState();
            if (connState.assigned == 0)
            {
                SetErrorIntoViewBag(m_err);
                return JsonConvert.SerializeObject(new { ErrNumber = m_err.ErrNumber, ErrDescription = m_err.ErrDescription });
            }
            EsWxMenuManager wxMenuMan = new EsWxMenuManager(connState.db);
            IEnumerable<EsWxMenu> menus = wxMenuMan.GetAll(mpId);
            // With no stored menus, nothing is sent to WeChat and success is reported.
            if (menus.Count() == 0) { return JsonConvert.SerializeObject(new { ErrNumber = 0, ErrDescription = "" }); }
            // Only rows with SuperId 0 become top-level buttons, and only their direct children
            // are looked up. Rows nested deeper do not appear in the request.
            List<EsWxMenu> parentNodes = menus.Where(e1 => e1.SuperId == 0).ToList<EsWxMenu>();
            JArray arr = new JArray();
            List<EsWxMenu> childNodes;
            JArray childArr;
            foreach (EsWxMenu oMenu in parentNodes)
            {
                childNodes = menus.Where(e1 => e1.SuperId == oMenu.Id).ToList<EsWxMenu>();
                // A top-level row without children becomes a click button keyed by "V1001" plus
                // its Id, so Id 7 gives "V10017". A row with children becomes a named group, and
                // each of its sub_button entries uses the child's LinkUrl as its key.
                if (childNodes.Count() == 0)
                {
                    arr.Add(new JObject(
                        new JProperty("type", "click"),
                        new JProperty("name", oMenu.Name),
                        new JProperty("key", "V1001" + oMenu.Id),
                        new JProperty("url", oMenu.LinkUrl)
                        ));
                }
                else
                {
                    childArr = new JArray();
                    foreach (EsWxMenu oChildMenu in childNodes)
                    {
                        childArr.Add(new JObject(
                            new JProperty("type", "click"),
                            new JProperty("name", oChildMenu.Name),
                            new JProperty("key", oChildMenu.LinkUrl)
                            ));
                    }
                    arr.Add(new JObject(
                        new JProperty("name", oMenu.Name),
                        new JProperty("sub_button", childArr)
                        ));
                }
            }
            // The request body has the shape {"button":[...]}.
            string wxMenuStr = new JObject(new JProperty("button", arr)).ToString();
            string result = StateManager.wxApiCaller.CreateMenu(wxMenuStr);
            // Success is recognised by the text "errmsg":"ok" in the raw response. Any other
            // response is returned as the error description with code -1.
            if(result.Contains("\"errmsg\":\"ok\""))
            {
                return JsonConvert.SerializeObject(new { ErrNumber = 0, ErrDescription = "成功生成菜单,注意需要等待一段时间微信平台才会刷菜单，一般1分钟之内的时间，因为有cache要等有效期过去才能完全同步。" });
            }
            return JsonConvert.SerializeObject(new { ErrNumber = -1, ErrDescription =result});
        }

        [HttpPost]
        public string DeleteMenu(int mpId,EsWxMenu menu)
        {
            CESTypeConnState connState = CurrentEsConnState();
            if (connState.assigned == 0)
            {
                SetErrorIntoViewBag(m_err);
                return JsonConvert.SerializeObject(new { ErrNumber = m_err.ErrNumber, ErrDescription = m_err.ErrDescription });
            }
            EsWxMenuManager wxMenuMan = new EsWxMenuManager(connState.db);
            // A failed delete copies the manager's error into m_err, but the tree is still rebuilt
            // and returned alongside it.
            if (!wxMenuMan.Delete(menu.Id))
            {
                m_err = wxMenuMan.Err;
            }

            //然后更新树
            TvNodeMenuManager menuTree = new TvNodeMenuManager();
            Dictionary<string, EsWxMenu> nodes = new Dictionary<string, EsWxMenu>();
            IList<TvNodeMenu> menuNodes = menuTree.GetTreeVeiwList(connState.db, mpId, out nodes);

            return JsonConvert.SerializeObject(new { ErrNumber = m_err.ErrNumber, ErrDescription = m_err.ErrDescription, data = menuNodes, data2 = nodes });
        }

        [HttpPost]
        public string SaveMenu(int mpId,EsWxMenu mp)
        {
            // A menu posted without a name is stored with a placeholder prompt as its name.
            if (mp.Name == null) { mp.Name = "请输入菜单名称"; }
            CESTypeConnState connState = CurrentEsConnState();
            if (connState.assigned == 0)
            {
                SetErrorIntoViewBag(m_err);
                return JsonConvert.SerializeObject(new { ErrNumber = m_err.ErrNumber, ErrDescription = m_err.ErrDescription });
            }
            EsWxMenuManager wxMenuMan = new EsWxMenuManager(connState.db);
            //首先更新自己
            //先获取当前微信公众号账户信息
            EsWxMp wxMp;
            EsWxMpManager wxMpMan = new EsWxMpManager();
            // The account row supplies the WxAccount used in the link URLs below.
            wxMp = wxMpMan.GetOne(mpId);

            //与三种类型相关的链接组装
            if (mp.MenuType == 1)//跳转到菜单展示页面，需要关联展示页面
            {
                // The {openid} token stays in the URL literally; AppRoot, WxAccount and LinkObjId
                // are filled in. For example, account "gh1" with object 5 gives
                // ...Reply/MenuShow?openid={openid}&wxaccount=gh1&showObjId=5. Other menu types
                // keep the LinkUrl that was posted.
                mp.LinkUrl = StateManager.AppRoot + "Reply/MenuShow?openid={openid}&wxaccount="+ wxMp.WxAccount + "&showObjId="+mp.LinkObjId;
            }
            else if (mp.MenuType == 2)//点击直接触发，关联触发对象
            {
                mp.LinkUrl = StateManager.AppRoot + "Reply/MenuTouch?openid={openid}&wxaccount=" + wxMp.WxAccount + "&touchObjId=" + mp.LinkObjId;
            }

            string nodeName = "";
            bool isAdd = false;
            // Id 0 means a new menu. The results of Insert and Update are not checked, and the
            // reply carries whatever m_err holds.
            if (mp.Id == 0)
            {
                wxMenuMan.Insert(mp);
                isAdd = true;
            }
            else
            {
                wxMenuMan.Update(mp);
            }

            //然后更新树
            TvNodeMenuManager menuTree = new TvNodeMenuManager();
            Dictionary<string, EsWxMenu> nodes = new Dictionary<string, EsWxMenu>();
            IList<TvNodeMenu> menuNodes = menuTree.GetTreeVeiwList(connState.db,mpId, out nodes);
            if (isAdd)
            {
                // For a new menu, the largest Id in the rebuilt tree is returned as data3; Ids 4,
                // 9 and 12 give "12". nodes must not be empty here, because Max throws on an empty
                // sequence.
                nodeName = nodes.Max(a => a.Value.Id).ToString();
            }
            return JsonConvert.SerializeObject(new { ErrNumber = m_err.ErrNumber, ErrDescription = m_err.ErrDescription, data=menuNodes,data2 = nodes,data3 = nodeName });
        }

        /// <summary>
        /// Moves a menu one place among its siblings: up when isUpper is true, down otherwise. The
        /// posted mp supplies the Id and SuperId that identify the row and its siblings.
        /// </summary>
        [HttpPost]
        public string OrderMenu(int mpId,bool isUpper,EsWxMenu mp)
        {
            CESTypeConnState connState = CurrentEsConnState();
            if (connState.assigned == 0)
            {
                SetErrorIntoViewBag(m_err);
                return JsonConvert.SerializeObject(new { ErrNumber = m_err.ErrNumber, ErrDescription = m_err.ErrDescription });
            }
            EsWxMenuManager wxMenuMan = new EsWxMenuManager(connState.db);
            //先获取当前微信公众号账户信息
            EsWxMp wxMp;
            EsWxMpManager wxMpMan = new EsWxMpManager();
            wxMp = wxMpMan.GetOne(mpId);

            //与三种类型相关的链接组装
            if (mp.MenuType == 1)//跳转到菜单展示页面，需要关联展示页面
            {
                mp.LinkUrl = StateManager.AppRoot + "Reply/MenuShow?openid={openid}&wxaccount=" + wxMp.WxAccount + "&showObjId=" + mp.LinkObjId;
            }
            else if (mp.MenuType == 2)//点击直接触发，关联触发对象
            {
                mp.LinkUrl = StateManager.AppRoot + "Reply/MenuTouch?openid={openid}&wxaccount=" + wxMp.WxAccount + "&touchObjId=" + mp.LinkObjId;
            }

            //然后更新树
            TvNodeMenuManager menuTree = new TvNodeMenuManager();
            Dictionary<string, EsWxMenu> nodes = new Dictionary<string, EsWxMenu>();
            IList<TvNodeMenu> menuNodes = menuTree.GetTreeVeiwList(connState.db, mpId, out nodes);
            EsWxMenu lastNode = null;
            int tempOrderNo;
            // Siblings are the rows that share mp.SuperId, taken in the order nodes enumerates
            // them. When moving up, lastNode holds the previous sibling; when moving down, it
            // holds mp's own row.
            foreach (KeyValuePair<string, EsWxMenu> item in nodes)
            {
                if (item.Value.SuperId == mp.SuperId)
                {
                    if (item.Value.Id == mp.Id)
                    {
                        if (isUpper)
                        {
                            // The first sibling has nothing above it, so no row changes.
                            if (lastNode == null) { break; }
                            // Equal order numbers cannot be swapped, so the upper neighbour is
                            // pushed one past this row instead: A(2), B(2) with B moving up gives
                            // A the value 3. Otherwise the two numbers trade places, so A(1), B(2)
                            // becomes B 1, A 2.
                            if (item.Value.OrderNo == lastNode.OrderNo)
                            {
                                lastNode.OrderNo = item.Value.OrderNo + 1;
                            }
                            else
                            {
                                tempOrderNo = item.Value.OrderNo;
                                item.Value.OrderNo = lastNode.OrderNo;
                                lastNode.OrderNo = tempOrderNo;
                            }
                            wxMenuMan.Update(item.Value);
                            wxMenuMan.Update(lastNode);
                            break;
                        }
                        lastNode = item.Value;
                    }
                    else
                    {
                        if (isUpper)
                        {
                            lastNode = item.Value;
                        }
                        else
                        {
                            // When moving down, the first sibling after mp's row trades order
                            // numbers with it. If the numbers are equal, mp's row gets that
                            // sibling's number plus one instead. A last sibling has no follower,
                            // so nothing changes.
                            if (lastNode != null)
                            {
                                if (item.Value.OrderNo == lastNode.OrderNo)
                                {
                                    lastNode.OrderNo = item.Value.OrderNo + 1;
                                }
                                else
                                {
                                    tempOrderNo = item.Value.OrderNo;
                                    item.Value.OrderNo = lastNode.OrderNo;
                                    lastNode.OrderNo = tempOrderNo;
                                }
                                wxMenuMan.Update(item.Value);
                                wxMenuMan.Update(lastNode);
                                break;
                            }
                        }
                    }
                }
            }
            // The tree is rebuilt after the updates so the reply shows the new order.
            menuNodes = menuTree.GetTreeVeiwList(connState.db, mpId, out nodes);
            return JsonConvert.SerializeObject(new { ErrNumber = m_err.ErrNumber, ErrDescription = m_err.ErrDescription, data = menuNodes, data2 = nodes });
        }
    }
}
