/*
 * Lists the data tables offered to the designer on the current connection. When there is no
 * connection or the query fails, it falls back to an empty ESDBTables with the error in ViewBag.
 */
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
        //选择数据来源表
        public ActionResult SelectDbTable(string usedDtId)
        {
            EsWxDataTablesESManager tabMan = new EsWxDataTablesESManager();
            CESTypeConnState connState = CurrentEsConnState();
            if (connState.assigned == 0)
            {
                SetErrorIntoViewBag(m_err);
                return View(new ESDBTables());
            }
            // GetAllForDesigner_Qry signals failure by returning null and leaves the reason in
            // tabMan.Err.
            ESDBTables dts = tabMan.GetAllForDesigner_Qry(connState);
            if (dts == null)
            {
                SetErrorIntoViewBag(tabMan.Err);
                return View(new ESDBTables());
            }
            return View(dts);
        }
    }
}
