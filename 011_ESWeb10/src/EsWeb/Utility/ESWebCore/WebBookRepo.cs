/*
 * Keeps the state of one opened case book for the web server and drives its open and save paths.
 * Both constructors call Init, which stores the connection, opens a local database accessor and
 * creates the default push result and web content helper. The session constructor then restores
 * book info, book data and tables from a SessionCaseBook and reloads runtime tables and template
 * XML. CaseOpen marks the case open, copies the open result into a new CaseBookInfo, builds the
 * book data, template XML and tables, and runs the open rules. CaseSave checks the checkout,
 * writes the case through cESM, records picture and link changes for shared documents, and checks
 * the work item in or out again. localDba and moBaseBook are built lazily on first read.
 */
using System;
using System.Linq;
using System.Xml;
using System.IO;
using System.Collections;
using System.Collections.Generic;
using System.Text;
using System.Data;
using CLDBCommon;
using ESBasic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Security;
using System.Threading;
using System.Resources;
using System.Security.Cryptography.X509Certificates;

using EsWeb.Models;
using ICSharpCode.SharpZipLib.Zip;
using System.Drawing.Imaging;
using Microsoft.VisualBasic;
using Newtonsoft.Json.Converters;
using EsWeb.Utility.Im;                     //isJSON格式验证
using System.Web;
using System.Web.Mvc;
using System.Collections.Concurrent;

using EsWeb.Controllers;

namespace EsWeb.Utility.ESWebCore
{
    /// <summary>
    /// Book的表示。
    /// </summary>
    public partial class WebBookRepo:ESBaseObj
    {
        /// <summary>
        /// Screen pixels per inch and typographic points per inch; together they give the
        /// point-to-pixel ratio, so 12pt is 12 * 96 / 72 = 16px.
        /// </summary>
        private const int kDpi = 96;
        private const int kPtPerInch = 72;
        private const int cstRows = 0;
        private const int cstCols = 0;
        private const int cstWidthExcursion = 0;
        private const int cstHeightExcursion = 0;
        /// <summary>
        /// Header cell sizes kept as CSS length strings with their px unit.
        /// </summary>
        private const string cstHeaderHeight = "22px";
        private const string cstHeaderWidth = "38px";

        /// <summary>
        /// The currently opened book: CaseOpen replaces it, the session constructor takes it from
        /// the session, and CaseSave clears IsNew after a successful save.
        /// </summary>
        public CaseBookInfo thisBook;
        /// <summary>
        /// Cell grid, sheets and CSS dictionaries; CaseOpen creates it, and the share-doc update
        /// reads its cells for the lock flag.
        /// </summary>
        public XlBookData m_oXlBookData;
        public ESCalculator moCalculator;
        private cTmp m_oTmp;
        private ESRtTables m_oESTabs;
        private XlTables m_oTabs;
        private cRules m_oRule = new cRules();
        private cRuleQrys m_oRuleQrys;
        private cRules m_oRuleUpds;

        private Dictionary<string, string> m_hBarcodeTabs = new Dictionary<string, string>();
        public Dictionary<string, ESWebFormula> m_hFormulaCells = new Dictionary<string, ESWebFormula>();
        public ESWebAllFormula m_hAllFormula = new ESWebAllFormula();

        /// <summary>
        /// Set once in Init; supplies the local database key, the login info (work directory,
        /// session id, login type) and the DBMS type.
        /// </summary>
        internal CESTypeConnState m_conn;
        /// <summary>
        /// Localized message source; error texts such as R84099 and R84215 are looked up by key.
        /// </summary>
        private ResourceManager mRm = EsWeb.Resources.res.ResourceManager;
        internal XmlElement moBkRoot;

        internal XmlElement moTsNode;
        internal XmlElement moWebContentRoot;

        internal XmlElement moCsRoot;          // ColStyles
        internal XmlElement moCssRoot;         // 格式样式
        internal XmlElement moTpRoot;          //TpXml
        internal XmlElement moTpRoot_old;      //旧版的tpXml（用作filterView其中的一部分）
        private XmlElement moOptions;
        private XmlElement moChartsRoot;
        private XmlElement moStsRoot;
        private XmlElement moAutoFilter;

        private List<object> chartList = new List<object>();

