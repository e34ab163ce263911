/*
 * Two read-only fan pages for an account: a chart page that loads the account record and a grid
 * page that loads fan rows. On success, both hide the navigator through ViewBag.ShowNavigator.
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
        //显示图表
        public ActionResult ShowFansChart(int mpId)
        {
            EsWxMp mpInfo;
            if (CurrentEsConnState().assigned == 0)
            {
                SetErrorIntoViewBag(m_err);
                mpInfo = new EsWxMp();
                return View(mpInfo);
            }
            EsWxMpManager mpMng = new EsWxMpManager();
            // The account record is the model; a null from GetOne is passed to the view as it is.
            mpInfo = mpMng.GetOne(mpId);
            ViewBag.MpId = mpId;
            ViewBag.ShowNavigator = false;
            return View(mpInfo);
        }

        //显示数据列表
        public ActionResult ShowFansGrid(int mpId)
        {
            IEnumerable<EsWxFan> fans;
            CESTypeConnState connState = CurrentEsConnState();
            if(connState.assigned == 0)
            {
                SetErrorIntoViewBag(m_err);
                fans = new List<EsWxFan>();
                return View(fans);
            }
            EsWxFanManager wxFanMan = new EsWxFanManager(connState.db);
            // GetAll takes no account id, so the grid lists every fan the manager returns from the
            // connection's database.
            fans = wxFanMan.GetAll();
            ViewBag.MpId = mpId;
            ViewBag.ShowNavigator = false;
            return View(fans);
        }
    }
}
