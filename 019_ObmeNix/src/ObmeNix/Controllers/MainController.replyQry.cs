/*
 * Lists, edits, saves and deletes the WeChat queries of one account; each query carries a list of
 * query fields. EditWxQry also loads the fields of a stored query's data table into
 * ViewBag.DsFields. The sort-direction dropdown is built before every path that can render the
 * edit form. A failed delete returns to the list with the error text in the err query value.
 */
using System.Collections.Generic;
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
        public ActionResult ShowWxQryList(int mpId, string err)
        {
            ViewBag.MpId = mpId;
            // Error text from a redirecting action is shown with code -1.
            if (!string.IsNullOrEmpty(err)) { SetErrorIntoViewBag(-1,err); }
            IEnumerable<EsWxQry> qryList;
            CESTypeConnState connState = CurrentEsConnState();
            if (connState.assigned == 0)
            {
                SetErrorIntoViewBag(m_err);
                qryList = new List<EsWxQry>();
                return View(qryList);
            }
            EsWxQryManager qryMan = new EsWxQryManager(connState.db);
            qryList = qryMan.GetAll(mpId);
            if (qryList == null)
            {
                qryList = new List<EsWxQry>();
                SetErrorIntoViewBag(qryMan.Err);
            }
            return View(qryList);
        }

        [HttpGet]
        public ActionResult EditWxQry(int mpId, int id)
        {
            ViewBag.MpId = mpId;
            EsWxQry wxQry = new EsWxQry();
            CreateOrdTypeSelect_();
            CESTypeConnState connState = CurrentEsConnState();
            if (connState.assigned == 0)
            {
                SetErrorIntoViewBag(m_err);
                return View(wxQry);
            }
            EsWxQryManager qryMan = new EsWxQryManager(connState.db);
            // Id 0 starts a blank query for this account. No data fields are loaded, because no
            // table has been chosen yet.
            if (id == 0)
            {
                wxQry.WxMpId = mpId;
            }
            else
            {
                wxQry = qryMan.GetOne(id);
                if (wxQry == null)
                {
                    wxQry = new EsWxQry();
                    SetErrorIntoViewBag(qryMan.Err);
                }
                EsWxDataFieldManager fldMan = new EsWxDataFieldManager(connState.db);
                // Fields come from the query's DtId. A null result leaves ViewBag.DsFields null
                // and records the manager's error in m_err.
                IEnumerable<EsWxDataField> flds = fldMan.GetAll(wxQry.DtId);
                if (flds == null)
                {
                    m_err = fldMan.Err;
                }
                ViewBag.DsFields = flds;
            }
            return View(wxQry);
        }

        [HttpPost]
        public ActionResult SaveWxQry(int mpId,EsWxQry wxQry,IEnumerable<EsWxQryFld> flds)
        {
            ViewBag.MpId = mpId;
            // When no field rows are posted they bind as null; an empty list takes their place so
            // FldList is never null.
            if (flds == null)
            { flds = new List<EsWxQryFld>(); }
            // Built before validation so every redisplay of EditWxQry finds the dropdown.
            CreateOrdTypeSelect_();
            wxQry.FldList = flds;            
            if (!ModelState.IsValid)
            {
                return View("EditWxQry",wxQry);
            }

            CESTypeConnState connState = CurrentEsConnState();
            if (connState.assigned == 0)
            {
                SetErrorIntoViewBag(m_err);
                return View("EditWxQry",wxQry);
            }
            EsWxQryManager qryMan = new EsWxQryManager(connState.db);
            // Save gets the connection state and the query with its field list. On failure, the
            // posted fields are put back on the query before the form is shown again.
            if (!qryMan.Save(wxQry,connState))
            {
                wxQry.FldList = flds;
                SetErrorIntoViewBag(qryMan.Err);
                return View("EditWxQry", wxQry);
            }
            return RedirectToAction("ShowWxQryList", new { mpId=mpId});
        }

        public ActionResult DelWxQry(int mpId, int id)
        {
            CESTypeConnState connState = CurrentEsConnState();
            if (connState.assigned == 0)
            {
                SetErrorIntoViewBag(m_err);
            }
            else
            {
                EsWxQryManager qryMan = new EsWxQryManager(connState.db);
                if (!qryMan.Delete(id))
                    SetErrorIntoViewBag(qryMan.Err);
                else
                    return RedirectToAction("ShowWxQryList", new { mpId = mpId });
            }
            // The same redirect as on success, plus the error text for the list page to show.
            return RedirectToAction("ShowWxQryList", new { mpId = mpId ,err=m_err.ErrDescription});
        }
    }
}