        /// <summary>
        /// Created in Init; runs the picture and link queries and the workflow lookups. The lazy
        /// localDba property creates its own separate accessor with the same key.
        /// </summary>
        private CLDBCommon.IDBAccessor m_oLocalDba = null;

        public ESFormat moFormat;       //Page
        public ESFormat moIfFormat;    //条件格式

        public bool AppApplyConditionFormat;

        private XlCaseBook _moBaseBook;
        private CLDBCommon.IDBAccessor _localDba;
        private CESType_FillProp m_oFillProp;
        private JsCaseBook _JsCaseBook;

        /// <summary>
        /// moTpRoot must be set first, by CaseOpen or by the session constructor when the book
        /// carries TpXml; otherwise reading OuterXml dereferences null.
        /// </summary>
        public string TpXml
        {
            get { return moTpRoot.OuterXml; }
        }
        /// <summary>
        /// After CaseOpen this is the same element as moTpRoot. The session constructor sets it
        /// only when both TpXml and TpXml_old are non-empty.
        /// </summary>
        public string TpXml_old
        {
            get { return moTpRoot_old.OuterXml; }
        }

        internal XlTables xlTables
        {
            get { return m_oTabs; }
        }
        internal ESRtTables rtTables
        {
            get { return m_oESTabs; }
        }

        public XlTables Tabs
        {
            get { return m_oTabs; }
        }

        internal cRuleQrys RuleQrys
        {
            get { return m_oRuleQrys; }
        }

        public XmlElement BkRoot
        {
            get { return moBkRoot; }
        }

        public XmlElement GetTpRoot()
        {
            return moTpRoot;
        }

        public XmlElement GetTsNode()
        {
            return moTsNode;
        }

        private IPushResult m_oPushResult = null;

        /// <summary>
        /// Null unless SetPushResult runs or the session constructor gets pCacheCellsChanged =
        /// true; each of these replaces it with an empty dictionary.
        /// </summary>
        public Dictionary<string, Dictionary<string, object>> mhResult;
        private ESSignRcInfos m_oSignRcs;
        private Boolean m_bExpended = false;
        public string m_sFldsHasAuth;      //编辑控件的范围
        
        /// <summary>
        /// Set by CaseSave from its updStack argument before the picture and link entries are
        /// appended to it.
        /// </summary>
        public ESShareDocUpdStack m_oESShareDocUpdStack;
        /// <summary>
        /// Taken from the open result in CaseOpen and replaced by the database system time after
        /// each successful save.
        /// </summary>
        public DateTime m_dOpenTime;

        internal WebContentHelper moWebContentHelper
        {
            get { return m_oWebContentHelper; }
        }

        private WebContentHelper m_oWebContentHelper = null;

        public ESRtTables EsTables
        {
            get { return m_oESTabs; }
        }

        public CaseBookInfo GetBookProp
        {
            get { return thisBook; }
        }

        /// <summary>
        /// Created on first read and reused afterwards; a different instance from m_oLocalDba even
        /// though both use the same local key.
        /// </summary>
        internal CLDBCommon.IDBAccessor localDba
        {
            get
            {
                if (_localDba == null)
                {
                    _localDba = DBHelper.CreateDba2Local(Util.localDbKey(m_conn), "");
                }
                return _localDba;
            }
        }

        /// <summary>
        /// Built on first read from the field values at that moment. If m_oXlBookData, Tabs or
        /// moCalculator are reassigned later, the cached XlCaseBook keeps the old references.
        /// </summary>
        internal XlCaseBook moBaseBook
        {
            get
            {
                if (_moBaseBook == null)
                {
                    _moBaseBook = new XlCaseBook()
                    {
                        m_oXlBookData = m_oXlBookData,
                        thisBook = thisBook,
                        m_oTabs = Tabs,
                        m_oDba = localDba,
                        moCalculator = moCalculator
                    };
                }
                return _moBaseBook;
            }
        }

        //这个给web服务器用
        public WebBookRepo(CESTypeConnState conn)
        {
            // Only Init runs here, so thisBook, the tables and the XML roots stay null until
            // CaseOpen fills them.
            Init(conn);

        }

