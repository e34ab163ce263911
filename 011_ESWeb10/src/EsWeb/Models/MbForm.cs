/*
 * Runs one user's mobile form session on top of an EsFuncBook that talks to the server-side
 * workbook. NewCase, OpenCase, DoWi or LoadSesData create innerBook and load the case into
 * session-held MbFormProp and MbFormData. Field values are then kept locally in MbFormTable
 * objects addressed by rtfId. Before each server request, _Params4GetBaseBook turns those local
 * values into a JSON cell list, and GetBaseBook writes it into the workbook. Results from
 * calculation, rules, scans and row edits are merged back into the local tables and into
 * MbFormData.JsonObj, which is cleared and rebuilt per response. Most failures are recorded with
 * SetErr and reported through a false, empty or "err" result, but the row, list and tree methods
 * throw instead.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Web;
using ESWeb10;
using EsWeb.Utility;
using EsWeb.Utility.ESWebCore;
using Newtonsoft.Json;

namespace EsWeb.Models
{
    /// <summary>
    /// 移动端表单对象
    /// </summary>
    public class MbForm : ESBaseObj
    {
        public override CLDBCommon.DBMSTypes DBMSType2 { get; set; }
        /// <summary>
        /// 存储封装了各种操作 用户表单 的对象。
        /// 每个用户打开一个表单实例。
        /// </summary>
        public EsFuncBook innerBook; 

        /// <summary>
        /// Connection state for the session. The constructors take it from the connection, and
        /// LoadSesData takes it from the connection saved in the session. WorkDir reads login info
        /// from it, and the watermark refresh uses it for the user lookup.
        /// </summary>
        private CESTypeConnState m_st;

        /// <summary>
        /// HTTP context passed to each new EsFuncBook and used by DownloadLinkFile to build
        /// application paths. It is null after LoadSesData until BindContext is called.
        /// </summary>
        private HttpContextBase ctx;

        /// <summary>
        /// Has no backing field of its own: reads and writes go through sesData, so the value lives
        /// in the session object and survives when a new MbForm is rebuilt from the same
        /// MbSessionData. The three properties that follow use the same pattern.
        /// </summary>
        private MbFormProp m_oMbFormProp
        {
            // Returns whatever object the session currently holds, so changes made through this
            // reference go straight into session state.
            get { return sesData.MbFormProp; }
            set
            {
                sesData.MbFormProp = value;
            }
        }
        /// <summary>
        /// Public read-only view. Callers can change the returned object's members but cannot
        /// replace it in the session.
        /// </summary>
        public MbFormProp MbFormProp
        {
            get { return m_oMbFormProp; }
        }
        private MbFormData m_oMbFormData
        {
            get { return sesData.MbFormData; }
            set
            {
                sesData.MbFormData = value;
            }
        }
        public MbFormData MbFormData
        {
            get { return m_oMbFormData; }
        }
        private MbScenario m_oMbScenario
        {
            get { return sesData.MbScenario; }
            set
            {
                sesData.MbScenario = value;
            }
        }

        public MbScenario MbScenarioObj
        {
            get { return m_oMbScenario; }
        }

        private MbFuncInfo m_oMbFunc
        {
            get { return sesData.MbFuncInfo; }
            set
            {
                sesData.MbFuncInfo = value;
            }
        }
        /// <summary>
        /// Unlike the other session-backed views, this one is settable from outside, and the value
        /// is written straight into sesData.
        /// </summary>
        public MbFuncInfo MbFuncInfo
        {
            get { return m_oMbFunc; }
            set { m_oMbFunc = value; }
        }


        /// <summary>
        /// 存储重复使用的工作目录？
        /// </summary>
        internal string WorkDir
        {
            // Comes from the login info in m_st, which is captured at construction or in
            // LoadSesData.
            get { return m_st.loginInfo.workDir; }
        }

        /// <summary>
        /// 获取封装内含的用户表单对象
        /// </summary>
        internal WebBookRepo WebBook
        {
            // Only meaningful after innerBook exists, that is after an open method or LoadSesData
            // has run.
            get { return innerBook.WebBook; }
        }

        /// <summary>
        /// 当用户打开表单的时候，在内存创建相关对象实例。
        /// </summary>
        /// <param name="sesData"></param>
        /// <param name="bk"></param>
        /// <returns></returns>
        public static MbForm LoadSesData(MbSessionData sesData, SessionCaseBook bk)
        {
            // Uses the private parameterless constructor, so no fresh MbFormProp is created and
            // the properties already stored in the session are kept as they are.
            MbForm form = new MbForm();
            form.sesData = sesData;
            // The connection state is taken from the connection saved in the session, not passed
            // in separately.
            form.m_st = sesData.thisConn.m_stateForEsCore3;
            // The book is created with a null HTTP context. BindContext later sets only this
            // form's ctx field, not the book's.
            form.innerBook = new EsFuncBook(sesData.thisConn, null);
            // Rebuilds the inner book from the table list saved in the session plus the given case
            // book, instead of calling MakeFuncBook again.
            form.innerBook.Init(form.sesData.MbTables, bk);
            return form;
        }

        /// <summary>
        /// Stored in sesData like the form data, so a form rebuilt by LoadSesData sees the same
        /// connection.
        /// </summary>
        private ConnInfo thisConn
        {
            get { return sesData.thisConn; }
            set { sesData.thisConn = value; }
        }

        /// <summary>
        /// Field initializers run before any constructor body, so the constructors' writes to
        /// m_oMbFormProp land in this fresh session object. LoadSesData replaces it with the
        /// caller's session data.
        /// </summary>
        public MbSessionData sesData = new MbSessionData();
        /// <summary>
        /// Filled by Save from the server's tasksInfo. It is only overwritten when a non-empty
        /// value comes back.
        /// </summary>
        private string m_sTasksInfo = ""; //用于提示消息，通过计算获得的各种消息通知。
        /// <summary>
        /// Filled by Save only when the book is not a link book and a non-empty prompt comes back.
        /// </summary>
        private string m_sPromptNextMsg = ""; //下一步提示消息，该消息是在定义工作时设置的，而非通过计算获得的。
        /// <summary>
        /// Set by Save under the same rules as the next-step prompt: non-link books and a non-empty
        /// server value.
        /// </summary>
        private string m_sOkDesc = "";
        /// <summary>
        /// Overwritten by Save whenever the server returns a non-empty updId.
        /// </summary>
        private string m_sUpdId = "";
        /// <summary>
        /// Only read and written through DftRtId. No method in this class changes it.
        /// </summary>
        private string m_sDftRtId = "";

        /// <summary>
        /// Called by LoadSesData, which fills sesData, m_st and innerBook itself.
        /// </summary>
        private MbForm()
        {
            
        }
        /// <summary>
        /// Starts a new MbFormProp holding just the template id. The case id, work item id and kk
        /// stay empty until one of the open methods succeeds.
        /// </summary>
        private MbForm(string rtId, CESTypeConnState st)
        {
            m_st = st;
            m_oMbFormProp = new MbFormProp();
            m_oMbFormProp.RtId = rtId;
        }
        /// <summary>
        /// Chains to the private constructor, which stores the new MbFormProp in the default
        /// sesData. _Bind then puts the connection into that same session object and records the
        /// context.
        /// </summary>
        public MbForm(string rtId, ConnInfo conn, HttpContextBase context):
            this(rtId, conn.m_stateForEsCore3)
        {
            _Bind(conn, context);
        }
        /// <summary>
        /// Order matters: the connection must be in sesData before any open method runs, because
        /// NewCase, OpenCase and DoWi build their EsFuncBook from thisConn.
        /// </summary>
        private void _Bind(ConnInfo conn, HttpContextBase context)
        {
            thisConn = conn;
            ctx = context;
        }


        /// <summary>
        /// 关联网页所在的HttpContext
        /// </summary>
        /// <param name="context"></param>
        public void BindContext(HttpContextBase context)
        {
            // Only this form's ctx changes. An innerBook created earlier keeps the context it was
            // built with.
            ctx = context;
        }

        /// <summary>
        /// 对于工作的前端显示部分，只有2个权限，可以删除，可以撤退，
        /// 具体根据哪个部分，例如哪一步，发起人是否可以添加人员，发起的文件是否有直达之类的来画面控制，
        /// 这些事情不是由服务器端控制，服务器端仅提供实际操作。
        /// </summary>
        public bool CanDelete { get; set; }
        /// <summary>
        /// Like CanDelete, this is a plain flag for the page. Nothing in this class reads it.
        /// </summary>
        public bool CanUndo { get; set; }
        /// <summary>
        /// 不要在服务器端搞一个静态变量记录wiId，搞成静态，会导致所有用户操作都是一个workItem----为何不能搞成静态：2018-11-9
        /// </summary>
        public string LstWiId { get; set; }

        /// <summary>
        /// 当前打开的表对象数组。
        /// 备注,原来是protected，在调试中找不到，按下面的修改。
        /// </summary>
        public Dictionary<string, MbFormTable> Tables
        {
            get { return m_oMbFormData.FormTables; }
        }

        /// <summary>
        /// 任务消息提示
        /// </summary>
        public string TasksInfo
        {
            get { return m_sTasksInfo; }
        }

        /// <summary>
        /// 下一步提示消息
        /// </summary>
        public string PromptNextMsg
        {
            get { return m_sPromptNextMsg; }
        }

        /// <summary>
        /// 保存成功后的提示信息
        /// </summary>
        public string OkDesc
        {
            get { return m_sOkDesc; }
        }

        /// <summary>
        /// //目前没有用，是本机站点的更新ID
        /// </summary>
        public string UpdId
        {
            get { return m_sUpdId; }
        }

        /// <summary>
        /// 当前表格默认模板ID
        /// </summary>
        public string DftRtId
        {
            get { return m_sDftRtId; }
            set { m_sDftRtId = value; }
        }

        public bool CanWatchWfProc { get; set; }
        public List<MbChart> Charts { get; set; }
        public bool PromptNextSilent { get; set; }
        public bool PromptNext { get; set; }

        /// <summary>
        /// 记录第一个输入数据不完整/内容非法的fId
        /// </summary>
        public int FirstNotNullFId { get; set; }

        /// <summary>
        /// 控制保存后是否弹出打印标准模板选择框
        /// </summary>
        public bool PromptPrint { get; set; }
        /// <summary>
        /// A plain value holder. The shown methods neither read nor set it.
        /// </summary>
        public string AttLimit { get; set; }

        /// <summary>
        /// Returns the rttId of the table that owns field rtfId. If the lookup throws, the error is
        /// recorded and 0 is returned.
        /// </summary>
        public int RttIdOf(int rtfId)
        {
            int i = 0;
            string tName = "";
            string fName = "";
            try
            {
                // The third out value is the table id; the table and field names are discarded.
                m_oMbFormData.GetTableAndFldNameByRtfId(rtfId, out tName, out fName, out i);
            }
            catch (Exception e)
            {
                this.SetErr(e);
            }
            return i;
        }

        /// <summary>
        /// 新建一个案卷
        /// </summary>
        /// <returns></returns>
        public bool NewCase(bool addRecent = true, bool hasTransData = false, string tk = "", string lastKK = "", cUserTmpAcl userTmpAcl = null, MbForm copyFm = null)
        {

            // Any exception thrown while creating the case is caught at the end, recorded with
            // SetErr, and turned into a false result.
            try
            {
                // Each open method replaces innerBook with a new instance, so whatever book the
                // form held before is dropped.
                innerBook = new EsFuncBook(thisConn, ctx);
                // The link-token check runs only when tk is given. The case id is empty because
                // the case does not exist yet.
                bool isOpenByLink = String.IsNullOrEmpty(tk) ? false : innerBook.IsOpenByLink("", tk);
                // Catches errors raised while constructing the book or checking the link, before
                // MakeFuncBook is attempted.
                if (innerBook.err().ErrNumber != 0)
                {
                    this.SetErr("MbForm.NewCase: " + innerBook.err().ErrDescription, innerBook.err().ErrNumber, CESEnum_ErrType.DBErr);
                    return false;
                } 

                string rcId = "";
                string wiId = "";

                bool bSafeErr = false;
                // MakeFuncBook fills the scenario, function info and table list in the session
                // through ref, and returns the new case and work item ids. With copyFm it runs in
                // "copy" mode and passes copyFm's WebBook as the source; otherwise it runs in
                // "newone" mode. bSafeErr stays local.
                DataRepCaseToMb data = innerBook.MakeFuncBook(ref sesData.MbScenario, ref sesData.MbFuncInfo, ref sesData.MbTables, 
                    ref rcId, ref wiId, ref bSafeErr, m_oMbFormProp.RtId, false, copyFm == null ? "newone" : "copy", addRecent, hasTransData,
                    null, lastKK, isOpenByLink, false, userTmpAcl, copyFm == null ? null : copyFm.WebBook);
                // A null result is how MakeFuncBook reports failure. Its message is taken from the
                // book's error state.
                if (data == null)
                {
                    this.SetErr("MbForm.NewCase: " + innerBook.err().ErrDescription, innerBook.err().ErrNumber, CESEnum_ErrType.DBErr);
                    return false;
                }

                // The ids are stored only after MakeFuncBook succeeds, so a failed call leaves the
                // previous values in MbFormProp.
                m_oMbFormProp.RcId = rcId;
                m_oMbFormProp.WiId = wiId;

                // Copies kk, title, rules, tables, dropdowns and form controls from the server
                // reply into the session. Every later GetBaseBook call depends on the kk set here.
                this._GetDataFromInnerObj(data);
                // IsNewForm is set to true only by NewCase. OpenCase and DoWi leave it untouched.
                m_oMbFormProp.IsNewForm = true;

                // Temporary saving is allowed only if the case book permits it and does not also
                // forbid it; see _CanSaveTempWi.
                m_oMbFormProp.CanSaveTempWi = _CanSaveTempWi(innerBook);

                return true;
            }
            catch(Exception e)
            {
                this.SetErr(e);
                return false;
            }
        }

        /// <summary>
        /// 打开一个案卷
        /// </summary>
        /// <param name="rcId"></param>
        /// <param name="bNfsErr"></param>
        /// <param name="readOnly"></param>
        /// <returns></returns>
        public bool OpenCase(string rcId, ref bool bNfsErr, bool readOnly = false, bool addRecent = true,
            string tk = "", bool ignoreNfsErr = false, bool noCheckAuth = false)
        {
            // Stored before the try block, so the read-only flag is recorded even when opening
            // fails.
            m_oMbFormProp.ReadOnly = readOnly;
            string wiId = "";
            try
            {
                innerBook = new EsFuncBook(thisConn, ctx);
                // With a token, the link check is made against the specific case being opened.
                bool isOpenByLink = String.IsNullOrEmpty(tk) ? false : innerBook.IsOpenByLink(rcId, tk);

                if (innerBook.err().ErrNumber != 0)
                {
                    this.SetErr("MbForm.OpenCase: " + innerBook.err().ErrDescription, innerBook.err().ErrNumber, CESEnum_ErrType.DBErr);
                    return false;
                }
                // Runs in "open" mode. bNfsErr goes back to the caller through ref, and
                // ignoreNfsErr and noCheckAuth are forwarded. rcId is passed by ref too, so it may
                // come back changed.
                DataRepCaseToMb data = innerBook.MakeFuncBook(ref sesData.MbScenario, ref sesData.MbFuncInfo, ref sesData.MbTables,
                    ref rcId, ref wiId, ref bNfsErr, m_oMbFormProp.RtId, 
                    readOnly, "open", addRecent, false,
                    null, "", isOpenByLink, ignoreNfsErr, null, null, noCheckAuth);
                if (data == null)
                {
                    this.SetErr("MbForm.OpenCase: " + innerBook.err().ErrDescription, innerBook.err().ErrNumber, CESEnum_ErrType.DBErr);
                    return false;
                }
                // RcId is assigned after loading, from the possibly updated rcId that MakeFuncBook
                // returned.
                this._GetDataFromInnerObj(data, false);
                m_oMbFormProp.RcId = rcId;

                m_oMbFormProp.CanSaveTempWi = _CanSaveTempWi(innerBook);

                return true;
            }
            catch (Exception e)
            {
                this.SetErr(e);
                return false;
            }
        }


        /// <summary>
        /// 办理/编辑工作事项
        /// </summary>
        /// <param name="wiId"></param>
        /// <param name="rcId"></param>
        /// <param name="redo"></param>
        /// <param name="view"></param>
        /// <returns></returns>
        public bool DoWi(string wiId, string rcId = "", bool redo=false, bool view=false)
        {
            // Viewing forces the session's ReadOnly flag on before anything is loaded. When view
            // is false, the flag keeps its previous value.
            if (view)
            {
                MbFormProp.ReadOnly = true;
            }
            try
            {
                innerBook = new EsFuncBook(thisConn, ctx);
                if (innerBook.err().ErrNumber != 0)
                {
                    this.SetErr("MbForm.DoWi: " + innerBook.err().ErrDescription, innerBook.err().ErrNumber, CESEnum_ErrType.DBErr);
                    return false;
                }
                string state;

                // Picks the mode: view wins over redo. For example, redo=true and view=true gives
                // "view", redo=true alone gives "redo", and neither gives "dowi".
                if (!view) state = !redo ? "dowi" : "redo";
                else state = "view";

                bool bNfsErr = false;
                // Unlike OpenCase, the not-found flag stays local here, and addRecent is always
                // true.
                DataRepCaseToMb data = innerBook.MakeFuncBook(ref sesData.MbScenario, ref sesData.MbFuncInfo, ref sesData.MbTables, 
                    ref rcId, ref wiId, ref bNfsErr, m_oMbFormProp.RtId, 
                    view, state, true, false);
                if (data == null)
                {
                    this.SetErr("MbForm.DoWi: " + innerBook.err().ErrDescription, innerBook.err().ErrNumber, CESEnum_ErrType.DBErr);
                    return false;
                }
                this._GetDataFromInnerObj(data, false);
                m_oMbFormProp.RcId = rcId;
                m_oMbFormProp.WiId = wiId;
                m_oMbFormProp.CanSaveTempWi = _CanSaveTempWi(innerBook);
                // Records whether the work item itself is read-only, as reported by the case book
                // that was just loaded.
                m_oMbFormProp.ReadOnlyTask = innerBook.GetCaseBook().bWiIsReadOnly;

                return true;
            } 
            catch (Exception e)
            {
                this.SetErr(e);
                return false;
            }
        }


        /// <summary>The table of the field keyed "rttId.rtfId", as the form's items are.</summary>
        public string GetRtfTableOfKey(string key)
        {
            // The key has the form "rttId.rtfId". For example, "3.17" yields table id 3, whose
            // table name is returned. A key whose first part is not a number throws
            // FormatException.
            return MbFormData.GetTableNameByRttId(int.Parse(key.Split('.')[0]));
        }

        /// <summary>
        /// 保存工作箱
        /// </summary>
        /// <returns></returns>
        public bool SaveTempWi(string locationInfos = "")
        {
            //现在所有的表，包括当前主表和后来发现的从表都全部保存到Tables里，通过rtId
            try
            {
                // With no arguments, every table and every record is serialized, so the workbook
                // gets all local edits before the temporary save.
                string sParams = _Params4GetBaseBook();
                WebBookRepo baseBookRepo = innerBook.GetBaseBook(m_oMbFormProp.kk, sParams);
                // A false result from the book is returned as is. Its error stays in innerBook and
                // is not copied into this form.
                if (!innerBook.SaveTempWi(baseBookRepo, locationInfos)) return false;
            }
            catch (Exception e)
            {
                this.SetErr(e);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Returns true only when CanSaveTempWi is set and NoTempSave is not set on the current
        /// case book.
        /// </summary>
        private bool _CanSaveTempWi(EsFuncBook innerBook)
        {
            CaseBookInfo cbInfo = innerBook.GetCaseBook();
            if (!cbInfo.CanSaveTempWi) return false;
            return !cbInfo.NoTempSave;
        }


        /// <summary>
        /// 保存案卷
        /// </summary>
        /// <returns></returns>
        public bool Save(string selectedUsers = "", string locationInfos = "", HttpSessionStateBase stateBase = null)
        {
            //现在所有的表，包括当前主表和后来发现的从表都全部保存到Tables里，通过rtId
            try
            {
                // Syncs every local value into the workbook first, because both the template check
                // and SaveCase read from baseBookRepo.
                string sParams = _Params4GetBaseBook();
                WebBookRepo baseBookRepo = innerBook.GetBaseBook(m_oMbFormProp.kk, sParams);
                //在此处加入全模板数据校验
                //需要进行的操作：
                //遍历baseBookRepo中的每个单元格，获取校验错误信息，如果校验不通过，弹出报错提示。
                cTmpRepo tmpRepo = new cTmpRepo();
                // A separate template repository is connected only to read the template's
                // CheckValid flag from the local database.
                tmpRepo.Connect(thisConn.m_stateForEsCore3, "", "");
                cTmp tmp = tmpRepo.GetOne_Local(m_oMbFormProp.RtId, thisConn.localDBKey);
                if (tmp.Prop.CheckValid)
                {
                    Dictionary<string, Dictionary<string, object>> dic = new Dictionary<string, Dictionary<string, object>>();
                    // Fills dic with one entry per checked cell. Each entry may carry re (the
                    // result), se, as, and em (the message).
                    baseBookRepo.AppDataValidation(ref dic);
                    if (dic.Count != 0)
                    {
                        foreach (string key in dic.Keys)
                        {
                            Dictionary<string, object> oDic = dic[key];
                            // An entry blocks saving only when re is false, se is true and as is
                            // not "3". The first such entry ends the save with its message, and
                            // any later entries are not looked at.
                            if (oDic != null && oDic.ContainsKey("re") && !(bool)oDic["re"] && oDic.ContainsKey("se") && (bool)oDic["se"] && oDic.ContainsKey("as") && oDic["as"].ToString() != "3")
                            {
                                // An empty message is replaced with the localized R278 text so the
                                // user never sees a blank error.
                                if (oDic.ContainsKey("em") && oDic["em"].ToString() == "")
                                {
                                    oDic["em"] = Util.GetString(res.ResourceManager, "R278", "输入值非法。\n\n其他用户已经限定了可以输入该单元格的数值。");
                                }
                                this.SetErr(oDic["em"].ToString(), -1, CESEnum_ErrType.DBErr);
                                return false;
                            }
                        }
                    }
                }

                
                // A null result means a hard failure. A non-null result with errDesc set means the
                // case failed the server's save checks.
                DataSaveCaseToMb data = innerBook.SaveCase(baseBookRepo, selectedUsers, locationInfos, false, stateBase);
                if (data == null)
                {
                    this.SetErr("MbForm.Save: " + innerBook.err().ErrDescription, innerBook.err().ErrNumber, CESEnum_ErrType.DBErr);
                    return false;
                }
                //保存案卷校验
                if (!String.IsNullOrEmpty(data.errDesc))
                {
                    //如果返回的错误信息不为空，返回保存的错误信息，停止保存
                    //获取第一个不为空的字段
                    FirstNotNullFId = 0;
                    // Looks for the first errSpec entry that names a field, so the page can move
                    // focus to it.
                    foreach (var val in data.errSpec)
                    {
                        Dictionary<string, object> oHashTable = (Dictionary<string, object>)val;
                        if (oHashTable.ContainsKey("fId"))
                        {
                            // Stored as an int. A field id of 0 cannot be told apart from "no
                            // field found" in the check below.
                            FirstNotNullFId = Int32.Parse(oHashTable["fId"].ToString());
                            break;
                        }
                    }
                    // When no field was named, the error is assumed to be table-level, and the
                    // first entry marked "trequired" supplies the table.
                    if (FirstNotNullFId == 0)
                    {
                        //找出第一个最小行要求不为零的表格，拼出一下报错信息。
                        foreach (var val in data.errSpec)
                        {
                            Dictionary<string, object> oHashTable = (Dictionary<string, object>)val;
                            if(oHashTable.ContainsKey("trequired"))
                            {
                                // The table is found by comparing ids as strings. If tId is
                                // missing or matches no table, the name is empty and the message
                                // starts with a space. For example, tId "5" on a table named Items
                                // gives "Items " followed by the R280 text.
                                string nameT = oHashTable.ContainsKey("tId") ? baseBookRepo.EsTables.Where(m => { 
                                    int id = m.Id; 
                                    return id.ToString() == oHashTable["tId"].ToString();
                                }).Select(m => m.Name).FirstOrDefault():"";
                                data.errDesc = nameT + " " + Util.GetString(res.ResourceManager, "R280", "至少需要填一行");
                                break;
                            }
                        }
                        
                    }



                    // Validation failures are reported with number -1, whatever number the server
                    // used.
                    this.SetErr(data.errDesc, -1, CESEnum_ErrType.DBErr);
                    return false; //此函数结束操作
                }

                //保存成功以后，获取消息并设置如下几个变量
                if (!String.IsNullOrEmpty(data.tasksInfo)) m_sTasksInfo = data.tasksInfo;
                // Link books skip the next-step prompt and the success message. Task info and the
                // update id are still taken.
                if (!baseBookRepo.GetBookProp.IsLink)
                {
                    if (!String.IsNullOrEmpty(data.promptMsg)) m_sPromptNextMsg = data.promptMsg;
                    if (!String.IsNullOrEmpty(data.okDesc)) m_sOkDesc = data.okDesc;
                }
                if (!String.IsNullOrEmpty(data.updId)) m_sUpdId = data.updId;
                // These three flags are copied from the book's properties on every successful
                // save, so they reflect the latest saved state.
                PromptNextSilent = baseBookRepo.GetBookProp.PromptNextSilent;
                PromptNext = baseBookRepo.GetBookProp.PromptNext;
                PromptPrint = baseBookRepo.GetBookProp.PromptPrint;

                return true;

            }  catch (Exception e)
            {
                this.SetErr(e);
                return false;
            }
        }


        /// <summary>
        /// 删除案卷
        /// </summary>
        /// <returns></returns>
        public bool Delete(string rcId)
        {
            // Calls the static EsWebCore.DeleteCase with the current template id. It does not use
            // innerBook, so it works without an opened form as long as the connection and
            // MbFormProp are set.
            string attLimit = "";
            int errNumber = 0;
            string errDesc = "";
            if (!EsWebCore.DeleteCase(thisConn, rcId, m_oMbFormProp.RtId, null,
                ref attLimit, ref errNumber, ref errDesc))
            {
                this.SetErr(errDesc, errNumber, CESEnum_ErrType.DBErr);
                return false;
            }
            return true;
        }

        /// <summary>
        /// 工作事项退回
        /// </summary>
        /// <returns></returns>
        public bool Undo(string wiId, string rcId)
        {
            int errNumber = 0;
            string errDesc = "";
            // Also bypasses innerBook and works from the connection and the given ids. A failure
            // copies the returned code and message into this form.
            if (!EsWebCore.Undo(thisConn, wiId, ref errNumber, ref errDesc, rcId))
            {
                this.SetErr(errDesc, errNumber, CESEnum_ErrType.DBErr);
                return false;
            }
            return true;
        }

        /// <summary>
        /// 执行前端指定的规则ID执行对应一条规则
        /// </summary>
        /// <param name="ruleIds">要执行的规则列表，只有规则id字符串序列（规则id半角逗号分隔）。</param>
        /// <param name="rttId">发生触发规则的表id。</param>
        /// <param name="rowIndex">表格中被操作的行号。</param>
        /// <returns></returns>
        public string ExecRules(string ruleIds, int rttId, int rowIndex=0)
        {
            try
            {
                // Only the triggering table's record at rowIndex, plus all single-record tables,
                // are serialized. This keeps the request small while still giving the rules their
                // context.
                string sParams = this._Params4GetBaseBook(rttId, rowIndex);
                WebBookRepo baseBookRepo = innerBook.GetBaseBook(m_oMbFormProp.kk, sParams);
                //执行指定的规则ID
                DataRequestCalToMb data = innerBook.RequestCal(baseBookRepo, 0, "0_1_1", ruleIds);

                // A book error is recorded, but the calculated data is still turned into the
                // response below.
                if (innerBook.err().ErrNumber != 0)
                {
                    this.SetErr("MbForm.ExecRules: " + innerBook.err().ErrDescription, innerBook.err().ErrNumber, CESEnum_ErrType.DBErr);
                }

                return this._GetDataAfterRequestCal(data);
            }
            catch (Exception e)
            {
                // Here the exception becomes an error JSON of -1 and its message without being
                // recorded via SetErr, unlike the scan handlers below.
                return JsonConvert.SerializeObject(new MoAjaxResult_Err<int, string>(-1, e.Message));
            }
        }

        /// <summary>
        /// 处理二维码扫描结果
        /// </summary>
        /// <param name="v">二维码读取值</param>
        /// <param name="rtfId">二维码绑定模板字段ID</param>
        /// <param name="i">操作的最新表格行号</param>
        /// <returns></returns>
        public string InterpretQRCode(string v, int rtfId, int i = 0)
        {
            try
            {
                // Barcode handling has no photo field, so a throwaway variable satisfies the ref
                // parameter.
                int photo = 0;
                return SetValueForBindFldStd(ImgOpType.Barcode, v, rtfId, ref photo, i);
            }
            catch (Exception e)
            {
                this.SetErr(e);
                StateManager.log.log(this.ErrInfo.ToString());
                return JsonConvert.SerializeObject(new MoAjaxResult_Err<int, string>(-1, e.Message));
            }
        }
        /// <summary>
        /// 处理身份证读卡器里返回的身份信息
        /// </summary>
        /// <param name="v">身份证读卡器返回的身份信息字符串</param>
        /// <param name="rtfId">身份证绑定模板字段ID</param>
        /// <param name="iPhotoRtfId">照片字段绑定的模板字段ID</param>
        /// <param name="rowIndex">操作的最新表格行号</param>
        /// <returns></returns>
        public string SetIdCardInfo(string v, int rtfId, ref int iPhotoRtfId, int rowIndex = 0)
        {
            try
            {
                string rtn = "";
                // For an ID card, the book may report a photo field through the ref parameter,
                // which is passed back to the caller.
                rtn = this.SetValueForBindFldStd(ImgOpType.IdCard, v, rtfId, ref iPhotoRtfId, rowIndex);
                return rtn;
            }
            catch (Exception e)
            {
                this.SetErr(e);
                StateManager.log.log(this.ErrInfo.ToString());
                return JsonConvert.SerializeObject(new MoAjaxResult_Err<int, string>(-1, e.Message));
            }
        }
        // 设置OCR结果
        public string SetOcrInfo(string v, int rtfId, int rowIndex = 0, OCRInfo ocrInfo=null)
        {
            try
            {
                string rtn = "";
                int photo = 0;
                // VAT invoice mode. The extra OCR details are forwarded as given, even when null.
                rtn = this.SetValueForBindFldStd(ImgOpType.VatInvoice, v, rtfId, ref photo, rowIndex, ocrInfo);
                return rtn;
            }
            catch (Exception e)
            {
                this.SetErr(e);
                StateManager.log.log(this.ErrInfo.ToString());
                return JsonConvert.SerializeObject(new MoAjaxResult_Err<int, string>(-1, e.Message));
            }
        }

        /// <summary>
        /// 把扫描/读卡/识别得到的值写入绑定字段，并返回计算后的页面数据
        /// </summary>
        private string SetValueForBindFldStd(ImgOpType opType, string v, int rtfId, ref int photoRtfId, int i = 0, OCRInfo ocrInfo = null)
        {
            string tName = "";
            string fName = "";
            int rttId = 0;
            // Resolves which local table owns the field, so only that table's record i and the
            // single-record tables are synced.
            m_oMbFormData.GetTableAndFldNameByRtfId(rtfId, out tName, out fName, out rttId);
            string sParams = _Params4GetBaseBook(m_oMbFormData.FormTables[tName].RttId, i);
            WebBookRepo baseBookRepo = innerBook.GetBaseBook(m_oMbFormProp.kk, sParams);

            string activeId = "";
            int auto = 0;
            // activeId has the form "sh_r_c". Underscores become dashes, a "|" goes in front and
            // the field id is appended. For example, sheet 1, row 5, column 3 and rtfId 42 give
            // "|1-5-3-42".
            _GetFldProp(rtfId, i, out activeId, out auto);
            string fldSpec = "|" + activeId.Replace('_', '-') + "-" + rtfId.ToString();

            DataRequestCalToMb data;
            switch (opType)
            {
                case ImgOpType.Barcode:
                    data = innerBook.SplitBarcodeText(baseBookRepo, fldSpec, v);
                    break;
                case ImgOpType.IdCard:
                    data = innerBook.SetIdCardInfo(baseBookRepo, fldSpec, v, ref photoRtfId);
                    break;
                case ImgOpType.VatInvoice:
                    data = innerBook.SetOcrInfo(baseBookRepo, fldSpec, v, ocrInfo);
                    break;
                default:
                    // An unknown operation produces an empty result, so the response carries only
                    // "err": 0.
                    data = new DataRequestCalToMb();
                    break;
            }
            // Errors are logged and recorded, but the page still gets whatever data the book
            // returned.
            if (innerBook.err().ErrNumber != 0)
            {
                this.SetErr("MbForm.SetValueForBindFldStd: " + innerBook.err().ErrDescription, innerBook.err().ErrNumber, CESEnum_ErrType.DBErr);
                StateManager.log.log(this.ErrInfo.ToString());
            }
            return _GetDataAfterRequestCal(data);
        }

        /// <summary>
        /// 绑定字段值变化（含定位信息）后重新计算
        /// </summary>
        public Dictionary<string, object> BindChanged(int rtfId, int i = 0, double latitude = 0d, double longitude = 0d, string v = "")
        {
            try
            {
                // The new value is written locally first so that the sync below sends it to the
                // workbook.
                SetFldValue(v, rtfId, i);
                string activeId = "";
                int auto = 0;
                _GetFldProp(rtfId, i, out activeId, out auto);

                string tName = "";
                string fName = "";
                int rttId = 0;
                m_oMbFormData.GetTableAndFldNameByRtfId(rtfId, out tName, out fName, out rttId);
                string sParams = _Params4GetBaseBook(m_oMbFormData.FormTables[tName].RttId, i);
                WebBookRepo baseBookRepo = innerBook.GetBaseBook(m_oMbFormProp.kk, sParams);

                // The bind change is computed with the given coordinates. When none are passed,
                // they default to 0.
                DataRequestCalToMb data = innerBook.BindChange(baseBookRepo, activeId, latitude, longitude);
                // With no data returned, the book's ArrVResult is wrapped so that changed values
                // still reach the page.
                if (data == null)
                {
                    data = new DataRequestCalToMb();
                    data.resArrV = innerBook.ArrVResult;
                }
                _GetDataAfterRequestCal(data);
                // Returns the JsonObj dictionary that _GetDataAfterRequestCal just built, instead
                // of its serialized string.
                return MbFormData.JsonObj;
            }
            catch (Exception e)
            {
                this.SetErr(e);
                // On failure the caller gets a small dictionary with err -1 and the exception
                // message, matching the shape of normal responses.
                Dictionary<string, object> rtn = new Dictionary<string, object>();
                rtn.Add("err", -1);
                rtn.Add("msg", e.Message);
                return rtn;
            }
        }

        /// <summary>
        /// 字段值变化后，请求服务器计算
        /// </summary>
        public string FldChanged(string v, int rtfId, int i = 0, bool coerce = false, bool dataValidation = false)
        {
            // An unchanged value with coerce off returns an empty string, meaning nothing was sent
            // to the server.
            string oldV = FldValue(rtfId, i);
            if (oldV == v && !coerce) return "";

            // Set before syncing, so the workbook calculates with the new value. This write
            // happens outside the try block.
            SetFldValue(v, rtfId, i);
            string tName = "";
            string fName = "";
            int rttId = 0;
            m_oMbFormData.GetTableAndFldNameByRtfId(rtfId, out tName, out fName, out rttId);
            try
            {
                string sParams = _Params4GetBaseBook(m_oMbFormData.FormTables[tName].RttId, i);
                WebBookRepo baseBookRepo = innerBook.GetBaseBook(m_oMbFormProp.kk, sParams);
                string activeId = "";
                int auto = 0;
                _GetFldProp(rtfId, i, out activeId, out auto);
                // Validation-only requests replace the field's trigger with 16 and return just the
                // validation result.
                if (dataValidation) auto = 16;

                // auto carries the field's trigger flags from its UI properties. These flags tell
                // the server what kind of recalculation to run for the active cell.
                DataRequestCalToMb data = innerBook.RequestCal(baseBookRepo, auto, activeId, "");
                if (innerBook.err().ErrNumber != 0)
                {
                    this.SetErr("MbForm.FldChanged: " + innerBook.err().ErrDescription, innerBook.err().ErrNumber, CESEnum_ErrType.DBErr);
                }
                if (dataValidation) return _GetDvResultFromESWebCore(data);

                //重新统计有内容的行数
                foreach (ESWeb10.DataTable t in data.tables)
                {
                    if (t.style == 4) continue;
                    XlTable xlT = baseBookRepo.xlTables.GetByName(XlTable.MakeLocalName(t.id));
                    if (xlT.MaxRn == t.rows.Count) continue;

                    int n = 0;
                    foreach (ESWeb10.DataTable.DataRow row in t.rows)
                    {
                        foreach (ESWeb10.DataTable.DataRow.DataCell cell in row.cells)
                        {
                            if (!String.IsNullOrWhiteSpace(cell.v))
                            {
                                n++;
                                break;
                            }
                        }
                    }
                    t.maxRn = n;
                }
                // Bit 256 of the trigger asks for the watermark to be rebuilt. For example, auto
                // 272 (256 + 16) sets it, while 16 alone does not.
                return _GetDataAfterRequestCal(data, (auto & 256) == 256);
            }
            catch (Exception e)
            {
                this.SetErr(e);
                return JsonConvert.SerializeObject(new MoAjaxResult_Err<int, string>(-1, e.Message));
            }
        }

        /// <summary>
        /// Reads only the local copy; no server call is made. The field id picks the table and
        /// field, and i picks the record.
        /// </summary>
        public string FldValue(int rtfId, int i = 0)
        {
            string tName = "";
            string fName = "";
            int rttId = 0;
            m_oMbFormData.GetTableAndFldNameByRtfId(rtfId, out tName, out fName, out rttId);
            return m_oMbFormData.FormTables[tName].FldValue(fName, i);
        }

        /// <summary>
        /// 删除明细行
        /// </summary>
        public object RemoveRow(int rttId, int i, int crossTabInput = -1)
        {
            // The whole form is synced before the delete, so the server deletes from a workbook
            // that matches what the user sees.
            string sParams = _Params4GetBaseBook();
            WebBookRepo baseBookRepo = innerBook.GetBaseBook(m_oMbFormProp.kk, sParams);
            DataDelRowToMb data = innerBook.DeleteRow(baseBookRepo, rttId, i, crossTabInput);
            if (innerBook.err().ErrNumber != 0)
            {
                this.SetErr("MbForm.RemoveRow: " + innerBook.err().ErrDescription, innerBook.err().ErrNumber, CESEnum_ErrType.DBErr);
                // Row removal reports book errors by throwing, with the recorded error text,
                // instead of returning an error object.
                throw new Exception(this.ErrInfo.ToString());
            }

            string tName = m_oMbFormData.GetTableNameByRttId(rttId);
            IESFormTable dt = m_oMbFormData.FormTables[tName];
            // The local copy is trimmed to match the server's delete. Cross tables remove a group
            // of records, and every other layout removes one.
            if (dt.LayoutStyle == 4)
            {
                if (crossTabInput == 2)
                {
                    int pos = i;
                    // Removes records i, i+step, i+2·step, and so on, one in each of CountRn
                    // groups. Each removal shifts the later records down by one, hence the step-1.
                    // For example, RecordNum 12 and CountRn 3 give step 4, and i=1 removes at 1, 4
                    // and 7, which are the original records 1, 5 and 9.
                    int step = dt.RecordNum / dt.CountRn;
                    for (int k = 0; k < dt.CountRn; k++)
                    {
                        if (k > 0) pos += step - 1;
                        dt.RemoveRow(pos, 1);
                    }
                }
                else
                {
                    // In the other cross input mode, CountCn consecutive records starting at i are
                    // removed.
                    dt.RemoveRow(i, dt.CountCn);
                }
            }
            else
            {
                dt.RemoveRow(i, 1);
            }
            // Only the value changes in the reply's resArrV are sent back; positions beyond the
            // shortened table are skipped there.
            return _DealRtnDataFromESWebCore_DelRow(data);
        }

        /// <summary>
        /// 添加空行
        /// </summary>
        public Dictionary<string, object> AddEmptyRow(int rttId, int crossTabInput = -1, int num = 1, int row = -1)
        {
            try
            {
                string sParams = _Params4GetBaseBook();
                WebBookRepo baseBookRepo = innerBook.GetBaseBook(m_oMbFormProp.kk, sParams);
                // If the requested row already exists in a non-cross workbook table (RecNum
                // greater than row), that row's data is returned and nothing is added.
                if (row != -1)
                {
                    XlTable xlT = innerBook.WebBook.xlTables.ItemById(rttId);
                    if (xlT.RecNum > row && !xlT.IsCross)
                    {
                        return _DealRtnData_GetRow(rttId, row);
                    }
                }
                // num rows are added on the server; the local tables are extended when the reply
                // is merged.
                DataAddRowToMb data = innerBook.AddRow(baseBookRepo, rttId, crossTabInput, num);
                if (innerBook.err().ErrNumber != 0)
                {
                    this.SetErr("MbForm.AddEmptyRow: " + innerBook.err().ErrDescription, innerBook.err().ErrNumber, CESEnum_ErrType.DBErr);
                    throw new Exception(this.ErrInfo.ToString());
                }
                return _DealRtnDataFormESWebCore_AddRow(data, rttId, crossTabInput);
            }
            catch (Exception e)
            {
                // Rethrows only the message, so the original exception type and stack are not
                // passed on.
                throw new Exception(e.Message);
            }
        }

        public Dictionary<string, string> AcceptDetEntry(int rttId, int rowIndex, Dictionary<string, string> imgs)
        {
            try
            {
                // Only syncs the given record of the table, plus the single-record tables, into
                // the workbook. The image map is returned unchanged.
                string sParams = _Params4GetBaseBook(rttId, rowIndex);
                innerBook.GetBaseBook(m_oMbFormProp.kk, sParams);
                return imgs;
            }
            catch (ESProgException e)
            {
                throw new Exception(e.ToString());
            }
            catch (Exception e)
            {
                throw new Exception(e.Message);
            }
        }

        /// <summary>
        /// Local write only. src records where the value came from, such as the virtual path of an
        /// uploaded file, and defaults to empty.
        /// </summary>
        public void SetFldValue(string v, int rtfId, int i = 0, string src = "")
        {
            string tName = "";
            string fName = "";
            int rttId = 0;
            m_oMbFormData.GetTableAndFldNameByRtfId(rtfId, out tName, out fName, out rttId);
            m_oMbFormData.FormTables[tName].SetFldValue(v, fName, i, src);
        }

        /// <summary>
        /// Any lookup failure, such as an unknown field, yields an empty string instead of an
        /// exception.
        /// </summary>
        public string GetFldSource(int rtfId, int i = 0)
        {
            string tName = "";
            string fName = "";
            int rttId = 0;
            try
            {
                m_oMbFormData.GetTableAndFldNameByRtfId(rtfId, out tName, out fName, out rttId);
                return m_oMbFormData.FormTables[tName].FldSource(rtfId, i);
            }
            catch (Exception)
            {
                return String.Empty;
            }
        }

        /// <summary>
        /// 关闭表单
        /// </summary>
        public bool Close(HttpSessionStateBase stateBase)
        {
            try
            {
                // Uses the static check-in with the current case book and session. It needs
                // innerBook, so it is only meaningful after an open method or LoadSesData.
                EsFuncBook.CheckInAtLeave(thisConn.m_stateForEsCore3, innerBook.GetCaseBook(), stateBase, true);
                return true;
            }
            catch (Exception e)
            {
                this.SetErr(e);
                return false;
            }
        }

        /// <summary>
        /// 交叉表中，根据明细记录的表头值计算该记录在数据区中的位置
        /// </summary>
        private int GetPosByDtRow(int i, IESFormTable dt, WebBookRepo baseBk)
        {
            // Collects the header values of record i, keyed by field id, for every field whose
            // HeadMark is not 0.
            Dictionary<int, string> heads = new Dictionary<int, string>();
            foreach (RtFld fld in dt.Flds())
            {
                if (fld.HeadMark != 0) heads.Add(fld.RtfId, dt.FldValue(fld.FldName, i));
            }

            int row = -1;
            int col = -1;

            XlTable colHeadT = baseBk.xlTables.Tables.Where(t => t.TabId == dt.RttId && t.Style == CESEnum_TabStyle.cross).FirstOrDefault();
            var cells = baseBk.m_oXlBookData.cells[colHeadT.SheetId - 1];
            // Scans each column of the header range and picks the first column whose header cells
            // all equal the record's header values.
            for (int c = colHeadT.Rng.c1; c <= colHeadT.Rng.c2; c++)
            {
                bool match = true;
                foreach (XlField fld in colHeadT.Flds)
                {
                    match = Util.GetCell(cells, fld.Rng.r1, c).v == heads[fld.fldId];
                    if (!match) break;
                }
                if (match)
                {
                    col = c;
                    break;
                }
            }

            XlTable rowHeadT = baseBk.xlTables.Tables.Where(t => t.TabId == dt.RttId && t.Style == CESEnum_TabStyle.cross).FirstOrDefault();
            cells = baseBk.m_oXlBookData.cells[rowHeadT.SheetId - 1];
            // Same search down the rows, matching the header cell in each field's first column.
            for (int r = rowHeadT.Rng.r1; r <= rowHeadT.Rng.r2; r++)
            {
                bool match = true;
                foreach (XlField fld in rowHeadT.Flds)
                {
                    match = Util.GetCell(cells, r, fld.Rng.c1).v == heads[fld.fldId];
                    if (!match) break;
                }
                if (match)
                {
                    row = r;
                    break;
                }
            }

            // The position is counted row by row inside the first field's range. A side that was
            // not found counts as that range's first row or column. For example, range rows from
            // 10 and columns 3..6 (width 4), with a match at row 12 and column 5, gives 2×4+2 =
            // 10.
            if (row != -1 || col != -1)
            {
                XlRng rng = baseBk.xlTables.Tables.Where(t => t.TabId == dt.RttId && t.Style == CESEnum_TabStyle.cross).FirstOrDefault().Flds[0].Rng;
                if (row == -1) row = rng.r1;
                if (col == -1) col = rng.c1;
                return (row - rng.r1) * (rng.c2 - rng.c1 + 1) + col - rng.c1;
            }
            // With no match on either side, the record index is used as is.
            return i;
        }

        /// <summary>
        /// 获取下拉列表数据
        /// </summary>
        public object GetList(int listId, int rtfId, int i = 0, int pageNo = 1, string search = "", string treeName = "", string imgflds = null, bool first = false, List<string> picNos = null, List<MbListFilter> filters = null)
        {
            try
            {
                string tName;
                string fName;
                int rttId;
                m_oMbFormData.GetTableAndFldNameByRtfId(rtfId, out tName, out fName, out rttId);
                string sParams = _Params4GetBaseBook(rttId, i);
                WebBookRepo baseBookRepo = innerBook.GetBaseBook(m_oMbFormProp.kk, sParams);

                XlField xlFld = baseBookRepo.xlTables.GetFld(rtfId);
                // For data cells of a cross table (headMark 0), the record index is replaced by
                // the cell's position in the data area, because that is what the server's fldSpec
                // expects.
                if (xlFld != null && xlFld.Parent.IsCross && xlFld.headMark == 0)
                {
                    IESFormTable dt = m_oMbFormData.FormTables.Values.Where(t => t.RttId == rttId).FirstOrDefault();
                    if (dt != null) i = GetPosByDtRow(i, dt, baseBookRepo);
                }

                // fldSpec is "rttId_rtfId_i". For example, table 4, field 17 and row 2 give
                // "4_17_2".
                string fldSpec = rttId.ToString() + "_" + rtfId.ToString() + "_" + i.ToString();
                DataListToMb data = innerBook.GetPopListData(baseBookRepo, fldSpec, listId, pageNo, search, treeName, first, filters);
                if (innerBook.err().ErrNumber != 0)
                {
                    this.SetErr("MbForm.GetList: " + innerBook.err().ErrDescription, innerBook.err().ErrNumber, CESEnum_ErrType.DBErr);
                    throw new Exception(this.ErrInfo.ToString());
                }

                MbPopList popList = new MbPopList();
                // When the list layout has an icon field and the caller passed a list, each
                // non-empty icon value is appended to that caller-owned list.
                if (data.layout != null && data.layout.IconFld != 0 && picNos != null)
                {
                    int idx = data.fIds.IndexOf(data.layout.IconFld);
                    foreach (DataListToMb.DataItemOfList item in data.items)
                    {
                        if (!String.IsNullOrEmpty(item.v[idx].ToString())) picNos.Add(item.v[idx].ToString());
                    }
                }
                // Merges the list rows with the layout, formats, links and field descriptions into
                // one object for the page.
                return Util.Mixin(popList.GetListData(data), new { layout = data.layout, fmts = data.fmts, links = data.links, flds = data.flds });
            }
            catch (Exception e)
            {
                // If the book recorded an error, its description is preferred over the exception's
                // message for both SetErr and the rethrown exception.
                string errDesc = innerBook.err().ErrDescription;
                if (String.IsNullOrWhiteSpace(errDesc))
                {
                    this.SetErr("MbForm.GetList: " + e.Message, -1, CESEnum_ErrType.DBErr);
                    throw new Exception(e.Message);
                }
                this.SetErr("MbForm.GetList: " + innerBook.err().ErrDescription, innerBook.err().ErrNumber, CESEnum_ErrType.DBErr);
                throw new Exception(innerBook.err().ErrDescription);
            }
        }

        /// <summary>
        /// 获取树形选择数据
        /// </summary>
        public object GetTree(int treeId, int rtfId, int i = 0)
        {
            try
            {
                string tName;
                string fName;
                int rttId = 0;
                m_oMbFormData.GetTableAndFldNameByRtfId(rtfId, out tName, out fName, out rttId);
                string sParams = _Params4GetBaseBook(rttId, i);
                WebBookRepo baseBookRepo = innerBook.GetBaseBook(m_oMbFormProp.kk, sParams);

                // Uses the same "rttId_rtfId_i" field spec as GetList, but without translating
                // cross-table positions.
                string fldSpec = rttId.ToString() + "_" + rtfId.ToString() + "_" + i.ToString();
                DataTreeToMb data = innerBook.GetPopTreeData(baseBookRepo, fldSpec, treeId);
                if (innerBook.err().ErrNumber != 0)
                {
                    this.SetErr("MbForm.GetTree: " + innerBook.err().ErrDescription, innerBook.err().ErrNumber, CESEnum_ErrType.DBErr);
                    throw new Exception(this.ErrInfo.ToString());
                }
                MbTree tree = new MbTree();
                return tree.GetTreeData(data);
            }
            catch (Exception e)
            {
                // Like the other popup loaders, it rethrows with just the message.
                throw new Exception(e.Message);
            }
        }

        /// <summary>
        /// 获取当前用户可用的签名
        /// </summary>
        public Hashtable GetSigns(int rtfId, int i = 0)
        {
            // Starts as an empty table, which is what the caller receives on any failure.
            Hashtable rtn = new Hashtable();
            try
            {
                string tName;
                string fName;
                int rttId = 0;
                m_oMbFormData.GetTableAndFldNameByRtfId(rtfId, out tName, out fName, out rttId);
                string sParams = _Params4GetBaseBook(rttId, i);
                WebBookRepo baseBookRepo = innerBook.GetBaseBook(m_oMbFormProp.kk, sParams);

                // Fetches the current user's signatures. The field's own sign settings are then
                // copied onto the result.
                DataUserSignToMb data = innerBook.GetUserSigns(0);
                if (data == null)
                {
                    this.SetErr("MbForm.GetSigns: " + innerBook.err().ErrDescription, innerBook.err().ErrNumber, CESEnum_ErrType.DBErr);
                    return rtn;
                }
                ESRtFldSign fldSign = innerBook.GetFldSign(baseBookRepo, rtfId, rttId);
                // Adds whether a signing pad is used and which fields the signature binds to, both
                // taken from the field's settings.
                data.bUseSignPad = fldSign.UseSignPad;
                data.SignFlds = fldSign.BindRtfIds;
                rtn = data.ToJson();
            }
            catch (Exception e)
            {
                this.SetErr(e);
            }
            return rtn;
        }

        public bool SetSignContent(int rtfId, int signId, int i = 0)
        {
            try
            {
                string tName;
                string fName;
                int rttId = 0;
                m_oMbFormData.GetTableAndFldNameByRtfId(rtfId, out tName, out fName, out rttId);
                string sParams = _Params4GetBaseBook(rttId, i);
                WebBookRepo baseBookRepo = innerBook.GetBaseBook(m_oMbFormProp.kk, sParams);
                // Syncs the row first, so the book writes the chosen signature into an up-to-date
                // workbook.
                return innerBook.SetSignContent(baseBookRepo, rtfId, rttId, signId);
            }
            catch (Exception e)
            {
                this.SetErr(e);
                return false;
            }
        }

        /// <summary>
        /// Replaces the UI properties of record i for the field, locally only.
        /// </summary>
        private void _SetFldUiProp(FldUiProp prop, int rtfId, int i = 0)
        {
            string tName = "";
            string fName = "";
            int rttId;
            m_oMbFormData.GetTableAndFldNameByRtfId(rtfId, out tName, out fName, out rttId);
            m_oMbFormData.FormTables[tName].SetFldUiProp(fName, i, prop);
        }

        /// <summary>
        /// 获取字段所在单元格标识（sh_r_c）及触发方式
        /// </summary>
        private void _GetFldProp(int rtfId, int i, out string activeId, out int auto)
        {
            // Builds the active-cell id "sh_r_c" for record i of the field. For example, sheet 2,
            // row 8 and column 4 give "2_8_4".
            activeId = "";
            auto = 0;
            int sh = 0;
            int r = 0;
            int c = 0;
            _GetFldInfo(rtfId, i, ref sh, ref r, ref c, ref auto);
            activeId = String.Format("{0}_{1}_{2}", sh, r, c);
        }

        private void _GetFldInfo(int rtfId, int i, ref int sh, ref int r, ref int c, ref int auto)
        {
            string tName = "";
            string fName = "";
            int rttId = 0;
            m_oMbFormData.GetTableAndFldNameByRtfId(rtfId, out tName, out fName, out rttId);
            IESFormTable dt = m_oMbFormData.FormTables[tName];
            // The trigger comes from the record's own UI properties, not the field's shared ones.
            auto = dt.GetFldUiProp(fName, i).Trigger;
            RtFld fld = m_oMbFormData.FormTables[tName].Flds(fName);
            sh = fld.Location.SheetId;

            int stepR = 0;
            int stepC = 0;
            // The step per record depends on the layout; see _GetRcStep.
            _GetRcStep((CESEnum_RtTableLayout)dt.LayoutStyle, out stepR, out stepC);
            // Cross data cells are laid out column by column. The row offset is i mod CountRn and
            // the column offset is i div CountRn. For example, CountRn 3 and i=7 give R1+1 and
            // C1+2.
            if (dt.LayoutStyle == 4 && fld.HeadMark == 0)
            {
                r = fld.Location.R1 + stepR * (i % dt.CountRn);
                c = fld.Location.C1 + stepC * (i / dt.CountRn);
                return;
            }
            // Other layouts move i steps from the template cell. For example, ByRow with i=4 gives
            // R1+4 in column C1, and ByCol gives column C1+4 in row R1.
            r = fld.Location.R1 + stepR * i;
            c = fld.Location.C1 + stepC * i;
        }

        /// <summary>
        /// 把主表（单记录表）的字段加入返回的json对象
        /// </summary>
        private void _JsonObjAddMainTable(string rtfIds = "")
        {
            // "t0" holds the fields of all single-record tables, keyed "F" + rtfId, with the value
            // of record 0. An existing t0 in this response is extended rather than rebuilt.
            Dictionary<string, object> mainT = new Dictionary<string, object>();
            if (m_oMbFormData.JsonObj.ContainsKey("t0"))
            {
                mainT = (Dictionary<string, object>)m_oMbFormData.JsonObj["t0"];
            }

            if (rtfIds == "")
            {
                // With no id list, every field of the single-record tables that is not already
                // present is added.
                foreach (IESFormTable dt in m_oMbFormData.FormTables.Values.Where(x => !x.MultiRecords))
                {
                    foreach (RtFld fld in dt.Flds())
                    {
                        string key = "F" + fld.RtfId.ToString();
                        if (!mainT.ContainsKey(key))
                        {
                            mainT.Add(key, dt.FldJsonObj(fld.RtfId, 0));
                        }
                    }
                }
            }
            else
            {
                string tName = "";
                string fName = "";
                int rttId = 0;
                foreach (string s in rtfIds.Split(','))
                {
                    int rtfId = int.Parse(s);
                    m_oMbFormData.GetTableAndFldNameByRtfId(rtfId, out tName, out fName, out rttId);
                    // With an id list, each listed field is added. An id already in t0 would make
                    // Dictionary.Add throw, so a list must not repeat keys that are already
                    // present.
                    mainT.Add("F" + rtfId.ToString(), m_oMbFormData.FormTables[tName].FldJsonObj(rtfId, 0));
                }
            }
            // Remove and re-add so that t0 holds the merged dictionary even when it was new.
            m_oMbFormData.JsonObj.Remove("t0");
            m_oMbFormData.JsonObj.Add("t0", mainT);
        }

        /// <summary>
        /// 把一个明细表（指定行、字段）加入返回的json对象
        /// </summary>
        private void _JsonObjAddOneDt(int rttId, string rows = "", string rtfIds = "", int crossTabInput = -1)
        {
            // Writes "t" + rttId with n (record count), desc (summary field ids) and data (records
            // as JSON).
            IESFormTable dt = m_oMbFormData.FormTables[m_oMbFormData.GetTableNameByRttId(rttId)];
            Dictionary<string, object> tObj = new Dictionary<string, object>();
            tObj.Add("n", dt.RecordNum);
            tObj.Add("desc", dt.SummaryFldIds);

            List<object> data = new List<object>();
            if (rows == "")
            {
                if (crossTabInput == 1)
                {
                    // Sends the last record of each column. rn is CountRn capped at
                    // RecordNum/CountCn. For example, CountRn 4, CountCn 3 and RecordNum 9 give rn
                    // 3 and records 2, 5 and 8.
                    for (int c = 0; c < dt.CountCn; c++)
                    {
                        int rn = dt.CountRn;
                        if (rn > dt.RecordNum / dt.CountCn) rn = dt.RecordNum / dt.CountCn;
                        data.Add(dt.Record2JsonObj(c * rn + (rn - 1), rtfIds));
                    }
                }
                else if (crossTabInput == 2)
                {
                    // Sends the last record of each row block at (cn-1)·CountRn + r. For example,
                    // CountRn 3, CountCn 4 and RecordNum 6 give cn 2 and records 3, 4 and 5.
                    for (int r = 0; r < dt.CountRn; r++)
                    {
                        int cn = dt.CountCn;
                        if (cn > dt.RecordNum / dt.CountRn) cn = dt.RecordNum / dt.CountRn;
                        data.Add(dt.Record2JsonObj((cn - 1) * dt.CountRn + r, rtfIds));
                    }
                }
                else
                {
                    // Layouts 2 and 3 send only the first MaxRn records; all other layouts send
                    // every record.
                    int n = (dt.LayoutStyle != 2 && dt.LayoutStyle != 3) ? dt.RecordNum : dt.MaxRn;
                    for (int k = 0; k < n; k++)
                    {
                        data.Add(dt.Record2JsonObj(k, rtfIds));
                    }
                }
            }
            else
            {
                // The requested row indexes are sent in ascending order. Repeated indexes are sent
                // repeatedly.
                int[] idxs = rows.Split(',').Select(x => int.Parse(x)).OrderBy(x => x).ToArray();
                foreach (int k in idxs)
                {
                    data.Add(dt.Record2JsonObj(k, rtfIds));
                }
            }
            tObj.Add("data", data);
            // The caller must have cleared JsonObj, because a second entry for the same table in
            // one response would be rejected by Dictionary.Add.
            m_oMbFormData.JsonObj.Add("t" + dt.RttId.ToString(), tObj);
        }

        /// <summary>
        /// 把已上传的文件/图片写入字段
        /// </summary>
        public bool SetFile2Fld(string fileSpec, int rtfId, int rowIndex = 0, string tmpNo = "", string displayName = "", DataRequestCalToMb data = null)
        {
            // fileSpec is the stored file's full path. Only its file name is used to derive the
            // file number.
            string fileName = Path.GetFileName(fileSpec);
            string tName = "";
            string fName = "";
            int rttId = 0;
            m_oMbFormData.GetTableAndFldNameByRtfId(rtfId, out tName, out fName, out rttId);
            try
            {
                // Passing null sends no local values; the file is inserted into the workbook as it
                // stands.
                WebBookRepo baseBookRepo = innerBook.GetBaseBook(m_oMbFormProp.kk, null);
                string op = "";
                // Picture fields use InsertImage and link fields use InsertFile. Other field types
                // leave the operation empty.
                switch (m_oMbFormData.FormTables[tName].Flds(fName).BaseType)
                {
                    case CESEnum_BaseType.esBaseTypePic:
                        op = "InsertImage";
                        break;
                    case CESEnum_BaseType.esBaseTypeLink:
                        op = "InsertFile";
                        break;
                }

                string fileNo = "";
                if (op == "InsertImage")
                {
                    // For images, the number is the part before the first '.', cut again at the
                    // first '_'. For example, "1234_a.jpg" gives "1234".
                    fileNo = fileName.Split('.')[0];
                    if (fileNo.IndexOf("_") > -1) fileNo = fileNo.Substring(0, fileNo.IndexOf("_"));
                }
                else if (!String.IsNullOrEmpty(tmpNo))
                {
                    // For files, an explicit temp number takes priority over parsing the name.
                    fileNo = tmpNo;
                }
                else
                {
                    // Otherwise the text before the first '_' is the number and the rest is the
                    // display file name. For example, "77_report.pdf" gives number "77" and name
                    // "report.pdf".
                    int pos = fileName.IndexOf("_");
                    fileNo = fileName.Substring(0, pos);
                    fileName = fileName.Substring(pos + 1);
                }

                string activeId = "";
                int auto = 0;
                _GetFldProp(rtfId, rowIndex, out activeId, out auto);
                // Combines the number with the cell spec. For example, number 77 on sheet 1, row
                // 4, column 2 and rtfId 9 gives "77|1-4-2-9".
                string fldSpec = fileNo + "|" + activeId.Replace('_', '-') + "-" + rtfId.ToString();

                // Callers may pass their own result object so they can read what the file
                // operation returned.
                if (data == null) data = new DataRequestCalToMb();
                if (!innerBook.ProcFileWithExistsFile(baseBookRepo, op, fldSpec, fileSpec, fileName, "0", "", data, displayName))
                {
                    this.SetErr(innerBook.err().ErrDescription, innerBook.err().ErrNumber, CESEnum_ErrType.DBErr);
                    return false;
                }
                // Locally the field keeps the file number as its value, with the file's virtual
                // path as its source.
                SetFldValue(fileNo, rtfId, rowIndex, WebUtility.ToVirtualPath(fileSpec));
                return true;
            }
            catch (Exception e)
            {
                this.SetErr(e);
                return false;
            }
        }

        /// <summary>
        /// 表单是否需要访问设备（拍照、文件、扫码、打印等）
        /// </summary>
        public bool NeedDeviceAccess()
        {
            // Stops at the first field that is a picture, a link, a special str, QR code, location
            // or signature type, or has std type 9.
            bool need = false;
            foreach (IESFormTable dt in m_oMbFormData.FormTables.Values)
            {
                foreach (RtFld fld in dt.Flds())
                {
                    if (fld.BaseType == CESEnum_BaseType.esBaseTypePic || fld.BaseType == CESEnum_BaseType.esBaseTypeLink
                        || fld.SpecialBaseType == CESEnum_SpecialBaseType.str
                        || fld.SpecialBaseType == CESEnum_SpecialBaseType.qrcode
                        || fld.SpecialBaseType == CESEnum_SpecialBaseType.location
                        || fld.SpecialBaseType == CESEnum_SpecialBaseType.signature
                        || fld.StdType == 9)
                    {
                        need = true;
                        break;
                    }
                }
                if (need) break;
            }
            // If no field needs a device, printing permission alone can still require access.
            if (!need) need = WebBook.thisBook.canPrintCase;
            return need;
        }

        public bool GetDynamicStdName(int rtfId, int rowIndex, ref int stdType, ref string stdName, ref int mia, ref int multiSel)
        {
            try
            {
                string tName;
                string fName;
                int rttId;
                m_oMbFormData.GetTableAndFldNameByRtfId(rtfId, out tName, out fName, out rttId);
                string sParams = _Params4GetBaseBook(rttId, rowIndex);
                WebBookRepo baseBookRepo = innerBook.GetBaseBook(m_oMbFormProp.kk, sParams);

                int sh = 0;
                int r = 0;
                int c = 0;
                int auto = 0;
                // The cell position for the book is computed from local layout data, the same way
                // as for active cells.
                _GetFldInfo(rtfId, rowIndex, ref sh, ref r, ref c, ref auto);
                DataDynamicListToMb data = innerBook.GetDynamicInfo(baseBookRepo, rtfId, sh, r, c);
                if (data == null)
                {
                    this.SetErr(innerBook.err().ErrDescription, innerBook.err().ErrNumber, CESEnum_ErrType.DBErr);
                    return false;
                }
                stdName = data.sn;
                // style and mia arrive as strings and are parsed here. A non-numeric value is
                // caught and the method returns false.
                stdType = int.Parse(data.style);
                mia = int.Parse(data.mia);
                multiSel = data.bMultiSel ? 1 : 0;
                return true;
            }
            catch (Exception e)
            {
                this.SetErr(e);
                return false;
            }
        }

        /// <summary>
        /// 把服务器端返回的表格数据转换成表单表对象
        /// </summary>
        private MbFormTable _GetDataIntoFormTable(ESWeb10.DataTable theirT, bool atLeast1Row = false, int crossTabInput = -1)
        {
            // Builds a new local table from one server table. Styles above 1 are treated as
            // multi-record tables.
            MbFormTable formT = new MbFormTable();
            formT.LayoutStyle = theirT.style;
            formT.Extension = theirT.extDownward || theirT.extRightward;
            formT.RowsCount = theirT.rows.Count;
            formT.SetTable(theirT.id, theirT.title, theirT.style > 1);

            foreach (ESWeb10.DataTable.DataField f in theirT.flds)
            {
                RtFld fld = new RtFld();
                fld.RtfId = f.id;
                fld.FldName = f.name;
                fld.FldAlias = f.title;
                fld.BaseType = (CESEnum_BaseType)f.baseType;
                fld.SpecialBaseType = (CESEnum_SpecialBaseType)f.specialBaseType;
                fld.TimeFmt = (CESEnum_TimeFmt)f.timeFmt;
                // A string length is kept only for base type 2; other types get 0.
                fld.StrLen = f.baseType == 2 ? f.l : 0;
                fld.IgnoreChar = f.ignoreChar;
                fld.FillPrompt = f.fillPrompt;
                fld.Location.SheetId = theirT.sh;
                fld.Location.R1 = f.r;
                fld.Location.C1 = f.c;
                fld.Required = f.notNull;
                fld.RequiredPrompt = f.notNullPrompt;
                fld.HeadMark = f.headMark;
                fld.MultiSelList = f.multiSelList;
                fld.UiProp.Init((int)fld.SpecialBaseType, f.s, "", 0);
                fld.UiProp.Dvt = f.dvt;
                fld.UiProp.Fpb = f.fpb;
                // A field with s value 6 is marked as a barcode to decode.
                fld.UseTypeOf2dBarcode = f.s == 6 ? CesEnum_UseTypeOf2dBarcode.kUseTypeIsDecode : CesEnum_UseTypeOf2dBarcode.kUseTypeUnknow;
                formT.AddField(fld);
            }

            if (!String.IsNullOrEmpty(theirT.rowIndexSpec))
            {
                // Angle brackets are stripped and the ids mapped to field names. For example,
                // "<3>,<5>" gives ids "3,5" and the matching two names, comma separated.
                string spec = theirT.rowIndexSpec.Replace("<", "").Replace(">", "");
                formT.SummaryFldIds = spec;
                string[] ids = spec.Split(',');
                string names = "";
                for (int k = 0; k < ids.Length; k++)
                {
                    if (k > 0) names += ",";
                    names += formT.FldName(int.Parse(ids[k]));
                }
                formT.SummaryFldNames = names;
            }

            int rowNum = theirT.rows.Count;
            // Layout counts are taken only for styles 2, 3 and 4; other styles keep the table's
            // defaults.
            if (theirT.style == 2 || theirT.style == 3 || theirT.style == 4)
            {
                formT.CountRn = theirT.countRn;
                formT.CountCn = theirT.countCn;
                formT.MaxRn = theirT.maxRn;
            }
            // On the add-row path, a multi-record table brings back only its first row, except
            // cross tables (style 4), which keep all rows.
            if (theirT.style > 1 && rowNum > 0 && atLeast1Row)
            {
                rowNum = theirT.style == 4 ? theirT.rows.Count : 1;
            }

            for (int p = 0; p < rowNum; p++)
            {
                int recIdx = formT.AddRow();
                ESWeb10.DataTable.DataRow row = (ESWeb10.DataTable.DataRow)theirT.rows[p];
                // Cells are matched to fields by position. Extra cells or extra fields beyond the
                // shorter list are ignored.
                for (int q = 0; q < row.cells.Count && q < formT.FldNum; q++)
                {
                    ESWeb10.DataTable.DataRow.DataCell cell = (ESWeb10.DataTable.DataRow.DataCell)row.cells[q];
                    RtFld fld = formT.Flds(q);
                    // These writes go to the shared field definition, so the last record processed
                    // decides them. The trigger, however, is taken from the first row only.
                    if (theirT.style > 1) fld.UiProp.InputDsType = CESEnum_InputDsType.general;
                    if (p == 0) fld.UiProp.Trigger = cell.auto;
                    // A cell is read-only when its s is 1–4 or 6 and mia is 0.
                    fld.UiProp.Readonly = ((cell.s >= 1 && cell.s <= 4) || cell.s == 6) && cell.mia == 0;
                    fld.UiProp.format = cell.format;
                    fld.UiProp.Txt = cell.txt;
                    fld.UiProp.St = cell.st;
                    fld.UiProp.Init((int)fld.SpecialBaseType, cell.s, cell.sn, cell.sOld);

                    // Each record gets its own copy of the UI properties, refreshed with that
                    // cell's trigger, link and style.
                    FldUiProp uiProp = new FldUiProp(fld.UiProp);
                    uiProp.Trigger = cell.auto;
                    uiProp.Refresh(cell.s, cell.sn, cell.sOld);
                    uiProp.Link = cell.lnk;
                    uiProp.Xlcss = cell.xlcss;

                    string fName = fld.FldName;
                    // Numeric date values are OLE Automation serials and are converted to a
                    // DateTime string before being stored.
                    if (fld.BaseType == CESEnum_BaseType.esBaseTypeDate && Util.IsNumeric(cell.v))
                    {
                        double d = 0d;
                        if (double.TryParse(cell.v, out d)) cell.v = DateTime.FromOADate(d).ToString();
                    }
                    // Link fields with no source fall back to the cell text.
                    string src = (!String.IsNullOrEmpty(cell.src) || fld.BaseType != CESEnum_BaseType.esBaseTypeLink) ? cell.src : cell.txt;
                    formT.SetFldValue(cell.v, fName, recIdx, src);
                    formT.SetFldUiProp(fName, recIdx, uiProp);
                }
            }
            return formT;
        }

        /// <summary>
        /// 从服务器端返回的案卷数据中取出表单需要的内容
        /// </summary>
        private void _GetDataFromInnerObj(DataRepCaseToMb theirObj, bool newCase = true)
        {
            // kk identifies the server workbook. Every later GetBaseBook call passes it.
            m_oMbFormProp.kk = theirObj.kk;
            m_oMbFormProp.RtName = theirObj.title;
            m_oMbFormProp.CanDeleteDetails = theirObj.canDeleteDetails;
            m_oMbFormProp.QryOnly = theirObj.qryOnly;
            // Missing rule lists become empty lists, so callers never see null.
            m_oMbFormProp.ManualRules = theirObj.rulesManual ?? new List<RuleItem>();
            m_oMbFormProp.PreSaveRules = theirObj.rulesPreSave ?? new List<RuleItem>();

            foreach (ESWeb10.DataTable t in theirObj.tables)
            {
                MbFormTable formT = _GetDataIntoFormTable(t);
                if (formT != null) m_oMbFormData.AddTable(formT);
            }

            // Dropdown and form-control maps are cleared before refilling, so entries from a
            // previously opened case do not remain.
            m_oMbFormData.Dropdowns.Clear();
            if (theirObj.ops != null && theirObj.ops.Count > 0)
            {
                foreach (string key in theirObj.ops.Keys)
                {
                    m_oMbFormData.Dropdowns.Add(key, theirObj.ops[key]);
                }
            }
            if (theirObj.treeSpec != null && theirObj.treeSpec.Count > 0)
            {
                _GetDataFromInnerObj_treeSpec(theirObj.treeSpec);
            }
            m_oMbFormData.FormControl.Clear();
            if (theirObj.fcops != null && theirObj.fcops.Count > 0)
            {
                foreach (string key in theirObj.fcops.Keys)
                {
                    m_oMbFormData.FormControl.Add(key, theirObj.fcops[key]);
                }
            }
        }

        private void _GetDataFromInnerObj_treeSpec(Hashtable treeSpec)
        {
            try
            {
                string tName = "";
                string fName = "";
                int rttId = 0;
                foreach (string key in treeSpec.Keys)
                {
                    // The tree key is the text before the first comma. A key without a comma makes
                    // Substring throw, which is caught below.
                    string treeKey = key.Substring(0, key.IndexOf(","));
                    ArrayList spec = (ArrayList)treeSpec[key];
                    // Each spec holds the field id first and the tree name second.
                    int rtfId = int.Parse(spec[0].ToString());
                    string treeName = spec[1].ToString();
                    if (m_oMbFormData.RtfIndex.ContainsKey(rtfId))
                    {
                        m_oMbFormData.GetTableAndFldNameByRtfId(rtfId, out tName, out fName, out rttId);
                    }
                }
            }
            catch (Exception e)
            {
                // Errors while reading tree specs are recorded but do not stop the load.
                this.SetErr(e);
            }
        }

        /// <summary>
        /// 根据表格布局取得记录在行、列方向上的步长
        /// </summary>
        private void _GetRcStep(CESEnum_RtTableLayout style, out int stepR, out int stepC)
        {
            // ByRow moves one row per record, ByCol one column, and Cross both. Any other layout
            // gets zero steps, so every record maps to the template cell.
            stepR = 0;
            stepC = 0;
            switch (style)
            {
                case CESEnum_RtTableLayout.ByRow:
                    stepR = 1;
                    break;
                case CESEnum_RtTableLayout.ByCol:
                    stepC = 1;
                    break;
                case CESEnum_RtTableLayout.Cross:
                    stepR = 1;
                    stepC = 1;
                    break;
            }
        }

        private void ExpandTableOnly(int rttId, int crossTabInput, int num)
        {
            try
            {
                // Empty params mean no local values are sent, so only the table size changes on
                // the server.
                WebBookRepo baseBookRepo = innerBook.GetBaseBook(m_oMbFormProp.kk, "");
                DataAddRowToMb data = innerBook.AddRow(baseBookRepo, rttId, crossTabInput, num);
                if (innerBook.err().ErrNumber != 0)
                {
                    this.SetErr("MbForm.AddEmptyRow: " + innerBook.err().ErrDescription, innerBook.err().ErrNumber, CESEnum_ErrType.DBErr);
                    throw new Exception(this.ErrInfo.ToString());
                }
                // The reply is merged into the local tables, which updates field locations and
                // counts for the resync that follows.
                _DealRtnDataFormESWebCore_AddRow(data, rttId, crossTabInput);
            }
            catch (Exception e)
            {
                throw new Exception(e.Message);
            }
        }

        public int GetCrossMark(int rttId)
        {
            // Looks up the table's cross mark in the scenario's range list and returns 0 when the
            // table has no range.
            MbRange range = MbScenarioObj.RangeList.Where(t => t.TabId == rttId).FirstOrDefault();
            if (range != null) return range.CrossMark;
            return 0;
        }

        public void UpdCrossRowNum(int rttId, int rowNum)
        {
            MbFormTable dt = Tables.Values.FirstOrDefault(x => x.RttId == rttId);
            // rowNum is a zero-based last index, so rowNum 4 leaves 5 records.
            if (dt != null) dt.RecordNum = rowNum + 1;
        }

        /// <summary>
        /// 清空交叉表各区域的数据
        /// </summary>
        private void ClearCrossTableData(int rttId, int mark = -1)
        {
            try
            {
                WebBookRepo baseBookRepo = innerBook.GetBaseBook(m_oMbFormProp.kk, "");
                // Cross tables are stored as workbook tables "T{rttId}_0" to "_2". A mark limits
                // the clearing to one of them; for example, rttId 7 with mark 1 clears only
                // "T7_1".
                for (int k = 0; k <= 2; k++)
                {
                    if (mark != -1 && mark != k) continue;
                    XlTable xlT = baseBookRepo.xlTables.GetByName(String.Format("T{0}_{1}", rttId, k));
                    if (xlT == null) continue;
                    foreach (XlField fld in xlT.Flds)
                    {
                        // Each field range of the selected parts is cleared in the workbook. Parts
                        // that do not exist are skipped.
                        baseBookRepo.ClearRngVal(fld, fld.Rng, false, true, false);
                    }
                }
            }
            catch (Exception e)
            {
                throw new Exception(e.Message);
            }
        }

        private void GetCrossTableMaxNum(int rttId, ref int maxRn, ref int maxCn)
        {
            try
            {
                WebBookRepo baseBookRepo = innerBook.GetBaseBook(m_oMbFormProp.kk, "");
                XlTable xlT = baseBookRepo.xlTables.GetByName(String.Format("T{0}_0", rttId));
                if (xlT != null)
                {
                    foreach (XlField fld in xlT.Flds)
                    {
                        // The size comes from the first field of part 0. For example, rows 3..7
                        // give maxRn 5.
                        maxRn = fld.Rng.r2 - fld.Rng.r1 + 1;
                        maxCn = fld.Rng.c2 - fld.Rng.c1 + 1;
                        break;
                    }
                }
            }
            catch (Exception e)
            {
                throw new Exception(e.Message);
            }
        }

        /// <summary>
        /// 把表单中的字段值整理成单元格列表（json），用于同步到服务器端工作簿
        /// </summary>
        private string _Params4GetBaseBook(int rttId = 0, int rowIndex = -1, bool expand = false)
        {
            // Serializes local values into zero-based workbook cells. rttId 0 means all tables;
            // any other value means that table plus every single-record table. rowIndex -1 means
            // all records; otherwise only that record of multi-record tables.
            List<_FormCell> cells = new List<_FormCell>();
            int r0 = 0;
            int c0 = 0;
            int sh = 0;
            int stepR = 0;
            int stepC = 0;

            IEnumerable<IESFormTable> tables;
            if (rttId == 0)
            {
                tables = m_oMbFormData.FormTables.Values;
            }
            else
            {
                tables = m_oMbFormData.FormTables.Values.Where(x => x.RttId == rttId || !x.MultiRecords).ToArray();
            }

            foreach (MbFormTable dt in tables)
            {
                int curRttId = dt.RttId;
                _GetRcStep((CESEnum_RtTableLayout)dt.LayoutStyle, out stepR, out stepC);
                int from;
                int to;
                if (rowIndex == -1 || !dt.MultiRecords)
                {
                    from = 0;
                    // Single-record tables always send every record, even when a row index is
                    // given.
                    to = dt.RecordNum - 1;
                }
                else
                {
                    from = rowIndex;
                    to = rowIndex;
                }

                if (dt.LayoutStyle != 4)
                {
                    foreach (RtFld fld in dt.Flds())
                    {
                        r0 = fld.Location.R1;
                        c0 = fld.Location.C1;
                        sh = fld.Location.SheetId;
                        for (int p = from; p <= to; p++)
                        {
                            // Each record is placed at the template cell plus the layout step. For
                            // example, ByRow with R1 5, C1 2 and record 3 gives row 8, column 2.
                            cells.Add(new _FormCell { t = sh, r = r0 + stepR * p, c = c0 + stepC * p, v = dt.FldValue(fld.FldName, p) });
                        }
                    }
                    continue;
                }

                //交叉表
                List<CrossItem> rows = new List<CrossItem>();
                // Each cross record becomes a CrossItem. HeadMark 1 values are concatenated into
                // c, HeadMark 2 values into r, and the HeadMark 0 value becomes v.
                for (int k = 0; k < dt.RecordNum; k++)
                {
                    CrossItem item = new CrossItem();
                    foreach (RtFld fld in dt.Flds())
                    {
                        string fv = dt.FldValue(fld.FldName, k);
                        if (fld.HeadMark == 1) item.c = String.Concat(item.c, fv);
                        if (fld.HeadMark == 2) item.r = String.Concat(item.r, fv);
                        if (fld.HeadMark == 0) item.v = fv;
                        item.flds.Add(fld, fv);
                    }
                    rows.Add(item);
                }

                int crossMark = GetCrossMark(curRttId);
                // Mark 0 rebuilds the whole cross area from the distinct non-empty header values.
                // In the layout below, c values shift rows and r values shift columns.
                if (crossMark == 0)
                {
                    List<string> cHeads = rows.Select(t => t.c).Where(x => x != "").Distinct().ToList();
                    List<string> rHeads = rows.Select(t => t.r).Where(x => x != "").Distinct().ToList();
                    //没有列表头值的记录，按行表头向下堆放，计算需要的额外行数
                    int extraRows = rHeads.Where(t => t != "")
                        .Select(t => rows.Count(it => it.r == t && it.c == "" && it.v != ""))
                        .Union(new int[] { 0 }).Max();

                    bool expanded = false;
                    int maxRn = 0;
                    int maxCn = 0;
                    // The current area size is read before clearing, and all parts are cleared so
                    // that stale cells are not kept.
                    GetCrossTableMaxNum(curRttId, ref maxRn, ref maxCn);
                    ClearCrossTableData(curRttId);
                    // Grows the area when the headers do not fit. For example, maxRn 3 with 2 c
                    // headers and 2 extra rows adds 1 row through input mode 1.
                    if (maxCn < rHeads.Count)
                    {
                        ExpandTableOnly(dt.RttId, 2, rHeads.Count - maxCn);
                        expanded = true;
                    }
                    if (maxRn < cHeads.Count + extraRows)
                    {
                        ExpandTableOnly(dt.RttId, 1, cHeads.Count + extraRows - maxRn);
                        expanded = true;
                    }
                    // After any expansion, serialization restarts once with expand set, so the
                    // cells use the updated locations. The cells collected so far are discarded,
                    // and the second pass does not recurse again.
                    if (expanded && !expand)
                    {
                        return _Params4GetBaseBook(rttId, rowIndex, true);
                    }

                    Dictionary<string, int> nextRow = new Dictionary<string, int>();
                    foreach (CrossItem item in rows)
                    {
                        foreach (RtFld fld in item.flds.Keys)
                        {
                            r0 = fld.Location.R1;
                            c0 = fld.Location.C1;
                            sh = fld.Location.SheetId;
                            if (fld.HeadMark == 1 || fld.HeadMark == 0)
                            {
                                // A record with an empty c is placed in the rows after all the c
                                // headers.
                                r0 += item.c != "" ? cHeads.IndexOf(item.c) : cHeads.Count;
                            }
                            if (fld.HeadMark == 2 || fld.HeadMark == 0)
                            {
                                c0 += item.r != "" ? rHeads.IndexOf(item.r) : rHeads.Count;
                            }
                            // Data with an empty c is stacked per r value, one row further each
                            // time. For example, with 2 c headers, two records with r "A" land at
                            // R1+2 and R1+3.
                            if (fld.HeadMark == 0 && item.c == "")
                            {
                                if (!nextRow.ContainsKey(item.r)) nextRow.Add(item.r, r0);
                                r0 = nextRow[item.r];
                                nextRow[item.r]++;
                            }
                            cells.Add(new _FormCell { t = sh, r = r0, c = c0, v = item.flds[fld] });
                        }
                    }
                    continue;
                }

                WebBookRepo baseBookRepo = innerBook.GetBaseBook(m_oMbFormProp.kk, "");
                // Non-zero marks follow the existing header part: "_1" for marks other than 1,
                // "_2" for mark 1. rowCnt is rows.Count divided by the header record count for
                // mark 1, and the header record count otherwise.
                XlTable headT = baseBookRepo.xlTables.GetByName(String.Format("T{0}_{1}", curRttId, crossMark != 1 ? 1 : 2));
                int rowCnt = crossMark == 1 ? rows.Count / headT.RecNum : headT.RecNum;

                int idx = 0;
                foreach (CrossItem item in rows)
                {
                    // Records fill the area column by column. For example, rowCnt 3 and idx 7 give
                    // row offset 1 and column offset 2.
                    int rOff = idx % rowCnt;
                    int cOff = idx / rowCnt;
                    foreach (RtFld fld in item.flds.Keys)
                    {
                        r0 = fld.Location.R1;
                        c0 = fld.Location.C1;
                        sh = fld.Location.SheetId;
                        if (fld.HeadMark == 1 || fld.HeadMark == 0)
                        {
                            // Header values for rows are written only for the first column, and
                            // those for columns only for the first row of each column, so each
                            // header appears once.
                            if (fld.HeadMark == 1 && idx >= rowCnt) continue;
                            r0 += rOff;
                        }
                        if (fld.HeadMark == 2 || fld.HeadMark == 0)
                        {
                            if (fld.HeadMark == 2 && idx % rowCnt != 0) continue;
                            c0 += cOff;
                        }
                        cells.Add(new _FormCell { t = sh, r = r0, c = c0, v = item.flds[fld] });
                    }
                    idx++;
                }
            }

            // Template locations are one-based while the cell list is zero-based. For example, row
            // 8, column 2 is sent as 7, 1.
            foreach (_FormCell cell in cells)
            {
                cell.r--;
                cell.c--;
            }
            return JsonConvert.SerializeObject(cells);
        }

        /// <summary>
        /// 整理数据有效性校验的结果
        /// </summary>
        private string _GetDvResultFromESWebCore(DataRequestCalToMb data)
        {
            // Only the first result entry is reported, under "dvr". An empty message is given the
            // R278 text just as in Save.
            m_oMbFormData.JsonObj.Clear();
            try
            {
                if (data != null && data.resArrV != null && data.resArrV.Count > 0)
                {
                    Dictionary<string, object> dvr = data.resArrV[0] as Dictionary<string, object>;
                    if (dvr.ContainsKey("re") && !(bool)dvr["re"] && dvr.ContainsKey("em") && dvr["em"].ToString() == "")
                    {
                        dvr["em"] = Util.GetString(res.ResourceManager, "R278", "输入值非法。\n\n其他用户已经限定了可以输入该单元格的数值。");
                    }
                    m_oMbFormData.JsonObj.Add("dvr", dvr);
                }
                m_oMbFormData.JsonObj.Add("err", 0);
            }
            catch (Exception e)
            {
                m_oMbFormData.JsonObj.Add("err", -1);
                m_oMbFormData.JsonObj.Add("msg", e.Message);
            }
            return JsonConvert.SerializeObject(m_oMbFormData.JsonObj);
        }

        /// <summary>
        /// 整理服务器端计算后返回的数据
        /// </summary>
        private string _GetDataAfterRequestCal(DataRequestCalToMb data, bool refreshWaterMarking = false)
        {
            // Merges the reply in this order: value changes, tables, dropdowns, charts, then the
            // watermark. "err": 0 is added last. On an exception, the keys added so far stay,
            // alongside err -1 and the message.
            m_oMbFormData.JsonObj.Clear();
            try
            {
                if (data != null)
                {
                    if (data.resArrV != null && data.resArrV.Count > 0)
                    {
                        _DealRtnDataFromESWebCore_resArrV(data.resArrV, true);
                    }
                    if (data.tables != null && data.tables.Count > 0)
                    {
                        _DealRtnDataFromESWebCore_tables(data.tables);
                    }
                    if (data.ops != null && data.ops.Count > 0)
                    {
                        _DealRtnDataFromESWebCore_ops(data.ops);
                    }
                    if (Charts != null)
                    {
                        _DealRtnDataFromESWebCore_charts();
                    }
                    if (refreshWaterMarking)
                    {
                        //重新生成水印文字
                        MbFuncInfoRepository funcRepo = new MbFuncInfoRepository();
                        funcRepo.Connect(thisConn.m_stateForEsCore3, "", "");
                        // The function info is reloaded from the repository, so each refresh
                        // starts from the stored watermark template rather than the previously
                        // filled text.
                        MbFuncInfo funcInfo = funcRepo.GetOne(this.MbFuncInfo.FuncId, true);

                        Dictionary<string, object> userInfo = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
                        cESM esm = new cESM();
                        esm.Connect(m_st, "", "");
                        esm.getUserInfo(ref userInfo, m_st.loginInfo.userId, true);
                        foreach (string key in userInfo.Keys)
                        {
                            // "<key>" placeholders are replaced with the current user's info
                            // values.
                            funcInfo.ESWaterMarking.WaterMarking.Word = funcInfo.ESWaterMarking.WaterMarking.Word.Replace("<" + key + ">", userInfo[key].ToString());
                        }

                        foreach (IESFormTable dt in m_oMbFormData.FormTables.Values)
                        {
                            for (int k = 0; k < dt.FldNum; k++)
                            {
                                RtFld fld = dt.Flds(k);
                                string tag = "<T" + dt.RttId + ".F" + fld.RtfId + ">";
                                // "<T{rttId}.F{rtfId}>" placeholders take the field's first-record
                                // value. For example, "<T3.F12>" becomes the value of field 12 in
                                // table 3.
                                funcInfo.ESWaterMarking.WaterMarking.Word = funcInfo.ESWaterMarking.WaterMarking.Word.Replace(tag, dt.FldValue(fld.RtfId, 0));
                            }
                        }
                        Regex regex = new Regex("\\<T.*?\\>", RegexOptions.Multiline);
                        // Any "<T…>" placeholders still left, such as fields of tables that are
                        // not loaded, are removed with a lazy match.
                        funcInfo.ESWaterMarking.WaterMarking.Word = regex.Replace(funcInfo.ESWaterMarking.WaterMarking.Word, "");
                        // The filled watermark is sent with camel-cased property names under "wm".
                        m_oMbFormData.JsonObj.Add("wm", ConvertHelper.ToCamelJson(funcInfo.ESWaterMarking.WaterMarking));
                    }
                }
                m_oMbFormData.JsonObj.Add("err", 0);
            }
            catch (Exception e)
            {
                m_oMbFormData.JsonObj.Add("err", -1);
                m_oMbFormData.JsonObj.Add("msg", e.Message);
            }
            return JsonConvert.SerializeObject(m_oMbFormData.JsonObj);
        }

        private void _DealRtnDataFromESWebCore_ops(Dictionary<string, ArrayList> ops)
        {
            // Existing dropdowns are overwritten and new ones added. The same map is echoed to the
            // page under "dds".
            foreach (string key in ops.Keys)
            {
                if (m_oMbFormData.Dropdowns.ContainsKey(key))
                {
                    m_oMbFormData.Dropdowns[key] = ops[key];
                }
                else
                {
                    m_oMbFormData.Dropdowns.Add(key, ops[key]);
                }
            }
            m_oMbFormData.JsonObj.Add("dds", ops);
        }

        private List<object> _GetDataAfterRequestCal_resArrV(ArrayList resArrV)
        {
            List<object> rtn = new List<object>();
            foreach (Hashtable item in resArrV)
            {
                // Expects Hashtable items with f, v and pos. Each value is written locally, and a
                // compact {f, pos, v} copy is collected for the caller.
                int rtfId = (int)item["f"];
                string v = item["v"].ToString();
                int pos = (int)item["pos"];
                SetFldValue(v, rtfId, pos);
                rtn.Add(new { f = rtfId, pos = pos, v = v });
            }
            return rtn;
        }

        /// <summary>
        /// The add-row variant throws on failure instead of returning err -1.
        /// </summary>
        private Dictionary<string, object> _DealRtnDataFormESWebCore_AddRow(DataAddRowToMb data, int rttId, int crossTabInput = -1)
        {
            m_oMbFormData.JsonObj.Clear();
            try
            {
                if (data.tables != null && data.tables.Count > 0)
                {
                    _DealRtnDataFromESWebCore_tables(data.tables, true, rttId, crossTabInput);
                }
                if (Charts != null)
                {
                    _DealRtnDataFromESWebCore_charts();
                }
                m_oMbFormData.JsonObj.Add("err", 0);
            }
            catch (Exception e)
            {
                throw new Exception(e.Message);
            }
            return m_oMbFormData.JsonObj;
        }

        private Dictionary<string, object> _DealRtnData_GetRow(int rttId, int row)
        {
            m_oMbFormData.JsonObj.Clear();
            try
            {
                // act 0 tells the page the rows are added ones, and only the requested row of the
                // table is sent.
                m_oMbFormData.JsonObj.Add("act", 0);
                _JsonObjAddOneDt(rttId, row.ToString());
                m_oMbFormData.JsonObj.Add("err", 0);
            }
            catch (Exception e)
            {
                throw new Exception(e.Message);
            }
            return m_oMbFormData.JsonObj;
        }

        private Dictionary<string, object> _DealRtnDataFromESWebCore_DelRow(DataDelRowToMb data)
        {
            m_oMbFormData.JsonObj.Clear();
            try
            {
                if (data.resArrV != null && data.resArrV.Count > 0)
                {
                    // fromRequest is false here, so value changes for positions beyond the
                    // shortened table are not applied.
                    _DealRtnDataFromESWebCore_resArrV(data.resArrV, false);
                }
                if (Charts != null)
                {
                    _DealRtnDataFromESWebCore_charts();
                }
                m_oMbFormData.JsonObj.Add("err", 0);
            }
            catch (Exception e)
            {
                m_oMbFormData.JsonObj.Add("err", -1);
                m_oMbFormData.JsonObj.Add("msg", e.Message);
            }
            return m_oMbFormData.JsonObj;
        }

        /// <summary>
        /// 处理服务器端返回的表格数据
        /// </summary>
        private void _DealRtnDataFromESWebCore_tables(ArrayList tables, bool addRow = false, int addRowInRttId = 0, int crossTabInput = -1)
        {
            // act is 0 for added rows and 1 for a general refresh.
            m_oMbFormData.JsonObj.Add("act", addRow ? 0 : 1);

            bool mainChanged = false;
            foreach (ESWeb10.DataTable t in tables)
            {
                MbFormTable newT = _GetDataIntoFormTable(t, addRow, crossTabInput);
                if (newT == null) continue;

                // On the add-row path, only multi-record tables that already exist locally are
                // updated; unknown tables are skipped.
                if (newT.MultiRecords && addRow)
                {
                    if (!m_oMbFormData.FormTables.ContainsKey(newT.TableName)) continue;

                    IESFormTable dt = m_oMbFormData.FormTables[newT.TableName];
                    // Every returned table updates its field locations, because an insert can move
                    // the cells below it.
                    _CopyTableRngInfo(dt, newT);
                    // New records are copied only for the table the user added to. Non-cross
                    // tables append records, while cross tables overwrite by index and grow when
                    // needed.
                    if (newT.RowsCount > 0 && t.id == addRowInRttId)
                    {
                        int recIdx = 0;
                        for (int k = 0; k < newT.RowsCount; k++)
                        {
                            if (t.style != 4)
                            {
                                recIdx = dt.AddRow();
                            }
                            else
                            {
                                recIdx = k;
                                if (dt.RecordNum <= recIdx) dt.AddRow();
                            }
                            foreach (RtFld fld in newT.Flds())
                            {
                                // Fields the local table does not have are skipped.
                                if (dt.Flds(fld.FldName) == null) continue;
                                dt.SetFldValue(newT.FldValue(fld.RtfId, k), fld.RtfId, recIdx, newT.FldSource(fld.RtfId, k));
                                dt.SetFldUiProp(fld.FldName, recIdx, new FldUiProp(newT.GetFldUiProp(fld.FldName, k)));
                            }
                        }
                        // Cross tables send the whole table in the requested input form. Other
                        // tables send only the last record index written.
                        if (t.style == 4)
                        {
                            _JsonObjAddOneDt(newT.RttId, "", "", crossTabInput);
                        }
                        else
                        {
                            _JsonObjAddOneDt(newT.RttId, recIdx.ToString());
                        }
                    }
                }
                else
                {
                    // Outside the add-row path, the returned table replaces or adds the local one.
                    // Multi-record tables are sent whole, and single-record tables are sent
                    // through t0 once after the loop.
                    m_oMbFormData.AddTable(newT);
                    if (newT.MultiRecords)
                    {
                        _JsonObjAddOneDt(newT.RttId);
                    }
                    else
                    {
                        mainChanged = true;
                    }
                }
            }
            // t0 is built only once, after all tables are merged, and includes every single-record
            // field.
            if (mainChanged) _JsonObjAddMainTable();
        }

        private void _CopyTableRngInfo(IESFormTable targetT, IESFormTable sourceT)
        {
            foreach (RtFld fld in sourceT.Flds())
            {
                if (targetT.Flds(fld.FldName) != null)
                {
                    // Locations are updated in place on the target's field objects, and only for
                    // fields present in both tables.
                    RtLocation loc = targetT.Flds(fld.FldName).Location;
                    loc.R1 = fld.Location.R1;
                    loc.C1 = fld.Location.C1;
                }
            }
            if (sourceT.LayoutStyle == 4)
            {
                targetT.CountRn = sourceT.CountRn;
                targetT.CountCn = sourceT.CountCn;
            }
        }

        /// <summary>
        /// 处理服务器端返回的单元格值变化
        /// </summary>
        private void _DealRtnDataFromESWebCore_resArrV(ArrayList resArrV, bool fromRequest = false)
        {
            //rttId -> [变化的行, 变化的字段]
            Dictionary<int, List<int>[]> changed = new Dictionary<int, List<int>[]>();
            int act = 0;
            foreach (Dictionary<string, object> item in resArrV)
            {
                int rttId = (int)item["t"];
                int rtfId = (int)item["f"];
                string v = item["v"].ToString();
                int pos = (int)item["pos"];
                string txt = item.ContainsKey("txt") ? item["txt"].ToString() : "";
                string src = item.ContainsKey("src") ? item["src"].ToString() : "";

                IESFormTable dt = m_oMbFormData.FormTables[m_oMbFormData.GetTableNameByRttId(rttId)];
                // As when loading tables, link fields with no source use txt instead.
                if (dt.Flds(dt.FldName(rtfId)).BaseType == CESEnum_BaseType.esBaseTypeLink && String.IsNullOrEmpty(src))
                {
                    src = (item.ContainsKey("txt") && item["txt"] != null) ? item["txt"].ToString() : "";
                }

                // Single-record tables always accept the change. Multi-record tables accept it
                // only within their existing records, unless the change comes from a calculation
                // request, which may extend the table.
                if (!dt.MultiRecords || (dt.RecordNum != 0 && pos < dt.RecordNum) || fromRequest)
                {
                    if (!changed.ContainsKey(rttId))
                    {
                        changed.Add(rttId, new List<int>[] { new List<int>(), new List<int>() });
                    }
                    if (!changed[rttId][0].Contains(pos)) changed[rttId][0].Add(pos);
                    if (!changed[rttId][1].Contains(rtfId)) changed[rttId][1].Add(rtfId);

                    // A position past the end adds records up to it and marks every field as
                    // changed, so the new records are sent complete. For example, RecordNum 3 with
                    // pos 5 adds records 3, 4 and 5.
                    if (pos >= dt.RecordNum)
                    {
                        act = 1;
                        for (int k = dt.RecordNum; k <= pos; k++)
                        {
                            dt.AddRow();
                        }
                        foreach (RtFld fld in dt.Flds())
                        {
                            if (!changed[rttId][1].Contains(fld.RtfId)) changed[rttId][1].Add(fld.RtfId);
                        }
                    }

                    SetFldValue(v, rtfId, pos, src);
                    string fName = dt.FldName(rtfId);
                    FldUiProp uiProp = new FldUiProp(dt.Flds(fName).UiProp);
                    bool hasS = item.ContainsKey("s");
                    string s = hasS ? item["s"].ToString() : "0";
                    string sn = item.ContainsKey("sn") ? item["sn"].ToString() : "";
                    // With s "1", the cell is read-only exactly when mia is "0".
                    if (s == "1")
                    {
                        uiProp.Readonly = item.ContainsKey("mia") && item["mia"].ToString() == "0";
                    }
                    if (item.ContainsKey("auto") && item["auto"] != null)
                    {
                        string auto = item["auto"].ToString();
                        // An empty or "0" trigger keeps the field's existing trigger.
                        if (auto != "" && auto != "0") uiProp.Trigger = int.Parse(auto);
                    }
                    if (hasS)
                    {
                        uiProp.Refresh(int.Parse(s), sn, item.ContainsKey("sOld") ? int.Parse(item["sOld"].ToString()) : 0);
                    }
                    else if (!String.IsNullOrEmpty(sn))
                    {
                        uiProp.Refresh(sn);
                    }
                    // Text and css are always overwritten and become empty when the item lacks
                    // them.
                    uiProp.Txt = txt;
                    uiProp.Xlcss = (item.ContainsKey("css") && item["css"] != null) ? item["css"].ToString() : "";
                    dt.SetFldUiProp(rtfId, pos, uiProp);
                }
            }

            // act is 1 only when some table grew.
            m_oMbFormData.JsonObj.Add("act", act);
            foreach (int tId in changed.Keys)
            {
                string rows = _List2String(changed[tId][0]);
                string rtfIds = _List2String(changed[tId][1]);
                string tName = m_oMbFormData.GetTableNameByRttId(tId);
                // Multi-record tables send just the changed rows and fields; single-record changes
                // go into t0.
                if (m_oMbFormData.FormTables[tName].MultiRecords)
                {
                    _JsonObjAddOneDt(tId, rows, rtfIds);
                }
                else
                {
                    _JsonObjAddMainTable(rtfIds);
                }
            }
        }

        /// <summary>
        /// 重新生成图表配置
        /// </summary>
        private void _DealRtnDataFromESWebCore_charts()
        {
            Dictionary<string, string> charts = new Dictionary<string, string>();
            foreach (MbChart chart in Charts)
            {
                // Each chart is fed all records of its table as a string DataTable, with one
                // column per field in field order.
                MbFormTable dt = MbFormData.FormTables[MbFormData.GetTableNameByRttId(chart.TabId)];
                System.Data.DataTable table = new System.Data.DataTable();
                Dictionary<int, string> flds = new Dictionary<int, string>();
                foreach (RtFld fld in dt.Flds())
                {
                    table.Columns.Add(fld.FldName);
                    flds.Add(fld.RtfId, fld.FldName);
                }

                List<string> values = new List<string>();
                for (int k = 0; k < dt.RecordNum; k++)
                {
                    foreach (string fName in flds.Values)
                    {
                        values.Add(dt.FldValue(fName, k));
                    }
                    table.Rows.Add(values.ToArray());
                    values.Clear();
                }
                // The generated options are keyed by the chart id as a string.
                charts.Add(chart.ChartId.ToString(), MbFormViewModel.MakeChartOption(chart, table, flds));
            }
            m_oMbFormData.JsonObj.Add("charts", charts);
        }

        /// <summary>
        /// Joins the items' ToString values with the separator. For example, [1,2,3] gives "1,2,3",
        /// and an empty list gives "".
        /// </summary>
        private string _List2String(IEnumerable lst, string spliter = ",")
        {
            StringBuilder sb = new StringBuilder();
            bool first = true;
            foreach (object o in lst)
            {
                if (!first) sb.Append(spliter);
                sb.Append(o.ToString());
                first = false;
            }
            return sb.ToString();
        }

        /// <summary>
        /// 获取可选用户列表
        /// </summary>
        public Hashtable GetUserList(string type, string cls, int position)
        {
            Hashtable rtn = new Hashtable();
            try
            {
                // A null result is treated as failure, and the empty table is returned.
                DataUsersInfoToMb data = innerBook.GetUserList(type, cls, position);
                if (data == null)
                {
                    this.SetErr("MbForm.GetUserList: " + innerBook.err().ErrDescription, innerBook.err().ErrNumber, CESEnum_ErrType.DBErr);
                    return rtn;
                }
                rtn = data.ToJson();
            }
            catch (Exception e)
            {
                this.SetErr(e);
            }
            return rtn;
        }

        /// <summary>
        /// 回退工作事项
        /// </summary>
        public bool BackWorkItem(HttpSessionStateBase stateBase = null)
        {
            int errNumber = 0;
            string errDesc = "";
            // Syncs every table and record before asking the book to send the work item back.
            string sParams = _Params4GetBaseBook();
            WebBookRepo baseBookRepo = innerBook.GetBaseBook(m_oMbFormProp.kk, sParams);
            if (!innerBook.BackWorkItem(baseBookRepo, stateBase, ref errNumber, ref errDesc))
            {
                this.SetErr(errDesc, errNumber, CESEnum_ErrType.DBErr);
                return false;
            }
            return true;
        }

        /// <summary>
        /// 打开字段上的链接
        /// </summary>
        public object OpenLink(int rttId, int rowIndex, int rtfId, int r, int c, ref string linkRtId)
        {
            DataOpenLinkToMb data = null;
            try
            {
                // Only the row being opened is synced. The cell position comes from the workbook
                // field, not from the r and c arguments.
                string sParams = _Params4GetBaseBook(rttId, rowIndex);
                WebBookRepo baseBookRepo = innerBook.GetBaseBook(m_oMbFormProp.kk, sParams);
                XlRng rng = innerBook.WebBook.xlTables.GetFld(rtfId).Rng;
                data = innerBook.OpenLink(baseBookRepo, rtfId, rng.r1, rng.c1, rowIndex);
                if (innerBook.err().ErrNumber != 0)
                {
                    this.SetErr("MbForm.OpenLink: " + innerBook.err().ErrDescription, innerBook.err().ErrNumber, CESEnum_ErrType.DBErr);
                }
                else if (data.iLinkType != Enum_LinkType.eLinkToURL)
                {
                    linkRtId = data.sRtId;
                }
                else
                {
                    linkRtId = "0";
                }
            }
            catch (Exception)
            {
                this.SetErr("MbForm.OpenLink: " + innerBook.err().ErrDescription, innerBook.err().ErrNumber, CESEnum_ErrType.DBErr);
            }
            // The result always carries the book's current error number and message, even after an
            // exception.
            Hashtable rtn = data == null ? new Hashtable() : data.ToJson();
            rtn.Add("err", innerBook.err().ErrNumber);
            rtn.Add("msg", innerBook.err().ErrDescription);
            return rtn;
        }

        /// <summary>
        /// 下载链接文件，返回文件的站点路径
        /// </summary>
        public bool DownloadLinkFile(string linkno, ref string src)
        {
            try
            {
                // An empty link number is treated as success, and src is left as passed.
                if (String.IsNullOrEmpty(linkno)) return true;
                if (innerBook.err().ErrNumber != 0)
                {
                    this.SetErr("MbForm.DownloadLinkFile: " + innerBook.err().ErrDescription, innerBook.err().ErrNumber, CESEnum_ErrType.DBErr);
                    return false;
                }
                innerBook.DownloadLinkFile(linkno, ref src);
                // Turns the book's path into an application path through the bound request, so ctx
                // must be set before this is called.
                src = EsWeb.Utility.Extensions.ApplicationPath(ctx.Request, src);
                return true;
            }
            catch (Exception e)
            {
                this.SetErr(e);
                return false;
            }
        }

        public string GetStsXmlToJson()
        {
            return innerBook.GetStsXmlToJson();
        }

        /// <summary>
        /// 把表单数据同步到服务器端工作簿
        /// </summary>
        public void FlushData()
        {
            // Sends all local values to the workbook without asking the server for anything else.
            string sParams = _Params4GetBaseBook();
            innerBook.GetBaseBook(m_oMbFormProp.kk, sParams);
        }

        /// <summary>
        /// One serialized cell: t is the sheet id, r and c are zero-based by the time they are
        /// sent, and v is the text value.
        /// </summary>
        private class _FormCell
        {
            public int t { get; set; }
            public int r { get; set; }
            public int c { get; set; }
            public string v { get; set; }
        }

        /// <summary>
        /// One cross-table record. r and c are its concatenated header values, v is its data value,
        /// and flds keeps every field's value in field order for placement.
        /// </summary>
        private class CrossItem
        {
            public string r;
            public string c;
            public string v;
            public Dictionary<RtFld, string> flds = new Dictionary<RtFld, string>();
        }
    }
}
