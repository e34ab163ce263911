using ESBasic.ObjectManagement;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Resources;
using System.Web;
using System.Web.SessionState;
using System.Xml;
using ESBasic;
using System.Text.RegularExpressions;
using System.Text;
using CLDBCommon;
using ESWeb10;
using EsWeb.Utility;
using EsWeb.Utility.ESWebCore;
using ICSharpCode.SharpZipLib.Zip;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using DataTable = System.Data.DataTable;
using DataRow = System.Data.DataRow;

namespace EsWeb.Models
{
    public class EsFuncBook
    {
        /// <summary>
        /// Error holder shared by every method here; several entry points call Reset first, so a
        /// caller should read err() right after the call that failed.
        /// </summary>
        private CESError m_err;
        /// <summary>
        /// Connection info for this user; its m_stateForEsCore3 is the state passed to every
        /// repository and agent, and localDBKey selects the local database used for rule and list
        /// work.
        /// </summary>
        private ConnInfo thisConn;

        /// <summary>
        /// The book currently worked on. MakeFuncBook and Init create it, and most request methods
        /// overwrite it with their webBook argument, so helpers reading it use whichever book was
        /// assigned last.
        /// </summary>
        private WebBookRepo m_oBaseBook;
        internal WebBookRepo WebBook { get { return m_oBaseBook; } }
        /// <summary>
        /// Session key under which OpenLink and QryOpenLink store link transfer values;
        /// MakeFuncBook reads it and then removes it, so the values feed exactly one form open.
        /// </summary>
        const string TransData = "_TransData";

        /// <summary>
        /// Only used to reach the session; BindCtx swaps it so Session resolves against the context
        /// given most recently.
        /// </summary>
        private HttpContextBase HttpContext;
        private HttpSessionStateBase Session { get { return HttpContext.Session; } }

        /// <summary>
        /// Table definitions that drive which tables and fields are sent to the page;
        /// MakeDataTables, RequestCal and SaveCase read it, so it must be loaded before them.
        /// </summary>
        ESMbTables20 m_oMbTables20;
        public ESMbTables20 MbTables20 { get { return m_oMbTables20; } }

        /// <summary>
        /// Resource manager passed to Util.GetString together with a key and a default text for
        /// every user message built here.
        /// </summary>
        static ResourceManager Rm { get { return Resources.res.ResourceManager; } }

        public CESError err()
        {
            return m_err;
        }

        public ArrayList ArrVResult
        {
            // Each read copies the current values of mhResult, the changed-cell results keyed
            // "sheet-row-col", into a new ArrayList, so a list already returned does not follow
            // later changes to mhResult.
            get
            {
                return new ArrayList(m_oBaseBook.mhResult.Values);
            }
        }

        public string GetStsXmlToJson()
        {
            return m_oBaseBook.thisBook.StsXmlToJson;
        }

        /// <summary>
        /// Shorthand for the connection state that repositories, rules and agents receive.
        /// </summary>
        private CESTypeConnState st { get { return thisConn.m_stateForEsCore3; } }
        /// <summary>
        /// Set by GetMbScenario from the chosen scenario's FuncName and sent as the form title by
        /// MakeDataSendToMb, so it is only meaningful after a scenario has been resolved.
        /// </summary>
        string m_sFuncName = "";
        /// <summary>
        /// Only stores the connection and the HTTP context; no book or tables exist until Init or
        /// MakeFuncBook runs.
        /// </summary>
        public EsFuncBook(ConnInfo conn, HttpContextBase httpContext)
        {
            m_err = new CESError();
            thisConn = conn;
            this.HttpContext = httpContext;
        }

        internal void BindCtx(HttpContextBase httpContext)
        {
            this.HttpContext = httpContext;
        }

        /// <summary>
        /// Attaches or removes a picture or file on one cell. extraParas holds "p1|sh-r-c-fId"; for
        /// example "abc|1-5-3-12" gives p1 "abc", sheet 1, and the 1-based row 5 and column 3
        /// become 4 and 2 for UpdateFile.
        /// </summary>
        public bool ProcFileWithExistsFile(WebBookRepo webBook, string opType, string extraParas, string fileFullPathOnServer, string sourceFileName, string forBarcode = "", string barcodeText = "", ESWeb10.DataRequestCalToMb data = null, string displayName = "")
        {
            // Insert operations need a file already stored on the server; delete operations go
            // through with an empty path.
            if (opType == "InsertImage" || opType == "InsertFile")
            {
                if (string.IsNullOrEmpty(fileFullPathOnServer)) { return false; }
            }

            // InsertImage and DeleteImage work on the picture slot; every other opType, InsertFile
            // included, is treated as a file.
            string sType = (opType == "InsertImage" || opType == "DeleteImage" ? "pic" : "file");

            // Split('|')[1] throws IndexOutOfRangeException when extraParas has no '|'; if the
            // second part does not match the CellParam pattern, all four parts stay 0 and the
            // indices passed become -1.
            string p1 = extraParas.Split('|')[0];
            CellParam oCellParam = new CellParam(extraParas.Split('|')[1]);

            webBook.UpdateFile(sType, oCellParam.sh, oCellParam.r - 1, oCellParam.c - 1, p1, fileFullPathOnServer, displayName);

            // For a barcode upload the decoded text is also split into the fields bound to this
            // cell, and the resulting ops, changed cells and tables are copied into the caller's
            // data object so one response carries both the file change and the filled values.
            if (forBarcode == "1" && data != null)
            {
                ESWeb10.DataRequestCalToMb data2 = SplitBarcodeText(webBook, extraParas, barcodeText);
                data.ops = data2.ops;
                data.resArrV = data2.resArrV;
                data.tables = data2.tables;

            }

            return true;
        }

        /// <summary>
        /// Handles a change to a bound field. activeId is "tId_fId_position" with 1-based field and
        /// position; "3_7_2" calls FldPropBind with table 3, field index 6 and position 1.
        /// </summary>
        public ESWeb10.DataRequestCalToMb BindChange(WebBookRepo webBook, string activeId, double latitude = 0, double longitude = 0)
        {
            string[] arr = activeId.Split('_');
            int tId = int.Parse(arr[0]);
            int fId = int.Parse(arr[1]);
            int position = int.Parse(arr[2]);

            List<string> arrModifyBindFldRtf1 = new List<string>();
            webBook.FldPropBind(tId, fId - 1, position - 1, arrModifyBindFldRtf1, latitude, longitude);


            // FldPropBind fills the list with the bound fields it modified; these are joined with
            // commas and passed to RequestCal as manual rules with requestType 1 (formulas only),
            // where each entry is cut at '#'. With no modifications the method returns null and
            // nothing is recalculated.
            if (arrModifyBindFldRtf1.Count > 0)
            {
                return RequestCal(webBook, 1, activeId, String.Join(",", arrModifyBindFldRtf1));
            }
            return null;

        }
        public CaseBookInfo GetCaseBook()
        {
            return m_oBaseBook.thisBook;
        }

        /// <summary>
        /// Rebuilds the table definitions and the book from what was stored in the session, so
        /// requests after the first can work without reopening the case.
        /// </summary>
        internal void Init(List<ESMbTable20> tables, SessionCaseBook bk)
        {
            m_oMbTables20 = new ESMbTables20(thisConn.m_stateForEsCore3, tables);
            m_oBaseBook = new WebBookRepo(thisConn.m_stateForEsCore3,bk, true);

        }


        public bool CanAutoSaveAfterFill()
        {
            return m_oBaseBook.CanAutoSaveAfterFill();
        }

        /// <summary>
        /// Attaches a push-result host bound to the current tables and the book's xlTables, then
        /// merges the cell values sent in params into the book's cell grid through
        /// Util.JoinClnArrvToSession. Init must have run first, because m_oBaseBook is
        /// dereferenced.
        /// </summary>
        public WebBookRepo GetBaseBook(string thisBookKey, string @params = "")
        {
            ESWeb10.ESWeb10.IEsWebPushResult host = new ESWeb10.ESWeb10.IEsWebPushResult();
            host.Init(m_oMbTables20,m_oBaseBook.xlTables);

            m_oBaseBook.SetPushResult(host);

            m_oBaseBook.m_oXlBookData.cells = Util.JoinClnArrvToSession(@params, m_oBaseBook, false, false);


            return m_oBaseBook;
        }

        /**
        * 链接是否需要再次授权
        */
        public bool IsOpenByLink(string rcId, string tk)
        {
            // The token is the MD5 of the case id followed by the login session id, the same value
            // GetLinkToken produces, so a token only matches for the same case and the same login
            // session; the comparison is an exact string match.
            var token = Util.Md5(rcId + st.loginInfo.sesId);
            return token == tk;
        }

        public string GetLinkToken(string rcId)
        {
            var token = Util.Md5(rcId + st.loginInfo.sesId);
            return token;
        }

        /// <summary>
        /// Builds a plain layout straight from the runtime tables: one range per table with its id
        /// as both RangeId and TabId, and one item per field titled by its alias or, when the alias
        /// is empty, its name, with one column, labels on the left and nothing required.
        /// </summary>
        public static List<MbRange> MakeDefaultMbRanges(ESRtTables oESRtTables)
        {
            List<MbRange> lst = new List<MbRange>();
            foreach (var oESRtTable in oESRtTables)
            {
                var items = new List<MbRangeItem>();
                foreach (var f in oESRtTable.Fields)
                {
                    items.Add(new MbRangeItem
                    {
                        BaseType = (int)f.BaseType,
                        ItemId = f.Id,
                        RangeId = f.RttId,
                        RtfId = f.Id,
                        Title = string.IsNullOrEmpty(f.Alias)?f.Name:f.Alias,
                        RttId = f.RttId,
                        ColSpan = 1,
                        InputStyle = "",
                        DynamicLayout = "",
                        HideLabel = 0,
                        HeadMark = f.HeadMark,
                        NotNull = false,
                        StdId = f.StdId,
                        StdType = f.StdType,
                        fldAliasOrName = f.Name,
                        ShowType = Enum_MbInventoryItemAdvShowType.isField,
                        DataType = f.DataType,
                        SwitchOpt = "",
                        TAOpt = "",
                        StyleFactor = new StyleFactor((int)f.BaseType, (int?)f.StdType).ToJson()
                    });
                }

                lst.Add(new MbRange
                {
                    RangeId = oESRtTable.Id,
                    RangeShowTitle = 0,
                    RangeTitle = oESRtTable.Name,
                    TabId = oESRtTable.Id,
                    Items = items,
                    ColNumEachNum = 1,
                    FldTitlePos = Enum_RangeFldTitlePos.left,
                    FstRowLabel = 0,
                    DftState = 0,
                    LeftFixColNum = 0,
                    ListTitleFldId = 0,
                    FontSize = 0,
                    CrossMark = 0
                });

            }
            return lst;
        }

        /// <summary>
        /// Resolves the display scenario in this order: with a workflow task id, the scenario set
        /// for that task, falling back to the table template default when that is missing or has no
        /// ranges; without one, the default scenario. When nothing is stored (null or ScenarioId
        /// 0), a page scenario is built from MakeDefaultMbRanges. It returns false only when the
        /// runtime tables cannot be loaded.
        /// </summary>
        private bool GetMbScenario(ref MbScenario scenarioObj, string rtId, int tId, bool readOnly = false)
        {
            MbScenarioRepository repo = new MbScenarioRepository(st);

            MbScenario oScene;
            if (tId != 0)
            {
                //根据交互对象查找模板设置
                oScene = repo.GetOne(rtId, Enum_ScenarioType.Default, tId);

                //没有设置，查询表模板
                if (oScene == null || oScene.RangeList == null || oScene.RangeList.Count == 0)
                {
                    oScene = repo.GetOne(rtId, Enum_ScenarioType.Default);
                }
            }
            else
            {
                oScene = repo.GetOne(rtId, readOnly == false ? Enum_ScenarioType.Default : Enum_ScenarioType.Default);
            }

            // A synthesized scenario gets tId and rtId as its TId and LinkId, which GetMbTables
            // uses next; its FuncName is whatever a new MbScenario holds, so the title may be
            // empty.
            if (oScene == null || oScene.ScenarioId == 0)
            {
                oScene = new MbScenario();
                oScene.TId = tId;
                var esRtTableRepo = new ESRtTableRepo();
                esRtTableRepo.Connect(st);
                var oESRtTables = esRtTableRepo.GetAll(rtId);

                if (oESRtTables == null)
                {
                    m_err.SetError(esRtTableRepo.ErrInfo);
                    return false;
                }

                //表模板的字段必须插入默认的默认模板
                List<MbRange> lst = EsFuncBook.MakeDefaultMbRanges(oESRtTables);
                oScene.ShowType = Enum_ScenarioShowType.page;
                oScene.RangeList = lst;
                oScene.LinkId = rtId;
            }

            scenarioObj = oScene;
            m_sFuncName = oScene.FuncName;
            return true;
        }


