/*
 * Manages the automatic reply rules of one account and its reply configuration: a list page, edit
 * and save pairs for a rule and for the configuration, and a delete that returns to the list.
 * DelReplyRule's failure redirect carries the error text in the err query value, which
 * ShowReplyRuleList shows with code -1. Actions that stay on a form put the error in ViewBag
 * instead. The mpId passed along is kept in ViewBag.MpId so that views refer back to the same
 * account.
 */
using System;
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
        [HttpGet]
        public ActionResult ShowReplyRuleList(int mpId,string err)
        {

            ViewBag.MpId = mpId;
            // Errors from a redirecting action arrive here as plain text.
            if (!String.IsNullOrEmpty(err)) { SetErrorIntoViewBag(-1, err); }
            IEnumerable<EsWxReplyRule> replyRules;
            CESTypeConnState connState = CurrentEsConnState();
            if (connState.assigned == 0)
            {
                SetErrorIntoViewBag(m_err);
                replyRules = new List<EsWxReplyRule>();
                return View(replyRules);
            }
            EsWxReplyRuleManager rpMan = new EsWxReplyRuleManager(connState.db);
            replyRules = rpMan.GetAll(mpId);
            // A null list means the query failed; the view still gets an empty list.
            if (replyRules == null)
            {
                replyRules = new List<EsWxReplyRule>();
                SetErrorIntoViewBag(rpMan.Err);
            }
            return View(replyRules);
        }

        [HttpGet]
        public ActionResult EditReplyConfig(int mpId)
        {
            ViewBag.MpId = mpId;
            CESTypeConnState connState = CurrentEsConnState();
            ExWxReplyConfigManager rpMan = new ExWxReplyConfigManager();
            // The configuration is looked up by account id. When it is missing, the form gets a
            // blank configuration along with the manager's error.
            ExWxReplyConfig replyConfig = rpMan.GetOne(mpId);
            if (replyConfig == null)
            {
                replyConfig = new ExWxReplyConfig();
                SetErrorIntoViewBag(rpMan.Err);
            }
            return View(replyConfig);
        }

        [HttpPost]
        public ActionResult SaveReplyConfig(int mpId, ExWxReplyConfig wxReplyConfig)
        {
            ViewBag.MpId = mpId;
            CESTypeConnState connState = CurrentEsConnState();
            ExWxReplyConfigManager rpMan = new ExWxReplyConfigManager();
            // Saving always goes through Update. On failure the form is shown again with the
            // posted values and the error.
            if (!rpMan.Update(wxReplyConfig))
            {
                SetErrorIntoViewBag(rpMan.Err);
                return View("EditReplyConfig", wxReplyConfig);
            }
            return RedirectToAction("ShowReplyRuleList", new { mpId=mpId});
        }

        [HttpGet]
        public ActionResult EditReplyRule(int mpId,int id)
        {
            ViewBag.MpId = mpId;
            EsWxReplyRule replyRule = new EsWxReplyRule();
            CESTypeConnState connState = CurrentEsConnState();
            if (connState.assigned == 0)
            {
                SetErrorIntoViewBag(m_err);
                return View(replyRule);
            }
            EsWxReplyRuleManager rpMan = new EsWxReplyRuleManager(connState.db);
            // Id 0 opens a new rule bound to this account.
            if (id == 0)
            {
                replyRule.WxMpId = mpId;
            }
            else
            {
                replyRule = rpMan.GetOne(id);
                if (replyRule == null)
                {
                    replyRule = new EsWxReplyRule();
                    SetErrorIntoViewBag(rpMan.Err);
                }
            }
            return View(replyRule);
        }

        /// <summary>
        /// Request validation is off, so rule fields may contain markup such as HTML tags.
        /// </summary>
        [ValidateInput(false)]
        [HttpPost]
        public ActionResult SaveReplyRule(int mpId, EsWxReplyRule replyRule, IEnumerable<EsWxReplyFill> flds)
        {
            ViewBag.MpId = mpId;
            // When no fill rows are posted the binder gives null, which is replaced by an empty
            // list before it is attached to the rule.
            if (flds == null)
            { flds = new List<EsWxReplyFill>(); }
            replyRule.FillList = flds;
            // Errors recorded under ReplyRule.FillList are cleared because the fill list is bound
            // separately through flds. Only the other fields then decide ModelState.IsValid.
            ModelState["ReplyRule.FillList"].Errors.Clear(); 
            if (!ModelState.IsValid)
            {
                return View("EditReplyRule", replyRule);
            }
            CESTypeConnState connState = CurrentEsConnState();
            if (connState.assigned == 0)
            {
                SetErrorIntoViewBag(m_err);
                return View("EditReplyRule", replyRule);
            }
            EsWxReplyRuleManager rpMan = new EsWxReplyRuleManager(connState.db);
            // Save receives the connection state along with the rule and its attached fill list.
            if (!rpMan.Save(replyRule, connState))
            {
                SetErrorIntoViewBag(rpMan.Err);
                return View("EditReplyRule", replyRule);
            }
            return RedirectToAction("ShowReplyRuleList", new { mpId= mpId });
        }

        public ActionResult DelReplyRule(int mpId,int id)
        {
            CESTypeConnState connState = CurrentEsConnState();
            if (connState.assigned == 0)
            {
                SetErrorIntoViewBag(m_err);
            }
            else
            {
                EsWxReplyRuleManager replyRuleMan = new EsWxReplyRuleManager(connState.db);
                if (!replyRuleMan.Delete(id))
                    SetErrorIntoViewBag(replyRuleMan.Err);
                else
                    return RedirectToAction("ShowReplyRuleList", new { mpId = mpId });
            }
            // Reached when there is no connection or the delete fails. The error text goes along
            // in the query string because ViewBag is lost on redirect.
            return RedirectToAction("ShowReplyRuleList", new {mpId = mpId, err=m_err.ErrDescription});
        }
    }
}
