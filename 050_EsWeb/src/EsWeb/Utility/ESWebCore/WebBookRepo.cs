using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml;
using System.Resources;
using System.Collections;
using System.Web;
using System.Web.UI;
using System.Data;
using Newtonsoft.Json;
using CLDBCommon;
using ESCal3;
using ESCore3;
using EsWeb.Models;
using EsWeb.Utility;
using System.Threading;
using EsWeb.Utility.Im;
using System.IO;



namespace EsWeb.Utility.ESWebCore
{
    public partial class WebBookRepo : ESBaseObj
    {
        #region 成员变量
        
#if false // copy: the built one stands in 011_ESWeb10
        const int kDpi = 96;  //csIgnoreThis 按 CreateRcFile(Xml.XmlElement xmlTpRoot, string dir, bool saveWi,ref string sTmpPath, ref string errMsg)函数的注解所需而定义的，要求与Excel给出的计算值一致，不能修改
#endif

#if false // copy: the built one stands in 011_ESWeb10
        /// <summary>
        /// Points per inch. With kDpi, one point is 96/72 pixels, so 12pt is 16px.
        /// </summary>
        const int kPtPerInch = 72;
#endif

#if false // copy: the built one stands in 011_ESWeb10
        public CaseBookInfo thisBook;
#endif
#if false // copy: the built one stands in 011_ESWeb10
        public EsWeb.Models.XlBookData m_oXlBookData;
#endif
#if false // copy: the built one stands in 011_ESWeb10
        public ESCalculator moCalculator;
#endif

#if false // copy: the built one stands in 011_ESWeb10
        private cTmp m_oTmp;
#endif
#if false // copy: the built one stands in 011_ESWeb10
        private ESRtTables m_oESTabs;
#endif
#if false // copy: the built one stands in 011_ESWeb10
        private XlTables m_oTabs = null;
#endif

#if false // copy: the built one stands in 011_ESWeb10
        private cRules m_oRule = new cRules();
#endif
#if false // copy: the built one stands in 011_ESWeb10
        private cRuleQrys m_oRuleQrys = null;
#endif
#if false // copy: the built one stands in 011_ESWeb10
        private cRules m_oRuleUpds = null;
#endif
#if false // copy: the built one stands in 011_ESWeb10
        internal CESTypeConnState m_conn;
#endif

#if false // copy: the built one stands in 011_ESWeb10
        private Dictionary<string, string> m_hBarcodeTabs = new Dictionary<string, string>();
#endif

#if false // copy: the built one stands in 011_ESWeb10
        internal XmlElement moBkRoot = null;
#endif
#if false // copy: the built one stands in 011_ESWeb10
        internal XmlElement moTsNode = null;
#endif
#if false // copy: the built one stands in 011_ESWeb10
        internal XmlElement moWebContentRoot = null;
#endif
#if false // copy: the built one stands in 011_ESWeb10
        internal XmlElement moCsRoot = null;
#endif
#if false // copy: the built one stands in 011_ESWeb10
        internal XmlElement moCssRoot = null;
#endif
#if false // copy: the built one stands in 011_ESWeb10
        internal XmlElement moTpRoot = null;
#endif
#if false // copy: the built one stands in 011_ESWeb10
        internal XmlElement moTpRoot_old = null;
#endif
#if false // copy: the built one stands in 011_ESWeb10
        private XmlElement moOptions = null;
#endif
#if false // copy: the built one stands in 011_ESWeb10
        private XmlElement moChartsRoot = null;
#endif
#if false // copy: the built one stands in 011_ESWeb10
        private XmlElement moStsRoot = null;
#endif

#if false // copy: the built one stands in 011_ESWeb10
        private XmlElement moAutoFilter = null;
#endif

#if false // copy: the built one stands in 011_ESWeb10
        private IDBAccessor m_oLocalDba = null;
#endif


#if false // copy: the built one stands in 011_ESWeb10
        public ESFormat moFormat = null;
#endif
#if false // copy: the built one stands in 011_ESWeb10
        public ESFormat moIfFormat = null;
#endif

#if false // copy: the built one stands in 011_ESWeb10
        private IPushResult m_oPushResult;
#endif
#if false // copy: the built one stands in 011_ESWeb10
        public Dictionary<string, Dictionary<string, object>> mhResult;
#endif
#if false // copy: the built one stands in 011_ESWeb10
        private ESSignRcInfos m_oSignRcs;
#endif
#if false // copy: the built one stands in 011_ESWeb10
        private bool m_bExpended;
#endif
#if false // copy: the built one stands in 011_ESWeb10
        public string m_sFldsHasAuth;
#endif
#if false // copy: the built one stands in 011_ESWeb10
        public ESShareDocUpdStack m_oESShareDocUpdStack;
#endif
#if false // copy: the built one stands in 011_ESWeb10
        public DateTime m_dOpenTime;
#endif
#if false // copy: the built one stands in 011_ESWeb10
        public bool AppApplyConditionFormat;
#endif
#if false // copy: the built one stands in 011_ESWeb10
        private WebContentHelper m_oWebContentHelper;
#endif
#if false // copy: the built one stands in 011_ESWeb10
        private IDBAccessor _localDba;
#endif
#if false // copy: the built one stands in 011_ESWeb10
        private CESType_FillProp m_oFillProp;
#endif

#if false // copy: the built one stands in 011_ESWeb10
        public Dictionary<string, ESWebFormula> m_hFormulaCells = new Dictionary<string, ESWebFormula>();
#endif
#if false // copy: the built one stands in 011_ESWeb10
        public ESWebAllFormula m_hAllFormula = new ESWebAllFormula();
#endif

#if false // copy: the built one stands in 011_ESWeb10
        const string cstHeaderHeight = "22px";
#endif
#if false // copy: the built one stands in 011_ESWeb10
        const string cstHeaderWidth = "38px";
#endif
#if false // copy: the built one stands in 011_ESWeb10
        const int cstRows = 0;   // Rows and each Row is separated by command
#endif
#if false // copy: the built one stands in 011_ESWeb10
        const int cstCols = 0;   // Rows and each Row is separated by command
#endif
#if false // copy: the built one stands in 011_ESWeb10
        const int cstWidthExcursion = 0;  // offset in vertical direction for hover zoom
#endif
#if false // copy: the built one stands in 011_ESWeb10
        const int cstHeightExcursion = 0;  // offset in horizontal direction for hover zoom
#endif


#if false // copy: the built one stands in 011_ESWeb10
        public override DBMSTypes DBMSType2
        {
            get;
            set;
        }
#endif




#if false // copy: the built one stands in 011_ESWeb10
        public string TpXml
        {
            get {
                // Requires moTpRoot to be loaded. With a null root this throws.
                return moTpRoot.OuterXml;
            }
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        public string TpXml_old
        {
            get
            {
                return moTpRoot_old.OuterXml;
            }
        }
#endif
     
       

        


#if false // copy: the built one stands in 011_ESWeb10
        internal XlTables xlTables
        {
            get { return m_oTabs; }
        }
#endif
#if false // copy: the built one stands in 011_ESWeb10
        internal ESRtTables rtTables
        {
            get { return m_oESTabs; }
        }
#endif
        
        

#if false // copy: the built one stands in 011_ESWeb10
        public XlTables Tabs
        {
            get { return m_oTabs; }
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        internal cRuleQrys RuleQrys
        {
            get { return m_oRuleQrys; }
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        public XmlElement BkRoot
        {
            get
            {
                return moBkRoot;
            }
        }
#endif
#if false // copy: the built one stands in 011_ESWeb10
        public XmlElement GetTpRoot()
        {
            return moTpRoot;
        }
#endif
#if false // copy: the built one stands in 011_ESWeb10
        public XmlElement GetTsNode()
        {
            return moTsNode;
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        internal WebContentHelper moWebContentHelper
        {
            get {
                return m_oWebContentHelper;
            }
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        /// <summary>
        /// 当前表单模板对象
        /// </summary>
        public ESRtTables EsTables
        {
            get { return m_oESTabs; }
        }
#endif


#if false // copy: the built one stands in 011_ESWeb10
        public CaseBookInfo GetBookProp
        {
            get
            {
                return thisBook;
            }
        }
#endif
        #endregion

        //------------------------ 填充区 ---------------------------

        #region SetPushResult

#if false // copy: the built one stands in 011_ESWeb10
        /// <summary>
        /// 设置推送结果
        /// </summary>
        /// <param name="result">推送结果</param>
        internal void SetPushResult(IPushResult result)
        {
            m_oPushResult = result;
            moCalculator.m_oPushResult = result;
            // Setting a push result also starts a new, empty result map.
            mhResult = new Dictionary<string, Dictionary<string,object>>();
        }
#endif

        #endregion

        #region initialize
#if false // copy: the built one stands in 011_ESWeb10
        public WebBookRepo(CESTypeConnState conn)
        {
            Init(conn);
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        internal CLDBCommon.IDBAccessor localDba
        {
            get
            {
                if (_localDba == null)
                {
                    // Created on first use. This is a separate accessor from m_oLocalDba, which
                    // Init creates.
                    _localDba = DBHelper.CreateDba2Local(Util.localDbKey(m_conn), "");
                }
                return _localDba;
            }
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        internal XlCaseBook moBaseBook
        {
            get
            {
                // The book is built once, on first access, from the values held at that moment.
                // Later reassigning m_oXlBookData or thisBook does not reach it.
                if (_moBaseBook == null)
                {
                    _moBaseBook = new XlCaseBook
                                       {
                                           m_oXlBookData = m_oXlBookData, thisBook = thisBook, m_oTabs = this.Tabs, m_oDba = localDba,
                                           moCalculator = moCalculator
                                       };
                }
                return _moBaseBook;
            }
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        XlCaseBook _moBaseBook;
#endif

#if false // copy: the built one stands in 011_ESWeb10
        public WebBookRepo(CESTypeConnState conn, SessionCaseBook sessionBk, bool pCacheCellsChanged = false)
        {
            Init(conn);
            thisBook = sessionBk.bookInfo;
            m_oXlBookData = sessionBk.xlBookData;
            m_oTabs = sessionBk.xlTables;

            ESRtTableRepo rtRepo = new ESRtTableRepo();
            rtRepo.Connect(m_conn, "", Util.localDbKey(m_conn));
            // The runtime tables are always reloaded from the local database. They are not taken
            // from the session.
            m_oESTabs = rtRepo.GetAll_Local(thisBook.RtId, DBHelper.CreateDba2Local(Util.localDbKey(m_conn), ""));
            if (pCacheCellsChanged)
            {
                // A new push result and result map are made only when changed cells are to be
                // cached. Otherwise the ones from Init are kept.
                mhResult = new Dictionary<string, Dictionary<string, object>>();
                m_oPushResult = new EsWebPushResult();
            }
            if (!string.IsNullOrEmpty(thisBook.TpXml))
            {
                this.LoadTpRoot(thisBook.TpXml);

                // The old template is loaded only when the current template is present too.
                if (!string.IsNullOrEmpty(thisBook.TpXml_old))
                {
                    XmlDocument doc = new XmlDocument();
                    doc.LoadXml(thisBook.TpXml_old);
                    moTpRoot_old = doc.DocumentElement;
                }
            }
        }
#endif


#if false // copy: the built one stands in 011_ESWeb10
        private void Init(CESTypeConnState conn)
        {
            m_oPushResult = new EsWebPushResult();
            m_conn = conn;
            m_oLocalDba = DBHelper.CreateDba2Local(Util.localDbKey(m_conn), "");
            DBMSType2 = conn.dbmsType;
            m_oWebContentHelper = new WebContentHelper(m_oLocalDba);
        }
#endif
        #endregion

        #region  Save and Upd
#if false // copy: the built one stands in 011_ESWeb10
        /// <summary>
        /// Saves the record and, unless saveTempWi is set, checks it in and notifies the next
        /// owners. It returns false with errMsg set on most failures.
        /// </summary>
        public bool CaseSave(bool saveTempWi, string sNextWfts, ref string openIds, ref string savePrompt, int hidMbHasNextTask, ref string errMsg, int userId = 0, string location = "", cTmp cTmp = null, bool keepTmpCheckout = false, DBAgent dbAgent = null, ESShareDocUpdStack updStack = null,string picNamesForShareDoc = "",string linkNamesForShareDoc= "")
        {
            cESM objESM = new cESM();
            objESM.Connect(m_conn, "", Util.localDbKey(m_conn));

            bool bMarkMyself = false;

            // New records and shared-document records skip the checkout check. Any other record
            // must be checked out by this session, or the save is refused.
            if (!thisBook.IsNew && (!thisBook.EnableShareDoc))
            {
                //外部表页面打开时没有标记打开，此处对是否已经标记打开不做限制，还是应该限制？
                if (!objESM.CheckoutState(thisBook.RcId, thisBook.WiId, m_conn.loginInfo.sesId, ref bMarkMyself))
                {
                    errMsg = objESM.ErrDescription;
                    return false;
                }
                if (!bMarkMyself)
                {
                    errMsg = mRm.GetString("R84099");
                    return false;
                }
            }

            string resultRcKk = "";//SaveToWeb
            string resultNxtOwner = "";
            // The next-task list applies only when the mobile flag is 1. Any other value saves
            // with no next task.
            sNextWfts = (hidMbHasNextTask == 1 ? sNextWfts : "");  //Mobile

            //保存已赋值的签批
            if (!SaveSign())
            {
                errMsg = mRm.GetString("R84215");//数据库异常
                return false;
            }

            // Working folder for this record's file. It is removed after a failed save and after a
            // successful one.
            string sDir = m_conn.loginInfo.workDir + System.IO.Path.DirectorySeparatorChar + thisBook.kk;
            string sTemFileSource = "";

            if (!saveTempWi && !thisBook.isWps)
            {
                string sErrMsg = "";
                // The record file is built from moTpRoot_old.
                sTemFileSource = CreateRcFile(moTpRoot_old, sDir, true, ref sErrMsg, "", cTmp);
                if (!string.IsNullOrEmpty(sErrMsg))
                {
                    DeleteRcFile(sDir); //删除目录
                    errMsg = sErrMsg;
                    return false;
                }
            }
            if (!saveTempWi && thisBook.isWps)
            {
                // For WPS the edited file is expected at workDir/kk_. It is copied to the same
                // path plus the workbook's extension and then removed. If it is absent,
                // sTemFileSource stays empty.
                string filePath = m_conn.loginInfo.workDir + System.IO.Path.DirectorySeparatorChar + thisBook.kk + "_";
                if (System.IO.File.Exists(filePath))
                {
                    sTemFileSource = filePath + System.IO.Path.GetExtension(thisBook.XlsFilePath);
                    System.IO.File.Copy(filePath, sTemFileSource, true);
                    System.IO.File.Delete(filePath);
                }
            }

            string bNewWi = "";
            string nextOwnersName = "";

            if (!objESM.CaseSave(thisBook.kk, thisBook.RtId, thisBook.RcId,ref resultRcKk ,ref savePrompt,ref openIds,ref resultNxtOwner,ref nextOwnersName, ref bNewWi, thisBook.IsNew,
                                 thisBook.WiId, thisBook.wftId, thisBook.wftName, saveTempWi, userId, sNextWfts, thisBook.bWiIsReadOnly,
                                 sTemFileSource, location, false, dbAgent, updStack))
            {
                DeleteRcFile(sDir);
                errMsg = objESM.ErrDescription;
                return false;
            }

            // A non-empty bNewWi names a new work item created by the save, which is then saved
            // again.
            if (!string.IsNullOrEmpty(bNewWi))
            {
                var repo = new ESWebBook();
                repo.connect(m_conn);
                repo.ReSave(m_conn.db, bNewWi,1,m_conn.loginInfo.appId);
            }

            m_oESShareDocUpdStack = updStack;
            MakeUpdStackPicsForShareDoc(picNamesForShareDoc,linkNamesForShareDoc);
            // The local dates are only fallbacks. m_dOpenTime becomes the database time of this
            // save.
            DateTime sysDate = System.DateTime.Today;
            DateTime sqlDate = System.DateTime.Now;
            DBHelper.GetSysDate(DBHelper.CreateDba(m_conn, ""), ref sysDate, ref sqlDate);
            m_dOpenTime = sqlDate;

            if (thisBook.EnableShareDoc)
            {
                if (!string.IsNullOrEmpty(picNamesForShareDoc) || !string.IsNullOrEmpty(linkNamesForShareDoc))
                {
                    ESShareDocRepo docRepo = new ESShareDocRepo();
                    docRepo.Connect(m_conn, "", "");
                    docRepo.Update(m_oESShareDocUpdStack);
                }
            }
            // From here on, the book counts as an existing record for later saves.
            if (thisBook.IsNew)
            {
                thisBook.IsNew = false;
            }

            DeleteRcFile(sDir);
            // resultRcKk is set only when the save went to the web. The fields are then refreshed
            // from it, except for WPS books.
            if (!string.IsNullOrEmpty(resultRcKk))//保存到web时用
            {
                if (!thisBook.isWps)
                {
                    showDataOnFlds(resultRcKk, false, true, true);
                }
            }


            if (!saveTempWi)
            {
                if (!string.IsNullOrEmpty(thisBook.WiId))
                {
                    // A failed check-in after a successful save throws instead of returning false,
                    // so callers see it as an exception.
                    if (!objESM.CheckIn(thisBook.RcId, thisBook.WiId, false, true))
                        throw new Exception(objESM.ErrDescription);
                }
                // The current work item is added to the owner list before the notification is
                // sent.
                Pubfunc.f_appItemToList(thisBook.WiId, ref resultNxtOwner, ",");
                ImMsg.SendWiMsg2ESServer(m_conn, resultNxtOwner);
            }
            else
            {//保留临时RC，需要重新签出，以方便编辑处理
                // A temporary save gives up the checkout. It is taken out again only when
                // keepTmpCheckout is set, so editing can go on.
                if (keepTmpCheckout)
                {
                    DateTime checkoutTime = System.DateTime.Now;
                    if(!objESM.CheckOut(ref checkoutTime, false, ref thisBook.RcId, ref thisBook.WiId, false))
                    {
                        errMsg = objESM.ErrDescription;
                        return false;
                    }

                }
            }
            return true;
        }
#endif




#if false // copy: the built one stands in 011_ESWeb10
        /// <summary>
        /// Queues the named pictures and links of this record onto the shared-document update
        /// stack. Nothing happens without a stack or when both name lists are empty.
        /// </summary>
        private void MakeUpdStackPicsForShareDoc(string picNamesForShareDoc,string linkNamesForShareDoc)
        {
            if (m_oESShareDocUpdStack == null)
            {
                return;
            }
            if (string.IsNullOrEmpty(picNamesForShareDoc) && string.IsNullOrEmpty(linkNamesForShareDoc))
            {
                return;
            }
            List<tUpdInfo> sam = new List<tUpdInfo>();

            string updStack = m_oESShareDocUpdStack.UpdStack;
            if (!string.IsNullOrEmpty(updStack))
            {
                // Entries already queued on the stack are kept, and the new picture and link
                // entries are appended after them.
                sam =
                     Newtonsoft.Json.JsonConvert.DeserializeObject<List<tUpdInfo>>(updStack);
            }

            if (!string.IsNullOrEmpty(picNamesForShareDoc))
            {
                cESParams myParams = new cESParams();
                DBHelper.SetCol(ref myParams, "kk", thisBook.kk);
                if (picNamesForShareDoc.Contains(","))
                {

                    // A comma list becomes a quoted SQL IN list with single quotes doubled, e.g.
                    // "a,b" becomes "('a','b')"; a single name is passed as an ordinary value
                    // instead.
                    picNamesForShareDoc = "('" + picNamesForShareDoc.Replace("'", "''").Replace(",", "','") + "')";
                    DBHelper.SetCol(ref myParams, "name", picNamesForShareDoc, ESDataTypes.ftText,
                                    sSqlOp: " in ", bIsSqlExp: true);
                }
                else
                {
                    DBHelper.SetCol(ref myParams, "name", picNamesForShareDoc);
                }

                var mrs = m_oLocalDba.SelectTable("case_pic", "no,rtfId,sh,r,c", myParams);
                while (!mrs.eof)
                {
                    var rng = new XlRng();
            
       
                    // Missing r, c or sh default to 1, because the ranges here are 1-based.
                    rng.SetRng(mrs.get_fieldsInt("r", 1), mrs.get_fieldsInt("c", 1), -1, -1,
                                         mrs.get_fieldsInt("sh", 1));
                    object[,] val = new object[1, 1];
                    val[0, 0] = mrs.get_fieldsText("no", "");
                    sam.Add(new tUpdInfo()
                    {
                        Rng = rng,
                        Bt = CESEnum_BaseType.cstPicFld,
                        Val = val,
                        fId = mrs.get_fieldsInt("rtfId", 0),
                        Lock = thisBook.LockSyncData || Util.GetCell(m_oXlBookData, rng.sheetIdx, rng.r1, rng.c1).s == "-1"
                    });
                    mrs.MoveNext();
                }
            }
            if (!string.IsNullOrEmpty(linkNamesForShareDoc))
            {
                cESParams myParams = new cESParams();
                DBHelper.SetCol(ref myParams, "kk", thisBook.kk);
                if (linkNamesForShareDoc.Contains(","))
                {
                    linkNamesForShareDoc = "('" + linkNamesForShareDoc.Replace("'", "''").Replace(",", "','") + "')";
                    // Links are matched on the key rtfId_r_c, so each entry in
                    // linkNamesForShareDoc must take that form, e.g. "12_3_4" for field 12 at row
                    // 3, column 4.
                    DBHelper.SetCol(ref myParams, "[rtfId]||'_'||[r]||'_'||[c]", linkNamesForShareDoc, ESDataTypes.ftText,sSqlOp: " in ", bIsSqlExp: true);

                }
                else
                {
                    DBHelper.SetCol(ref myParams, "[rtfId]||'_'||[r]||'_'||[c]", linkNamesForShareDoc);
                }
                var mrs = m_oLocalDba.SelectTable("case_link", "no,rtfId,sh,r,c", myParams);
                while (!mrs.eof)
                {
                    var rng = new XlRng();
            
                    rng.SetRng(mrs.get_fieldsInt("r", 1), mrs.get_fieldsInt("c", 1), -1, -1,
                                         mrs.get_fieldsInt("sh", 1));
                    object[,] val = new object[1, 1];
                    val[0, 0] = mrs.get_fieldsText("no", "");
            
                    sam.Add(new tUpdInfo()
                    {
                        Rng = rng,
                        Bt = CESEnum_BaseType.cstLinkFld,
                        Val = val,
                        fId = mrs.get_fieldsInt("rtfId", 0),
                        Lock = thisBook.LockSyncData || Util.GetCell(m_oXlBookData, rng.sheetIdx, rng.r1, rng.c1).s == "-1"
                    });
                    mrs.MoveNext();
                }
            }
            // The whole list is written back as JSON, replacing the previous stack text.
            m_oESShareDocUpdStack.UpdStack = Newtonsoft.Json.JsonConvert.SerializeObject(sam);

        }
#endif



#if false // copy: the built one stands in 011_ESWeb10
        /// <summary>
        /// Sets task options for an editable work item. Read-only books, or books without a WiId,
        /// are left as they are. Flags are only ever set to true here, never cleared.
        /// </summary>
        private bool GetWiTaskInfo_(ref  CaseBookInfo thisBook)
        {
            //表单任务信息：填报使用 thisBook.WiId
            if (!string.IsNullOrWhiteSpace(thisBook.WiId) && (!thisBook.IsReadOnly))
            {
                cWorkflowRepo repo = new cWorkflowRepo();
                repo.Connect(m_oLocalDba);
                cWfTask task = repo.GetOneTask(thisBook.wftId, false);
                if (repo.ErrNumber != 0)
                {
                    m_err = repo.ErrInfo;
                    return false;
                }
                // Every task manner except CS allows a temporary save of the work item.
                if (task.Flag != CESEnum_wftaskCoManner.CS)
                {
                    thisBook.CanSaveTempWi = true;
                }
                if (task.NoTempSave)
                {
                    thisBook.NoTempSave = true;
                }
                // Return is offered only for existing records whose isFirst is not 2.
                if (!thisBook.IsNew && task.CanReturn && (thisBook.isFirst != 2))
                {
                    thisBook.CanUntreadWi = true;
                }
                if (!thisBook.IsNew)
                {
                    thisBook.IsNewWi = !thisBook.WiIsTempSaved;
                }
                if (task.SaveCaption.Length > 0)
                {
                    thisBook.BtnSaveCaption = task.SaveCaption;
                }
            }

            return true;
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        /// <summary>
        /// Read-only wins over new, and new wins over query-only, when the caption prefix is
        /// chosen.
        /// </summary>
        private string GetCaption_(string tmpName)
        {
            if (thisBook.IsReadOnly)
                return VBFuncs.GetString( mRm, "R80404", "查看") + ": " + tmpName;
            else
            {
                if (thisBook.IsNew)
                    return VBFuncs.GetString(mRm, "R80755", "填报: ") + tmpName;
                else
                {
                    if (thisBook.QryOnly)
                        return VBFuncs.GetString(mRm, "R80366", "查询: ") + tmpName;
                    else
                        return VBFuncs.GetString(mRm, "R80257", "编辑") + ": " + tmpName;
                }
            }
        }
#endif

        //打开传办任务记录
#if false // copy: the built one stands in 011_ESWeb10
        public bool CaseOpen(string rcId, string wiId = "", bool onlyShowCompletedFlds = false, string lastKK = "", Dictionary<string, ArrayList> TransPara = null, bool IsReadOnly = true, bool isLink = false, bool isNotice = false, bool getFile = false, string localPath = "", bool ignoreNfsErr = false, bool forExport = false, cESM esm = null, bool enableShareDoc = false, bool noCheckAuth = false)
        {
            cOpenResult result = new cOpenResult();

            cESM objESM = null;

            if (esm != null)
            {
                objESM = esm;
            }
            else
            {
                objESM = new cESM();
                objESM.Connect(m_conn, "", Util.localDbKey(m_conn));
            }

            bool markedByMyself = false;
            // The record is marked open before anything is loaded. A failure here stops the open
            // with m_err set.
            if (!objESM.MarkOpen(rcId, wiId, IsReadOnly, ref markedByMyself))
            {
                m_err = objESM.ErrInfo;
                return false;
            }

            thisBook = new CaseBookInfo
            {
                RcId = rcId,
                WiId = wiId,
                IsReadOnly = IsReadOnly,
                IsNotice = isNotice,
                IsLink = isLink,
                IsNew = false,
                Visible = m_conn.loginInfo.loginType != CESEnum_LoginType.cstLoginForWeb,
                isWps = m_conn.loginInfo.loginType == CESEnum_LoginType.cstLoginForWeb && !forExport
            };

            if (TransPara != null)
            {
                thisBook.hasTransData = true;
            }

            if (!objESM.CaseOpen(ref result, rcId, thisBook.IsReadOnly, thisBook.WiId,
                                          thisBook.IsNotice || thisBook.IsLink ? true : noCheckAuth, onlyShowCompletedFlds,
                                          getFile, localPath, false, ignoreNfsErr, enableShareDoc, false))
            {
                // The file-server error is kept on the book even though the open failed.
                thisBook.NfsErr = result.nfsErr;
                m_err =objESM.ErrInfo;
                return false;
            }

            thisBook.RtId = result.rtId;
            bool bWithFile = result.withFile;
            thisBook.kk = result.kk;
            thisBook.wftId = result.wftId;
            thisBook.wftName = result.wftName;
            thisBook.piId = result.piId;
            string sLockFlds = result.lockFlds;
            string hideFlds = result.hideFlds;

            thisBook.WiIsTempSaved = result.wiIsTempSaved;
            thisBook.isFirst = result.isFirst;
            thisBook.bLogoutAfterCommit = result.logoutAfterCommit;
            thisBook.bSaveRetData = result.saveRetData;
            thisBook.bWiIsReadOnly = result.taskReadOnly;
            thisBook.XlsFilePath = result.fileName;
            thisBook.CaseLocked = result.locked;
            string changedFlds = result.changedFlds;
            m_dOpenTime = result.openTime;


            if (!GetTmpDesignInfo(false))
            {
                return false;
            }


            m_oXlBookData = new EsWeb.Models.XlBookData
            {
                kk = thisBook.kk,
                tmpName = m_oTmp.RtName,
                caption = GetCaption_(m_oTmp.RtName),
                cells = new List<List<List<cell>>>(),
                sheets = new List<sheet>(),
                cssLst = new Dictionary<string, cssXl>(),
                cssFonts = new Dictionary<string, cssfont>(),
                cssBorders = new Dictionary<string, cssborder>()
            };

            if (!GetWiTaskInfo_(ref thisBook)) return false;

            bool lastKkProc = false;
            ProcTransData_(ref changedFlds, thisBook.RtId, lastKK, ref lastKkProc, TransPara);

            Dictionary<int, string> hArrvPara = new Dictionary<int, string>();
            if (!thisBook.isWps)
            {
                if (!MakeTpRoot_(ref moTpRoot, hArrvPara))
                {
                    return false;
                }

                // This stores the same element reference, not a clone. Changes made through
                // moTpRoot are also seen through moTpRoot_old until the book is rebuilt from the
                // session strings.
                moTpRoot_old = moTpRoot; //Save a copy for release.
                XmlElement changedOfiObj = null;
                if (thisBook.Visible)
                {
                    ProcView_(ref changedOfiObj, lastKkProc, sLockFlds, hideFlds);
                }
                thisBook.TpXml = TpXml;
                thisBook.TpXml_old = TpXml_old;
                // Json.NET writes XML attributes with an "@" prefix. The Replace removes it, so
                // {"@id":"1"} becomes {"id":"1"}.
                thisBook.StsXmlToJson = Newtonsoft.Json.JsonConvert.SerializeXmlNode(moStsRoot).Replace("\"@", "\"");
            }
           


            // The tables must be loaded before MakeArrv, the rules, FillSignature and
            // SetBindFldVal, because these all read Tabs.
            GetTables();
            GetAutoSaveFillRtfValFromLocal();
            if (!thisBook.isWps)
            {
                MakeArrv(hArrvPara);
                XmlElement tsNode = moTpRoot.SelectSingleNode("ts") as XmlElement;
                string sAutoRules = "";
                Rules.GetOpenDoRule_(ref m_oRuleQrys, thisBook, tsNode, ref sAutoRules, changedFlds);
                if (sAutoRules.Length > 0)
                    ApplyRules(thisBook.Visible ? "PageLoad" : "autofilling", new List<string>(sAutoRules.Split(',')));
            }

            // The signature is filled after the rules have run, so a cell that a rule has already
            // filled is not overwritten.
            FillSignature();
            SetBindFldVal("");
            InitRules_();


            m_oXlBookData.cboDatas = localDB.GetCboDatas(m_oLocalDba, thisBook.kk);
            // Form control data is loaded only at feature level 7 or above.
            if (m_conn.loginInfo.feature >= 7)
            {
                m_oXlBookData.formControlDatas = localDB.GetFormControlDatas(m_oLocalDba, thisBook.kk);
            }

            return true;
        }
#endif

        //创建传办任务记录(未保存至Web，工作项办结或保存到web)
        /*
         流程：
         1)新建业务办理记录
         2)下载模板到本地
         3)下载填报信息
        */
#if false // copy: the built one stands in 011_ESWeb10
        public bool CaseNew(string rtId, string lastKK = "", Dictionary<string, ArrayList> TransPara = null, bool isLink = false,
            int userId = 0, int recentUseNum = 0, bool isWps = false, cESM esm = null, cUserTmpAcl userTmpAcl = null, int wftId=0)
        {
            cESM objESM = null;

            if (esm != null)
            {
                objESM = esm;
            }
            else
            {
                objESM = new cESM();
                objESM.Connect(m_conn, "", Util.localDbKey(m_conn));
            }


            thisBook = new CaseBookInfo
            {
                RtId = rtId,
                IsLink = isLink,
                Visible = m_conn.loginInfo.loginType != CESEnum_LoginType.cstLoginForWeb,
                isWps = m_conn.loginInfo.loginType == CESEnum_LoginType.cstLoginForWeb,
                wftId = wftId
            };

            if (TransPara != null)
            {
                thisBook.hasTransData = true;
            }



            string sLockFlds = "";
            string hideFlds = "";
            string resultHasTransData = "";

            if (!objESM.CaseNew(rtId, ref thisBook.XlsFilePath,ref thisBook.RcId, ref thisBook.WiId,
               ref thisBook.piId, ref thisBook.wftId, ref thisBook.wftName, ref thisBook.kk, ref sLockFlds,
              ref hideFlds, ref resultHasTransData, ref thisBook.bLogoutAfterCommit,
              userId,  "", false))
            {
                m_err = objESM.ErrInfo;
                return false;
            }


            if (!GetTmpDesignInfo(true, userTmpAcl))
            {
                return false;
            }

            m_oXlBookData = new EsWeb.Models.XlBookData
            {
                kk = thisBook.kk,
                tmpName = m_oTmp.RtName,
                caption = GetCaption_(m_oTmp.RtName),
                cells = new List<List<List<cell>>>(),
                sheets = new List<sheet>(),
                cssLst = new Dictionary<string, cssXl>(),
                cssFonts = new Dictionary<string, cssfont>(),
                cssBorders = new Dictionary<string, cssborder>()
            };
            if (!GetWiTaskInfo_(ref thisBook)) return false;

            bool lastKkProc = false;
            ProcTransData_(ref resultHasTransData, thisBook.RtId, lastKK, ref lastKkProc, TransPara);
            Dictionary<int, string> hArrvPara = new Dictionary<int, string>();
            if (!thisBook.isWps)
            {
                if (!MakeTpRoot_(ref moTpRoot, hArrvPara))
                {
                    return false;
                }

                moTpRoot_old = moTpRoot; //Save a copy for release.

                XmlElement changedOfiObj = null;
                if (thisBook.Visible)
                {
                    ProcView_(ref changedOfiObj, lastKkProc, sLockFlds, hideFlds);
                }
                thisBook.TpXml = TpXml;
                thisBook.TpXml_old = TpXml_old;
                thisBook.StsXmlToJson = Newtonsoft.Json.JsonConvert.SerializeXmlNode(moStsRoot).Replace("\"@", "\"");
            }


            GetTables();
            if (!thisBook.isWps)
            {
                MakeArrv(hArrvPara, resultHasTransData);
                XmlElement tsNode = moTpRoot.SelectSingleNode("ts") as XmlElement;
                string sAutoRules = "";
                Rules.GetOpenDoRule_(ref m_oRuleQrys, thisBook, tsNode, ref sAutoRules, resultHasTransData);
                if (sAutoRules.Length > 0)
                    ApplyRules(thisBook.Visible ? "PageLoad" : "autofilling", new List<string>(sAutoRules.Split(',')));
            }

            FillSignature();
            SetBindFldVal("");

            InitRules_();

            m_oXlBookData.cboDatas = localDB.GetCboDatas(m_oLocalDba, thisBook.kk);
            if (m_conn.loginInfo.feature >= 7)
            {
                m_oXlBookData.formControlDatas = localDB.GetFormControlDatas(m_oLocalDba, thisBook.kk);
            }

            // The recent-use entry is written only after the whole creation has succeeded, and
            // only for a positive count.
            if (recentUseNum > 0)
            {
                objESM.SaveURecent(m_conn.loginInfo.userId, Enum_URecType.cstURAppRt, rtId, recentUseNum);
            }

            return true;
        }
#endif


#if false // copy: the built one stands in 011_ESWeb10
        private void FillSignature()
        {
            try
            {
                // Signatures need feature level 5 or higher, and a book that can be edited.
                if (m_conn.loginInfo.feature < 5)
                {
                    return;
                }
                if (thisBook.IsReadOnly || thisBook.bWiIsReadOnly || thisBook.QryOnly)
                {
                    return;
                }
                var signRepo = new ESSignatureRepo();
                signRepo.Connect(m_conn);
                var rsUsign = signRepo.GetUserSign(m_conn.loginInfo.userId);
                if (rsUsign.Count == 0)
                {
                    return;
                }
                ESSignature signature = null;
                // Only the first stored signature with a file path is used. Its path is made
                // relative before it is mapped under "~/".
                foreach (ESSignature sign in rsUsign)
                {
                    if (sign.SignatureFilePath != "")
                    {
                        signature = sign;
                        signature.SignatureFilePath = Util.MakeRelative(signature.SignatureFilePath);
                        break;
                    }
                }
                if (signature == null) return;

                string fullSignPath = Util.MapPath("~/" + signature.SignatureFilePath);

                string fileName = System.IO.Path.GetFileName(fullSignPath);

                foreach (XlTable tab in Tabs)
                {
                    foreach (XlField fld in tab.Flds)
                    {
                        if (fld.IsSignature && (fld.CtlType == CESxlEnum_ctlType.eXlSignature))
                        {
                            // sheetId and Rng are 1-based, while the cells arrays are 0-based. For
                            // example, sheet 2, row 3, col 1 reads cells[1][2][0].
                            int ws = fld.sheetId - 1;
                            // Only internal data-sheet tables are filled.
                            if (tab.Style == CESEnum_TabStyle.cstTab_InternalDSht)
                            {
                                int r = fld.Rng.r1 - 1, c = fld.Rng.c1 - 1;
                                var cell = m_oXlBookData.cells[ws][r][c];
                                // A cell is filled only when it is empty and has style "7", so an
                                // existing signature is never replaced.
                                if (string.IsNullOrEmpty(cell.v))
                                {
                                    if (cell.s == "7")
                                    {
                                        UpdateFile("pic", ws, r, c, fileName, fullSignPath);
                                        cell.v = fileName;
                                        cell.src = signature.SignatureFilePath;
                                        SetSignContent(fld.fldId, signature.SignId);
                                    }

                                }
                            }

                        }
                    }
                }

            }
            catch
            {
            }
        }
#endif
        #endregion


        #region Fields

#if false // copy: the built one stands in 011_ESWeb10
        private ResourceManager mRm = Resources.res.ResourceManager;
#endif

        #endregion

        #region chart
#if false // copy: the built one stands in 011_ESWeb10
        private List<object> chartList = new List<object>();
#endif
        #endregion chart

    }
}