        /// <summary>
        /// Replaces m_oMbTables20 with a fresh set loaded for the scenario's link id, type and task
        /// id; on failure the repository error is copied to m_err and the old set is already gone.
        /// </summary>
        public bool GetMbTables(string rtId, Enum_ScenarioType scenarioType, int tId)
        {
            m_oMbTables20 = new ESMbTables20(thisConn.m_stateForEsCore3);
            if (!m_oMbTables20.GetAll(rtId, scenarioType, tId))
            {
                m_err.SetError(m_oMbTables20.ErrInfo);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Fails with error -2000 when the function is missing or disabled; the message starts with
        /// the function name when one exists.
        /// </summary>
        private bool CheckFuncEnable(string rtId, ref MbFuncInfo func)
        {
            MbFuncInfoRepository repo = new MbFuncInfoRepository(st);
            var fun = repo.GetFuncInfoByLinkId(rtId, true);

            if (fun == null || !fun.Enable)
            {
                m_err.SetError(-2000, (fun?.FuncName ?? "") + " " + Util.GetString(Rm, "R84653", "模板未启用，请在后台启用该模板"));
                return false;
            }

            func = fun;
            return true;
        }

        /// <summary>
        /// Opens an existing case or creates a new one and returns the first full payload for the
        /// form. The order matters: check the function is enabled, check the case state for redo or
        /// update, undo the work item for redo, open or create the case, apply a copy, then resolve
        /// the scenario and tables from the opened book, store the book in the session, and build
        /// the payload. rcId and wiId come back filled for new and copied cases, and bNfsErr
        /// reports the open failure flag.
        /// </summary>
        public ESWeb10.DataRepCaseToMb MakeFuncBook(ref MbScenario scenarioObj, ref MbFuncInfo mbfunc, ref List<ESMbTable20> mbTables, ref string rcId, ref string wiId, ref bool bNfsErr, string rtId, bool isReadOnly, string flag, bool addRecent = true, bool hasTransData = false, Dictionary<string, ArrayList> TransPara = null, string sLastKK = "", bool isLink = false, bool ignoreNfsErr = false, cUserTmpAcl userTmpAcl = null, WebBookRepo copyBook = null, bool noCheckAuth = false)
        {
            m_err.Reset();

            if (!CheckFuncEnable(rtId, ref mbfunc))
            {
                return null;
            }


            // The new repository becomes m_oBaseBook before anything is opened, so every helper
            // below works on it.
            WebBookRepo result = new WebBookRepo(thisConn.m_stateForEsCore3);
            result.AppApplyConditionFormat = mbfunc.ApplyConditionFormat;
            m_oBaseBook = result;
            var sReadOnly = isReadOnly;

            //建立连接

            cESM oESM = new cESM();
            oESM.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey);

            // These flag comparisons ignore case; redo and update both require the stored case to
            // pass CheckState before any change.
            if (string.Compare(flag, "redo", true) == 0 || string.Compare(flag, "update", true) == 0)
            {
                cRepCaseRepo repCaseRepo = new cRepCaseRepo();
                repCaseRepo.Connect(thisConn.m_stateForEsCore3, "", "");

                string extraLogFld1 = "";
                string lastKk = "";
                string extraLogFld2 = "";
                bool nfsAffected = false;
                string lockFmt = null;
                bool pblock = false;
                bool canEditInSign = false;
                int flag_0 = 0;

                if (!repCaseRepo.CheckState(rcId, ref lastKk, ref extraLogFld2, ref nfsAffected, ref extraLogFld1, ref lockFmt, ref pblock, ref canEditInSign, ref flag_0))
                {
                    m_err.SetError(repCaseRepo.ErrNumber, repCaseRepo.ErrDescription);
                    return null;
                }

                // CheckState reports pblock; when it comes back false the case is refused with
                // error 817 and the locked message.
                if (!pblock)
                {
                    m_err.SetError(817, Util.GetString(Rm, "R83158", "本报表已被锁定，不能修改或删除。"));
                    return null;
                }
            }

            // Redo first undoes the given work item; after that, and for an update with a case id,
            // the form opens editable whatever isReadOnly asked for.
            if ((string.Compare(flag, "redo", true) == 0 && !string.IsNullOrEmpty(wiId)))
            {

                string newReportNo1 = "";
                string newKk1 = "";
                cSaveResult nSaveResult = new cSaveResult();
                if (!oESM.Undo(wiId, ref newReportNo1, ref newKk1, ref nSaveResult, false,null))
                {
                    m_err.SetError(oESM.ErrNumber, oESM.ErrDescription, "");
                    return null;
                }

                sReadOnly = false;
            }
            else if ((string.Compare(flag, "update", true) == 0) && !string.IsNullOrEmpty(rcId))
            {
                sReadOnly = false;
            }

            // Transfer values left in the session by a link are taken only when the caller passed
            // none, and the key is removed so a later open does not reuse them.
            if (hasTransData && TransPara == null)
            {
                TransPara = Session.Get<Dictionary<string, ArrayList>>(TransData);
                Session.Remove(TransData);
            }

            // A case id or work item id opens that case unless the flag is "copy"; otherwise a new
            // case is created for the current user.
            if ((!string.IsNullOrEmpty(rcId) || !string.IsNullOrEmpty(wiId)) && flag != "copy")
            {
                if (!(m_oBaseBook.CaseOpen(rcId, wiId, false, sLastKK, TransPara, sReadOnly, isLink, ignoreNfsErr: ignoreNfsErr, esm: oESM, noCheckAuth: noCheckAuth)))
                {
                    m_err.SetError(m_oBaseBook.ErrNumber, m_oBaseBook.ErrDescription);
                    // On an open failure the book's NfsErr flag is passed back so the caller can
                    // distinguish that case; the error is already in m_err.
                    if (m_oBaseBook != null && m_oBaseBook.thisBook != null)
                    {
                        bNfsErr = m_oBaseBook.thisBook.NfsErr;
                    }
                    return null;
                }
            }
            else
            {
                if (!m_oBaseBook.CaseNew(rtId, sLastKK, TransPara, isLink, st.loginInfo.userId, 0, esm: oESM, userTmpAcl: userTmpAcl))
                {
                    m_err.SetError(m_oBaseBook.ErrNumber, m_oBaseBook.ErrDescription);
                    return null;
                }
            }
            m_oBaseBook.GetAutoChgByWaterMarking(mbfunc);
            // The copy is applied after CaseNew, so copied content lands in the fresh case whose
            // ids are returned through rcId and wiId just below.
            if (flag == "copy")
            {
                result.CopyFrom(copyBook);
            }
            if (string.Compare(flag, "newOne", true) == 0 || string.Compare(flag, "copy", true) == 0)
            {
                rcId = result.thisBook.RcId;
                wiId = result.thisBook.WiId;
            }

            // The scenario depends on the opened book's workflow task id and read-only state, so
            // it cannot be resolved before the case is open.
            if (!GetMbScenario(ref scenarioObj, rtId, result.thisBook.wftId, result.thisBook.IsReadOnly))
            {
                return null;
            }
            if (!GetMbTables(scenarioObj.LinkId, scenarioObj.ScenarioType, scenarioObj.TId))
            {
                return null;
            }
            // The caller gets the same table list that MakeDataSendToMb and later requests use.
            mbTables = m_oMbTables20.MbTables;


            Hashtable hAddInf = new Hashtable();

            // Records that the template was opened in the user's recent list unless addRecent is
            // false.
            if (addRecent == true)
            {
                oESM.SaveURecent(thisConn.m_stateForEsCore3.loginInfo.userId, Enum_URecType.eRecTmpOpen, rtId, 10);
            }


            // The book info and its cell data are stored in the session under the case key kk,
            // which is what later requests restore through Init.
            var key = m_oBaseBook.thisBook.kk;
            var bi = new SessionCaseBook();
            bi.bookInfo = m_oBaseBook.thisBook;
            bi.xlBookData = m_oBaseBook.m_oXlBookData;
            Session.SetCaseBook(key, bi);

            return MakeDataSendToMb(m_oBaseBook, (Hashtable)hAddInf["treeSpec"]);
        }

        /// <summary>
        /// Finds the sheet cell for one occurrence of a field: the first table holding fId gives
        /// the field's top-left cell, then pos is added to the row for row tables, or split over
        /// the field's width for cross tables. A NullReferenceException follows when no table holds
        /// fId.
        /// </summary>
        public void GetRCByFldId(XlTables xlTabs, int tId, int fId, int pos, ref int r, ref int c)
        {
            XlTable t = xlTabs.Tables.Where(o => o.TabId == tId && o.Flds.Exists(f => f.fldId == fId)).FirstOrDefault();
            XlField f = t.Fld(XlField.MakeLocalName(fId));
            r = f.Rng.r1;
            c = f.Rng.c1;

            if (t.Style == CESEnum_TabStyle.byRow)
            {
                r += pos;
            }
            else if (t.Style == CESEnum_TabStyle.byRow)
            {
                c += pos;
            }
            else if (t.Style == CESEnum_TabStyle.cross)
            {
                // Cross tables fill left to right within the field's column span; with a span of 3
                // columns (c2 - c1 + 1), pos 7 gives 2 rows down and 1 column right.
                int rn = f.Rng.c2 - f.Rng.c1 + 1;
                int r1 = pos / rn;
                int r2 = pos % rn;

                r += r1;
                c += r2;
            }
        }

        /// <summary>
        /// Copies number, description and source from a repository or book object into m_err.
        /// </summary>
        void SetError(ESBaseObj obj)
        {
            m_err.SetError(obj.ErrNumber, obj.ErrDescription, obj.ErrSource);
        }

        /// <summary>
        /// Reads the tree materialized in the local database as table "Tree_{treeId}" with key k,
        /// value v and parent key fk.
        /// </summary>
        public DataTable GetTreeFromLocal(IDBAccessor localDba, int treeId)
        {
            IESRecordset oESRecordset = localDba.SelectTable("Tree_" + treeId, "k,v,fk", null, null, null, null, null);
            return Util.ToDataTable(oESRecordset);
        }

        /// <summary>
        /// Builds the pop-up tree for a field cell. activeId is "id_fldId_pos", and its first part
        /// is used as the table id when locating the cell. The field's binding to this tree gives
        /// the filter and display options, the tree data is written to the local database, and
        /// every local row becomes a node.
        /// </summary>
        public ESWeb10.DataTreeToMb GetPopTreeData(WebBookRepo webBook, string activeId, int treeId)
        {
            m_oBaseBook = webBook;
            string[] arr = activeId.Split('_');
            int sh = int.Parse(arr[0]);
            int iFldId = int.Parse(arr[1]);
            int pos = int.Parse(arr[2]);


            ESStdTreeRepo repo = new ESStdTreeRepo();
            repo.Connect(st);
            var tree = repo.GetOne(treeId);
            // An unknown tree id returns null without setting an error.
            if (tree == null) return null;
            int iErr = 0;

            //如果指定的有过滤条件，先生成数据,目前只有数据源
            var oESRtTables = webBook.rtTables;
            var tab = oESRtTables.FirstOrDefault(t => t.Fields.Exists(f => f.Id == iFldId));
            var rtf = tab.Fields.FirstOrDefault(f => f.Id == iFldId);

            var rft = rtf.FldStdList.FirstOrDefault(t => t.StdId == tree.Id);
            // When the tree's data source type is 1 and the field binding has a filter, the
            // filter's variables are evaluated against the form before the tree data is generated.
            if (tree.Ds.DsType == 1 && !string.IsNullOrEmpty(rft.StdFilter))
            {
                bool filterNoMatch = false;
                if (!string.IsNullOrEmpty(rft.StdFilter))
                {
                    tree.ExpSpec = rft.StdFilterSpec;
                    filterNoMatch = rft.FilterNoMatch == true;
                }

                Rules rules = new Rules(webBook, st);
                int r1 = 0;
                int c1 = 0;

                GetRCByFldId(webBook.xlTables, sh, iFldId, pos, ref r1, ref c1);

                XlRng rng = null;
                // Unless FilterNoMatch is set, variable evaluation is confined to the one clicked
                // cell; with FilterNoMatch the range stays null and the flag passed below is
                // false.
                if (!filterNoMatch)
                {
                    //生成数据的范围限制在该域
                    rng = new XlRng();
                    rng.SetRng(r1, c1, r1, c1, 0);
                }

                cRuleAgent agent = new cRuleAgent() { };
                agent.Connect(st, "", thisConn.localDBKey);
                agent.InitForApp(webBook.thisBook.RtId, st.loginInfo.userId, webBook.thisBook.RcId, webBook.thisBook.kk, webBook.thisBook.wftName, null);
                var exp = agent.getRepVar(tree.ExpSpec);

                rules.Rule_GetRepVar(exp, tab.Id, !filterNoMatch, rng);

            }

            var oBook = webBook.thisBook;
            // A failure here is recorded but the method goes on and reads whatever the local tree
            // table holds.
            if (!repo.CreateLocalData(Util.localDbKey(st), tree, ref iErr, oBook.RtId, oBook.kk, webBook.localDba))
            {
                SetError(repo);
            }

            var data = new ESWeb10.DataTreeToMb();
            data.mia = rft.StdMia;
            data.multiSel = rft.MultiSel;
            data.separateFill = rft.TreeSeparateFill ? 1 : 0;
            data.leafOnly = tree.LeafOnly;
            data.retType = rft.TreeRtnType;
            data.sortByNode = rft.SortByNode;
            data.splitChar = tree.SplitChar;
            data.distinct = tree.Distinct;
            //生成 DataTreeToMb
            var dt = GetTreeFromLocal(webBook.localDba, rft.StdId);

            foreach (DataRow row in dt.Rows)
            {
                var node = new ESWeb10.DataTreeToMb.DataNodeOfTree();
                node.k = row["k"].ToString();
                node.v = row["v"].ToString();
                node.fk = row["fk"].ToString();

                data.nodes.Add(node);
            }

            return data;
        }

        //根据分组转为ESStd中的DataTreeToMb
        List<ESWeb10.DataTreeToMb.DataNodeOfTree> MakeListTree(ESStdList list)
        {

            string sTreeRootName = Util.GetString(Rm, "R80010", "全部");
            List<ESWeb10.DataTreeToMb.DataNodeOfTree> nodes = new List<DataTreeToMb.DataNodeOfTree>();

            var root = new ESWeb10.DataTreeToMb.DataNodeOfTree
            {
                k = sTreeRootName,
                v = sTreeRootName,
                d = "",
                fk = ""
            };
            nodes.Add(root);

            // For a grouped list, each node's d holds the "F{fieldId}:{value}" pairs from the root
            // down, which ToGrpCond later turns back into filter conditions.
            if (list.HasGrp)
            {
                ESStdListRepo l_repo = new ESStdListRepo();
                l_repo.Connect(st,"",Util.localDbKey(st));

                //数据格式为：V1,V2,V3...,(V0)
                var ids = (from t in list.GetStdFlds() where t.IsGrp select t.FldId).ToArray();

                var oRawData = l_repo.ExecuteGrp(list, 0, 1, null, "", "", m_oBaseBook.thisBook.kk);
                if (l_repo.ErrNumber != 0)
                {
                    SetError(l_repo);
                    return null;
                }

                // No list fields or no rows means no tree; the caller then keeps an empty node
                // list.
                if (list.CountListFld == 0 || oRawData.rowCount == 0)
                    return null;

                DataTable dt = Util.ToDataTable(oRawData);

                // When the grouped result has more columns than group fields, columns that are not
                // group fields (matched by display name) are dropped. The loop runs backwards so
                // RemoveAt does not shift columns not yet checked.
                if (dt.Columns.Count > ids.Count())
                {
                    for (int i = dt.Columns.Count - 1; i >= 0; i--)
                    {
                        var f = from t in list.GetStdFlds() where t.DispName == dt.Columns[i].ColumnName && t.IsGrp select t;
                        if (f.FirstOrDefault() == null)
                        {
                            dt.Columns.RemoveAt(i);
                        }
                    }
                }


                // The remaining columns are assumed to be in group-field order, so ids[ix] names
                // the field of each column. With group fields 5 and 8 and a row ("A","X"), the
                // nodes are k "root-A" with d "F5:A", then k "root-A-X" with parent "root-A" and d
                // "F5:A,F8:X".
                foreach (DataRow row in dt.Rows)
                {
                    string sKey = sTreeRootName;
                    int ix = 0;
                    List<string> lst = new List<string> { };
                    foreach (var col in row.ItemArray)
                    {
                        lst.Add("F" + ids[ix] + ":" + col);
                        var node = new ESWeb10.DataTreeToMb.DataNodeOfTree
                        {
                            fk = sKey,
                            v = col.ToString(),
                            d = string.Join(",", lst),
                            k = sKey + "-" + col
                        };

                        nodes.Add(node);
                        sKey = node.k;
                        ix++;
                    }

                }


                return nodes;
            }
            else if (list.GrpType == CESEnum_ListGrpType.GrpOther)
            {
                // Grouping by another tree uses the first list field that has a tree id; a
                // NullReferenceException follows when none has one.
                var first = (from t in list.GetStdFlds() where t.TreeId != 0 select t).FirstOrDefault();

                ESStdTreeRepo repo = new ESStdTreeRepo();
                repo.Connect(st);
                var tree = repo.GetOne(first.TreeId);
                int iErr = 0;

                if (!repo.CreateLocalData(thisConn.localDBKey, tree, ref iErr, "", "",m_oBaseBook.localDba))
                {
                    SetError(repo);
                    return null;
                }

                var dt = GetTreeFromLocal(m_oBaseBook.localDba, tree.Id);

                // With no tree field id the node's value is returned as d, otherwise its key;
                // top-level nodes (empty fk) are hung under the root.
                var bKeyReturn = first.TreeFldId == 0;
                foreach (DataRow row in dt.Rows)
                {
                    var node = new ESWeb10.DataTreeToMb.DataNodeOfTree();
                    node.k = row["k"].ToString();
                    node.v = row["v"].ToString();
                    node.d = bKeyReturn ? row["v"].ToString() : row["k"].ToString();
                    node.fk = row["fk"].ToString();
                    if (string.IsNullOrEmpty(node.fk))
                        node.fk = sTreeRootName;
                    nodes.Add(node);
                }

                return nodes;
            }


            return null;
        }

        //生成同步检索的条件
        internal static CESType_DataFilterCond ToGrpCond(string text, ESStdList std)
        {
            string sTreeRootName = Util.GetString(Rm, "R80010", "全部");
            if (string.IsNullOrEmpty(text) || text == sTreeRootName)
                return null;
            var cond = new CESType_DataFilterCond();

            //带分组的列表
            if (std.HasGrp)
            {
                // A leading "root," prefix is stripped so the text starts at the first "F{id}:"
                // pair.
                if (text.StartsWith(sTreeRootName + ","))
                    text = text.Substring(sTreeRootName.Length + 1);

                // Each pass takes one pair and stops when no ",F{id}:" follows. For "F5:A,F8:X"
                // the first match gives F5 = A and group n at ",F8:"; the text continues after the
                // comma as "F8:X", which gives F8 = X and ends the loop.
                string sFilterSpec = @"^(?<f>F\d+):(?<v>.*?)((?<n>,F\d+:)|$)";
                while (text.Length > 0)
                {
                    var mth = Regex.Match(text, sFilterSpec);
                    var item = new CESType_DataFilterCondItem();
                    item.FName = std.ListFld(mth.Result("${f}").Substring(1)).RealName;
                    item.op = "=";
                    item.v = mth.Result("${v}");
                    item.BaseType = (CESEnum_BaseType)std.ListFld(mth.Result("${f}").Substring(1)).BaseType;
                    cond.CondList.Add(item);

                    if (!mth.Groups["n"].Success)
                        break;
                    text = text.Substring(mth.Groups["n"].Index + 1);
                }

                return cond;
            }
            else if (std.GrpType == CESEnum_ListGrpType.GrpOther)
            {
                var first = (from t in std.GetStdFlds() where t.TreeId != 0 select t).FirstOrDefault();

                var item = new CESType_DataFilterCondItem();
                item.op = "=";
                item.FName = std.TreeLinkFldName();

                item.v = text;
                item.BaseType = std.TreeLinkFldBaseType();
                cond.CondList.Add(item);

            }

            return cond;
        }

        //flag:HAADD
        public ESWeb10.DataListToMb GetPopListData(WebBookRepo webBook, string activeId, int listId, int pageBaseOne, string search, string treeName, bool first = false, List<MbListFilter> filters = null)
        {
            m_err.Reset();
            m_oBaseBook = webBook;

            string[] arr = activeId.Split('_');
            int sh = int.Parse(arr[0]);
            int iFldId = int.Parse(arr[1]);
            int pos = int.Parse(arr[2]);


            ESStdListRepo repo = new ESStdListRepo();
            repo.Connect(st);
            var list = repo.GetOne(listId);
            if (list == null)
                return null;

            int iErr = 0;
            bool filterNoMatch = false;
            string listFill = "";
            var book = webBook.thisBook;

            var oESRtTables = webBook.rtTables;
            var tab = oESRtTables.FirstOrDefault(t => t.Fields.Exists(f => f.Id == iFldId));
            var rtf = tab.Fields.FirstOrDefault(f => f.Id == iFldId);

            var rft = rtf.FldStdList.FirstOrDefault(t => t.StdId == list.Id);

            // A filter on the binding replaces the list's expression and grouping specs; these are
            // changed on the list object just loaded, not on the stored list.
            if (!string.IsNullOrEmpty(rft.StdFilter))
            {
                list.ExpSpec = rft.StdFilterSpec;
                list.GrpSpec = rft.ListGrpSpec;
                filterNoMatch = rft.FilterNoMatch == true;
            }

            //多选
            bool multi = rft.MultiSel;

            //自动填充
            listFill = rft.ListFill;
            // Without an explicit fill spec, the first return-text field, or else the first field,
            // fills the clicked field, giving for example "3->12".
            if (string.IsNullOrEmpty(listFill))
            {
                string defaultFeild = (from t in list.GetStdFlds() where t.IsReturnText select t.FldId.ToString()).FirstOrDefault();
                if (string.IsNullOrEmpty(defaultFeild))
                    defaultFeild = list.GetStdFlds()[0].FldId.ToString();
                listFill = defaultFeild + "->" + iFldId;
            }
            // Fill specs are "from[:1]->to" entries; "3:1->12,4->15" gives 3 to 12 locked and 4 to
            // 15 unlocked.
            var l_fills = from Match m in Regex.Matches(listFill, @"(?<f>\d+)(?<l>(\:1)?)->(?<t>\d+)") select new { @from = int.Parse((m.Result("${f}"))), to = int.Parse((m.Result("${t}"))), @lock = m.Result("${l}") != "" };

            var l_arrHeaders = from t in list.GetStdFlds() select new { fldId = t.FldId, disName = string.IsNullOrEmpty(t.DispName) ? t.FldName : t.DispName, baseType = t.BaseType };

            Rules rules = new Rules(webBook, st);

            int r = 0;
            int c = 0;
            GetRCByFldId(webBook.xlTables, sh, iFldId, pos, ref r, ref c);


            XlRng rng = null;
            // Unless FilterNoMatch is set, the filter variables are evaluated only at the clicked
            // cell.
            if (!filterNoMatch)
            {
                //生成数据的范围限制在该域
                rng = new XlRng();
                rng.SetRng(r, c, r, c, 0);

            }

            cRuleAgent agent = new cRuleAgent() { };
            agent.Connect(st, "", thisConn.localDBKey);
            agent.InitForApp(book.RtId, thisConn.m_stateForEsCore3.loginInfo.userId, book.RcId, book.kk, book.wftName, oESRtTables, null);
            var exp = agent.getRepVar(list.ExpSpec);
            rules.Rule_GetRepVar(exp, tab.Id, !filterNoMatch, rng);

            ESWeb10.DataListToMb data = new ESWeb10.DataListToMb();
            data.multi = multi;

            //树型信息，只初始化一次
            if (first)
            {
                if (list.HasGrp || list.GrpType == CESEnum_ListGrpType.GrpOther)
                {

                    ESWeb10.DataTreeToMb treeData = new ESWeb10.DataTreeToMb();
                    treeData.mia = false;
                    treeData.multiSel = false;
                    treeData.leafOnly = false;
                    var nodes = MakeListTree(list);
                    if (nodes != null)
                    {
                        treeData.nodes.AddRange(nodes);
                    }

                    data.treeNodes = treeData;
                }
            }

            //把分组条件填充到其它关系表达式
            if (rft.LimitExpand)
            {
                if ((tab.Style == CESEnum_TabStyle.byRow && !tab.ExtDownward)
                    || tab.Style == CESEnum_TabStyle.byRow && !tab.ExtRightward
                    || (tab.Style == CESEnum_TabStyle.cross && ((rtf.HeadMark == 1 && !tab.ExtDownward) || (rtf.HeadMark == 2 && !tab.ExtRightward))))
                {
                    XlTable extTab = webBook.xlTables.GetByName("T" + tab.Id + ((tab.Style == CESEnum_TabStyle.cross) ? ("_" + rtf.HeadMark) : ""));
                    int setNum = 1;
                    if (extTab.Style == CESEnum_TabStyle.byRow)
                    {
                        setNum = extTab.Rng.r2 - r + 1;
                    }
                    else if (extTab.Style == CESEnum_TabStyle.byRow)
                    {
                        setNum = extTab.Rng.c2 - c + 1;
                    }
                    data.limitNum = setNum;

                }

            }
            data.mergeFill = rft.MergeFill;
            data.separatorChar = rft.SeparatorChar;

            // Lists set to show only after filtering return just the settings on the first call,
            // without running the query.
            if (list.ShowByFilter && first)
                return data;

            data.fillInfo = new ArrayList();


            // fillInfo pairs the list column index with the target field; a locked mapping adds s
            // = -1.
            for (int i = 0; i < list.CountListFld; i++)
            {
                var items = from t in l_fills where t.@from == list.ListFld(i).FldId select t;
                foreach (var it in items)
                {
                    var dict = new Hashtable();
                    dict.Add("fmIdx", i);
                    dict.Add("toFId", it.to);
                    dict.Add("fromFId", it.from);
                    if (it.@lock)
                    {
                        dict.Add("s", -1);
                    }
                    data.fillInfo.Add(dict);
                }
            }


            // iErr receives the total row count, which drives the paging fields below.
            var dtRs = repo.Execute(list, ref iErr, 20, pageBaseOne, ToGrpCond(treeName, list), ToFilterCond(filters, list), Util.ToKeywordFilter(search),"", CESEnum_OrdType.eOrderByNone, book.RtId, book.kk, Util.localDbKey(st));

            if (dtRs == null)
            {
                SetError(repo);
                return null;
            }

            var hiddenFlds = (from t in list.GetStdFlds() where t.Hidden select string.IsNullOrEmpty(t.DispName) ? t.FldName : t.DispName).ToList();

            data.page = pageBaseOne;
            // Pages are 20 rows, at least one: 45 rows give 3 pages and 0 rows give 1.
            data.totalPage = (int)Math.Max(1, Math.Ceiling(iErr / 20d));
            data.rowCount = iErr;


            DataTable dt = Util.ToDataTable(dtRs);
            data.fmts = Util.GetStdListFmtMb(st, list);
            data.flds = from t in l_arrHeaders select new bbi<int, string, int>(t.fldId, t.disName, t.baseType);

            var returnKeys = (from t in list.GetStdFlds() where t.BaseType == 7 select string.IsNullOrEmpty(t.DispName) ? t.FldName : t.DispName).ToList();

            var returnValues = new List<string>();

            // For each row every value except "_rowNum" goes into item.v, and only visible columns
            // are appended to the search index text; values of base type 7 columns are collected
            // so their links can be fetched in one call.
            foreach (DataRow r2 in dt.Rows)
            {
                var item = new ESWeb10.DataListToMb.DataItemOfList();
                string val = "";
                foreach (DataColumn col in dt.Columns)
                {
                    if (col.ColumnName == "_rowNum")
                        continue;

                    var value = r2[col.ColumnName];
                    if (value == null) value = "";

                    if (!hiddenFlds.Contains(col.ColumnName))
                    {
                        Pubfunc.f_appItemToList(value.ToString(), ref val);
                    }

                    item.v.Add(value);

                }

                //要返回数据的列
                foreach (var k in returnKeys)
                {
                    var value = r2[k];
                    if (value == null) value = "";
                    if (!string.IsNullOrEmpty(value.ToString()))
                        returnValues.Add(value.ToString());
                }

                item.index = val;
                data.items.Add(item);
            }

            if (returnValues.Count > 0)
            {
                data.links = EsWeb.Utility.CacheHelper.GetLinks(st, returnValues);
            }

            // Each returned column is mapped to its field id by display name, with 0 when no field
            // has that name.
            data.fIds = (from DataColumn col in dt.Columns where col.ColumnName != "_rowNum" select (from t in list.GetStdFlds() where t.DispName == col.ColumnName select t.FldId).FirstOrDefault()).ToList();
            data.name = list.Name;

            //置标题字段
            data.layout = new ESWeb10.DataListToMb.ListLayout();
            var baseinfos = list.GetStdFlds();

            // The title is the first visible return-text field, else the first visible non-picture
            // field; the description lists the other visible non-picture fields and the icon is
            // the first visible picture field.
            data.layout.TitleFld = (from t in baseinfos where t.IsReturnText && !t.Hidden select t.FldId).FirstOrDefault();
            if (data.layout.TitleFld == 0)
            {
                data.layout.TitleFld = (from t in baseinfos where !t.Hidden && t.BaseType != (int)CESEnum_BaseType.esBaseTypePic select t.FldId).FirstOrDefault();
            }

            //置摘要
            data.layout.DescFlds = (from f in baseinfos where (f.BaseType != (int)CESEnum_BaseType.esBaseTypePic) && !f.Hidden && f.FldId != data.layout.TitleFld select f.FldId).ToArray();

            //置签章附件
            data.layout.IconFld = (from f in baseinfos where f.BaseType == (int)CESEnum_BaseType.esBaseTypePic && !f.Hidden select f.FldId).FirstOrDefault();


            return data;

        }

        /// <summary>
        /// Builds the AND-joined query conditions from the page's filter panel; null filters give
        /// null, and filters with no values are skipped.
        /// </summary>
        public static CESType_DataFilterCond ToFilterCond(List<MbListFilter> filters, ESStdList std)
        {
            if (filters == null)
                return null;
            var cond = new CESType_DataFilterCond();

            foreach (var it in filters)
            {
                var items = it.Vals;
                if (items.Count == 0)
                    continue;

                var item = new CESType_DataFilterCondItem();
                var fld = std.GetStdFlds().FirstOrDefault(t => t.FldId == it.FldId);
                item.FName = fld.RealName;
                item.BaseType = (CESEnum_BaseType)(fld.BaseType);
                item.Logic = "and";
                item.DateValueType = (CesEnum_FilterDateType)it.ItemData;


                // Tree fields and single values become plain equality on the first value.
                if (fld.TreeId != 0 || items.Count == 1)
                {
                    item.op = "=";
                    item.v = items[0];
                }
                else
                {
                    // Number and date ranges need exactly two values: both filled give between,
                    // only the first gives ">=" for a user-defined date type and "=" otherwise,
                    // only the second gives "<="; ["10",""] on a number field becomes "= 10".
                    if (!it.UseText && (fld.BaseType == (int)CESEnum_BaseType.esBaseTypeNum || fld.BaseType == (int)CESEnum_BaseType.esBaseTypeDate))
                    {
                        if (items.Count != 2)
                            continue;
                        if (string.IsNullOrEmpty(items[0]) && string.IsNullOrEmpty(items[1]))
                            continue;

                        if (!string.IsNullOrEmpty(items[0]) && !string.IsNullOrEmpty(items[1]))
                        {

                            item.op = "between";

                            item.v = items[0];

                            item.v1 = items[1];
                        }
                        else if (!string.IsNullOrEmpty(items[0]))
                        {
                            item.op = item.DateValueType == CesEnum_FilterDateType.CesUserDefined ? ">=" : "=";
                            item.v = items[0];

                        }
                        else
                        {
                            item.op = "<=";
                            item.v = items[1];
                        }

                    }
                    else
                    {
                        //or in
                        for (var i = 0; i < items.Count - 1; i++)
                        {
                            var item2 = new CESType_DataFilterCondItem();
                            item2.Logic = "or";
                            item2.FName = fld.RealName;
                            item2.BaseType = (CESEnum_BaseType)(fld.BaseType);
                            item2.op = "=";
                            item2.v = items[i];
                            if (i == 0)
                                item2.LeftBracket = "(";

                            cond.CondList.Add(item2);
                        }

                        item.op = "=";
                        item.v = items[items.Count - 1];
                        item.RightBracket = ")";
                    }

                }

                cond.CondList.Add(item);
            }

            return cond;
        }

        //flag:HAADD
        public ESWeb10.DataListToMb GetPopListDataView(int listId, int pageBaseOne, string search, string treeName, bool first = false, List<MbListFilter> filters = null)
        {
            m_oBaseBook = new WebBookRepo(st);
            m_oBaseBook.thisBook = new CaseBookInfo();

            ESStdListRepo repo = new ESStdListRepo();
            repo.Connect(st);
            var list = repo.GetOne(listId);
            if (list == null)
                return null;


            var l_arrHeaders = from t in list.GetStdFlds() select new { fldId = t.FldId, disName = string.IsNullOrEmpty(t.DispName) ? t.FldName : t.DispName, baseType = t.BaseType };

            ESWeb10.DataListToMb data = new ESWeb10.DataListToMb();


            //树型信息，只初始化一次
            if (first)
            {
                if (list.HasGrp || list.GrpType == CESEnum_ListGrpType.GrpOther)
                {
                    ESWeb10.DataTreeToMb treeData = new ESWeb10.DataTreeToMb();
                    treeData.mia = false;
                    treeData.multiSel = false;
                    treeData.leafOnly = false;
                    var nodes = MakeListTree(list);
                    if (nodes != null)
                    {
                        treeData.nodes.AddRange(nodes);
                    }
                    data.treeNodes = treeData;
                }
            }


            int iErr = 0;
            // Template id and case key are passed empty because no case is involved.
            var dtRs = repo.Execute(list, ref iErr, 20, pageBaseOne, ToGrpCond(treeName, list), ToFilterCond(filters, list), Util.ToKeywordFilter(search), "", CESEnum_OrdType.eOrderByNone, "", "", Util.localDbKey(st));
            if (dtRs == null)
            {
                SetError(repo);
                return null;
            }

            var hiddenFlds = (from t in list.GetStdFlds() where t.Hidden select string.IsNullOrEmpty(t.DispName) ? t.FldName : t.DispName).ToList();

            //总数，页数
            data.page = pageBaseOne;
            data.totalPage = (int)Math.Max(1, Math.Ceiling(iErr / 20d));
            data.rowCount = iErr;
            data.fillInfo = new ArrayList();

            DataTable dt = Util.ToDataTable(dtRs);
            data.fmts = Util.GetStdListFmtMb(st, list);
            data.flds = from t in l_arrHeaders select new bbi<int, string, int>(t.fldId, t.disName, t.baseType);

            var returnKeys = (from t in list.GetStdFlds() where t.BaseType == 7 select string.IsNullOrEmpty(t.DispName) ? t.FldName : t.DispName).ToList();

            var returnValues = new List<string>();

            foreach (DataRow r2 in dt.Rows)
            {
                var item = new ESWeb10.DataListToMb.DataItemOfList();
                string val = "";
                foreach (DataColumn col in dt.Columns)
                {
                    if (col.ColumnName == "_rowNum")
                        continue;

                    var value = r2[col.ColumnName];
                    if (value == null) value = "";

                    if (!hiddenFlds.Contains(col.ColumnName))
                    {
                        Pubfunc.f_appItemToList(value.ToString(), ref val);
                    }

                    item.v.Add(value);
                }

                //要返回数据的列
                foreach (var k in returnKeys)
                {
                    var value = r2[k];
                    if (value == null) value = "";
                    if (!string.IsNullOrEmpty(value.ToString()))
                        returnValues.Add(value.ToString());
                }

                item.index = val;
                data.items.Add(item);
            }

            if (returnValues.Count > 0)
            {
                data.links = EsWeb.Utility.CacheHelper.GetLinks(st, returnValues);
            }

            data.fIds = (from DataColumn col in dt.Columns where col.ColumnName != "_rowNum" select (from t in list.GetStdFlds() where t.DispName == col.ColumnName select t.FldId).FirstOrDefault()).ToList();
            data.name = list.Name;

            //置标题字段
            data.layout = new ESWeb10.DataListToMb.ListLayout();
            var std = list.GetStdFlds();
            data.layout.TitleFld = (from f in std where f.IsReturnText && !f.Hidden select f.FldId).FirstOrDefault();
            if (data.layout.TitleFld == 0)
            {
                data.layout.TitleFld = (from f in std where f.BaseType != (int)CESEnum_BaseType.esBaseTypePic && !f.Hidden select f.FldId).FirstOrDefault();
            }

            //置摘要
            data.layout.DescFlds = (from f in std where (f.BaseType != (int)CESEnum_BaseType.esBaseTypePic) && !f.Hidden && f.FldId != data.layout.TitleFld select f.FldId).ToArray();


            //置签章附件
            data.layout.IconFld = (from f in std where f.BaseType == (int)CESEnum_BaseType.esBaseTypePic && !f.Hidden select f.FldId).FirstOrDefault();



            return data;

        }

        /// <summary>
        /// Describes a query's data tables for the XML filter builder: the main table first with
        /// IsMain set, then its sub tables, each field named by its alias or, when empty, its name.
        /// </summary>
        public static List<TblDef> ToTblDef(cESQry qry)
        {
            var lst = new List<TblDef>();
            TblDef main = new TblDef()
            {
                Name = qry.Ds.DtName,
                Id = qry.Ds.DtId,
                IsMain = true,
                Flds = new List<FldDef>(from f in qry.Flds select new FldDef { Name = string.IsNullOrEmpty(f.Alias) ? f.FldName : f.Alias, Id = f.FldId, Type = (int)f.BaseType })
            };
            lst.Add(main);
            if (qry.SubTabs.Count > 0)
            {
                lst.AddRange(from t in qry.SubTabs select new TblDef { Name = t.DtName, Id = t.DtId, Flds = new List<FldDef>(from f in t.Flds select new FldDef { Name = string.IsNullOrEmpty(f.Alias) ? f.FldName : f.Alias, Id = f.FldId, Type = (int)f.BaseType }) });
            }

            return lst;

        }
        /// <summary>
        /// Describes the runtime tables for the XML filter builder, including table style and each
        /// field's standard type, standard id and primary-key flag.
        /// </summary>
        public static List<TblDef> ToTblDef(ESRtTables tabs)
        {
            var lst = new List<TblDef>();
            lst.AddRange(from t in tabs select new TblDef { Name = t.Name, Id = t.Id, Style = t.Style, Flds = new List<FldDef>(from f in t.Fields select new FldDef { Id = f.Id, Name = string.IsNullOrEmpty(f.Alias) ? f.Name : f.Alias, Type = (int)f.BaseType, StdType = (int)f.StdType, StdId = f.StdId, IsPk = f.IsPk }) });

            return lst;
        }


        public static void ToFilterCond(cESQry qry, List<MbListFilter> filters, ref string xml)
        {
            if (filters == null)
                return;
            List<TblDef> tabs = ToTblDef(qry);
            ToFilterCond(tabs, filters, ref xml);
        }

        public static void ToFilterCond(ESRtTables rtTables, List<MbListFilter> filters, ref string xml)
        {
            if (filters == null)
                return;
            List<TblDef> tabs = ToTblDef(rtTables);
            ToFilterCond(tabs, filters, ref xml);
        }

        /// <summary>
        /// Appends the filter panel's conditions to an XML filter string. Existing conditions are
        /// wrapped in one pair of brackets by prefixing "(" to the first leftBracket and appending
        /// ")" to the last rightBracket, and the new ones are wrapped the same way, so the result
        /// reads "(old) and (new)".
        /// </summary>
        private static void ToFilterCond(List<TblDef> tabs, List<MbListFilter> filters, ref string xml)
        {
            if (filters == null)
                return;


            var xdoc = new XmlDocument();
            // With no resolver, loading the XML does not fetch external resources.
            xdoc.XmlResolver = null;
            XmlElement root = null;
            if (!string.IsNullOrEmpty(xml))
            {
                xdoc.LoadXml(xml);

                var conds = xdoc.SelectNodes("filter/cond");
                Util.SetAttribute(conds[0], "leftBracket", "(" + Util.GetAttribute(conds[0], "leftBracket"));
                Util.SetAttribute(conds[conds.Count - 1], "rightBracket", Util.GetAttribute(conds[conds.Count - 1], "rightBracket") + ")");

                root = xdoc.DocumentElement;
            }
            else
            {
                root = xdoc.CreateElement("filter");
            }


            var newConds = new List<XmlElement>();

            foreach (var it in filters)
            {
                var items = it.Vals;
                if (items.Count == 0)
                    continue;

                //根据fldid找到列
                var tab = tabs.Find(t => t.Flds.Where(f => f.Id == it.FldId).Count() > 0);
                var fld = tab.Flds.FirstOrDefault(f => f.Id == it.FldId);

                var cond = xdoc.CreateElement("cond");
                Util.SetAttribute(cond, "rttId", tab.Id);
                cond.SetAttribute("rtTName", tab.Name);
                Util.SetAttribute(cond, "rtfId", fld.Id);
                cond.SetAttribute("rtfName", fld.Name);
                cond.SetAttribute("type", "0");
                Util.SetAttribute(cond, "itemData", it.ItemData);
                Util.SetAttribute(cond, "dataType", fld.Type);
                cond.SetAttribute("logic", "and");

                // Fields with standard type 4 and single values use equality on the first value,
                // as in the list version above.
                if (fld.StdType == 4 || items.Count == 1)
                {
                    cond.SetAttribute("op1", "=");
                    cond.SetAttribute("v1", items[0]);
                    cond.SetAttribute("v2", "");
                }
                else
                {
                    // Number and date ranges follow the same between, ">=" or "=", and "<=" choice
                    // as the list version; the user-defined date check reads ItemData directly
                    // here.
                    if (!it.UseText && (fld.Type == (int)CESEnum_BaseType.esBaseTypeNum || fld.Type == (int)CESEnum_BaseType.esBaseTypeDate))
                    {
                        if (items.Count != 2)
                            continue;
                        if (string.IsNullOrEmpty(items[0]) && string.IsNullOrEmpty(items[1]))
                            continue;

                        if (!string.IsNullOrEmpty(items[0]) && !string.IsNullOrEmpty(items[1]))
                        {
                            cond.SetAttribute("op1", "between");
                            cond.SetAttribute("v1", items[0]);
                            cond.SetAttribute("v2", items[1]);

                        }
                        else if (!string.IsNullOrEmpty(items[0]))
                        {
                            cond.SetAttribute("op1", it .ItemData== (int)CesEnum_FilterDateType.CesUserDefined ? ">=" : "=");
                            cond.SetAttribute("v1", items[0]);
                            cond.SetAttribute("v2", "");
                        }
                        else
                        {
                            cond.SetAttribute("op1", "<=");
                            cond.SetAttribute("v1", items[1]);
                            cond.SetAttribute("v2", "");

                        }

                    }
                    else
                    {
                        //or in
                        for (var i = 0; i < items.Count - 1; i++)
                        {
                            var cond2 = xdoc.CreateElement("cond");
                            Util.SetAttribute(cond2, "rttId", tab.Id);
                            cond2.SetAttribute("rtTName", tab.Name);
                            Util.SetAttribute(cond2, "rtfId", fld.Id);
                            cond2.SetAttribute("rtfName", fld.Name);
                            cond2.SetAttribute("type", "0");
                            cond2.SetAttribute("itemData", "0");
                            Util.SetAttribute(cond2, "dataType", fld.Type);
                            cond2.SetAttribute("logic", "or");
                            cond2.SetAttribute("op1", "=");
                            cond2.SetAttribute("v1", items[i]);
                            cond2.SetAttribute("v2", "");
                            if (i == 0)
                                cond2.SetAttribute("leftBracket", "(");

                            newConds.Add(cond2);
                        }

                        cond.SetAttribute("logic", "and");
                        cond.SetAttribute("op1", "=");
                        cond.SetAttribute("v1", items[items.Count - 1]);
                        cond.SetAttribute("v2", "");
                        cond.SetAttribute("rightBracket", ")");
                    }

                }

                newConds.Add(cond);
            }

            // All new conditions together are wrapped in one more pair of brackets, so several
            // filters stay grouped when appended after the existing ones.
            if (newConds.Count > 0)
            {
                newConds[0].SetAttribute("leftBracket", "(" + newConds[0].GetAttribute("leftBracket"));
                newConds[newConds.Count - 1].SetAttribute("rightBracket", newConds[newConds.Count - 1].GetAttribute("rightBracket") + ")");
            }

            foreach (var it in newConds)
            {
                root.AppendChild(it);
            }
            // The whole filter element is returned, so with no existing XML and no usable filters
            // the result is an empty "filter" element.
            xml = root.OuterXml;
        }

        /// <summary>
        /// Returns the signatures of the given user, or of the logged-in user when 0 is passed;
        /// each URL is the work virtual directory followed by the signature file name.
        /// </summary>
        public ESWeb10.DataUserSignToMb GetUserSigns(int UserId = 0)
        {
            m_err.Reset();

            if (UserId == 0)
            {
                UserId = st.loginInfo.userId;
            }
            var data = new ESWeb10.DataUserSignToMb();
            ESSignatureRepo repo = new ESSignatureRepo();
            repo.Connect(st);
            var signs = repo.GetUserSign(UserId);
            data.UserId = UserId.ToString();
            // 返回当前用户的签章

            foreach (var x in signs)
            {
                Hashtable hashtable = new Hashtable();
                hashtable.Add("SignId", x.SignId);
                hashtable.Add("SignDesc", x.SignDesc);
                hashtable.Add("SignName", x.SignatureName);
                hashtable.Add("SignUrl", Util.SesWorkVirtualDir(st) + "/" + x.SignatureName);
                data.SignsInfo.Add(hashtable);
            }

            return data;

        }

        /// <summary>
        /// Returns the signature settings from the field's first standard binding; a field without
        /// standard bindings throws on the index.
        /// </summary>
        public ESRtFldSign GetFldSign(WebBookRepo webBook, int rtfId, int rttId)
        {
            m_oBaseBook = webBook;


            var rtFldStd = m_oBaseBook.EsTables.Item(XlTable.MakeLocalName(rttId)).Fields.Item(XlField.MakeLocalName(rtfId)).FldStdList[0];
            return rtFldStd.FldSign;

        }

        public bool SetSignContent(WebBookRepo webBook, int rtfId, int rttId, int signId)
        {
            m_oBaseBook = webBook;

            return m_oBaseBook.SetSignContent(rtfId, signId);
        }

        /// <summary>
        /// Resolves which standard list applies to a field with dynamic lookup at one cell. The
        /// field's condition spec is evaluated with the form's values at (Sh, R, C), and the first
        /// column of the first result row is taken as the standard id.
        /// </summary>
        public ESWeb10.DataDynamicListToMb GetDynamicInfo(WebBookRepo webBook, int fid, int Sh, int R, int C)
        {
            var fld = webBook.xlTables.GetFld(fid);

            XlTable t = fld.Parent;
            var agent = new cRuleAgent() { };
            agent.Connect(st, "", Util.localDbKey(st));
            agent.InitForApp(webBook.thisBook.RtId, st.loginInfo.userId, webBook.thisBook.RcId, webBook.thisBook.kk, webBook.thisBook.wftName, null);
            var spec = fld.opCondSpec;
            Rules r = new Rules(webBook, st);
            var exp = agent.getRepVar(spec);
            // Tables other than simple ones take the value at the given cell rather than a single
            // fixed value.
            var tt = t.Style != CESEnum_TabStyle.simple;
            XlRng rng = new XlRng();
            rng.SetRng(R, C, R, C, Sh);
            r.Rule_GetRepVar(exp, t.TabId, tt, rng, true);

            var ds = agent.ApplySimple(spec, 0, 1, "", "", "", "");

            // No result row gives 0, which leaves the field's standard settings unchanged.
            int? sid = ds.rowCount == 0 ? 0 : (int?)(Conversions.ToInteger(ds.get_fields(0, 0)));


            int style = 0;
            int nStdMia = 0;
            bool nMultSel = false;
            // The matching binding is copied onto the field first, so StdId, style, mia and
            // multi-select below describe the chosen standard.
            if (sid != 0)
            {
                SetFldStdInfoOnDynamic(fld, sid.ToString(), CESEnum_StdType.unknown);
                if (fld.stdName != "")
                {
                    nStdMia = fld.StdMia;
                    string sStdValue0 = fld.stdName;
                    style = (int)webBook.stdType2TdStyleNew(fld);
                    nMultSel = fld.multiSelList;
                }
            }

            var data = new DataDynamicListToMb();
            data.sn = fld.StdId.ToString();
            data.style = style.ToString();
            data.mia = nStdMia.ToString();
            data.bMultiSel = nMultSel;


            return data;

        }

        //设置动态检索的属性
        private void SetFldStdInfoOnDynamic(XlField f, string stdNameOrId, CESEnum_StdType stdType)
        {
            ESRtFldStd fldStd = null;
            if (stdType == CESEnum_StdType.unknown)
            {
                foreach (var s in f.m_oFldStdList)
                {
                    if (s.StdId.ToString() == stdNameOrId)
                    {
                        fldStd = s;
                        break;
                    }
                }
            }
            else
            {
                foreach (var s in f.m_oFldStdList)
                {
                    if (s.StdName == stdNameOrId && s.StdType == stdType)
                    {
                        fldStd = s;
                        break;
                    }
                }
            }
            if (fldStd != null)
            {
                f.StdType = fldStd.StdType;
                f.StdId = fldStd.StdId;
                f.stdName = fldStd.StdName;
                f.StdFilter = fldStd.StdFilter;
                f.StdFilterSpec = fldStd.StdFilterSpec;
                f.StdMia = fldStd.StdMia ? 1 : 0;
                f.TreeSeparateFill = fldStd.TreeSeparateFill;
                f.multiSelList = fldStd.MultiSel;
                f.ListFill = fldStd.ListFill;
            }
        }
        /// <summary>
        /// Writes the sheet into the local database and then saves the case as a temporary work
        /// item; the local write must come first, because the save works from local data.
        /// </summary>
        public bool SaveTempWi(WebBookRepo webBook, string locationInfos)
        {

            m_oBaseBook = webBook;

            string sSaveReport = "";
            string sSaveRecord = "";
            string sExtraErr = "";

            if (!webBook.moBaseBook.xl_2_localDb(null, "", false))
            {
                m_err.SetError(-1, webBook.moBaseBook.ErrDescription, "");
                return false;
            }

            if (!webBook.CaseSave(true, "", ref sSaveReport, ref sSaveRecord, 0, ref sExtraErr, 0, locationInfos))
            {
                m_err.SetError(sExtraErr);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Turns the not-null check result into one message. The loop runs backwards so RemoveAt
        /// does not skip entries; entries whose table or field is not among the displayed tables
        /// are removed, and SaveCase uses the shortened list to decide whether to stop.
        /// </summary>
        private string MakeErrMsg(ArrayList arrErrSpec, List<ESMbTable20> tablelst)
        {
            if (arrErrSpec == null)
                return "error";

            string sMsg = "";
            List<string> emptyFlds = new List<string>();
            string sLine = "";
            for (int i = arrErrSpec.Count - 1; i >= 0; i--)
            {
                var hCell = (Dictionary<string, object>)arrErrSpec[i];
                var mbTable = tablelst.Find(x => x.RttId == int.Parse(hCell["tId"].ToString()));
                if (mbTable == null)
                {
                    arrErrSpec.RemoveAt(i);
                }
                else if (hCell.ContainsKey("trequired"))
                {
                    sLine = string.Format(Util.GetString(Rm, "R83159", "{0} 至少需要填一行"), mbTable.Title);
                    sMsg = sMsg + sLine + "\n";
                }
                else
                {
                    var mbFld = mbTable.Fields.Find(x => x.RtfId == int.Parse(hCell["fId"].ToString()));
                    if (mbFld == null)
                    {
                        arrErrSpec.RemoveAt(i);
                    }
                    else if (hCell.ContainsKey("pp"))
                    {
                        sLine = hCell["pp"].ToString();
                        if (sMsg.IndexOf(sLine) < 0)
                            sMsg = sMsg + sLine + "\n";
                    }
                    else
                    {
                        emptyFlds.Add(!string.IsNullOrEmpty(mbFld.Title) ? mbFld.Title : mbFld.Name);
                    }
                }
            }

            // Empty fields are listed by title, or name when the title is empty, in reverse order
            // of the spec: entries for A then B give "B,A".
            if (emptyFlds.Count > 0)
            {
                sMsg = Util.GetString(Rm, "R83160", "请输入 ") + string.Join(",", emptyFlds);
            }
            return sMsg;
        }


        /// <summary>
        /// Saves the case in steps that must stay in order: formulas on auto ids, pre-save rules,
        /// writing the sheet to the local database, the not-null check, next-task selection for
        /// workflows, signature binding, the save itself, then prompts and check-in. A step that
        /// cannot continue returns dtRes with errDesc or tasksInfo filled, and null means m_err
        /// holds the error.
        /// </summary>
        public ESWeb10.DataSaveCaseToMb SaveCase(WebBookRepo webBook, string selectedTaskUsers = "", string location = "", bool saveTempWi = false, HttpSessionStateBase stateBase = null)
        {
            m_oBaseBook = webBook;
            string sSaveReport = "";
            string sSaveRecord = "";
            string sExtraErr = "";

            var dtRes = new ESWeb10.DataSaveCaseToMb();
            m_oBaseBook.CalFormulasOnAutoIdsBeforeSave(dtRes.dataCal.resArrV);

            //应用前规则
            if (!ApplyRuleBeforeCaseSave(ref dtRes.dataCal.ops, dtRes.dataCal.tables, ref dtRes.dataCal.resArrV))
                return null;
            //保存到本地db
            if (!(m_oBaseBook.moBaseBook.xl_2_localDb(null, "", false)))
            {
                SetError(m_oBaseBook.moBaseBook);
                return null;
            }

            bool noWithE = false;
            int firstPos = 0;
            if (!m_oBaseBook.ValidNotNull(ref noWithE, ref firstPos, ref dtRes.errSpec))
            {
                SetError(m_oBaseBook);
                return null;
            }

            // When required fields are empty, the save stops only if some error entries survive
            // MakeErrMsg's pruning; otherwise it continues with errDesc already set.
            if (!noWithE)
            {
                dtRes.errDesc = MakeErrMsg(dtRes.errSpec, m_oMbTables20.MbTables);

                if (dtRes.errSpec.Count > 0)
                    return dtRes;

            }

            var bookProp = m_oBaseBook.thisBook;
            string sErrorStep = "";
            cESM oESM = new cESM();
            oESM.Connect(st, "", Util.localDbKey(st));
            // Only workflow cases (wftId > 0) ask which next tasks exist; sErrorStep comes back as
            // XML when the user must choose.
            if (bookProp.wftId > 0)
            {
                oESM.CheckNextWfts(bookProp.kk, bookProp.RtId, bookProp.RcId, bookProp.piId, bookProp.wftId, ref sErrorStep);
            }

            // On the first save of a work item with several candidate tasks, the user lists are
            // built and the method returns so the user can pick; the next call passes
            // selectedTaskUsers and skips this block.
            if (bookProp.WiId != "" && selectedTaskUsers == "" && sErrorStep != "")
            {
                //multitask
                XmlDocument nextTasks = new XmlDocument();
                nextTasks.XmlResolver = null;
                nextTasks.LoadXml(sErrorStep);
                var root = nextTasks.DocumentElement;

                List<string> arrt = new List<string>();
                List<ESUsers> allUsers = new List<ESUsers>();
                foreach (XmlElement di in root.SelectNodes("Task"))
                {

                    var id = di.GetAttribute("Id");
                    var name = di.GetAttribute("Name");

                    // A missing attribute reads as "" and so counts as true, like an explicit "1".
                    var exceptCom = di.GetAttribute("ExceptCom") != "0";
                    var users = di.GetAttribute("AssignedUsers");
                    var allUser = di.GetAttribute("AllUser") != "0";

                    var fusers = new ESUsers();
                    if (allUser || (!string.IsNullOrEmpty(users)))
                    {
                        fusers = EsWeb.Utility.ESWebCore.WebCore.GetUsers(st, "", 0, -1, "", false, users, true);
                    }

                    // With ExceptCom, all users and no explicit list, the current user is taken
                    // out of the candidates.
                    if (exceptCom && allUser && string.IsNullOrEmpty(users))
                    {
                        fusers.Remove(thisConn.m_stateForEsCore3.loginInfo.userName);
                    }

                    allUsers.Add(fusers);
                    arrt.Add(id + "@" + name);
                }

                // The lists are stored in task order, so GetUserList can address them by 1-based
                // position; tasksInfo reads "id@name#id@name".
                Session.Set("usersinfo", allUsers);

                dtRes.tasksInfo = string.Join("#", arrt);

                if (arrt.Count > 0) return dtRes;
            }

            // A signature whose bound fields changed stops the save with a fixed message asking
            // the user to sign again.
            if (!m_oBaseBook.SaveSign())
            {
                dtRes.errDesc = "签章绑定字段发生修改，请重新签章";
                return dtRes;
            }

            // IsNew is read before CaseSave, so the check-in decision below uses the state the
            // book had when the save began.
            bool isNew = bookProp.IsNew;
            if (!(webBook.CaseSave(saveTempWi, selectedTaskUsers, ref sSaveReport, ref sSaveRecord, 1, ref sExtraErr, 0, location)))
            {
                if (!string.IsNullOrEmpty(sExtraErr))
                {
                    m_err.SetError(sExtraErr);
                }
                else
                {
                    SetError(webBook);
                }
                dtRes.errDesc = m_err.ErrDescription;

                return dtRes;
            }

            case_saveLast(bookProp, dtRes, sSaveRecord);
            dtRes.updId = sSaveReport;

            //如果是保存即递交的，递交后自动关闭
            Session.Remove("usersinfo");
            // Close-after-save, silent next-form and workflow cases are checked in. The book stays
            // in the session when PromptPrint is set, or when a new case prompts for the next form
            // and its tables have fields that are not cleared; otherwise it is removed.
            if (bookProp.CloseAfterSave || (bookProp.PromptNext && bookProp.PromptNextSilent)
                || bookProp.wftId != 0)
            { //如果保存即递交，保存后直接退出, 或者自动填写下一张，自动关闭。

                CheckInAtLeave(st, webBook.thisBook, stateBase, (!isNew || !bookProp.PromptNext || !webBook.Tabs.HasNoClearFlds) && !bookProp.PromptPrint);

            }

            return dtRes;
        }

        /// <summary>
        /// Sets the success prompt for the page. New cases that offer a next form remember kk and
        /// the template id in the session for the next new form. It returns true in every case.
        /// </summary>
        bool case_saveLast(CaseBookInfo bookProp, DataSaveCaseToMb dataSaveCaseToMb, string savePrompt = "")
        {
            string sPrompt = savePrompt != "" ? savePrompt : Util.GetString(Rm, "R83161", "保存成功！");

            if (bookProp.IsNew && bookProp.PromptNext)
            {
                Session.Set("lastKK", bookProp.kk);
                Session.Set("lastRepref", bookProp.RtId);
            }

            var bLogoutAfterCommit = bookProp.bLogoutAfterCommit;
            // With logout after commit, popNext on the template root chooses between a plain
            // message and the "fill in the next one" question, and only for new cases.
            if (bLogoutAfterCommit)
            {
                int popNext = Util.GetAttributeInt(m_oBaseBook.moTpRoot, "popNext", 0);
                if (bookProp.IsNew)
                {
                    if (popNext == 0)
                    {
                        dataSaveCaseToMb.okDesc = sPrompt;
                    }
                    else if (popNext != 0)
                    {
                        dataSaveCaseToMb.promptMsg = (sPrompt + Util.GetString(Rm, "R81767", "保存成功。是否填写下一张？"));
                    }
                }

            }
            else
            {
                if (bookProp.IsNew && bookProp.PromptNext)
                {
                    dataSaveCaseToMb.promptMsg = (sPrompt + Util.GetString(Rm, "R81767", "保存成功。是否填写下一张？"));
                    dataSaveCaseToMb.promptNextSilent = bookProp.PromptNextSilent;
                }
                else
                {
                    if (bookProp.NoPromptAfterSave)
                        sPrompt = "";
                    dataSaveCaseToMb.okDesc = sPrompt;
                }

            }

            return true;
        }

        /// <summary>
        /// Supplies the candidate users for one next task, by department when type is "Dept" and by
        /// role otherwise. position is the 1-based task index into the "usersinfo" list stored by
        /// SaveCase. An empty cls returns the class list plus all users; a given cls returns only
        /// the users in those classes.
        /// </summary>
        public ESWeb10.DataUsersInfoToMb GetUserList(string type, string cls, int position)
        {
            var data = new DataUsersInfoToMb();
            bool BF = true;
            if (type != "Dept")
            {
                BF = false;
            }
            string sUserInfos0 = "";
            var usersinfos = Session.Get<List<ESUsers>>("usersinfo");
            var usersinfo = usersinfos[position - 1];
            if (cls == "")
            {
                string sClassInfos = "";
                if (BF == true)
                {
                    ESDeptRepo deptRepo = new ESDeptRepo();
                    deptRepo.Connect(st);
                    foreach (var user in usersinfo)
                    {

                        var dept = deptRepo.GetOne(user.DeptId, false);
                        // Every department on each user's path (ids separated by '.') becomes
                        // "id,name,superId"; '&' and ',' in names become '_' so the '&' and ','
                        // separators stay unambiguous.
                        string[] lst_ids = dept.Path.Split(new char[] { '.' }, StringSplitOptions.RemoveEmptyEntries);
                        foreach (var id in lst_ids)
                        {
                            var d = deptRepo.GetOne(Convert.ToInt32(id), false);
                            if (d.Name.Contains("&") || d.Name.Contains(",")) {
                                d.Name = d.Name.Replace('&', '_').Replace(',', '_');
                            }
                            string sClassInfo = d.Id + "," + d.Name + "," + d.SuperId;
                            Pubfunc.f_appItemToList(sClassInfo, ref sClassInfos, "&");

                        }

                        string sUserInfo = user.Id + "," + user.Name;
                        Pubfunc.f_appItemToList(sUserInfo, ref sUserInfos0, "&");
                    }
                }
                else
                {

                    ESUserRoles userRoles = new ESUserRoles();
                    ESUserRoleRepo userRoleRepo = new ESUserRoleRepo();
                    userRoleRepo.Connect(st);
                    foreach (var user in usersinfo)
                    {
                        userRoles = userRoleRepo.GetList(user.Id, true, false);
                        foreach (var u in userRoles)
                        {

                            // Role id 1 and the role named "Creator" are left out of the role
                            // list.
                            if (u.RoleId != 1 && u.RoleName != "Creator")
                            {
                                string sClassInfo = u.RoleId + "," + u.RoleName;
                                Pubfunc.f_appItemToList(sClassInfo, ref sClassInfos, "&");
                            }

                        }
                        string sUserInfo = user.Id + "," + user.Name;
                        Pubfunc.f_appItemToList(sUserInfo, ref sUserInfos0, "&");
                    }
                }

                data.sClassInfos = sClassInfos;
                data.sUserInfos = sUserInfos0;
            }
            else
            {
                if (BF == true)
                {

                    foreach (var u in usersinfo)
                    {

                        // Commas around both sides make the match exact: cls "3,15" matches
                        // department 15 but not 5.
                        if (("," + cls + ",").Contains("," + u.DeptId + ","))
                        {
                            string sUserInfo0 = u.Id + "," + u.Name;
                            Pubfunc.f_appItemToList(sUserInfo0, ref sUserInfos0, "&");
                        }

                    }


                }
                else
                {
                    ESRoles roles = new ESRoles();
                    ESRoleRepo roleRepo = new ESRoleRepo();
                    roleRepo.Connect(st);
                    roles = roleRepo.GetList(cls);
                    foreach (var role in roles)
                    {
                        foreach (var u in usersinfo)
                        {
                            // Users whose comma-separated role names include one of the roles
                            // named in cls are listed.
                            if (("," + u.RoleNames + ",").Contains("," + role.Name + ","))
                            {
                                string sUserInfo1 = u.Id + "," + u.Name;
                                Pubfunc.f_appItemToList(sUserInfo1, ref sUserInfos0, "&");

                            }
                        }

                    }

                }

                data.sUserInfos = sUserInfos0;
                data.sClassInfos = "";
            }

            return data;
        }

        /// <summary>
        /// Runs the rules set to fire before saving: rule types "0,16", for the book's template and
        /// workflow task, with operation 5 for a new case and 7 for an existing one. With no such
        /// rule it returns true and leaves the outputs alone.
        /// </summary>
        bool ApplyRuleBeforeCaseSave(ref Dictionary<string, ArrayList> ops, ArrayList dataTabels, ref ArrayList resArrV)
        {
            bool autoSave = false;
            bool modifyCell = false;

            cRuleBaseRepo reposRuleBase = new cRuleBaseRepo();
            reposRuleBase.Connect(thisConn.m_stateForEsCore3, "", "");
            var rulefliter = new CESType_FilterRule();

            rulefliter.rtIds = m_oBaseBook.thisBook.RtId;
            rulefliter.RuleType = "0,16";
            rulefliter.wftId = m_oBaseBook.thisBook.wftId;

            rulefliter.Op = (m_oBaseBook.thisBook.IsNew ? 5 : 7).ToString();

            var cRuleBases = reposRuleBase.GetAll(rulefliter);
            if (cRuleBases == null)
            {
                m_err.SetError(reposRuleBase.ErrNumber, reposRuleBase.ErrDescription);
                return false;
            }

            var ruleIds = (from t in cRuleBases select t.RuleId).ToList();

            if (ruleIds.Count == 0)
                return true;

            // Auto ids are applied before the rules run.
            m_oBaseBook.ApplyRulesOnAutoIdsBeforeSave();

            var re = new Rules(m_oBaseBook, thisConn.m_stateForEsCore3);


            string sErr = "";
            string revivalMsg = "";
            re.Rule_Apply("manualApply", ruleIds, null, ref modifyCell, ref autoSave, ref revivalMsg, ref sErr);

            // When rules changed cells, ops are reloaded from the local database; when they ask
            // for an auto-save, whole tables are rebuilt, otherwise resArrV is replaced by every
            // cell of the book.
            if (modifyCell)
            {
                ops = localDB.GetOpsHash(m_oBaseBook.localDba, m_oBaseBook.thisBook.kk);
            }

            if (autoSave)
            {
                MakeDataTables(dataTabels, m_oMbTables20, m_oBaseBook.xlTables, m_oBaseBook.m_oXlBookData.cells, m_oBaseBook.moFormat);
            }
            else
            {
                resArrV = new ArrayList(m_oBaseBook.m_oXlBookData.cells.ToArray());
            }

            return true;

        }

        /// <summary>
        /// Adds num rows or columns to a table and returns the new part. The table's XML node is
        /// found by id, the insertion point is the current end of the region, and the response
        /// covers everything after that old end.
        /// </summary>
        public ESWeb10.DataAddRowToMb AddRow(WebBookRepo webBook, int tId, int crossTabInput, int num = 1)
        {
            m_oBaseBook = webBook;

            XmlElement oTable = (XmlElement)(webBook.moTsNode.SelectSingleNode("t[@i=" + tId + "]"));
            if (oTable == null)
            {
                m_err.SetError(-1, "数据表不存在，无法插行。");
                return null;
            }

            string sDor = "r";
            if (Util.GetAttributeInt(oTable, "s", (int)CESEnum_TabStyle.byRow) == (int)CESEnum_TabStyle.byRow)
            {
                sDor = "c";
            }


            int nRnOrCn = 0;

            //交叉表
            if (Util.GetAttributeInt(oTable, "s", (int)CESEnum_TabStyle.byRow) == (int)CESEnum_TabStyle.cross)
            {
                if (crossTabInput == 1 || crossTabInput == 0)
                {
                    sDor = "r";
                    nRnOrCn = Util.GetAttributeInt(oTable, "r2", 0);

                    webBook.ExpandForm("r", num, nRnOrCn, oTable, true, false, true);
                }
                else
                {
                    sDor = "c";
                    nRnOrCn = Util.GetAttributeInt(oTable, "c2", 0);
                    webBook.ExpandForm("c", num, nRnOrCn, oTable, true, false, true);
                }
            }
            else
            {
                // Other tables take the end from the attribute named sDor + "2" on the table
                // node's first child.
                nRnOrCn = Util.GetAttributeInt((XmlElement)(oTable.FirstChild), sDor + "2", 0);
                webBook.ExpandForm(sDor, num, nRnOrCn, oTable, true, false, true);
            }

            // Starting at old end + 1, MakeDataTables_ returns only the rows from there on; for a
            // table from row 5 whose end was 8, beginRC 9 gives startRn 5.
            return GetResponseAfterAddRow_(m_oBaseBook, sDor, nRnOrCn + 1);
        }

        /// <summary>
        /// 获取最后一行的数据
        /// </summary>
        /// <param name="t"></param>
        /// <returns></returns>
        public ESWeb10.DataAddRowToMb GetRow(WebBookRepo webBook, XlTable t, int row)
        {
            m_oBaseBook = webBook;


            // row is a zero-based offset from the table's first row or column, so r1 4 and row 2
            // give beginRC 6.
            return this.GetResponseAfterAddRow_(m_oBaseBook, (t.Style != CESEnum_TabStyle.byRow ? "c" : "r"), (t.Style != CESEnum_TabStyle.byRow ? t.Rng.c1 : t.Rng.r1) + row);
        }

        /// <summary>
        /// Deletes one row (zero-based) and returns the cell results changed by the deletion alone,
        /// since RemoveData clears mhResult first.
        /// </summary>
        public ESWeb10.DataDelRowToMb DeleteRow(WebBookRepo webBook, int tId, int rnBaseZero, int crossTabInput = -1)
        {
            m_oBaseBook = webBook;

            this.RemoveData(tId, rnBaseZero, crossTabInput);

            var data = new ESWeb10.DataDelRowToMb();
            data.resArrV = ArrVResult;
            return data;
        }

        private bool RemoveData(int tId, int rnBaseZero, int crossTabInput = -1)
        {
            XmlElement oTable = (XmlElement)(m_oBaseBook.moTsNode.SelectSingleNode("t[@i=" + tId + "]"));
            string tabName = XlTable.MakeLocalName(tId);
            // Cross tables (s = 4) keep their parts as "T{id}_{n}", so crossTabInput picks the
            // part.
            if (Util.GetAttributeInt(oTable, "s", 0) == 4)
            {
                tabName = tabName + "_" + crossTabInput;
            }
            XlTable t = m_oBaseBook.xlTables.GetByName(tabName);
            if (t == null)
            {
                m_err.SetError(-1, "数据表不存在，无法插行。", "RemoveData");
                return false;
            }


            string sDor = "";
            int nRegRn = 0;
            int beginRc = 0;
            if (t.Style == CESEnum_TabStyle.byRow)
            {
                sDor = "r";
                nRegRn = t.Rng.r2;
                beginRc = t.Rng.r1 + rnBaseZero;
            }
            else if (t.Style == CESEnum_TabStyle.byRow)
            {
                sDor = "c";
                nRegRn = t.Rng.c2;
                beginRc = t.Rng.c1 + rnBaseZero;
            }
            else if (t.Style == CESEnum_TabStyle.cross)
            {
                // In cross tables crossTabInput 2 deletes a column and anything else a row;
                // beginRc is the sheet index of the deleted record, e.g. r1 5 and rnBaseZero 2
                // give 7.
                if (crossTabInput == 2)
                {
                    sDor = "c";
                    nRegRn = t.Rng.c2;
                    beginRc = t.Rng.c1 + rnBaseZero;
                }
                else
                {
                    sDor = "r";
                    nRegRn = t.Rng.r2;
                    beginRc = t.Rng.r1 + rnBaseZero;
                }
            }

            // The region is first expanded by one at its end and then one record is deleted at
            // beginRc, in that order.
            m_oBaseBook.ExpandForm(sDor, 1, nRegRn, oTable, true, false, true);

            // Clearing mhResult here keeps the returned results limited to what DelRC changed.
            if (m_oBaseBook.mhResult != null)
                m_oBaseBook.mhResult.Clear();

            m_oBaseBook.DelRC(sDor, 1, beginRc, t.Fld(0).fldId);

            return true;
        }



        /// <summary>
        /// Fills the barcode cell's bound fields from the decoded text; the photo field id is not
        /// needed and is discarded.
        /// </summary>
        public ESWeb10.DataRequestCalToMb SplitBarcodeText(WebBookRepo webBook, string extraParas, string barcodeText)
        {
            int photoRtfId = 0;
            return SetValueForBindFldStd(webBook, extraParas, barcodeText, ImgOpType.Barcode, ref photoRtfId);
        }

        /// <summary>
        /// Fills the bound fields from ID card text and returns the photo field id through
        /// photoRtfId.
        /// </summary>
        public ESWeb10.DataRequestCalToMb SetIdCardInfo(WebBookRepo webBook, string extraParas, string idCardText, ref int photoRtfId)
        {
            return SetValueForBindFldStd(webBook, extraParas, idCardText, ImgOpType.IdCard, ref photoRtfId);

        }
        public ESWeb10.DataRequestCalToMb SetOcrInfo(WebBookRepo webBook, string extraParas, string idCardText, OCRInfo ocrInfo)
        {
            int photoRtfId = 0;
            return SetValueForBindFldStd(webBook, extraParas, idCardText, ImgOpType.VatInvoice, ref photoRtfId, ocrInfo);
        }
        /// <summary>
        /// Shared path for barcode, ID card and invoice OCR filling. extraParas has the form
        /// "x|a-row-col-fldId", and only parts 1 to 3 of the part after '|' are used: "p|2-5-3-14"
        /// gives row 5, column 3, field 14. A failed fill returns null.
        /// </summary>
        private ESWeb10.DataRequestCalToMb SetValueForBindFldStd(WebBookRepo webBook, string extraParas, string valueText, ImgOpType opType, ref int photoRtfId, OCRInfo ocrInfo = null)
        {
            string[] arr = extraParas.Split('|')[1].Split('-');
            int rowIndex = Conversions.ToInteger(arr[1]);
            int colIndex = Conversions.ToInteger(arr[2]);
            int fldId = Conversions.ToInteger(arr[3]);

            m_oBaseBook = webBook;

            bool bAutoSave = false;
            bool bModCell = false;
            Dictionary<string, ArrayList> ops = null;

            switch (opType)
            {
                case ImgOpType.Barcode:
                    if (!m_oBaseBook.SplitBarcodeText(fldId, rowIndex, colIndex, valueText, ref bModCell, ref bAutoSave))
                        return null;
                    break;
                case ImgOpType.IdCard:
                    if (!m_oBaseBook.SetIdCardInfo(fldId, rowIndex, colIndex, valueText, ref bModCell, ref bAutoSave, ref photoRtfId))
                        return null;
                    break;
                case ImgOpType.VatInvoice:
                    if (!m_oBaseBook.SetOCRInfo(fldId, rowIndex, colIndex, ocrInfo, ref bModCell, ref bAutoSave))
                        return null;
                    break;
                default:
                    break;
            }

            if (bModCell)
            {
                ops = localDB.GetOpsHash(m_oBaseBook.localDba, m_oBaseBook.thisBook.kk);
            }

            var data = new ESWeb10.DataRequestCalToMb();
            // An auto-save request needs whole tables rebuilt; otherwise only the changed cells go
            // back, and ops are added when cells were modified.
            if (bAutoSave)
            {
                MakeDataTables(data.tables, m_oMbTables20, m_oBaseBook.xlTables, m_oBaseBook.m_oXlBookData.cells, m_oBaseBook.moFormat);
            }
            else
            {
                data.resArrV = ArrVResult;
            }

            if (bModCell && ops != null)
            {
                data.ops = ops;
            }
            return data;

        }

        /// <summary>
        /// Recomputes after a cell edit according to the bits of requestType: 1 formulas, 2 field
        /// rules, 8 conditional format at this cell, 16 validation, 32 auto id, 64 encoding; 35
        /// means formulas, rules and auto id. The manual rules run after them, and the response
        /// holds either whole tables or the changed cells.
        /// </summary>
        public ESWeb10.DataRequestCalToMb RequestCal(WebBookRepo webBook, int requestType, string activeId, string manualApplyRules)
        {
            m_oBaseBook = webBook;

            //涉及的选项
            bool bCal = (requestType & 1) == 1;
            bool bRule = (requestType & 2) == 2;
            bool bFormat = (requestType & 8) == 8;
            bool bAutoId = (requestType & 32) == 32;
            bool encode = (requestType & 64) == 64;
            bool validate = (requestType & 16) == 16;


            //修改的cell所在的表
            string[] arr = activeId.Split('_');
            // activeId is "sheet_row_col" with a zero-based sheet, so "0_12_4" means sheet 1, row
            // 12, column 4.
            int iSh = int.Parse(arr[0]) + 1;
            int r = int.Parse(arr[1]);
            int c = int.Parse(arr[2]);

            //状态变化
            bool bModCell = false;
            bool bAutoSave = false;
            Dictionary<string, ArrayList> ops = null;


            //计算公式
            if (bCal)
            {
                // Only formulas that depend on this cell are collected, and they run only if any
                // were found.
                m_oBaseBook.moCalculator.getNeedCalCellsByParam(iSh, r, c, m_oBaseBook.m_hAllFormula, ref m_oBaseBook.m_hFormulaCells);
                if (m_oBaseBook.NeedCalFormulas)
                    m_oBaseBook.CalFormulas();
            }

            //执行规则
            string relatedRules = "";
            if (bRule)
            {
                var node = m_oBaseBook.moTsNode;
                // The field element whose sheet and range contain the cell carries its rule ids in
                // "rules"; they run with the "first" mode and a rule failure returns null.
                XmlElement oSheet = (XmlElement)node.SelectSingleNode("t/f[@sh='" + iSh + "' and @r1<=" + r + " and @r2>=" + r + " and @c1<=" + c + " and @c2>= " + c + "]");
                if (oSheet != null)
                {
                    if (oSheet.Attributes.GetNamedItem("rules") != null)
                    {
                        relatedRules = oSheet.GetAttribute("rules");
                    }
                }
                if (!string.IsNullOrEmpty(relatedRules))
                {
                    Rules rules = new Rules(webBook, st);
                    string backMsg = "";
                    string msg = "";
                    if (!rules.Rule_Apply("first", relatedRules.Split(',').ToList(), null, ref bModCell, ref bAutoSave, ref backMsg, ref msg, false, iSh, r, c))
                        return null;
                }
            }

            //自动编号
            if (bAutoId)
            {
                m_oBaseBook.MakeAutoIdByPosition(iSh, r, c);
            }

            if (encode)
            {
                m_oBaseBook.EncodeByPosition(iSh, r, c);
            }

            // Manual rules arrive as "id#rest" entries separated by commas; only the id is used.
            if (!string.IsNullOrEmpty(manualApplyRules))
            {
                var lstManualApplyRules = new List<string>();
                foreach (var s in manualApplyRules.Split(','))
                {
                    var p = s.Split(new char[] { '#' });
                    lstManualApplyRules.Add(p[0]);
                }
                string backMsg = "";
                string msg = "";
                var rules = new Rules(webBook, st);
                if (!rules.Rule_Apply("manualApply", lstManualApplyRules, null, ref bModCell, ref bAutoSave, ref backMsg, ref msg, false, iSh, r, c))
                    return null;
            }


            // Ops are read after all rules, so they reflect every modification made above.
            if (bModCell)
            {
                ops = localDB.GetOpsHash(webBook.localDba, webBook.thisBook.kk);
            }

            //验证
            if (validate)
            {
                m_oBaseBook.CalDataValidation(ref m_oBaseBook.mhResult, iSh, r, c);
            }

            if (webBook.AppApplyConditionFormat)
            {
                var asc = webBook.moWebContentHelper.GetAllFcs(webBook.thisBook.kk, 0, 0, 0, true);
                if (asc != null && asc.Count > 0)
                {
                    var arrClacPos = new List<string>();

                    // Result keys are "sheet-row-col" with a zero-based sheet, so 1 is added to
                    // match the positions the conditional-format lookup expects.
                    if (m_oBaseBook.mhResult != null && m_oBaseBook.mhResult.Count > 0)
                    {
                        foreach (var sKey1 in m_oBaseBook.mhResult.Keys)
                        {
                            var sh = Convert.ToInt32(sKey1.Split('-')[0]);
                            var rr = Convert.ToInt32(sKey1.Split('-')[1]);
                            var cc = Convert.ToInt32(sKey1.Split('-')[2]);
                            arrClacPos.Add(string.Format("{0}-{1}-{2}", sh + 1, rr, cc));
                        }
                    }

                    //判断当前鼠标所在的位置
                    if (bFormat)
                    {
                        arrClacPos.Add(string.Format("{0}-{1}-{2}", iSh, r, c));
                    }

                    var fmtCond = webBook.moWebContentHelper.getFmtConditionByParam(asc, arrClacPos);
                    if (fmtCond.Count > 0)
                        m_oBaseBook.moCalculator.appFmtCondition(fmtCond, ref m_oBaseBook.mhResult);
                }
            }

            var data = new DataRequestCalToMb();

            var isChg = false;
            List<int> chgFlds = null;
            // If a cross table (style 4) holds a field that appears among the changed results,
            // whole tables are rebuilt; the changed field ids are collected once, at the first
            // cross table met.
            foreach (var t in m_oMbTables20.MbTables)
            {
                if (t.Style == 4)
                {
                    if (chgFlds == null)
                    {
                        chgFlds = new List<int>();
                        if (ArrVResult != null)
                        {
                            foreach (var x in ArrVResult)
                            {
                                var dictx = x as Dictionary<string, Object>;
                                if (dictx != null)
                                {
                                    if (dictx.ContainsKey("f"))
                                    {
                                        var fid = (int)dictx["f"];
                                        if (chgFlds.Contains(fid) == false)
                                        {
                                            chgFlds.Add(fid);
                                        }
                                    }
                                }

                            }

                        }


                    }


                    if (t.Fields.Exists(f => chgFlds.Contains(f.RtfId)))
                    {
                        isChg = true;
                        break;
                    }
                }
            }
            if (bAutoSave || isChg)
            {
                MakeDataTables(data.tables, m_oMbTables20, m_oBaseBook.xlTables, m_oBaseBook.m_oXlBookData.cells, m_oBaseBook.moFormat);
            }
            else
            {
                data.resArrV = ArrVResult;
            }

            if (bModCell && ops != null)
            {
                data.ops = ops;
            }
            return data;
        }


        /// <summary>
        /// Builds only the tables part of the response, starting at beginRC in the rcFlag
        /// direction.
        /// </summary>
        private ESWeb10.DataAddRowToMb GetResponseAfterAddRow_(WebBookRepo webBook, string rcFlag, int beginRC)
        {
            m_err.Reset();

            var data = new ESWeb10.DataAddRowToMb();

            MakeDataTables(data.tables, m_oMbTables20, webBook.xlTables, webBook.m_oXlBookData.cells, webBook.moFormat, rcFlag, beginRC);

            return data;
        }

        /// <summary>
        /// Builds the first payload of an opened form: title, flags, manual and pre-save rules, all
        /// tables, the ops read from the local database and the form control data.
        /// </summary>
        private ESWeb10.DataRepCaseToMb MakeDataSendToMb(WebBookRepo webBook, Hashtable treeSpec)
        {
            var data = new DataRepCaseToMb();

            var kk = webBook.thisBook.kk;

            data.canDeleteDetails = webBook.thisBook.CanDeleteDetails;
            data.kk = kk;
            data.title = m_sFuncName;
            data.qryOnly = webBook.thisBook.QryOnly;

            if (treeSpec != null)
            {
                data.treeSpec = treeSpec;
            }

            if (webBook.thisBook.RulesManul.Count > 0)
            {
                data.rulesManual = (from it in webBook.thisBook.RulesManul select new RuleItem { id = it.Id, name = it.Name, type = (int)it.Type, menu = it.Menu }).ToList<ESWeb10.RuleItem>();
            }

            if (webBook.thisBook.RulesPreSave.Count > 0)
            {
                data.rulesPreSave = (from it in webBook.thisBook.RulesPreSave select new RuleItem { id = it.Id, name = it.Name, type = (int)it.Type, menu = false }).ToList<ESWeb10.RuleItem>();
            }

            MakeDataTables(data.tables, m_oMbTables20, webBook.xlTables, webBook.m_oXlBookData.cells, webBook.moFormat);

            data.ops = localDB.GetOpsHash(webBook.localDba, kk);
            data.fcops = m_oBaseBook.m_oXlBookData.formControlDatas;
            return data;



        }

        /// <summary>
        /// Builds one response table per displayed table, in the order of mbTables20; cross tables
        /// take their own path and ignore rcFlag and beginRC.
        /// </summary>
        private void MakeDataTables(ArrayList dataTables, ESMbTables20 mbTables20, XlTables xlTables, List<List<List<cell>>> arrV, ESFormat format, string rcFlag = "", int beginRC = 0)
        {
            var oTables = mbTables20.MbTables;
            foreach (var mbTable in oTables)
            {
                if (mbTable.Style != (int)CESEnum_TabStyle.cross)
                    MakeDataTables_(dataTables, mbTable, xlTables, arrV, m_oBaseBook.moFormat, rcFlag, beginRC);
                else
                    MakeDataTables_cross(dataTables, mbTable, xlTables, arrV, m_oBaseBook.moFormat);
            }
        }

        /// <summary>
        /// Converts one non-cross table into rows of cells: rows are created first, then each field
        /// appends one cell to every row, so every row's cells follow the field order. Simple
        /// tables have one record; others have RecNum.
        /// </summary>
        private void MakeDataTables_(ArrayList dataTables, ESMbTable20 mbTable, XlTables xlTables, List<List<List<cell>>> arrV, ESFormat format, string rcFlag = "", int beginRC = 0)
        {
            var t = xlTables.GetByName(XlTable.MakeLocalName(mbTable.RttId));
            var oTable = new ESWeb10.DataTable
            {
                id = mbTable.RttId,
                title = mbTable.Title,
                style = (int)t.Style,
                sh = t.SheetId - 1,
                maxRn = t.MaxRn,
                extDownward = t.ExtDownward,
                extRightward = t.ExtRightward
            };
            if (oTable.maxRn != 0)
                Debug.Assert(oTable.maxRn == 0);
            int recordNum = t.Style == CESEnum_TabStyle.simple ? 1 : t.RecNum;
            int startRn = 1;
            // rcFlag limits the output to records from beginRC on: with r1 5 and beginRC 9,
            // startRn is 5. A beginRC outside the range gives RecNum + 1, so no rows are sent,
            // though the fields are still listed.
            if (!string.IsNullOrEmpty(rcFlag) && t.Style != CESEnum_TabStyle.simple)
            {
                if (rcFlag == "r" && t.Style == CESEnum_TabStyle.byRow && (beginRC >= t.Rng.r1 && beginRC <= t.Rng.r2))
                {
                    startRn = beginRC - t.Rng.r1 + 1;
                }
                else if (rcFlag == "c" && t.Style == CESEnum_TabStyle.byRow && (beginRC >= t.Rng.c1 && beginRC <= t.Rng.c2))
                {
                    startRn = beginRC - t.Rng.c1 + 1;
                }
                else
                {
                    startRn = recordNum + 1;
                }
            }




            //处理每行的索引


            string sIndexKeyFldIds = oTable.rowIndexSpec;
            string[] fldIdsArray = null;
            // The row index spec names fields by tokens whose first and last characters are
            // stripped to get the id, so a token of one character, 12 and one more character
            // yields field 12; every occurrence of the token is replaced by that field's value in
            // the row.
            if (!string.IsNullOrEmpty(sIndexKeyFldIds) && t.Style != CESEnum_TabStyle.simple)
            {
                fldIdsArray = sIndexKeyFldIds.Split(',');
            }

            for (int rn = startRn; rn <= recordNum; rn++)
            {
                var oRow = new ESWeb10.DataTable.DataRow();
                oTable.rows.Add(oRow);
                oRow.indexText = "";

                if (!string.IsNullOrEmpty(sIndexKeyFldIds) && t.Style != CESEnum_TabStyle.simple)
                {
                    string valIndex = sIndexKeyFldIds;
                    for (int i = 0; i <= fldIdsArray.Length - 1; i++)
                    {
                        string sIndexKeyFldId = fldIdsArray[i];
                        var fldId = int.Parse(sIndexKeyFldId.Substring(1, sIndexKeyFldId.Length - 2));
                        XlField f = t.Fld(XlField.MakeLocalName(fldId));
                        var indexR = f.Rng.r1;
                        var indexC = f.Rng.c1;
                        if (t.Style == CESEnum_TabStyle.byRow)
                        {
                            indexR += rn - 1;
                        }
                        else if (t.Style == CESEnum_TabStyle.byRow)
                        {
                            indexC += rn - 1;
                        }
                        else
                        {
                            throw new Exception("交叉表暂未实现。");
                        }
                        var c = Util.GetCell(m_oBaseBook.m_oXlBookData.cells, t.SheetId, indexR, indexC);

                        string sVal = string.IsNullOrEmpty(c.v) ? "" : c.v;

                        valIndex = valIndex.Replace(sIndexKeyFldId, sVal);
                    }
                    oRow.indexText = valIndex;
                }
            }

            foreach (var mbFld in mbTable.Fields)
            {


                var f = t.Fld(XlField.MakeLocalName(mbFld.RtfId));

                ESWeb10.DataTable.DataField oField = new ESWeb10.DataTable.DataField();
                oField.id = mbFld.RtfId;
                oField.name = mbFld.Name;
                oField.title = mbFld.Title;
                oField.baseType = (int)f.BaseType; ;
                oField.timeFmt = (int)f.TimeFmt;
                oField.locType = f.LocType;
                oField.r = f.Rng.r1;
                oField.c = f.Rng.c1;
                oField.l = f.l;

                oField.notNull = f.NotNull;
                oField.notNullPrompt = f.notNullPrompt;

                oField.mia = f.StdMia;
                oField.specialBaseType = f.SpecialBaseType;
                oField.hidden = mbFld.Hidden;

                // dvt and fpb are read from the field's first cell and apply to the field as a
                // whole.
                var c = Util.GetCell(arrV, t.SheetId, oField.r, oField.c);
                oField.multiSelList = f.multiSelList;
                oField.dvt = string.IsNullOrEmpty(c.dvt) ? 0 : int.Parse(c.dvt);
                oField.ignoreChar = f.IgnoreChar;
                oField.fillPrompt = f.FillPrompt;
                oField.fpb = c.fpb == "1";

                oTable.flds.Add(oField);


                for (int rn = startRn; rn <= recordNum; rn++)
                {
                    ESWeb10.DataTable.DataRow oRow = (ESWeb10.DataTable.DataRow)oTable.rows[rn - startRn];

                    int r = f.Rng.r1;
                    int c1 = f.Rng.c1;
                    if (t.Style != CESEnum_TabStyle.simple)
                    {
                        if (t.Style == CESEnum_TabStyle.byRow)
                        {
                            r += rn - 1;
                        }
                        else if (t.Style == CESEnum_TabStyle.byRow)
                        {
                            c1 += rn - 1;
                        }
                        else
                        {
                            throw new Exception("交叉表暂未实现。");
                        }
                    }

                    var oCell = new ESWeb10.DataTable.DataRow.DataCell();
                    c = Util.GetCell(arrV, t.SheetId, r, c1);
                    // Hidden fields get state -3 whatever the cell holds.
                    if (mbFld.Hidden)
                    {
                        oCell.s = -3;
                    }
                    else if (!string.IsNullOrEmpty(c.s))
                    {
                        oCell.s = int.Parse(c.s);
                    }
                    oCell.v = string.IsNullOrEmpty(c.v) ? "" : c.v;
                    if (!string.IsNullOrEmpty(c.txt))
                        oCell.txt = c.txt;
                    oCell.format = format.getValFormat(mbFld.RtfId.ToString());
                    // The link parameter reads "style:link:row:col" with the sheet position of
                    // this record.
                    if (!string.IsNullOrEmpty(c.link))
                        oCell.lnk = t.Style + ":" + c.link + ":" + r + ":" + c1;
                    // A saved cell (-1) with an old state temporarily takes that old state so the
                    // sign, barcode and finger branches below see it, and gets -1 back afterwards;
                    // s "-1", sOld "2" and sn "abc" give sn "abc", sOld 2 and s -1.
                    var bSaved = oCell.s == -1;
                    if (bSaved && !string.IsNullOrEmpty(c.sOld))
                    {
                        oCell.sOld = int.Parse(c.sOld);
                        oCell.s = oCell.sOld;
                    }
                    //sign
                    if (!string.IsNullOrEmpty(c.sn) && (oCell.s == 1 || oCell.s == 2 || oCell.s == 3 || oCell.s == 4))
                    {
                        oCell.sn = c.sn;
                        oCell.mia = (c.mia == "1") ? 1 : 0;
                    }
                    //barcode
                    else if (!string.IsNullOrEmpty(c.sn) && oCell.s == 6)
                    {
                        oCell.mia = int.Parse(c.barcodeMia);
                    }
                    else if (!string.IsNullOrEmpty(c.sn) && oCell.s == 7)
                    {
                        oCell.sn = c.sn;
                    }
                    else if (oCell.s == 9)  //finger
                    {
                        oCell.sn = c.fid;
                    }

                    if (bSaved && !string.IsNullOrEmpty(c.sOld))
                    {
                        oCell.s = -1;
                    }

                    if (!String.IsNullOrEmpty(c.src))
                        oCell.src = c.src;
                    if (!String.IsNullOrEmpty(c.auto))
                        oCell.auto = int.Parse(c.auto);

                    if (!String.IsNullOrEmpty(c.st))
                        oCell.st = c.st;

                    oCell.xlcss = c.css;

                    oRow.cells.Add(oCell);
                }

            }

            dataTables.Add(oTable);
        }

        /// <summary>
        /// Converts a cross table, stored as the parts "T{id}_1", "T{id}_2" and "T{id}_0", into cr1
        /// × cr2 rows; a field is looked up in the parts in that order.
        /// </summary>
        private void MakeDataTables_cross(ArrayList dataTables, ESMbTable20 mbTable, XlTables xlTables, List<List<List<cell>>> arrV, ESFormat format)
        {
            ESMbTable20 mbT = mbTable;
            var t1 = xlTables.GetByName(XlTable.MakeLocalName(mbT.RttId) + "_1");
            var t2 = xlTables.GetByName(XlTable.MakeLocalName(mbT.RttId) + "_2");
            var t0 = xlTables.GetByName(XlTable.MakeLocalName(mbT.RttId) + "_0");
            var oTable = new ESWeb10.DataTable
            {
                id = mbT.RttId,
                title = mbT.Title,
                style = (int)CESEnum_TabStyle.cross,
                sh = t1.SheetId - 1,
                maxRn = t1.MaxRn * t2.MaxRn,
                extDownward = t1.ExtDownward,
                extRightward = t1.ExtRightward
            };

            int cr1 = t1.MaxRn;
            int cr2 = t2.MaxRn;

            // A MaxRn of 0 means no fixed size, so the current record count of the part is used.
            if (cr1 == 0) cr1 = t1.RecNum;
            if (cr2 == 0) cr2 = t2.RecNum;

            var startRn = 1;

            //处理行的索引

            string sIndexKeyFldIds = oTable.rowIndexSpec;
            string[] fldIdsArray = null;
            if (!string.IsNullOrEmpty(sIndexKeyFldIds))
            {
                fldIdsArray = sIndexKeyFldIds.Split(',');
            }

            // The page receives both dimensions so it can arrange the flat row list.
            oTable.countRn = cr1;
            oTable.countCn = cr2;

            for (int rn = startRn; rn <= cr1; rn++)
            {
                for (int cn = 1; cn <= cr2; cn++)
                {
                    var oRow = new ESWeb10.DataTable.DataRow();

                    oTable.rows.Add(oRow);
                    oRow.indexText = "";

                    if (!string.IsNullOrEmpty(sIndexKeyFldIds))
                    {
                        string valIndex = sIndexKeyFldIds;
                        for (int i = 0; i <= fldIdsArray.Length - 1; i++)
                        {
                            string sIndexKeyFldId = fldIdsArray[i];
                            var fldId = int.Parse(sIndexKeyFldId.Substring(1, sIndexKeyFldId.Length - 2));
                            XlField f = t1.Fld(XlField.MakeLocalName(fldId));
                            if (f == null)
                            {
                                f = t2.Fld(XlField.MakeLocalName(fldId));
                                if (f == null)
                                {
                                    f = t0.Fld(XlField.MakeLocalName(fldId));
                                }
                            }
                            var indexR = f.Rng.r1;
                            var indexC = f.Rng.c1;
                            if (f.Parent.Style == CESEnum_TabStyle.byRow)
                            {
                                indexR += rn - 1;
                            }
                            else if (f.Parent.Style == CESEnum_TabStyle.byRow)
                            {
                                indexC += cn - 1;
                            }
                            else
                            {
                                // Fields of a part that is not a row part move in both directions,
                                // by the row and the column record.
                                indexR += rn - 1;
                                indexC += cn - 1;
                            }
                            var c = Util.GetCell(arrV, t1.SheetId, indexR, indexC);

                            string val = string.IsNullOrEmpty(c.v) ? "" : c.v;

                            valIndex = valIndex.Replace(sIndexKeyFldId, val);
                        }
                        oRow.indexText = valIndex;
                    }
                }
            }


            foreach (ESMbField20 rtf in mbT.Fields)
            {
                XlField f = t1.Fld(XlField.MakeLocalName(rtf.RtfId));
                var style = t1.Style;
                if (f == null)
                {
                    f = t2.Fld(XlField.MakeLocalName(rtf.RtfId));
                    style = t2.Style;
                    if (f == null)
                    {
                        f = t0.Fld(XlField.MakeLocalName(rtf.RtfId));
                        style = t0.Style;
                    }
                }


                var oField = new ESWeb10.DataTable.DataField();
                oField.id = rtf.RtfId;
                oField.name = rtf.Name;
                oField.title = rtf.Title;
                oField.baseType = (int)f.BaseType;
                oField.timeFmt = (int)f.TimeFmt;
                oField.locType = f.LocType;
                oField.r = f.Rng.r1;
                oField.c = f.Rng.c1;
                oField.l = f.l;
                oField.notNull = f.NotNull;
                oField.notNullPrompt = f.notNullPrompt;
                oField.mia = f.StdMia;
                oField.specialBaseType = f.SpecialBaseType;
                oField.hidden = rtf.Hidden;
                oField.headMark = f.headMark ; 
                oField.multiSelList = f.multiSelList;
                var c = Util.GetCell(arrV, t1.SheetId, oField.r, oField.c);

                if (!string.IsNullOrEmpty(c.link))
                    oField.openLinkParam = t1.Style + ":" + c.link + ":" + oField.r + ":" + oField.c;

                if (!string.IsNullOrEmpty(c.dvt))
                {
                    oField.dvt = int.Parse(c.dvt);
                }

                oField.fpb = c.fpb == "1";

                oTable.flds.Add(oField);



                // Cells are appended to the row at (cn - 1) × cr1 + rn - 1; with cr1 2, cn 2 and
                // rn 1 that is row 2.
                for (int cn = startRn; cn <= cr2; cn++)
                {
                    for (int rn = startRn; rn <= cr1; rn++)
                    {
                        var oRow = (ESWeb10.DataTable.DataRow)(oTable.rows[(cn - 1) * cr1 + rn - 1]);

                        int r = f.Rng.r1;
                        int c1 = f.Rng.c1;
                        if (f.Parent.Style == CESEnum_TabStyle.byRow)
                        {
                            r += rn - 1;
                        }
                        else if (f.Parent.Style == CESEnum_TabStyle.byRow)
                        {
                            c1 += cn - 1;
                        }
                        else
                        {
                            r += rn - 1;
                            c1 += cn - 1;
                        }

                        var oCell = new ESWeb10.DataTable.DataRow.DataCell();
                        c = Util.GetCell(arrV, t1.SheetId, r, c1);
                        if (rtf.Hidden)
                        {
                            oCell.s = -3;
                        }
                        else if (!string.IsNullOrEmpty(c.s))
                        {
                            oCell.s = int.Parse(c.s);
                        }
                        oCell.v = string.IsNullOrEmpty(c.v) ? "" : c.v;
                        oCell.format = format.getValFormat(rtf.RtfId.ToString());
                        if (!string.IsNullOrEmpty(c.sn) && (oCell.s == 1 || oCell.s == 2 || oCell.s == 3 || oCell.s == 4))
                        {
                            oCell.sn = c.sn;
                            oCell.mia = (c.mia == "1") ? 1 : 0;
                        }
                        else if (!string.IsNullOrEmpty(c.sn) && oCell.s == 6)
                        {
                            oCell.mia = int.Parse(c.barcodeMia);
                        }

                        if (!String.IsNullOrEmpty(c.src))
                            oCell.src = c.src;
                        if (!String.IsNullOrEmpty(c.auto))
                            oCell.auto = int.Parse(c.auto);

                        if (!string.IsNullOrEmpty(c.link))
                            oCell.lnk = style + ":" + c.link + ":" + r + ":" + c1;

                        oCell.xlcss = c.css;

                        oRow.cells.Add(oCell);
                    }
                }

            }

            dataTables.Add(oTable);
        }

        /// <summary>
        /// 退回流程
        /// </summary>
        /// <returns></returns>
        public bool BackWorkItem(WebBookRepo webBook, HttpSessionStateBase stateBase, ref int errNum, ref string errDesc)
        {
            m_err.Reset();
            m_oBaseBook = webBook;

            XlRng iRng = null;

            if (!webBook.moBaseBook.xl_2_localDb(iRng, "", false))
            {
                errNum = webBook.moBaseBook.ErrNumber;
                errDesc = webBook.moBaseBook.ErrDescription;
                return false;
            }
            string sErrorCmd = "";

            var cacheFolderPath = Path.Combine(Util.SesWorkDir(st), webBook.thisBook.kk);
            var cachePath = webBook.CreateRcFile(webBook.moTpRoot_old, cacheFolderPath, false, ref sErrorCmd);
            // A non-empty command error stops before the workflow call.
            if (!string.IsNullOrEmpty(sErrorCmd))
            {
                errNum = -1;
                errDesc = sErrorCmd;
                return false;
            }
            cESM oESM = new cESM();
            oESM.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey);

            var bookInfo = webBook.thisBook;
            var sCurrentWfName = "";

            var wiId = bookInfo.WiId;
            var sExtdata = "";
            cSaveResult saveRes = new cSaveResult();


            if (!oESM.BackWorkItem(wiId, ref sExtdata, bookInfo.RcId, bookInfo.RtId, bookInfo.kk, ref sCurrentWfName, ref saveRes, false, cachePath))
            {
                errNum = oESM.ErrNumber;
                errDesc = oESM.ErrDescription;
                return false;
            }

            CheckInAtLeave(st, webBook.thisBook, stateBase);


            return true;
        }

        /// <summary>
        /// Resolves what clicking a link field opens: a URL, a net-disk item or another template.
        /// For template links it finds the target case from the link parameters, checks rights,
        /// decides read-only, stores transfer values in the session and builds the showform or
        /// newform address.
        /// </summary>
        public ESWeb10.DataOpenLinkToMb OpenLink(WebBookRepo webBook, int rtfId, int r, int c, int rowIndex = 0)
        {
            ESRtTable rtTable = webBook.rtTables.FirstOrDefault(t => t.Fields.Exists(f => f.Id == rtfId));
            ESRtField rtField = rtTable.Fields.FirstOrDefault(f => f.Id == rtfId);
            // The field's first link is used unless the link is chosen dynamically from the cell's
            // values.
            ESRtFldLink rtfld = rtField.FldLinks[0];

            if (rtTable.Style == CESEnum_TabStyle.byRow)
            {
                r = r + rowIndex;
            }
            if (rtTable.Style == CESEnum_TabStyle.byRow)
            {
                c = c + rowIndex;
            }
            //动态链接
            if (rtField.LinkType == Enum_LinkType.eLinkOptionalRt)
            {
                rtfld = webBook.GetFldLinkOptionRt(rtTable, rtField, r, c);
                if (rtfld == null)
                    return null;
            }

            var data = new ESWeb10.DataOpenLinkToMb();

            data.iLinkType = rtField.LinkType;
            if (rtField.LinkType == Enum_LinkType.eLinkToURL)
            {
                var hpLink = webBook.GetFldLinkUrl(rtfld, r, c); 
                data.sUrl = hpLink;
            }
            else if (rtField.LinkType == Enum_LinkType.eLinkToNetDisk)
            {
                webBook.GetFldLinkNetDisk(rtfld, r, c);
            }
            else
            {
                // 模板链接
                string sRtId = rtfld.LinkRtId;

                string sRportNo = "";
                int nState = 0;
                bool pBlock = false;
                string sLastKK = "";
                bool canEditInSign = false;

                string sParam = "";
                var linkParams = webBook.GetFldLinkParam(rtfld, r, c);
                var arrPara = webBook.GetFldLinkParamArr(linkParams);
                var oESM = new cESM();
                oESM.Connect(st, "", Util.localDbKey(st));

                // Failures from the lookup and the rights checks are recorded in m_err, but an
                // address is still built.
                if (!oESM.GetLinkCaseRcId(ref sParam, ref arrPara, arrPara.GetLength(1) - 1, rtfld.LinkRtId, ref sRportNo, ref pBlock, ref sLastKK, ref nState, ref canEditInSign, (int)rtfld.LinkEditMode))
                {
                    SetError(oESM);
                }

                //判断权限 

                var isOpenReadonly = false;
                if (rtfld.LinkEditMode == CESEnum_linkOpenType.Show || (rtfld.LinkEditMode == CESEnum_linkOpenType.editOrCreate && sRportNo != ""))
                {
                    //打开已有    
                    if (rtfld.CheckAuth && !oESM.GetTmpAcl_withUser(sRtId, thisConn.m_stateForEsCore3.loginInfo.userId, Enum_TmpAcl.eAciR))
                    {
                        SetError(oESM);
                    }
                    isOpenReadonly = true;
                }
                else if ((rtfld.LinkEditMode == CESEnum_linkOpenType.create) || (rtfld.LinkEditMode == CESEnum_linkOpenType.editOrCreate && sRportNo == "") ||
                    (rtfld.LinkEditMode == CESEnum_linkOpenType.editOrCreate && sRportNo == ""))
                {
                    //打开新建的 
                    if (!oESM.GetTmpAcl_withUser(sRtId, thisConn.m_stateForEsCore3.loginInfo.userId, Enum_TmpAcl.eAciC))
                    {
                        SetError(oESM);
                    }
                }
                else
                {
                    if (!oESM.GetTmpAcl_withUser(sRtId, thisConn.m_stateForEsCore3.loginInfo.userId, Enum_TmpAcl.eAciR))
                    {
                        //导航权限
                        if (rtfld.CheckAuth && !oESM.GetTmpAcl_withUser(sRtId, thisConn.m_stateForEsCore3.loginInfo.userId, Enum_TmpAcl.eAciR))
                        {
                            SetError(oESM);
                        }
                        isOpenReadonly = true;
                    }
                    if (pBlock)
                    {
                        isOpenReadonly = true;
                    }
                }

                //签批后不可填写
                isOpenReadonly = isOpenReadonly || canEditInSign;

                var hTrans = webBook.GetFldLinkTransPara(linkParams);
                var hasTrans = hTrans.Count > 0;
                if (hasTrans)
                {
                    Session.Set(TransData, hTrans);
                }

                // Links that skip the rights check get a token of the case id and the session,
                // which IsOpenByLink accepts later; a new case has an empty id in the token.
                var token = rtfld.CheckAuth ? null : GetLinkToken(sRportNo);
                string l_url = "";
                //是否打开报表
                if (rtfld.LinkEditMode == CESEnum_linkOpenType.Show)
                {
                    // "op=0" opens read-only and "op=1" editable.
                    l_url = string.Format("showform?rtId={0}&rcId={1}&op=0&u=0&d=0&undo=0", sRtId, sRportNo);
                }
                else if (rtfld.LinkEditMode == CESEnum_linkOpenType.edit)
                {
                    if (isOpenReadonly)
                        l_url = string.Format("showform?rtId={0}&rcId={1}&op=0&u=0&d=0&undo=0", sRtId, sRportNo);
                    else
                        l_url = string.Format("showform?rtId={0}&rcId={1}&op=1", sRtId, sRportNo);
                }
                //新建报表
                else if (rtfld.LinkEditMode == CESEnum_linkOpenType.create)
                {
                    l_url = string.Format("newform?rtId={0}&hasTransData={1}", sRtId, hasTrans ? 1 : 0);
                }
                else if (rtfld.LinkEditMode == CESEnum_linkOpenType.editOrCreate)
                {
                    if (!string.IsNullOrEmpty(sRportNo))
                    {
                        if (isOpenReadonly)
                            l_url = string.Format("showform?rtId={0}&rcId={1}&op=0&u=0&d=0&undo=0", sRtId, sRportNo);
                        else
                            l_url = string.Format("showform?rtId={0}&rcId={1}&op=1", sRtId, sRportNo);
                    }
                    else
                    {

                        l_url = string.Format("newform?rtId={0}&hasTransData={1}", sRtId, hasTrans ? 1 : 0);
                    }
                }
                else if (rtfld.LinkEditMode == CESEnum_linkOpenType.editOrCreate)
                {
                    if (isOpenReadonly)
                        l_url = string.Format("showform?rtId={0}&rcId={1}&op=0&u=0&d=0&undo=0", sRtId, sRportNo);
                    else
                        l_url = string.Format("newform?rtId={0}&hasTransData={1}", sRtId, hasTrans ? 1 : 0);
                }
                if (token != null)
                {
                    l_url = l_url + "&tk=" + token;
                }
                if (rtField.LinkType != Enum_LinkType.eLinkToURL)  // 不是超链接类型
                {
                    l_url = l_url + "&flushAfterSave=0";
                }

                if (rtField.LinkType != Enum_LinkType.eLinkToURL)  // 不是超链接类型
                {
                    l_url = l_url + "&flushAfterSave=0";
                }


                data.sUrl = l_url;

                data.sRtId = sRtId;
            }

            return data;
        }

        /// <summary>
        /// Same link resolution for a cell in a query result. data maps field id to the row's
        /// value, dtId picks the main table or a sub table, and fldId the field. Failures set m_err
        /// and return null.
        /// </summary>
        public ESWeb10.DataOpenLinkToMb QryOpenLink(int dtId, int fldId, Dictionary<int, string> data, Qry20 qry)
        {
            m_err.Reset();
            string sRtId = "";
            cESQryFld qryFld = null;
            QryFlds20 flds = null;

            if (qry.Ds.DtId == dtId)
            {
                flds = qry.Flds;
            }
            else
            {
                for (int i = 0; i <= qry.SubTabs.Count - 1; i++)
                {
                    if (qry.SubTabs[i].DtId == dtId)
                    {
                        flds = qry.SubTabs[i].Flds;
                        break;
                    }
                }
            }

            foreach (cESQryFld f in flds)
            {
                if (f.FldId == fldId)
                {
                    qryFld = f;
                    break;
                }
            }

            cQryFldLink fldLink = null;
            string sSpec = "";
            // For an optional-template link each "[table].[field]" reference in the spec is
            // replaced by that field's value from the row, numbers bare and text quoted, and the
            // spec is evaluated; the first column of the first row names the target template.
            if (qryFld.LinkType == Enum_LinkType.eLinkOptionalRt)
            {
                //动态链接，根据条件查找链接的模板
                sSpec = qryFld.OpCondSpecLinkRt;
                MatchCollection matches = Regex.Matches(sSpec, @"\[(\w+)\].\[(\w+)\]");
                for (int i = 0; i <= matches.Count - 1; i++)
                {
                    string sFldName = matches[i].Groups[2].Value;
                    cESQryFld condFld = flds.Item(sFldName);
                    bool isNumeric = condFld != null && condFld.BaseType == CESEnum_BaseType.esBaseTypeNum;
                    sSpec = sSpec.Replace(matches[i].Value, ToSpecLiteral(data[flds.Item(sFldName).FldId], isNumeric));
                }

                cRuleAgent agent = new cRuleAgent();
                agent.Connect(thisConn.m_stateForEsCore3, "", "");
                var rs = agent.ApplySimple(sSpec, 0, 1, "", "", "", "");
                if (rs.eof)
                {
                    m_err.SetError(Util.GetString(Rm, "R83162", "未能打开链接模板"));
                    return null;
                }
                sRtId = rs.get_fieldsText(0, null);
                fldLink = qryFld.FldLinks.FirstOrDefault(t => t.LinkRtId == sRtId);
            }
            else if (qryFld.LinkType == Enum_LinkType.eLinkToRt)
            {
                fldLink = qryFld.FldLinks[0];
                sRtId = fldLink.LinkRtId;
            }
            else if (qryFld.LinkType == Enum_LinkType.eLinkToURL)
            {
                fldLink = qryFld.FldLinks[0];
            }

            //链接参数
            string[] paras = fldLink.LinkPara.Split(',');
            int count = paras.Length;
            int lastIdx = -1;
            object[,] arrPara = new object[6, count];
            for (int i = 0; i <= count - 1; i++)
            {
                string[] parts = paras[i].Split(':');
                string[] nameAndId = parts[0].Split('=');
                int paraFldId = Convert.ToInt32(nameAndId[1]);
                cESQryFld paraFld = flds.ItemById(paraFldId);
                lastIdx++;
                arrPara[0, lastIdx] = nameAndId[0];
                arrPara[1, lastIdx] = paraFld.BaseType;
                arrPara[2, lastIdx] = data[paraFldId];
                arrPara[3, lastIdx] = 1;
                arrPara[4, lastIdx] = 0;
                if (parts.Length >= 2)
                {
                    arrPara[3, lastIdx] = int.Parse(parts[1]);
                    arrPara[4, lastIdx] = int.Parse(parts[2]);
                }
                else if (fldLink.LinkEditMode < CESEnum_linkOpenType.create)
                {
                    arrPara[3, lastIdx] = 1;
                    arrPara[4, lastIdx] = 0;
                }
                else if (fldLink.LinkEditMode == CESEnum_linkOpenType.editOrCreate)
                {
                    arrPara[3, lastIdx] = 1;
                    arrPara[4, lastIdx] = 1;
                }
                else
                {
                    arrPara[3, lastIdx] = 0;
                    arrPara[4, lastIdx] = 1;
                }
            }

            string sUrl = "";
            if (qryFld.LinkType == Enum_LinkType.eLinkToURL)
            {
                sUrl = fldLink.LinkToUrl;
                // "{fieldId}" placeholders are replaced by that field's value, so "path/{12}" with
                // data[12] "A7" becomes "path/A7".
                if (sUrl.Contains("{"))
                {
                    while (true)
                    {
                        int posStart = sUrl.IndexOf("{");
                        if (posStart == -1)
                            break;
                        int posEnd = sUrl.IndexOf("}");
                        string sKey = sUrl.Substring(posStart, posEnd - posStart + 1);
                        sKey = sKey.Substring(1, sKey.Length - 2);
                        object val = data[Convert.ToInt32(sKey)];
                        sUrl = sUrl.Substring(0, posStart) + val + sUrl.Substring(posEnd + 1);
                    }
                }

                string sQuery = "";
                for (int i = 0; i <= lastIdx; i++)
                {
                    if (arrPara[0, i] != null && !string.IsNullOrEmpty(arrPara[0, i].ToString()))
                    {
                        Pubfunc.f_appItemToList(arrPara[0, i] + "=" + HttpUtility.UrlEncode(Convert.ToString(arrPara[2, i])), ref sQuery, "&");
                    }
                }
                if (!string.IsNullOrEmpty(sQuery))
                {
                    if (sUrl.IndexOf('?') < 0)
                        sUrl = sUrl + "?";
                    sUrl = sUrl + sQuery;
                }
                if (!sUrl.StartsWith("http"))
                {
                    sUrl = "http://" + sUrl;
                }
            }
            else
            {
                int nState = 0;
                bool canEditInSign = false;
                string sLastWiId = "";
                bool pBlock = false;
                string sParam = "";
                cESM oESM = new cESM();
                string sRcId = "";
                oESM.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey);
                if (!oESM.GetLinkCaseRcId(ref sParam, ref arrPara, arrPara.GetLength(1) - 1, fldLink.LinkRtId, ref sRcId, ref pBlock, ref sLastWiId, ref nState, ref canEditInSign, (int)fldLink.LinkEditMode))
                {
                    m_err.SetError(Util.GetString(Rm, "R83162", "未能打开链接模板"));
                    return null;
                }

                // Show and edit modes need an existing case; without one the link cannot open.
                if (fldLink.LinkEditMode < CESEnum_linkOpenType.create && string.IsNullOrEmpty(sRcId))
                {
                    m_err.SetError(Util.GetString(Rm, "R83162", "未能打开链接模板"));
                    return null;
                }

                //判断权限
                bool isReadOnly = false;
                if (fldLink.LinkEditMode == CESEnum_linkOpenType.Show || fldLink.LinkEditMode == CESEnum_linkOpenType.editOrCreate)
                {
                    if (sRcId != "" && fldLink.CheckAuth && !oESM.GetTmpAcl_withUser(sRtId, thisConn.m_stateForEsCore3.loginInfo.userId, Enum_TmpAcl.eAciR))
                    {
                        m_err.SetError(Util.GetString(Rm, "R83163", "没有权限打开此链接"));
                        return null;
                    }
                }
                if (fldLink.LinkEditMode == CESEnum_linkOpenType.create || fldLink.LinkEditMode == CESEnum_linkOpenType.editOrCreate || fldLink.LinkEditMode == CESEnum_linkOpenType.editOrCreate)
                {
                    if (sRcId == "" && !oESM.GetTmpAcl_withUser(sRtId, thisConn.m_stateForEsCore3.loginInfo.userId, Enum_TmpAcl.eAciC))
                    {
                        m_err.SetError(Util.GetString(Rm, "R83163", "没有权限打开此链接"));
                        return null;
                    }
                }
                if (fldLink.LinkEditMode == CESEnum_linkOpenType.edit || fldLink.LinkEditMode == CESEnum_linkOpenType.editOrCreate)
                {
                    if (sRcId != "" && !oESM.GetTmpAcl_withUser(sRtId, thisConn.m_stateForEsCore3.loginInfo.userId, Enum_TmpAcl.eAciR))
                    {
                        if (fldLink.CheckAuth && !oESM.GetTmpAcl_withUser(sRtId, thisConn.m_stateForEsCore3.loginInfo.userId, Enum_TmpAcl.eAciR))
                        {
                            m_err.SetError(Util.GetString(Rm, "R83163", "没有权限打开此链接"));
                            return null;
                        }
                        isReadOnly = true;
                    }
                }
                // Locked cases and cases that can be edited while signing open read-only.
                if (pBlock || canEditInSign)
                {
                    isReadOnly = true;
                }

                // The "isLink" session flag marks that the next form is opened from a link.
                Session.Set("isLink", true);

                if (fldLink.LinkEditMode == CESEnum_linkOpenType.Show || fldLink.LinkEditMode == CESEnum_linkOpenType.editOrCreate || fldLink.LinkEditMode == CESEnum_linkOpenType.editOrCreate || fldLink.LinkEditMode == CESEnum_linkOpenType.edit)
                {
                    if (!string.IsNullOrEmpty(sRcId))
                    {
                        sUrl = string.Format("../form/showform?rtId={0}&rcId={1}", sRtId, sRcId);
                        if (pBlock)
                        {
                            sUrl = sUrl + "&lstWiId=" + sLastWiId;
                        }
                        if (isReadOnly)
                            sUrl = sUrl + "&op=0";
                        else
                            sUrl = sUrl + "&op=1";
                    }
                }
                if (fldLink.LinkEditMode == CESEnum_linkOpenType.create || fldLink.LinkEditMode == CESEnum_linkOpenType.editOrCreate || fldLink.LinkEditMode == CESEnum_linkOpenType.editOrCreate)
                {
                    if (string.IsNullOrEmpty(sRcId))
                    {
                        sUrl = string.Format("../form/newform?rtId={0}", sRtId);
                    }
                }

                if (!string.IsNullOrEmpty(sUrl))
                {
                    var hTrans = GetFldLinkTransPara(arrPara);
                    var hasTrans = hTrans.Count > 0;
                    if (hasTrans)
                    {
                        Session.Set(TransData, hTrans);
                        sUrl = sUrl + "&hasTransData=1";
                    }
                    var token = fldLink.CheckAuth ? null : GetLinkToken(sRcId);
                    if (token != null)
                    {
                        sUrl = sUrl + "&tk=" + token;
                    }
                }
            }

            var result = new ESWeb10.DataOpenLinkToMb();
            result.iLinkType = qryFld.LinkType;
            result.sUrl = sUrl;
            result.sRtId = sRtId;
            return result;
        }

        /// <summary>
        /// Builds a literal for a rule spec: a numeric field whose value parses under the invariant
        /// culture is written in invariant form ("1e3" becomes "1000"); anything else is
        /// single-quoted with quotes doubled, so ab'c becomes 'ab''c' and null becomes ''.
        /// </summary>
        internal static string ToSpecLiteral(string value, bool isNumeric)
        {
            if (value == null) value = "";
            decimal num;
            if (isNumeric && decimal.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, out num))
                return num.ToString(CultureInfo.InvariantCulture);
            return "'" + value.Replace("'", "''") + "'";
        }