        /// <summary>
        /// Gives the repository and the calculator the same push result and starts a new, empty
        /// result dictionary; moCalculator must already be set.
        /// </summary>
        internal void SetPushResult(IPushResult result)
        {
            m_oPushResult = result;
            moCalculator.m_oPushResult = result;
            mhResult = new Dictionary<string, Dictionary<string, object>>();
        }

        public WebBookRepo(CESTypeConnState conn, SessionCaseBook sessionBk, bool pCacheCellsChanged = false)
        {
            Init(conn);
            this.thisBook = sessionBk.bookInfo;
            this.m_oXlBookData = sessionBk.xlBookData;

            this.m_oTabs = sessionBk.xlTables;
            // Runtime tables are read from the local database by thisBook.RtId, so thisBook has to
            // be assigned before this step.
            ESRtTableRepo oRtTableRepo = new ESRtTableRepo();
            oRtTableRepo.Connect(m_conn, "", Util.localDbKey(m_conn));
            this.m_oESTabs = oRtTableRepo
                .GetAll_Local(thisBook.RtId, DBHelper.CreateDba2Local(Util.localDbKey(m_conn), ""));
            // Replaces the push result Init created with a fresh one and allocates the dictionary
            // that collects changed cells.
            if (pCacheCellsChanged)
            {
                mhResult = new Dictionary<string, Dictionary<string, object>>();
                m_oPushResult = new EsWebPushResult();
            }
            //信息纬度TpXml
            if (!String.IsNullOrEmpty(thisBook.TpXml))
            {
                // The old template XML is loaded only when the current one exists; on its own, a
                // TpXml_old is ignored.
                LoadTpRoot(thisBook.TpXml);
                if (!String.IsNullOrEmpty(thisBook.TpXml_old))
                {
                    XmlDocument new_doc = new XmlDocument();
                    new_doc.LoadXml(thisBook.TpXml_old);
                    moTpRoot_old = new_doc.DocumentElement;
                }
            }
        }

        /// <summary>
        /// Shared setup for both constructors; it must run before anything that reads m_conn or
        /// m_oLocalDba.
        /// </summary>
        private void Init(CESTypeConnState conn)
        {
            m_oPushResult = new EsWebPushResult();
            m_conn = conn;
            m_oLocalDba = DBHelper.CreateDba2Local(Util.localDbKey(m_conn), "");
            DBMSType2 = conn.dbmsType;
            m_oWebContentHelper = new WebContentHelper(m_oLocalDba);
        }


