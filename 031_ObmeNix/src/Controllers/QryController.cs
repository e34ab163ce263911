/*
 * Serves a query screen built on an ESQryData object kept in session. Index builds that object
 * from the login's connection and fetches its first page, then stores it under CURRENT_DS.
 * GetPageOfQry and ShowQry both read that stored object back, so Index must have run earlier in
 * the same session. GetPageOfQry returns later pages as JSON with a rendered partial view. ShowQry
 * loads sub-table data for one record, turns chart definitions into chart options, and records a
 * recent-use entry. SearchFilter only saves a posted filter string in session.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Web;
using System.Web.Mvc;
using System.Web.Routing;

using ESWeb10; // CESTypeConnState
using ESCore3; //CEicTable
using Newtonsoft.Json;
using ICSharpCode.SharpZipLib.Zip;

using CLDBCommon;
using ObmeNix.Models;
using System.Data.SqlClient;


namespace ObmeNix.Controllers
{
    public class QryController : _BaseController
    {
        // The session keys of the login's connection (where EsWebCore.AfterLogin keeps it) and of the open query.
        private const string CURRENT_CONN = ESWeb10.ESWeb10.EsWebCore.m_csInfo_es3State;
        /// <summary>
        /// Key under which Index stores the query object that GetPageOfQry and ShowQry read back.
        /// </summary>
        private const string CURRENT_DS = "CURRENT_DS";

        public QryController() : base(false)
        {
        }

        [HttpPost]
        public string SearchFilter()
        {
            // Saves the posted filter as given; the reply is always the success JSON with errCode
            // 0.
            Session["SearchFilter"] = Request.Form["filter"];
            return Newtonsoft.Json.JsonConvert.SerializeObject(new { errCode = 0, errMsg = "" });
        }

        public ActionResult Index(int id,string filter="")
        {

            ESWeb10.ESWeb10.connInfo envInfo = (ESWeb10.ESWeb10.connInfo)Session[CURRENT_CONN];
            CESTypeConnState cesConn = CurrentConnState();
            ESQryData m_ds = new ESQryData(envInfo, cesConn);

            if (!m_ds.Init(id))
                return View("Error", m_ds.ErrInfo);
            // When the StartForExpress flag is set, the session's Express value replaces the
            // filter argument. The flag is then cleared so only this one call uses it.
            if (Session["StartForExpress"] !=null)
            {
                filter = Session["Express"].ToString();
                Session["StartForExpress"] = null;
            }

            string url = Request.Url.AbsoluteUri;
            // Drops everything from the first '#' so the URL passed to the signature helpers
            // carries no fragment.
            url = url.Split('#')[0];
            ViewBag.enableBarcodeSearch = AppSetting.Current.Setting.BarcodeSearchForm;
            // A WeChat signature is built only when the client has a nonzero agent id and barcode
            // search is enabled.
            if (cesConn.clientInfo.wxAgentId != 0 && ViewBag.enableBarcodeSearch)
            {
                ViewBag.WxConfigInfo= _GetWxConfigInfo(cesConn.clientInfo.wxAgentId,url);
            }

            // The DingTalk signature additionally needs a feature level of 4 or more.
            if (LoginInfo.feature >= 4)
            {
                if (cesConn.clientInfo.dingAgentId != 0 && ViewBag.enableBarcodeSearch)
                {
                    ViewBag.DingConfigInfo = _GetDingConfigInfo((int)cesConn.clientInfo.dingAgentId,url);
                }
            }
            ViewBag.MyQxCacheKey = ViewBag.QxCacheKey;
            ViewBag.isMob = Request.UserAgent != null && Request.UserAgent.Contains("Mob");

            // On failure the error view is returned and the session keeps whatever query was
            // stored before.
            if (!m_ds.GetPage(1, filter))
                return View("Error", m_ds.ErrInfo);
            
            m_ds.Filter = filter;
            // Later GetPageOfQry and ShowQry calls act on this same instance, including the filter
            // saved here.
            Session[CURRENT_DS] = m_ds;

            return View(m_ds);
        }

        public string GetPageOfQry(int qryId, int pageNo=1,string filter="")
        {
            Dictionary<string, object> d = new Dictionary<string, object>();
            try
            {
                ESQryData m_ds = (ESQryData)Session[CURRENT_DS];

                // ErrNo starts at 0 and is overwritten only on failure.
                d.Add("ErrNo", 0);
                // No stored query, for example when Index never ran in this session, is reported
                // with the controller's m_err values.
                if (m_ds == null)
                {
                    d["ErrNo"] = m_err.ErrNumber;
                    d.Add("ErrMsg", m_err.ErrDescription);
                    return Newtonsoft.Json.JsonConvert.SerializeObject(d);
                }

                // A failed page fetch records the error, yet itemCount and dv are still added to
                // the same response.
                if (!m_ds.GetPage(pageNo, filter))
                {
                    d["ErrNo"] = m_ds.ErrInfo.ErrNumber;
                    d.Add("ErrMsg", m_ds.ErrInfo.ErrDescription);
                }

                d.Add("itemCount", m_ds.ItemCount);
                d.Add("dv", JsonHelper.RenderPartialView(this, "ESQryData", m_ds).Trim());
            }
            catch (Exception ex)
            {
                // Any exception replaces the whole reply with ErrNo -1 and the message followed by
                // the stack trace.
                d = new Dictionary<string, object>();
                d.Add("ErrNo", -1);
                d.Add("ErrMsg", ex.Message + "//" + ex.StackTrace);
            }

            return Newtonsoft.Json.JsonConvert.SerializeObject(d);
        }

         public ActionResult ShowQry(int qryId,string allFlds)
        {
            // allFlds holds entries split by '|', each of the form "rtfId︴value".
            ViewBag.allFlds=allFlds;
            CESTypeConnState conn = CurrentConnState();
            MbScenarioRepository mbRepository = new MbScenarioRepository(conn);
            MbScenario mb = mbRepository.GetOne(qryId.ToString(), Enum_ScenarioType.MbQry, 0);
            ESQryData qry = (ESQryData)Session[CURRENT_DS];
            if (qry == null)
                return View("Error", m_err);
            qry.GetSubTabData( qryId,  allFlds);
            // Chart options are built only if at least one page defines a chart.
            if (mb.PageList.Where(p => p.Charts.Count > 0).Count() > 0)
            {
                Dictionary<int, string> detailJson = new Dictionary<int, string>();
                foreach (MbPage page in mb.PageList)
                {
                    foreach (MbChart chart in page.Charts)
                    {
                        // A chart bound to the main query gets a one-row table built from allFlds.
                        // For example, "12︴A|15︴B" gives columns RtfPrefix+12 and RtfPrefix+15 and
                        // a single row A, B. A repeated rtfId makes Dictionary.Add throw.
                        if (chart.TabId == qry.Id)
                        {
                            DataTable dt = new DataTable();
                            Dictionary<int, string> rtfnameDic=new Dictionary<int,string>();
                            List<string> rowData = new List<string>();                            
                            int rtfid;
                            foreach(string s in allFlds.Split('|')){
                                rtfid = int.Parse(s.Split('︴')[0]);
                                rtfnameDic.Add(rtfid, EIC.SystemInfo.RtfPrefix + rtfid);
                                dt.Columns.Add(EIC.SystemInfo.RtfPrefix + rtfid);
                                rowData.Add(s.Split('︴')[1]);
                            }                                
                            dt.Rows.Add(rowData.ToArray());
                            detailJson.Add(chart.ChartId, MbFormViewModel.MakeChartOption(chart, dt,rtfnameDic));
                            
                        }
                        else if(qry.SubTables.ContainsKey(chart.TabId))
                        {
                            IESFormTable subQryTable = qry.SubTables[chart.TabId];
                            DataTable dt = new DataTable();
                            Dictionary<int, string> rtfnameDic=new Dictionary<int,string>();
                            foreach (RtFld f in subQryTable.Flds())
                            {
                                dt.Columns.Add(f.FldName);
                                rtfnameDic.Add(f.RtfId, f.FldName);
                            }
                            List<string> rowData = new List<string>();
                            for (int i = 0; i < subQryTable.RecordNum;i++ )
                            {
                                foreach(string rtfName in rtfnameDic.Values){
                                    rowData.Add(subQryTable.FldValue(rtfName, i));
                                }
                                dt.Rows.Add(rowData.ToArray());
                                // Cleared after each record so every row holds only that record's
                                // values.
                                rowData.Clear();
                            }
                            detailJson.Add(chart.ChartId, MbFormViewModel.MakeChartOption(chart,dt,rtfnameDic)); 
                        }
                    }
                }
                ViewBag.OptionDic =   detailJson;
            }

            cESM user = new cESM();
            // Connects with the login's core3 state so the query id can be saved as a recent Qry
            // entry for the current user.
            user.Connect(thisConn.m_stateForEsCore3, "", "");

            user.SaveURecent(thisConn.m_stateForEsCore3.loginInfo.userId, Enum_URecType.Qry, qryId.ToString()); //QUERY

            MbQryViewModel vm = new MbQryViewModel(qry, mb);
            // Errors raised while building the view model are shown through the error view.
            if (vm.ErrInfo.ErrNumber != 0)
                return View("Error", vm.ErrInfo);

            return View(vm);
        }

         /// <summary>
         /// Returns an empty string when agentId is 0 or no helper is found for it. The err text
         /// filled by GetWxHelper is not passed on.
         /// </summary>
         private string _GetWxConfigInfo(int agentId, string url)
         {
             string s = "";

             if (agentId == 0) return s;
             string err = "";
             IWxHelper wxHelper = StateManager.GetWxHelper(agentId,ref err);
             if (wxHelper != null)
             {
                 s= wxHelper.GetJsApiSignature(url);
             }            
             return s;
         }

         /// <summary>
         /// Works like _GetWxConfigInfo, but through the DingTalk helper for the given agent id.
         /// </summary>
         private string _GetDingConfigInfo(int agentId, string url)
         {
             string s = "";
             if (agentId == 0) return s;
             string err = "";
             IDingHelper wxHelper = StateManager.GetDingHelper(agentId, ref err);
             if (wxHelper != null)
             {
                 s = wxHelper.GetJsApiSignature(url);
             }  
             return s;
         }
    }
}
