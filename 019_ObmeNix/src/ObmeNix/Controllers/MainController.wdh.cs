/*
 * Lets design-capable users manage data sources and register their database tables. Users can
 * list, edit, save and delete sources, then list registered tables, register unregistered ones in
 * bulk, edit one, and unregister. Each action checks the session connection and then IsAdmin,
 * reporting code -500 to other users. Table pages share the designer access rows built by
 * InitDtDesignAcl, which WxAcl2ESDtDesignerAcl turns back into an ESDtDesignerAcl. A stored source
 * password reaches the form only as HashPwd's digest, and SaveDataSource keeps the stored password
 * when that digest comes back unchanged.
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
using wxCrypt;

namespace ObmeNix.Controllers
{
    public partial class MainController : _BaseController
    {
        //数据来源列表
        public ActionResult ShowDataSourceList(int mpId,string err)
        {
            ViewBag.MpId = mpId;
            if (!string.IsNullOrEmpty(err)) { SetErrorIntoViewBag(-1,err); }
            EsWxDataSourceESManager dsMan = new EsWxDataSourceESManager();
            CESTypeConnState connState = CurrentEsConnState();
            if (connState.assigned == 0)
            {
                SetErrorIntoViewBag(m_err);
                return View(new cESDataSources());
            }
            if(!IsAdmin())
            {
                SetErrorIntoViewBag(-500,"只有可设计用户才能管理数据来源");
                return View(new cESDataSources());
            }
            // GetAll signals failure with null and leaves the reason in dsMan.Err.
            cESDataSources dats = dsMan.GetAll(connState);
            if (dats == null)
            {
                SetErrorIntoViewBag(dsMan.Err);
                return View(new cESDataSources());
            }
            return View(dats);
        }
        
        //编辑
        public ActionResult EditDataSource(int mpId,int id)
        {
            ViewBag.MpId = mpId;
            CreateDsTypeSelect_();
            cESDataSource ds = new cESDataSource();
            CESTypeConnState connState = CurrentEsConnState();
            if (connState.assigned == 0)
            {
                SetErrorIntoViewBag(m_err);
                return View(ds);
            }
            if(!IsAdmin())
            {
                SetErrorIntoViewBag(-500,"只有可设计用户才能管理数据来源");
                return View(ds);
            }
            EsWxDataSourceESManager dsMan = new EsWxDataSourceESManager();
            if (id != 0)
            {
                ds = dsMan.GetOne(connState, id);
                // Both a null result and a recorded error count as failure; the form then gets a
                // blank source.
                if (ds == null || dsMan.Err.HasError())
                {
                    ds = new cESDataSource();
                    SetErrorIntoViewBag(dsMan.Err);
                }
                // The form receives the SHA-256 digest instead of the password, so a stored "abc"
                // reaches the page as a 64-character hex string.
                ds.Pwd = HashPwd(ds.Pwd);
            }
            return View(ds);
        }

        [HttpPost]
        public ActionResult SaveDataSource(int mpId,cESDataSource ds)
        {
            ViewBag.MpId = mpId;
            CESTypeConnState connState = CurrentEsConnState();
            if (connState.assigned == 0)
            {
                SetErrorIntoViewBag(m_err);
            }
            else if (!IsAdmin())
            {
                SetErrorIntoViewBag(-500,"只有可设计用户才能管理数据来源");
            }
            else
            {
                EsWxDataSourceESManager dsMan = new EsWxDataSourceESManager();
                // A new source is saved as posted. An existing one is reloaded, so only the fields
                // copied below change.
                cESDataSource outDs = ds;
                if (ds.Id != 0)
                {
                    outDs = dsMan.GetOne(connState, ds.Id);
                    if (outDs == null || dsMan.Err.HasError())
                    {
                        SetErrorIntoViewBag(dsMan.Err);
                        CreateDsTypeSelect_();
                        return View("EditDataSource", ds);
                    }
                    outDs.Name = ds.Name;
                    outDs.SqlHomeInst = ds.SqlHomeInst;
                    outDs.DataSrc = ds.DataSrc;
                    outDs.Port = ds.Port;
                    outDs.Db = ds.Db;
                    outDs.UId = ds.UId;
                    //暂时不允许改变源数据库类型
                    if (HashPwd(outDs.Pwd) != ds.Pwd)
                    {
                        outDs.Pwd = ds.Pwd;
                    }
                }
                else
                {
                    // The transfer type is chosen only for new sources. esdt_Database with
                    // SqlHomeInst gives esdtt_ADODB_No_File, esdt_Database without it gives
                    // esdtt_OLEDB, and any other type gives esdtt_ADODB.
                    CESEnum_DBTransType dbTransType = CESEnum_DBTransType.esdtt_ADODB;
                    CESEnum_DBMSType dtTDBType = ds.DbmsType;
                    if (dtTDBType == CESEnum_DBMSType.esdt_Database && ds.SqlHomeInst)
                    {
                        dbTransType = CESEnum_DBTransType.esdtt_ADODB_No_File;
                    }
                    else if (dtTDBType == CESEnum_DBMSType.esdt_Database)
                    {
                        dbTransType = CESEnum_DBTransType.esdtt_OLEDB;
                    }
                    else
                    {
                        dbTransType = CESEnum_DBTransType.esdtt_ADODB;
                    }
                    outDs.TransType = dbTransType;
                }
                if (!dsMan.Save(outDs, connState))
                { SetErrorIntoViewBag(dsMan.Err); }
                else
                {
                    //跳转到数据来源显示页面
                    return RedirectToAction("ShowDataSourceList", new { mpId = mpId});
                }
            }
            // Every failure path ends here, with the posted values and the type dropdown rebuilt.
            CreateDsTypeSelect_();       
            return View("EditDataSource", ds);
        }

        //删除
        public ActionResult DelDataSource(int mpId,int id)
        {
            CESTypeConnState connState = CurrentEsConnState();
            if (connState.assigned == 0)
            {
                SetErrorIntoViewBag(m_err);
            }
            else if (!IsAdmin())
            {
                SetErrorIntoViewBag(-500,"只有可设计用户才能管理数据来源");
            }
            else
            {
                EsWxDataSourceESManager dsMan = new EsWxDataSourceESManager();
                if (!dsMan.Delete(connState, id))
                    SetErrorIntoViewBag(dsMan.Err);
                else
                    return RedirectToAction("ShowDataSourceList", new { mpId = mpId });
            }
            // The error text travels in the query string because ViewBag is lost on redirect.
            return RedirectToAction("ShowDataSourceList",new { mpId = mpId,err=m_err.ErrDescription});
        }

        //显示数据来源下的表列表
        public ActionResult ShowDsTableList(int mpId,int dsId,string dsName , string err)
        {
            ViewBag.MpId = mpId;
            ViewBag.DsId = dsId;
            ViewBag.DsName = dsName;
            if (!string.IsNullOrEmpty(err)) { SetErrorIntoViewBag(-1,err); }
            EsWxDataTablesESManager dtMan = new EsWxDataTablesESManager();
            CESTypeConnState connState = CurrentEsConnState();
            if (connState.assigned == 0)
            {
                SetErrorIntoViewBag(m_err);
                return View(new ESDBTables());
            }
            if(!IsAdmin())
            {
                SetErrorIntoViewBag(-500,"只有可设计用户才能管理DB数据表");
                return View(new ESDBTables());
            }
            // Lists the tables registered under the given source.
            ESDBTables dts = dtMan.GetAll(connState,dsId);
            if (dts == null)
            {
                SetErrorIntoViewBag(dtMan.Err);
                return View(new ESDBTables());
            }
            return View(dts);
        }

        //编辑DB表
        public ActionResult EditDsTable(int mpId,int dsId,string dsName, int dtId)
        {
            ViewBag.MpId = mpId;
            ViewBag.DsId = dsId;
            ViewBag.DsName = dsName;

            ESDBTable dt;
            CESTypeConnState connState = CurrentEsConnState();
            if (connState.assigned == 0)
            {
                SetErrorIntoViewBag(m_err);
            }
            else if (!IsAdmin())
            {
                SetErrorIntoViewBag(-500,"只有可设计用户才能管理DB数据表");
            }
            else
            {
                EsWxDataSourceESManager dsMan = new EsWxDataSourceESManager();
                // The table is read through the data-source manager by its dtId.
                dt = dsMan.GetDsTable(connState,dtId);
                if (dt == null)
                {
                    SetErrorIntoViewBag(dsMan.Err);
                }
                else if (InitDtDesignAcl(connState, dt.Acl))
                {
                    // Reached only when InitDtDesignAcl has filled ViewBag.WxAcls from the table's
                    // own ACL.
                    return View(dt);
                }
            }
            // Every failure path shows a blank table with an empty access list, so the view never
            // gets a null model or a null WxAcls.
            dt = new ESDBTable()
            {
                RealName = "",
                Name = ""
            };
            WxDsTableAcls wxAcls = new WxDsTableAcls();
            ViewBag.WxAcls = wxAcls;
            return View(dt);
        }

        //不支持直接编辑，直接就是修改信息，改之后需要回到列表
        [HttpPost]
        public ActionResult RegDsTable(int mpId, int dsId,string dsName, cPureDt tab,WxDsTableAcls acls)
        {
            ViewBag.MpId = mpId;
            ViewBag.DsId = dsId;
            ViewBag.DsName = dsName;
            // The posted access rows are kept in ViewBag so a redisplayed form shows the same
            // checks.
            ViewBag.WxAcls = acls;
            ESDBTable dt = null;
            if (tab == null)
            {
                SetErrorIntoViewBag(-1,"非法的提交参数！");
            }
            else
            {
                CESTypeConnState connState = CurrentEsConnState();
                if (connState.assigned == 0)
                {
                    SetErrorIntoViewBag(m_err);
                }
                else if (!IsAdmin())
                {
                    SetErrorIntoViewBag(-500,"只有可设计用户才能管理DB数据表");
                }
                else
                {
                    EsWxDataSourceESManager dsMan = new EsWxDataSourceESManager();
                    // Only the posted Id and Name are used; the table itself is reloaded from the
                    // store.
                    dt = dsMan.GetDsTable(connState, tab.Id);
                    if (dt == null)
                    {
                        SetErrorIntoViewBag(dsMan.Err);
                    }
                    else if (dt.Fields.Count() == 0)
                    {
                        // The stored table must have at least one field before it can be saved.
                        SetErrorIntoViewBag(-1, "请至少选择表的一个字段 ");
                    }
                    else
                    {
                        dt.Name = tab.Name;
                        //ACL
                        ESDtDesignerAcl acl = WxAcl2ESDtDesignerAcl(acls);
                        // The posted rows replace the whole ACL, so users left unchecked lose
                        // their entry.
                        dt.Acl = acl;

                        ESDBTableRepo repoES = new ESDBTableRepo();
                        repoES.Connect(connState, "", "");
                        // Save receives dt by reference. On success, the action returns to the
                        // table list of the same source.
                        if (!repoES.Save(ref dt, true, null))
                        {
                            SetErrorIntoViewBag(dsMan.Err);
                        }
                        else
                        {
                            return RedirectToAction("ShowDsTableList", new { mpId = mpId, dsId = dsId, dsName = dsName });
                        }
                    }
                }
            }
            // Failure paths show EditDsTable again, with a blank table when none was loaded and
            // the posted name kept.
            if (dt == null) { dt = new ESDBTable() { RealName="",Name ="" }; };
            if (tab != null) { dt.Name = tab.Name; }
            return View("EditDsTable", dt);
        }

        //显示数据来源下的未注册的表列表
        public ActionResult ShowDsTablesNotRegList(int mpId,int dsId,string dsName)
        {
            ViewBag.MpId = mpId;
            ViewBag.DsId = dsId;
            ViewBag.DsName = dsName;

            EsWxDsTables dts = new EsWxDsTables();
            CESTypeConnState connState = CurrentEsConnState();
            if (connState.assigned == 0)
            {
                SetErrorIntoViewBag(m_err);
            }
            else if(!IsAdmin())
            {
                SetErrorIntoViewBag(-500,"只有可设计用户才能管理DB数据表");
            }
            else
            {
                EsWxDataSourceESManager dsMan = new EsWxDataSourceESManager();
                // Fetches the tables of this source that are not registered yet.
                dts = dsMan.GetTablesNotReged(connState,dsId,dsName);
                if (dts == null)
                {
                    SetErrorIntoViewBag(dsMan.Err);
                }
                else if (InitDtDesignAcl(connState,null))
                {
                    // InitDtDesignAcl with a null ACL pre-checks only the current user for the new
                    // registrations.
                    return View(dts);
                }
            }
            dts = new EsWxDsTables();
            ViewBag.WxAcls = new WxDsTableAcls();
            return View(dts);
        }

        [HttpPost]
        public ActionResult RegDsTables(int mpId,int dsId,string dsName, EsWxDsTables dsTables,WxDsTableAcls acls)
        {
            ViewBag.MpId = mpId;
            ViewBag.DsId = dsId;
            ViewBag.DsName = dsName;
            ViewBag.WxAcls = acls;
            CESTypeConnState connState = CurrentEsConnState();
            if (connState.assigned == 0)
            {
                SetErrorIntoViewBag(m_err);
            }
            else if (!IsAdmin())
            {
                SetErrorIntoViewBag(-500,"只有可设计用户才能管理DB数据表");
            }
            else
            {
                // One ACL object built from the posted rows is shared by every table registered in
                // this request.
                ESDtDesignerAcl acl = WxAcl2ESDtDesignerAcl(acls);
                ESDBTables dts = new ESDBTables();
                ESDBTable dt;
                foreach (EsWxDsTable table in (List<EsWxDsTable>)dsTables)
                {
                    if (table.Checked)
                    {
                        // Each checked table becomes an ESDBTable named by its display name. A
                        // Type of "视图" sets IsView, and FdsName and DsId tie the table to this
                        // source.
                        dt = new ESDBTable();
                        dt.Name = table.DisplayName;
                        dt.RealName = table.RealName;
                        dt.Schem = table.Schem;
                        dt.Catalog = table.Catalog;
                        dt.IsView = table.Type == "视图" ? true : false;
                        dt.FdsName = dsName;
                        dt.Created = true;//导入的都是原表，不由esWxDt创建
                        dt.Acl = acl;
                        dt.DsId = dsId;
                        dts.Add(dt);
                    }
                }
                // When nothing is checked, error -574 is reported without calling the manager.
                if (dts.Count() == 0)
                {
                    SetErrorIntoViewBag(-574, "没有选择任何数据表!");
                }
                else
                {
                    EsWxDataSourceESManager dsMan = new EsWxDataSourceESManager();
                    if (!dsMan.RegDsTables(connState,dsId, dts))
                    {
                        SetErrorIntoViewBag(dsMan.Err);
                    }
                    else
                    {
                        //跳转到数据显示页面
                        return RedirectToAction("ShowDsTableList", new { mpId = mpId, dsId = dsId, dsName=dsName});
                    }
                }
            }
            // Failures show the selection page again with the posted tables and access rows.
            return View("ShowDsTablesNotRegList",dsTables);
        }

        public ActionResult UnRegDsTable(int mpId, int dsId, string dsName, int dtId)
        {
            ViewBag.MpId = mpId;
            ViewBag.DsId = dsId;
            ViewBag.DsName = dsName;
            CESTypeConnState connState = CurrentEsConnState();
            if (connState.assigned == 0)
            {
                SetErrorIntoViewBag(m_err);
            }
            else if (!IsAdmin())
            {
                SetErrorIntoViewBag(-500,"只有可设计用户才能管理DB数据表");
            }
            else
            {
                EsWxDataSourceESManager dsMan = new EsWxDataSourceESManager();
                // Unregistering goes by table id.
                if (!dsMan.UnRegDsTable(connState,dtId))
                {
                    SetErrorIntoViewBag(dsMan.Err);
                }
                else
                {
                    return RedirectToAction("ShowDsTableList", new { mpId = mpId, dsId = dsId, dsName = dsName});
                }
            }
            return RedirectToAction("ShowDsTableList", new { mpId = mpId, dsId = dsId, dsName = dsName,err= m_err.ErrDescription});
        }
    }
}