        #region 保存
        /// <summary>
        /// 保存功能
        /// </summary>
        /// <param name="picNamesForShareDoc"> 此分享文档保存过程中 处理过的图片名集合 多个使用逗号分割</param>
        /// <returns></returns>
        public bool CaseSave(bool saveTempWi, string sNextWfts, ref string openIds, ref string savePrompt,
            int hidMbHasNextTask, ref string errMsg, int userId = 0, string location = "", cTmp cTmp = null,
            bool keepTmpCheckout = false, DBAgent dbAgent = null, ESShareDocUpdStack updStack = null,string picNamesForShareDoc = "",string linkNamesForShareDoc = "")
        {

            // 检查是否有锁
            cESM esMgr_local = new cESM();
            esMgr_local.Connect(m_conn, "", Util.localDbKey(m_conn));
            Boolean isMine = false;
            // New books and shared documents skip the lock check. Any other book must be checked
            // out by this login session, or the save stops with an error.
            if (!thisBook.IsNew && !thisBook.EnableShareDoc)
            {
                if (!esMgr_local.CheckoutState(thisBook.RcId, thisBook.WiId, m_conn.loginInfo.sesId, ref isMine))
                {
                    errMsg = esMgr_local.ErrDescription;
                    return false;
                }
                if (!isMine)
                {
                    errMsg = mRm.GetString("R84099");
                    return false;
                }
            }

            string revOpenIds = "";

            string sSaveNfss;
            // Next tasks are passed on only when hidMbHasNextTask is exactly 1; any other value
            // sends an empty string.
            sSaveNfss = hidMbHasNextTask == 1 ? sNextWfts : "";
            string noStr = "";
            // Signatures are saved before any file is written, so a failure here leaves nothing to
            // clean up.
            if (!SaveSign())
            {
                errMsg = mRm.GetString("R84215");
                return false;
            }

            // The record file sits in the user's work directory, named by kk; for example workDir
            // "/w" and kk "k1" give "/w/k1" on a system whose separator is "/".
            string rcFileName = m_conn.loginInfo.workDir + System.IO.Path.DirectorySeparatorChar + thisBook.kk;
            string oldFile = "";
            // For a final, non-WPS save the record file is built from the old template XML. Any
            // error text removes the partial file and fails the save.
            if (!saveTempWi && !thisBook.isWps)
            {
                string sErrInfo = "";
                oldFile = CreateRcFile(moTpRoot_old, rcFileName, true, ref sErrInfo, "", cTmp);
                if (!string.IsNullOrEmpty(sErrInfo))
                {
                    DeleteRcFile(rcFileName);
                    errMsg = sErrInfo;
                    return false;
                }
            }
            //处理Wps的临时环节保存
            if (!saveTempWi && thisBook.isWps)
            {
                // For WPS, a work-directory file named kk plus "_" is copied to that name plus the
                // extension of XlsFilePath, and the original is deleted; kk "k1" with "a.xlsx"
                // gives "k1_.xlsx".
                string xlsFile = m_conn.loginInfo.workDir + System.IO.Path.DirectorySeparatorChar + thisBook.kk + "_";
                if (System.IO.File.Exists(xlsFile))
                {
                    oldFile = xlsFile + System.IO.Path.GetExtension(thisBook.XlsFilePath);
                    System.IO.File.Copy(xlsFile, oldFile, true);
                    System.IO.File.Delete(xlsFile);
                }
            }

            string newRcId = "";
            string newKk = "";
            // Main save step. On return noStr, savePrompt, openIds, revOpenIds, newKk and newRcId
            // are filled; on failure the record file is removed and the manager's error is
            // returned.
            if (!esMgr_local.CaseSave(thisBook.kk, thisBook.RtId, thisBook.RcId, ref noStr, ref savePrompt,
                ref openIds, ref revOpenIds, ref newKk, ref newRcId, thisBook.IsNew, thisBook.WiId, thisBook.wftId,
                thisBook.wftName, saveTempWi, userId, sSaveNfss, thisBook.bWiIsReadOnly, oldFile, location, false, dbAgent, updStack))
            {
                DeleteRcFile(rcFileName);
                errMsg = esMgr_local.ErrDescription;
                return false;
            }


            // Only a non-empty new record id triggers a second save pass of that record through
            // ESWebBook.
            if (!String.IsNullOrEmpty(newRcId))
            {
                ESWebBook bk2 = new ESWebBook();
                bk2.connect(m_conn);
                bk2.ReSave(m_conn.db, newRcId, 1, m_conn.loginInfo.appId);
            }

            // The stack must be stored before the next call, because that method reads and
            // rewrites this field.
            m_oESShareDocUpdStack = updStack;
            //新版只刷新保存过程中的图片
            MakeUpdStackPicsForShareDoc(picNamesForShareDoc, linkNamesForShareDoc);
            
            
            DateTime d = DateTime.Today;
            DateTime dt = DateTime.Now;
            // The database system time replaces the open time, with the local clock values as the
            // starting defaults.
            DBHelper.GetSysDate(DBHelper.CreateDba(this.m_conn, ""), ref d, ref dt);
            m_dOpenTime = dt;
            
            //如果是数据分享，更新
            if (thisBook.EnableShareDoc)
            {
                // The share table is updated only for shared documents that had pictures or links
                // processed in this save.
                if (!string.IsNullOrEmpty(picNamesForShareDoc) || !string.IsNullOrEmpty(linkNamesForShareDoc))
                {
                    //更新share表格
                    var oShareRepo = new ESShareDocRepo();
                    oShareRepo.Connect(m_conn);
                    oShareRepo.Update(m_oESShareDocUpdStack);
                }
            }

            // Clearing IsNew means later saves of this book go through the checkout check above.
            if (thisBook.IsNew)
                thisBook.IsNew = false;
            // The temporary record file is removed on success as well as on every failure path
            // above.
            DeleteRcFile(rcFileName);


            // A non-empty noStr from the save is written back into the fields: through
            // showDataOnFlds for normal books, through WpsRules for WPS books.
            if (!String.IsNullOrEmpty(noStr))
            {
                if (!thisBook.isWps)
                    showDataOnFlds(noStr, false, true, true);
                else
                    new WpsRules(this, m_conn).FillDataWithLocalDb(noStr);
            }

            // A final save checks in the work item, and a check-in failure throws instead of
            // returning false. The work item id is then added to revOpenIds and those ids are
            // notified.
            if (!saveTempWi)
            {
                if (!String.IsNullOrEmpty(thisBook.WiId))
                {
                    if (!esMgr_local.CheckIn(thisBook.RcId, thisBook.WiId, false, true))
                    {
                        throw new Exception(esMgr_local.ErrDescription);
                    }
                }
                Pubfunc.f_appItemToList(thisBook.WiId, ref revOpenIds, ",");
                ImMsg.SendWiMsg2ESServer(m_conn, revOpenIds);
            }
            else
            {
                // A temporary save with keepTmpCheckout checks the case out again; RcId and WiId
                // on thisBook are passed by reference to that call.
                if (keepTmpCheckout)
                {
                    DateTime dLastCommunication = System.DateTime.Now;
                    if (!esMgr_local.CheckOut(ref dLastCommunication, false, ref thisBook.RcId, ref thisBook.WiId,
                        false))
                    {
                        errMsg = esMgr_local.ErrDescription;
                        return false;
                    }
                }
            }
            return true;
        }


