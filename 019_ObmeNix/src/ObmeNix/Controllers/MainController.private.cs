/*
 * Helpers shared by the other MainController actions. Dropdown builders put option lists into
 * ViewBag for the edit forms. Two converters map between the form's WxDsTableAcls rows and the
 * ESDtDesignerAcl designer access list. A recursive writer turns the template-class tree into JSON
 * text. HashPwd lets data-source forms carry a password digest in place of the password. The
 * dropdown builders only write ViewBag, so they must run before the view that reads them is
 * returned.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.Mvc;
using ESCore;
using System.Text;
using System.Security.Cryptography;
using BriroDor.Models;
using BriroDor.ValueObject;
using BriroDor.Public;
using System.IO;
using ClESRule;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using ObmeNix.Models;
using CLDBCommon;

namespace ObmeNix.Controllers
{
    public partial class MainController : _BaseController
    {
        /// <summary>
        /// Account types for the account edit form, stored under ViewBag.MpTypeSelect.
        /// </summary>
        private void CreateMpTypeSelect_()
        {
            List<SelectListItem> list = new List<SelectListItem>();
            list.Add(new SelectListItem() { Text = "订阅号", Value = "0" });
            list.Add(new SelectListItem() { Text = "服务号", Value = "1" });
            ViewBag.MpTypeSelect = list;
        }

        /// <summary>
        /// Sort directions for the query form, with 1, -1 and 0 as option values.
        /// </summary>
        private void CreateOrdTypeSelect_()
        {
            List<SelectListItem> list = new List<SelectListItem>();
            list.Add(new SelectListItem() { Text = "正序", Value = "1" });
            list.Add(new SelectListItem() { Text = "反序", Value = "-1" });
            list.Add(new SelectListItem() { Text = "无", Value = "0" });
            ViewBag.OrderTypeSelect = list;
        }
        /// <summary>
        /// Database kinds for the data-source form; Access is the only entry with value 0.
        /// </summary>
        private void CreateDsTypeSelect_()
        {
            List<SelectListItem> list = new List<SelectListItem>();
            list.Add(new SelectListItem() { Text = "SqlServer", Value = "1" });
            list.Add(new SelectListItem() { Text = "Oracle", Value = "2" });
            list.Add(new SelectListItem() { Text = "MySql", Value = "3" });
            list.Add(new SelectListItem() { Text = "UFDB(Informix)", Value = "4" });
            list.Add(new SelectListItem() { Text = "DB2", Value = "5" });
            list.Add(new SelectListItem() { Text = "PostgreSql", Value = "6" });
            list.Add(new SelectListItem() { Text = "Sybase", Value = "7" });
            list.Add(new SelectListItem() { Text = "AccessOLB", Value = "8" });
            list.Add(new SelectListItem() { Text = "Access", Value = "0" });
            ViewBag.DsTypeSelect = list;
        }

        /// <summary>
        /// Writes the same ViewBag.MpTypeSelect key as CreateMpTypeSelect_, so whichever runs last
        /// decides the list a view sees.
        /// </summary>
        private void CreateMenuTypeSelect_()
        {
            List<SelectListItem> list = new List<SelectListItem>();
            list.Add(new SelectListItem() { Text = "菜单", Value = "0" });
            list.Add(new SelectListItem() { Text = "模板选择", Value = "1" });
            list.Add(new SelectListItem() { Text = "功能选择", Value = "2" });
            ViewBag.MpTypeSelect = list;
        }

        /// <summary>
        /// Only checked rows become ACL entries. Each entry gets Qry true, and Rewrite or Map true
        /// when the row's short value is non-zero; ReWrite 1 with Map 0 gives Rewrite true and Map
        /// false.
        /// </summary>
        private ESDtDesignerAcl WxAcl2ESDtDesignerAcl(WxDsTableAcls wxAcls)
        {
            ESDtDesignerAcl acl = new ESDtDesignerAcl();
            CESType_DtDesignerACI item;
            int i = -1;
            foreach (WxDsTableAcl sAcl in wxAcls)
            {
                i++;
                if (sAcl.Checked)
                {
                    item = new CESType_DtDesignerACI()
                    {
                        UserId = sAcl.UserId,
                        Qry = true,
                        Rewrite = sAcl.ReWrite == 0 ? false : true,
                        Map = sAcl.Map == 0 ? false : true
                    };
                    acl.Add(item);
                }
            }
            return acl;
        }

        /// <summary>
        /// Builds one form row per designer user and stores the rows in ViewBag.WxAcls. Returns
        /// false, with the error in ViewBag, when the designer list cannot be read.
        /// </summary>
        private bool InitDtDesignAcl(CESTypeConnState st, ESDtDesignerAcl acl)
        {
            ESUsers users = EsWxSimpleQryManager.GetDesigners(st);
            if (users == null) { SetErrorIntoViewBag(EsWxSimpleQryManager.Err); return false; }
            WxDsTableAcl item;
            int i = -1;
            WxDsTableAcls wAcl = new WxDsTableAcls();
            foreach (ESUser user in users)
            {
                i++;
                item = new WxDsTableAcl() { UserId = user.Id, UserName = user.Name, Qry = 1 };
                // A null acl means the table is not registered yet, so only the logged-in user is
                // pre-checked.
                if (acl == null)
                {
                    if (user.Id == st.loginInfo.userId)
                    {
                        item.Checked = true;
                    }
                }
                else
                {
                    // Users found in the ACL, looked up by their Id as a string, are checked and
                    // their flags turned into 0 or 1. An entry with UserId 0 counts as absent.
                    CESType_DtDesignerACI designer = acl.Item(user.Id.ToString());
                    if (designer != null && designer.UserId != 0)
                    {
                        item.Checked = true;
                        item.Qry = (short)(designer.Qry ? 1 : 0);
                        item.ReWrite = (short)(designer.Rewrite ? 1 : 0);
                        item.Map = (short)(designer.Map ? 1 : 0);
                    }
                }
                wAcl.Add(item);
            }
            ViewBag.WxAcls = wAcl;
            return true;
        }

        /// <summary>
        /// Writes the classes whose SuperId equals superId and, by recursion, their descendants.
        /// Only the call with superId 0 adds the enclosing brackets. A root A(1) with child B(2)
        /// gives
        /// [{"text":"A","classid":1,"path":...,"children":[{"text":"B","classid":2,"path":...}]}].
        /// </summary>
        private string _GetTmpClassJsonString(IEnumerable<ESTmpClass> m_oListTmpClass, int superId,bool forMbfunc=true)
        {
            string s = "";
            string s1;
            if (superId == 0)
            {
                s = @"[";
            }
            foreach (ESTmpClass item in m_oListTmpClass.Where(item => item.SuperId == superId))
            {
                // Each class becomes an object with text, classid and path, plus a children array
                // when the recursive call returns anything.
                s = s + "{\"text\":\"" + item.ClassName + "\",\"classid\":" + item.ClassId + ",\"path\":\"" + item.Path + "\"";
                s1 = _GetTmpClassJsonString(m_oListTmpClass, item.ClassId, forMbfunc);
                if (s1 != "")
                    s = s + ",\"children\":[" + s1 + "]";
                s += "},";
            }
            // Drops the trailing comma after the last object. A level with no classes stays an
            // empty string, so a childless class gets no children key, and an empty top level
            // returns "" rather than "[]".
            if (s != "")
                s = s.Substring(0, s.Length - 1);
            if (superId == 0 && s != "")
                s += "]";
            return s;
        }

        /// <summary>
        /// Returns the SHA-256 digest of the UTF-8 bytes as 64 upper-case hex characters without
        /// dashes. Null or empty input comes back unchanged.
        /// </summary>
        private static string HashPwd(string pwd)
        {
            if (string.IsNullOrEmpty(pwd)) return pwd;
            using (SHA256 sha = SHA256.Create())
            {
                byte[] hash = sha.ComputeHash(Encoding.UTF8.GetBytes(pwd));
                return BitConverter.ToString(hash).Replace("-", "");
            }
        }
    }
}