        /// <summary>
        /// Collects the parameters flagged as transfer values (row 4 equal to 1) by name without
        /// regard to case; "Cust" and "cust" end up under one key with both values.
        /// </summary>
        internal Dictionary<string, ArrayList> GetFldLinkTransPara(object[,] arrPara)
        {
            var hTrans = new Dictionary<string, ArrayList>(StringComparer.OrdinalIgnoreCase);
            for (int i = 0; i < arrPara.GetLength(1); i++)
            {
                if ((int)arrPara[4, i] == 1)
                {
                    string sName = arrPara[0, i].ToString();
                    object val = arrPara[2, i];
                    if (hTrans.ContainsKey(sName))
                    {
                        hTrans[sName].Add(val);
                    }
                    else
                    {
                        ArrayList vals = new ArrayList();
                        vals.Add(val);
                        hTrans.Add(sName, vals);
                    }
                }
            }
            return hTrans;
        }

        /// <summary>
        /// Copies the linked file to local storage and returns a relative path in src; an empty
        /// name leaves src as it was.
        /// </summary>
        public void DownloadLinkFile(string linkno, ref string src)
        {
            cESM oESM = new cESM();
            oESM.Connect(thisConn.m_stateForEsCore3, "", "");
            var name = oESM.picToLocal(linkno, 2);
            if (string.IsNullOrEmpty(name))
                return;
            src = Util.MakeRelative(name);
        }