        /// <summary>
        /// 分享文档图片或超链接更新时 保存, 方便客户端刷新指定表格中的图片 或 超链接参数
        /// </summary>
        /// <param name="picNamesForShareDoc"></param>
        /// <param name="linkNamesForShareDoc"></param>
        /// <returns></returns>
        private void MakeUpdStackPicsForShareDoc(string picNamesForShareDoc,string linkNamesForShareDoc)
        {
            // Does nothing without an update stack or when both name lists are empty. Otherwise it
            // appends one entry per matching picture or link row to the stack's JSON list.
            if (m_oESShareDocUpdStack == null)
                return;
            //没有需要处理的图片和链接
            if (string.IsNullOrEmpty(picNamesForShareDoc) && string.IsNullOrEmpty(linkNamesForShareDoc))
                return;
            List<tUpdInfo> updInfoList = new List<tUpdInfo>();
            // Any existing JSON list is deserialized first, so new entries are appended to earlier
            // ones.
            string stackStr1 = m_oESShareDocUpdStack.UpdStack;
            if (!string.IsNullOrEmpty(stackStr1))
                updInfoList = JsonConvert.DeserializeObject<List<tUpdInfo>>(stackStr1);

            CLDBCommon.cESParams p;
            CLDBCommon.IESRecordset rc;

            #region 图片
            if (!string.IsNullOrEmpty(picNamesForShareDoc))
            {
                p = new CLDBCommon.cESParams();
                DBHelper.SetCol(ref p, "kk", thisBook.kk, ESDataTypes.String);

                // Several names become a quoted IN list with single quotes doubled; "a,b" becomes
                // "('a','b')". A single name is compared directly.
                if (picNamesForShareDoc.Contains(","))
                {
                    picNamesForShareDoc = "('" + picNamesForShareDoc.Replace("'", "''").Replace(",", "','") + "')";
                    DBHelper.SetCol(ref p, "name", picNamesForShareDoc, CLDBCommon.ESDataTypes.String, false, " in ", true);
                }
                else
                {
                    DBHelper.SetCol(ref p, "name", picNamesForShareDoc, CLDBCommon.ESDataTypes.String, false);
                }
                using (rc = m_oLocalDba.SelectTable("case_pic", "no,rtfId,sh,r,c", p))
                {
                    while (!rc.eof)
                    {
                        XlRng rng = new XlRng();

                        int fId = rc.get_fieldsInt("rtfId");
                        // Row, column and sheet default to 1 when the field is empty; -1 is passed
                        // for the end row and end column.
                        rng.SetRng(rc.get_fieldsInt("r", 1), rc.get_fieldsInt("c", 1), -1, -1, rc.get_fieldsInt("sh", 1));

                        object[,] val = new object[1, 1];
                        val[0, 0] = rc.get_fieldsText("no");

                        updInfoList.Add(new tUpdInfo()
                        {
                            Rng = rng,
                            Bt = CESEnum_BaseType.esBaseTypePic,
                            Val = val,
                            fId = fId,
                            Lock = thisBook.LockSyncData ? true : Util.GetCell(m_oXlBookData.cells, rng.sheetIdx, rng.r1, rng.c1).s == "-1"
                        });
                        rc.MoveNext();
                    }
                }
            }
            
                
            #endregion

            #region 超链接
            if (!string.IsNullOrEmpty(linkNamesForShareDoc))
            {
                p = new CLDBCommon.cESParams();
                DBHelper.SetCol(ref p, "kk", thisBook.kk, ESDataTypes.String);

                if (linkNamesForShareDoc.Contains(","))
                {
                    linkNamesForShareDoc = "('" + linkNamesForShareDoc.Replace("'", "''").Replace(",", "','") + "')";
                    // Links are matched on a key of rtfId, row and column joined by underscores,
                    // so field 12 at row 3, column 4 is "12_3_4".
                    DBHelper.SetCol(ref p, "[rtfId]||'_'||[r]||'_'||[c]", linkNamesForShareDoc, CLDBCommon.ESDataTypes.String, false, " in ", true);
                }
                else
                {
                    DBHelper.SetCol(ref p, "[rtfId]||'_'||[r]||'_'||[c]", linkNamesForShareDoc, CLDBCommon.ESDataTypes.String, false);
                }
                using (rc = m_oLocalDba.SelectTable("case_link", "no,rtfId,sh,r,c", p))
                {
                    while (!rc.eof)
                    {
                        XlRng rng = new XlRng();

                        int fId = rc.get_fieldsInt("rtfId");
                        rng.SetRng(rc.get_fieldsInt("r", 1), rc.get_fieldsInt("c", 1), -1, -1, rc.get_fieldsInt("sh", 1));

                        object[,] val = new object[1, 1];
                        val[0, 0] = rc.get_fieldsText("no");

                        updInfoList.Add(new tUpdInfo()
                        {
                            Rng = rng,
                            Bt = CESEnum_BaseType.esBaseTypeLink,
                            Val = val,
                            fId = fId,
                            Lock = thisBook.LockSyncData ? true : Util.GetCell(m_oXlBookData.cells, rng.sheetIdx, rng.r1, rng.c1).s == "-1"
                        });
                        rc.MoveNext();
                    }
                }
            }

            #endregion

            // The whole list, old and new entries, is written back as one JSON string.
            m_oESShareDocUpdStack.UpdStack = JsonConvert.SerializeObject(updInfoList);
        }

        #endregion 保存

        #region Open


        /// <summary>
        /// 得到一个任务的额外的任务信息，包括判断提交环节CanSaveTempWi，提交环节不可以临时保存
        /// </summary>
        /// <param name="thisBook"></param>
        /// <returns></returns>
        private Boolean GetWiTaskInfo_(ref CaseBookInfo thisBook)
        {
            // Only work items opened for writing are examined. The method returns false only when
            // the workflow task lookup reports an error, and leaves m_err set.
            if (!String.IsNullOrWhiteSpace(thisBook.WiId))
            {
                if (!thisBook.IsReadOnly)
                {
                    cWorkflowRepo wfRepo = new cWorkflowRepo();
                    wfRepo.Connect(m_oLocalDba);
                    cWfTask task = wfRepo.GetOneTask(thisBook.wftId);
                    if (wfRepo.ErrNumber != 0)
                    {
                        m_err = wfRepo.ErrInfo;
                        return false;
                    }
                    // Temporary saving is allowed for every task whose co-manner is not MultiFill.
                    if (task.Flag != CESEnum_wftaskCoManner.MultiFill)
                    {
                        thisBook.CanSaveTempWi = true;
                    }
                    if (task.NoTempSave)
                    {
                        thisBook.NoTempSave = true;
                    }


                    if (!thisBook.IsNew)
                    {
                        // Returning the work item needs an existing case, a task that allows
                        // returns and isFirst other than 2.
                        if (task.CanReturn && thisBook.isFirst != 2)
                        {
                            thisBook.CanUntreadWi = true;
                        }

                    }
                    // An existing case counts as a new work item unless it was temporarily saved
                    // before.
                    if (!thisBook.IsNew) { thisBook.IsNewWi = !thisBook.WiIsTempSaved; }

                    if (task.SaveCaption.Length > 0)
                    {
                        thisBook.BtnSaveCaption = task.SaveCaption;
                    }
                }
            }
            return true;
        }