        /// <summary>
        /// Checks the book in and, when asked to remove it, also drops the form from the state
        /// manager, which needs stateBase to be non-null.
        /// </summary>
        public static void CheckInAtLeave(CESTypeConnState st, CaseBookInfo bookInfo, HttpSessionStateBase stateBase, bool removeBookFromSession = true)
        {
            WebBookRepo.CheckInBook(st, bookInfo, removeBookFromSession);
            if (removeBookFromSession && stateBase != null)
                StateManager.RemoveForm(bookInfo.kk, stateBase);
        }

        public EsWeb.Utility.ESWebCore.ESFormat GetESFormat()
        {
            return m_oBaseBook.moFormat;
        }

        /// <summary>
        /// Cell position parsed from "sh-r-c-fId", such as "1-5-3-12"; the pattern only accepts
        /// unsigned digits, and a text that does not match leaves all four values at 0.
        /// </summary>
        public class CellParam
        {
            public int r;
            public int c;
            public int sh;
            public int fId;

            public CellParam(string sh_r_c_fId)
            {
                Match m = Regex.Match(sh_r_c_fId, @"^(?<sh>\d+)-(?<r>\d+)-(?<c>\d+)-(?<fid>\d+)$");
                if (m.Success)
                {
                    sh = int.Parse(m.Result("${sh}"));
                    r = int.Parse(m.Result("${r}"));
                    c = int.Parse(m.Result("${c}"));
                    fId = int.Parse(m.Result("${fid}"));
                }
            }
        }
    }
}