        private String GetCaption_(String tmpName)
        {
            // Checked in order read-only, new, query-only, then edit, so a book that is both
            // read-only and new gets the view caption.
            if (thisBook.IsReadOnly)
            {
                return VBFuncs.GetString(mRm, "R80404", "查看") + ": " + tmpName;
            }
            if (thisBook.IsNew)
            {
                return VBFuncs.GetString(mRm, "R80755", "填报: ") + tmpName;
            }
            if (thisBook.QryOnly)
            {
                return VBFuncs.GetString(mRm, "R80366", "查询: ") + tmpName;
            }
            return VBFuncs.GetString(mRm, "R80257", "编辑") + ": " + tmpName;
        }

        /// <summary>
        /// 动态走数据采集菜单打开任务。
        /// </summary>
        /// <param name="lastKK">用于挑选其中的行列或sheet的数据到本次中.</param>
        /// <param name="TransPara">用于传递参数,比如传递在那个行列</param>
        /// <param name="isLink">为了区分是否是从已办邮件链接打开，如果是的话，不需要去检查用户的权限</param>
        /// <param name="enableShareDoc">是否是数据分享功能</param>
        /// <param name="ignoreNfsErr">是否忽略nfs上文件无法打开的错误</param>
        /// <returns></returns>
        public bool CaseOpen(String rcId, String wiId = "", bool onlyShowCompletedFlds = false,
            string lastKK = "", Dictionary<string, ArrayList> TransPara = null, bool IsReadOnly = true,
            Boolean isLink = false, bool isNotice = false, bool getFile = false, string localPath = "",
            bool ignoreNfsErr = false, bool forExport = false, cESM esm = null, bool enableShareDoc = false,bool noCheckAuth = false)
        {

            string changedFlds = "";

            cOpenResult result = new cOpenResult();
            // ESWeb logins open invisibly and as WPS books, except when opening for export.
            bool rightvisible = m_conn.loginInfo.loginType != CESEnum_LoginType.logESWeb;
            cESM esMgr_local;
            if (esm == null)
            {
                esMgr_local = new cESM();
                esMgr_local.Connect(m_conn, "", Util.localDbKey(m_conn));
            }
            else
            {
                esMgr_local = esm;
            }
            Boolean iscoi = false;
            // The open is marked before thisBook is replaced, so a failure here leaves the
            // previous book info in place.
            if (!esMgr_local.MarkOpen(rcId, wiId, IsReadOnly, ref iscoi))
            {
                m_err = esMgr_local.ErrInfo;
                return false;
            }
            thisBook = new CaseBookInfo()
            {
                RcId = rcId,
                WiId = wiId,
                IsReadOnly = IsReadOnly,
                IsNotice = isNotice,
                IsLink = isLink,
                IsNew = false,
                Visible = rightvisible,
                isWps = m_conn.loginInfo.loginType == CESEnum_LoginType.logESWeb ? (!forExport) : false,
                
                
            };
            if (TransPara != null)
            {
                thisBook.hasTransData = true;
            }
            
            // Permission checks are skipped for notices, links and when noCheckAuth is set. On
            // failure the NFS error flag is kept on the book.
            if (!esMgr_local.CaseOpen(ref result, rcId, thisBook.IsReadOnly, thisBook.WiId, (thisBook.IsNotice || thisBook.IsLink || noCheckAuth),
                onlyShowCompletedFlds, getFile, localPath, false, ignoreNfsErr, enableShareDoc))
            {
                thisBook.NfsErr = result.nfsErr;
                m_err = esMgr_local.ErrInfo;

                return false;
            }
            thisBook.RtId = result.rtId;
            thisBook.kk = result.kk;
            thisBook.wftId = result.wftId;
            thisBook.wftName = result.wftName;
            thisBook.piId = result.piId;
            string lockFlds = result.lockFlds;
            string hideFlds = result.hideFlds;
            thisBook.WiIsTempSaved = result.wiIsTempSaved;
            thisBook.isFirst = result.isFirst;
            thisBook.bLogoutAfterCommit = result.logoutAfterCommit;
            thisBook.bSaveRetData = result.saveRetData;
            thisBook.bWiIsReadOnly = result.taskReadOnly;
            thisBook.XlsFilePath = result.fileName;
            thisBook.CaseLocked = result.locked;

            changedFlds = result.changedFlds;
            m_dOpenTime = result.openTime;
            // Template design info is loaded before the book data, which reads m_oTmp.RtName for
            // the name and caption.
            if (!GetTmpDesignInfo(false, null)) { return false; }

            m_oXlBookData = new XlBookData()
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

            if (!GetWiTaskInfo_(ref thisBook)) { return false; }
            Boolean isByPassr = false;

            // Transfer data may add to changedFlds and set isByPassr, and both feed the view and
            // open-rule steps below.
            ProcTransData_(ref changedFlds, thisBook.RtId, lastKK, ref isByPassr, TransPara);
            Dictionary<int, String> fldIdAndCoordinate = new Dictionary<int, string>();
            if (!thisBook.isWps)
            {
                // The template root is built only for non-WPS books; the field-id map it fills is
                // passed on to MakeArrv after the tables load.
                if (!MakeTpRoot_(ref moTpRoot,fldIdAndCoordinate))
                { return false; }

                // Both fields now refer to the same XmlElement object, not to copies.
                moTpRoot_old = moTpRoot;

                XmlElement tempTs = null;
                if (thisBook.Visible)
                {
                    ProcView_(ref tempTs, isByPassr, lockFlds, hideFlds);
                }
                thisBook.TpXml = TpXml;
                thisBook.TpXml_old = TpXml_old;
                // SerializeXmlNode prefixes attribute names with "@"; the replace removes it, so
                // {"@id":"1"} becomes {"id":"1"}.
                thisBook.StsXmlToJson = JsonConvert.SerializeXmlNode(moStsRoot).Replace("\"@", "\"");
            }


            // Tables and auto-saved fill values are loaded for both WPS and non-WPS books.
            GetTables();
            GetAutoSaveFillRtfValFromLocal();

            if (!thisBook.isWps)
            {
                MakeArrv(fldIdAndCoordinate);
                XmlElement tsNode = moTpRoot.SelectSingleNode("ts") as XmlElement;
                String OpenRules = "";

                // 取得打开时需要执行的规则
                Rules.GetOpenDoRule_(ref m_oRuleQrys, thisBook, tsNode, ref OpenRules, changedFlds);
                if (OpenRules.Length > 0)
                {
                    // The open rules are a comma-separated id list; they run under the event name
                    // "PageLoad" for visible books and "autofilling" otherwise.
                    ApplyRules(thisBook.Visible ? "PageLoad" : "autofilling", new List<String>(OpenRules.Split(',')), null);
                }
               
            }
            else
            {
                // WPS books get their data, print access and a validity entry for each signature
                // field through JsCaseBook instead of through rules.
                this.JsCaseBook.ShowData(lockFlds, hideFlds, changedFlds);
                WpsInitPrtAcl();
                foreach (XlTable xlTab in m_oTabs.Tables)
                {
                    foreach (XlField xlFld in xlTab.Flds)
                    {
                        if (xlFld.IsSignature)
                        {
                            this.JsCaseBook.m_oDataToCln.signs.Add(new EsWeb.Models.Sign
                            {
                                fldId = xlFld.fldId,
                                valid = validSign(xlFld)
                            });
                        }
                    }
                }
            }
            // Signatures, bound field values and the initial rules run for both kinds of book.
            FillSignature();
            SetBindFldVal("");
            /*执行打开后的自动设置值或填充数据的规则*/
            InitRules_();

            // Combo box data is loaded for every book; form control data only when the login
            // feature level is 7 or higher.
            m_oXlBookData.cboDatas = localDB.GetCboDatas(m_oLocalDba, thisBook.kk);
            if (m_conn.loginInfo.feature >= 7)
            {
                m_oXlBookData.formControlDatas =localDB.GetFormControlDatas(m_oLocalDba,thisBook.kk);
            }

            return true;
        }
        #endregion
    }
}
