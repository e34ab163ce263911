/*
 * Acts as the server-side model for one workflow form backed by the ESWeb10 engine. NewCase,
 * OpenCase or DoWi first asks the engine for a case or work item and copies the returned tables,
 * dropdowns and tree filters into MbFormData; that call also stores the session key kk that every
 * later call uses to find the engine's book. Each later action builds a fresh EsFuncBook, turns
 * the local cell values into a JSON cell list with _Params4GetBaseBook, and fetches a BaseBook
 * from the session by kk. It then calls the engine, merges the results back into MbFormData and
 * returns MbFormData.JsonObj serialized as the reply. A context must be bound first, through the
 * three-argument constructor or BindContext, because nearly every engine call reads ctx.Session.
 * Most failures are recorded through base.SetErr and reported as false, an empty value or a
 * pushResult of -1 rather than thrown.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;
using System.Resources;
using System.Collections;
using System.Reflection;
using System.IO;
using System.Web;
using System.Web.UI.WebControls;

using ESWeb10;
using Newtonsoft.Json;
using ESFramework;

using ObmeNix.Resource;

namespace ObmeNix.Models {
	/// <summary>
	/// 自定义表单模型对象
	/// </summary>
	public class MbForm:ESBaseObj {
	    /// <summary>
	    /// Auto-property override of the base type's member; nothing in this class reads or writes
	    /// it.
	    /// </summary>
	    public override CLDBCommon.DBMSTypes DBMSType2 { get; set; }
		/// <summary>
		/// Created in the constructor and filled by the open calls; RtId, kk, ReadOnly, RcId and
		/// WiId are read by almost every engine call below.
		/// </summary>
		private MbFormProp m_oMbFormProp; // 与MVC表单相关的属性
		/// <summary>
		/// 与MVC表单相关的属性
		/// </summary>
		public MbFormProp MbFormProp {
			get {
				return m_oMbFormProp;
			}
		}

		/// <summary>
		/// Local copy of the form: tables keyed by table name, the rtfId index, dropdown cache and
		/// the JsonObj buffer that each reply builder clears and refills.
		/// </summary>
		private MbFormData m_oMbFormData; // 表单的数据
		/// <summary>
		/// 表单数据对象
		/// </summary>
		public MbFormData MbFormData {
			get {
				return m_oMbFormData;
			}
		}

		/// <summary>
		/// Replaced with a new EsFuncBook at the start of each engine-backed method, so its err()
		/// reflects only the call that created it.
		/// </summary>
		private ESWeb10.ESWeb10.EsFuncBook innerBook; // ESWebCore库对象
		/// <summary>
		/// An empty connInfo until _Bind runs; after that it is the login connection whose
		/// m_stateForEsCore3 the repositories and engine calls use.
		/// </summary>
		private ESWeb10.ESWeb10.connInfo thisConn;
		/// <summary>
		/// Null until _Bind or BindContext runs; any method that touches ctx.Session or ctx.Server
		/// before then throws inside its try and reports the error.
		/// </summary>
		private HttpContext ctx;
		/// <summary>
		/// Connection state handed to WfTaskRepository and ESCasePic; with the controller
		/// constructor it is conn.m_stateForEsCore3.
		/// </summary>
		private CESTypeConnState m_st; // 连接状态对象

		/// <summary>
		/// 构造函数
		/// </summary>
		/// <param name="rtId">方案Id</param>
		/// <param name="st">连接状态对象</param>
		public MbForm (string rtId,CESTypeConnState st) {
			// The string results start as empty strings so their getters return "" rather than
			// null when Save has not filled them.
			m_oMbFormData = new MbFormData (  );
			thisConn = new ESWeb10.ESWeb10.connInfo (  );
			m_sTasksInfo = "";
			m_sPromptNextMsg = "";
			m_sOkDesc = "";
			m_sUpdId = "";
			m_sDftRtId = "";

			m_st = st;
			m_oMbFormProp = new MbFormProp (  );
			// RtId is the only form property known at construction; kk, RcId and WiId arrive later
			// from NewCase, OpenCase or DoWi.
			m_oMbFormProp.RtId = rtId;//设置rtid，户主修改基础数据
		}
		/// <summary>
		/// 由Controller调用的构造函数：登录的连接与请求的HttpContext
		/// </summary>
		public MbForm ( string rtId,ESWeb10.ESWeb10.connInfo conn,HttpContext context ) : this ( rtId,conn.m_stateForEsCore3 ) {
			// The base constructor runs first with conn.m_stateForEsCore3 as the state, and only
			// then are the real connection and context stored over the empty placeholder.
			_Bind ( conn,context );
		}
		/// <summary>
		/// 由Controller调用的设置公共属性的方法
		/// </summary>
		/// <param name="conn">数据库连接参数对象</param>
		/// <param name="context">HttpContext</param>
		private void _Bind (ESWeb10.ESWeb10.connInfo conn,HttpContext context) {
			thisConn = conn;
			ctx = context;
		}

		/// <summary>
		/// 由Controller调用的设置公共属性的方法
		/// </summary>
		/// <param name="context">HttpContext</param>
		public void BindContext (HttpContext context) {
			// Replaces only the request context and leaves the connection and all loaded form data
			// as they are.
			ctx = context;
		}

		/// <summary>
		/// 获取错误信息对象
		/// </summary>
		public CESError ErrInfo {
			get {
				// Exposes the error object that base.SetErr fills throughout this class.
				return base.ErrInfo;
			}
		}

		/// <summary>
		/// Only stored and returned here; callers set and read it.
		/// </summary>
		private bool m_bCanDelete;
		/// <summary>
		/// 是否允许删除
		/// </summary>
		public bool CanDelete {
			get {
				return m_bCanDelete;
			}
			set {
				m_bCanDelete = value;
			}
		}

		private bool m_bCanUndo;
		/// <summary>
		/// 是否允许撤回
		/// </summary>
		public bool CanUndo {
			get {
				return m_bCanUndo;
			}
			set {
				m_bCanUndo = value;
			}
		}

		/// <summary>
		/// Only stored and returned here; no method in this class assigns it.
		/// </summary>
		private string m_sLstWiId;
		/// <summary>
		/// 最新一条待办的Id
		/// </summary>
		public string LstWiId {
			get {
				return m_sLstWiId;
			}
			set {
				m_sLstWiId = value;
			}
		}

		/// <summary>
		/// 表单解析所得的数据库表模型对象列表
		/// </summary>
		public Dictionary<string,IESFormTable> Tables {
			get {
				// Returns MbFormData.FormTables, whose keys are the table names that
				// GetTableAndFldNameByRtfId hands back.
				return m_oMbFormData.FormTables;
			}
		}

		/// <summary>
		/// Zero until _GetTaskInfo or _GetTaskInfo_NewCase finds a task; passed as the task
		/// argument when EsFuncBook is built in NewCase, DoWi, ExecRules, FldChanged, AddEmptyRow,
		/// GetList, GetTree and the sign methods.
		/// </summary>
		private int m_iTaskId; // 当前工步的Id
		/// <summary>
		/// 当前工步的Id
		/// </summary>
		public int TaskId {
			get {
				return m_iTaskId;
			}
			set {
				m_iTaskId = value;
			}
		}

		private string m_strTaskName; // 当前工步的名称
		/// <summary>
		/// 当前工步的名称
		/// </summary>
		public string TaskName {
			get {
				return m_strTaskName;
			}
			set {
				m_strTaskName = value;
			}
		}

		/// <summary>
		/// Written only by Save, and only when the engine returns a non-empty tasksInfo; otherwise
		/// it keeps "" or the value of an earlier save.
		/// </summary>
		private string m_sTasksInfo;
		/// <summary>
		/// 生成的待办列表信息, [t:[wiId1, tId1, tName1,lockedLn1],[wiId2, tId2, tName2,lockedLn2],...]
		/// </summary>
		public string TasksInfo {
			get {
				return m_sTasksInfo;
			}
		}

		/// <summary>
		/// Written only by Save, and only when the book is not a link object and the engine sent a
		/// prompt.
		/// </summary>
		private string m_sPromptNextMsg;
		/// <summary>
		/// ESWeb2发出的提示本步完成信息
		/// </summary>
		public string PromptNextMsg {
			get {
				return m_sPromptNextMsg;
			}
		}

		/// <summary>
		/// Written by Save under the same conditions as PromptNextMsg.
		/// </summary>
		private string m_sOkDesc;
		/// <summary>
		/// 返回的消息
		/// </summary>
		public string OkDesc {
			get {
				return m_sOkDesc;
			}
		}

		/// <summary>
		/// Written by Save whenever the engine returns a non-empty updId.
		/// </summary>
		private string m_sUpdId;
		/// <summary>
		/// 修改后不用重算即发出的系统更新日志Id
		/// </summary>
		public string UpdId {
			get {
				return m_sUpdId;
			}
		}

		/// <summary>
		/// Starts as "" and is changed only through the setter.
		/// </summary>
		private string m_sDftRtId;
		/// <summary>
		/// 发起方案工步的默认方案Id，使用在前台界面多选式功能菜单显示节点
		/// </summary>
		public string DftRtId {
			get {
				return m_sDftRtId;
			}
			set {
				m_sDftRtId = value;
			}
		}

		private bool m_bCanWatchWfProc;
		/// <summary>
		/// 当前用户是否可以查看当前案例实例的流程图
		/// </summary>
		public bool CanWatchWfProc {
			get {
				return m_bCanWatchWfProc;
			}
			set {
				m_bCanWatchWfProc = value;
			}
		}

		/// <summary>
		/// When non-null, every reply builder calls _DealRtnDataFromESWebCore_charts, so each reply
		/// carries fresh chart options built from the current table data.
		/// </summary>
		private List<MbChart> m_oCharts;
		/// <summary>
		/// 视图列表信息
		/// </summary>
		public List<MbChart> Charts {
			get {
				return m_oCharts;
			}
			set {
				m_oCharts = value;
			}
		}

		/// <summary>
		/// Overwritten by every successful Save with the engine's promptNextSilent flag.
		/// </summary>
		private bool m_bPromptNextSilent;
		/// <summary>
		/// 不弹出发起新工步对话框
		/// </summary>
		public bool PromptNextSilent {
			get {
				return m_bPromptNextSilent;
			}
			set {
				m_bPromptNextSilent = value;
			}
		}

		/// <summary>
		/// 给出某个表中顶一个字段所属的表模型标识Id
		/// </summary>
		/// <param name="rtfId">字段标识Id</param>
		/// <returns>表模型标识Id</returns>
		public int RttIdOf (int rtfId) {
			// Stays 0 when the lookup throws, so callers get 0 for an unknown rtfId and find the
			// reason in ErrInfo.
			int rttId = 0;
			string tableName = "";
			string fldName = "";
			try {
				// Only rttId is used here; the table and field names are filled because the lookup
				// method hands back all three.
				m_oMbFormData.GetTableAndFldNameByRtfId (rtfId, out tableName, out fldName, out rttId);
			} catch (Exception ex) {
				base.SetErr (ex);
			}

			return rttId;
		}

		/// <summary>
		/// 根据工步待办Id获取当前工步的信息
		/// </summary>
		/// <param name="wiId">工步待办Id</param>
		private void _GetTaskInfo ( string wiId ) {
			// Reads the work item by its Id through a repository on the engine state; when none is
			// found, TaskId, TaskName and ReadOnlyTask keep their earlier values.
			cWorkItemRepo wiRepo = new cWorkItemRepo (  );
			wiRepo.Connect ( thisConn.m_stateForEsCore3,"",""  );
			cWorkItem wk = wiRepo.GetOne ( wiId );
			if ( wk != null ) {
				TaskId = wk.TId;
				TaskName = wk.TName;
				// Marks the task read-only in the form properties when the work item says so,
				// separate from the ReadOnly flag that views set.
				m_oMbFormProp.ReadOnlyTask = wk.IfReadOnly;
			}
		}

		private void _GetTaskInfo_NewCase () {
			// Takes the scheme's first step from the workflow task repository, so a new case opens
			// with that step's Id and name.
			WfTaskRepository repo = new WfTaskRepository ( m_st );
			WfTask task = repo.GetFirstStep ( m_oMbFormProp.RtId );
			if ( task != null ) {
				TaskId = task.TaskId;
				TaskName = task.TaskName;
			}
		}

		/// <summary>
		/// 调用ESWebCore库的NewCase函数新建案例
		/// </summary>
		/// <param name="addRecent">是否加入常用方案域</param>
		/// <param name="hasTransData">是否带有传递数据</param>
		/// <returns>是否成功</returns>
		public bool NewCase ( bool addRecent = true,bool hasTransData = false ) {
			try {
				// Runs before the book is built because TaskId is passed to the EsFuncBook
				// constructor.
				_GetTaskInfo_NewCase (  );
				// The read-only argument is false, as a new case is always editable.
				innerBook = new ESWeb10.ESWeb10.EsFuncBook ( thisConn,ctx.Session,m_oMbFormProp.RtId,
					false,null,TaskId );

				// A non-zero engine error right after construction means the scheme could not be
				// opened, so the method stops before NewCase.
				if ( innerBook.err (  ).ErrNumber != 0 ) {
					base.SetErr ( "新建案例打开方案库出错，"+innerBook.err (  ).ErrDescription,innerBook.err (  ).ErrNumber,CESEnum_ErrType.Db );
					return false;
				}
				string rcId = "";
				string wiId = ""; // 首工步工作待办Id
				// rcId and wiId go in empty and are filled by the engine with the new case Id and
				// the first step's work item Id; a null result means the case could not be
				// created.
				DataRepCaseToMb data = innerBook.NewCase ( ref rcId,ref wiId,false,"",addRecent,hasTransData );
				if ( data == null ) {
					base.SetErr ( "打开新建案例出错，"+innerBook.err (  ).ErrDescription,innerBook.err (  ).ErrNumber,CESEnum_ErrType.Db );
					return false;
				}

				m_oMbFormProp.RcId = rcId;
				m_oMbFormProp.WiId = wiId;
				// Loads tables, dropdowns, tree filters and the kk key; later calls depend on kk
				// being set here.
				_GetDataFromInnerObj ( data,false );
				// Set only after the data is copied, so the form counts as new only when creation
				// succeeded.
				m_oMbFormProp.IsNewForm = true;
				// Reads the flags from the book just used, so the value matches this scheme.
				m_oMbFormProp.CanSaveTempWi = _CanSaveTempWi ( innerBook );
				return true;
			} catch ( Exception ex ) {
				base.SetErr ( ex );
				return false;
			}
		}

		/// <summary>
		/// 调用ESWebCore库的NewCase函数获取案例（打开、查看）
		/// </summary>
		/// <param name="rcId">案例Id</param>
		/// <param name="readOnly">是否只读</param>
		/// <param name="addRecent">是否加入常用方案域</param>
		/// <returns>是否成功</returns>
		public bool OpenCase ( string rcId,bool readOnly = false,bool addRecent = true ) {
			// Set before the try, so the flag stays even when opening fails.
			m_oMbFormProp.ReadOnly = readOnly;
			try {
				string wiId = "";
				// No TaskId is passed here, unlike NewCase and DoWi, and the readOnly flag goes to
				// both the book and NewCase.
				innerBook = new ESWeb10.ESWeb10.EsFuncBook ( thisConn,ctx.Session,m_oMbFormProp.RtId,readOnly,null );
				if ( innerBook.err (  ).ErrNumber != 0 ) {
					base.SetErr ( "打开历史案例打开方案库出错，"+innerBook.err (  ).ErrDescription,innerBook.err (  ).ErrNumber,CESEnum_ErrType.Db );
					return false;
				}
				// 工作待办Id
				DataRepCaseToMb data = innerBook.NewCase ( ref rcId,ref wiId,readOnly,"",addRecent,false );
				if ( data == null ) {
					base.SetErr ( "打开历史案例出错，"+innerBook.err (  ).ErrDescription,innerBook.err (  ).ErrNumber,CESEnum_ErrType.Db );
					return false;
				}
				_GetDataFromInnerObj ( data,false );
				m_oMbFormProp.RcId = rcId;
				m_oMbFormProp.CanSaveTempWi = _CanSaveTempWi ( innerBook );
				return true;
			} catch ( Exception ex ) {
				base.SetErr ( ex );
				return false;
			}
		}

		/// <summary>
		/// 调用ESWebCore库的NewCase函数获取一个工步待办（打开、重办、查看）
		/// </summary>
		/// <param name="wiId">工步待办Id</param>
		/// <param name="rcId">案例Id</param>
		/// <param name="redo">重办标志</param>
		/// <param name="view">仅查看</param>
		/// <returns>是否成功</returns>
		public bool DoWi ( string wiId,string rcId = "",bool redo = false,bool view = false ) {
			// A view always forces the form read-only; otherwise ReadOnly is left as it was.
			if ( view == true ) {
				MbFormProp.ReadOnly = true;
			}
			try {
				// Loads TaskId before the book is built, since the book receives it.
				_GetTaskInfo ( wiId );

				// The book itself is opened with read-only false even for a view; read-only is
				// conveyed through the view flag passed to NewCase.
				innerBook = new ESWeb10.ESWeb10.EsFuncBook ( thisConn,ctx.Session,m_oMbFormProp.RtId,
					false,null,TaskId );
				if ( innerBook.err (  ).ErrNumber != 0 ) {
					base.SetErr ( "办理案例工步打开方案库，"+innerBook.err (  ).ErrDescription,innerBook.err (  ).ErrNumber,CESEnum_ErrType.Db );
					return false;
				}
				// Chooses the open mode: view=true gives "ifView" whatever redo is, view=false
				// with redo=true gives "redo", and both false give "recheck".
				string tp = ( view == true ) ? "ifView" : ( redo == true ? "redo" : "recheck" );
				// 工作待办Id
				DataRepCaseToMb data = innerBook.NewCase ( ref rcId,ref wiId,view,tp,true,false );
				if ( data == null ) {
					base.SetErr ( "打开办理案例工步出错，"+innerBook.err (  ).ErrDescription,innerBook.err (  ).ErrNumber,CESEnum_ErrType.Db );
					return false;
				}
				// Copies the engine's data first and then stores RcId and WiId, which NewCase may
				// have filled.
				_GetDataFromInnerObj ( data,false );
				m_oMbFormProp.RcId = rcId;
				m_oMbFormProp.WiId = wiId;

				m_oMbFormProp.CanSaveTempWi = _CanSaveTempWi ( innerBook );

				return true;
			} catch ( Exception ex ) {
				base.SetErr ( ex );
				return false;
			}
		}

		/// <summary>
		/// 暂存当前待办
		/// </summary>
		/// <param name="locationInfos">经纬度信息</param>
		/// <returns>成功返回True，失败返回False</returns>
		public bool SaveTempWi (string locationInfos = "") {
			// The temporary save sends the whole form: every table and every record.
			try {
				innerBook = new ESWeb10.ESWeb10.EsFuncBook ( thisConn,ctx.Session,m_oMbFormProp.RtId,
					m_oMbFormProp.ReadOnly,null );
                // rttId 0 with rowIndex -1 selects all tables and all records in
                // _Params4GetBaseBook.
                string param = _Params4GetBaseBook(0, -1); // 获取所有数据
                ESWeb10.ESWeb10.IEsWebPushResult eswebPushContext = new ESWeb10.ESWeb10.IEsWebPushResult(); // esCore返回的消息容器
                // kk, set when the case was opened, picks the engine's book from the session;
                // param carries the local cell values.
                ESWeb10.ESWeb10.BaseBook baseBook = ESWeb10.ESWeb10.EsFuncBook.GetBaseBook(thisConn, ctx.Session, m_oMbFormProp.kk, eswebPushContext, param);

				bool b = innerBook.SaveTempWi (baseBook,locationInfos);
				if ( b == false ) {
					// A false result from the engine returns false without calling SetErr, so
					// ErrInfo may hold nothing about this failure.
					return false;
				}
			} catch ( Exception ex ) {
				base.SetErr ( ex );
				return false;
			}
			return true;
		}
		/// <summary>
		/// 当前方案是否允许暂存待办
		/// </summary>
		/// <param name="innerBook">ESWebCore库对象</param>
		/// <returns>是否允许暂存</returns>
		private bool _CanSaveTempWi (ESWeb10.ESWeb10.EsFuncBook innerBook) {
			// Reads the properties of the base book that the given book currently holds.
			ESWeb10.ESWeb10.BookProp bookProp = innerBook.BaseBook ().BookProp;
			// Both conditions must hold: CanSaveTempWi true and NoTempSave false. For example
			// CanSaveTempWi=true with NoTempSave=true gives false.
			return bookProp.CanSaveTempWi && !bookProp.NoTempSave;
		}

		/// <summary>
		/// 调用ESWebCore库的SaveCase函数保存案例，产生表单中相关的JSON数据
		/// </summary>
		/// <param name="selectedUsers">选择的系统用户列表</param>
		/// <param name="locationInfos">经纬度信息</param>
		/// <returns>成功返回True，失败返回False</returns>
		public bool Save (string selectedUsers = "", string locationInfos = "") {
			// Order of the steps: send all local cells to the engine, run data validation if the
			// template asks for it, call SaveCase, then copy the messages and Ids from the result.
			try {
				innerBook = new ESWeb10.ESWeb10.EsFuncBook ( thisConn,ctx.Session,m_oMbFormProp.RtId,
					m_oMbFormProp.ReadOnly,null );

				string param = _Params4GetBaseBook ( 0,-1 ); // 获取所有数据
				ESWeb10.ESWeb10.IEsWebPushResult eswebPushContext = new ESWeb10.ESWeb10.IEsWebPushResult ( ); // esCore返回的消息容器
				ESWeb10.ESWeb10.BaseBook baseBook = ESWeb10.ESWeb10.EsFuncBook.GetBaseBook ( thisConn,ctx.Session,m_oMbFormProp.kk,eswebPushContext,param );

                cTmpRepo tmpRepo = new cTmpRepo();
                tmpRepo.Connect(thisConn.m_stateForEsCore3,"","" );
                // Reads the template record of this scheme by RtId; its Prop.CheckValid decides
                // whether validation runs before saving.
                cTmp tmp = tmpRepo.GetOne(m_oMbFormProp.RtId,CESEnum_KeyName.RtId,false);

                if (tmp.Prop.CheckValid) {
                    Hashtable htForDvs = new Hashtable ();
                    // Fills htForDvs with one Hashtable per validation item, holding keys such as
                    // status, p, msg and rslt.
                    baseBook.moCalculator.appDataValidation(ref htForDvs,null);
                    if (htForDvs.Count != 0) {
                        foreach (object key in htForDvs.Keys) {
                            Hashtable oneDvItemResult = htForDvs[key] as Hashtable;
                            if (oneDvItemResult != null) {
                                // An item blocks the save only when all three hold: status is
                                // false, p is true and msg is non-empty. For example status=false,
                                // p=false, msg="x" is skipped.
                                if (oneDvItemResult.ContainsKey("status") && !(bool)oneDvItemResult["status"] &&
                                    oneDvItemResult.ContainsKey("p") && (bool)oneDvItemResult["p"] &&
                                    oneDvItemResult.ContainsKey("msg") && oneDvItemResult["msg"].ToString() != "") {
                                    // An empty rslt is filled with server message resource 5170
                                    // before the error is recorded.
                                    if (oneDvItemResult.ContainsKey("rslt") && oneDvItemResult["rslt"].ToString() == "") {
                                        oneDvItemResult["rslt"] = ResourceControl.LoadResString("5170", ResourceControl.ServerMsgs);
                                    }
                                    // Stops at the first blocking item. Hashtable enumeration
                                    // order is not defined, so when several items fail, which
                                    // message is reported is not fixed.
                                    base.SetErr(oneDvItemResult["msg"].ToString(), -1, CESEnum_ErrType.Db);
                                    return false;
                                }
                            }
                        }                        
                    }
                }

				// Sends the full book, the push context, the chosen users and the location text; a
				// null result means the engine itself failed.
				DataSaveCaseToMb data = innerBook.SaveCase ( baseBook,eswebPushContext,selectedUsers,locationInfos,false );
				if ( data == null ) {
					base.SetErr ( "保存出错，"+innerBook.err (  ).ErrDescription,innerBook.err (  ).ErrNumber,CESEnum_ErrType.Db );
					return false;
				}
				// A non-empty errDesc means the save was refused even though a result object came
				// back.
				if ( string.IsNullOrEmpty ( data.errDesc ) == false ) {
					if (data.errSpec != null) {
						foreach (object o in data.errSpec) {
							Hashtable eh = (Hashtable)o;
							// Only the first error spec with errType 7 rewrites the message; other
							// types leave errDesc as the engine sent it.
							if (eh.ContainsKey("errType") && Convert.ToInt32(eh["errType"])==7) {
								string strTitle = "";
								if (eh.ContainsKey("actTitle")) {
									strTitle = eh["actTitle"].ToString();
								}
								else {
									// Without actTitle, the title is the name of the engine table
									// whose Id matches actSlotId; if none matches, FirstOrDefault
									// gives null and the concatenation treats it as empty.
									strTitle = (from m in baseBook.EsTables where m.Id.ToString() == eh["actSlotId"].ToString() select m.Name).FirstOrDefault();
								}
								// The new message is title + the spec's errDesc + server message
								// resource 5229, replacing the engine's errDesc.
								data.errDesc = strTitle + eh["errDesc"] + ResourceControl.LoadResString("5229",ResourceControl.ServerMsgs);								
								break;
							}
						}
					}
                    // If the prompt already contains the "##ESDLG##" marker the error text is used
                    // as is; otherwise the marker is appended to the error text.
                    if(data.promptMsg.IndexOf("##ESDLG##".ToString()) >= 0) {
                        base.SetErr(data.errDesc, -1, CESEnum_ErrType.Db);
                    }
                    else {
                        base.SetErr(data.errDesc + "##ESDLG##".ToString(),-1,CESEnum_ErrType.Db);
                    }
                    return false;
				}
				// Empty task info leaves the previous value in place.
				if ( string.IsNullOrEmpty ( data.tasksInfo ) == false ) {
					m_sTasksInfo = data.tasksInfo;
				}

				// For a book opened as a link object, the prompt and ok messages are not copied.
				if (baseBook.BookProp.IsLink==false) {
					// 非工步链接对象方式下
					if ( string.IsNullOrEmpty ( data.promptMsg ) == false ) {
						m_sPromptNextMsg = data.promptMsg;
					}
					if ( string.IsNullOrEmpty ( data.okDesc ) == false ) {
						m_sOkDesc = data.okDesc;
					}					
				}

				if ( string.IsNullOrEmpty ( data.updId ) == false ) {
					m_sUpdId = data.updId;
				}
				// Copied whether true or false, unlike the string results, which keep their old
				// value when empty.
				PromptNextSilent = data.promptNextSilent;
				return true;
			} catch ( Exception ex ) {
				base.SetErr ( ex );
				return false;
			}
		}

		/// <summary>
		/// 调用ESWebCore库的DeleteCase函数删除案例
		/// </summary>
		/// <param name="rcId">待删除案例的Id</param>
		/// <returns>成功返回True，失败返回False</returns>
		public bool Delete ( string rcId ) {
			// Filled by the engine call and then dropped; only errNum and errInfo are used.
			string rtName = "";
			int errNum = 0;
			string errInfo = "";
			// A static engine call that uses only the connection, so it needs no bound context or
			// open book; it sits outside any try, so an exception reaches the caller.
			bool b = ESWeb10.ESWeb10.EsWebCore.DeleteCase ( thisConn,rcId,m_oMbFormProp.RtId,null,ref rtName,ref errNum,ref errInfo );
			if ( b == false ) {
				base.SetErr ( errInfo,errNum,CESEnum_ErrType.Db );
				return false;
			}
			return true;
		}

		/// <summary>
		/// 调用ESWebCore库的Undo函数撤回待办
		/// </summary>
		/// <param name="wiId">工步待办Id</param>
		/// <param name="rcId">案例Id</param>
		/// <returns>成功返回True，失败返回False</returns>
		public bool Undo ( string wiId,string rcId ) {
			int errNum = 0;
			string errInfo = "";
			// Like Delete, this calls the engine statically with the connection, outside any try.
			bool b = ESWeb10.ESWeb10.EsWebCore.Undo ( thisConn,wiId,ref errNum,ref errInfo,rcId );
			if ( b == false ) {
				base.SetErr ( errInfo,errNum,CESEnum_ErrType.Db );
				return false;
			}
			return true;
		}

		/// <summary>
		/// 执行指定的规则
		/// </summary>
		/// <param name="ruleIds">规则Id集合，以，分隔</param>
		/// <param name="rttId">执行规则的参照表</param>
		/// <param name="rowIndex">表中的记录号</param>
		/// <returns></returns>
		public string ExecRules ( string ruleIds,int rttId,int rowIndex = 0 ) {
			// The caller gets the reply JSON, or "" if anything throws, since that exception is
			// neither recorded nor logged.
			try {
				innerBook = new ESWeb10.ESWeb10.EsFuncBook ( thisConn,ctx.Session,m_oMbFormProp.RtId,
					m_oMbFormProp.ReadOnly,null,TaskId );

				// With rttId non-zero only that table plus every single-record table is sent, and
				// rowIndex narrows that table to one record.
				string param = _Params4GetBaseBook ( rttId,rowIndex ); // 获取某个fCORE_RTTId指定的数据表对象，否则获取全部数据
				ESWeb10.ESWeb10.IEsWebPushResult eswebPushContext = new ESWeb10.ESWeb10.IEsWebPushResult ( ); // esCore返回的消息容器
				ESWeb10.ESWeb10.BaseBook baseBook = ESWeb10.ESWeb10.EsFuncBook.GetBaseBook ( thisConn,ctx.Session,m_oMbFormProp.kk,eswebPushContext,param );

				// The trigger arguments are 0 and "", so the engine runs only the rules listed in
				// ruleIds.
				DataRequestCalToMb data = innerBook.RequestCal ( baseBook,eswebPushContext,0,"",ruleIds );
				// The engine error is recorded but the reply is still built from data, which may
				// then be null and give a plain pushResult of 0.
				if ( innerBook.err (  ).ErrNumber != 0 ) {
					base.SetErr ( "执行规则错误，"+innerBook.err (  ).ErrDescription,innerBook.err (  ).ErrNumber,CESEnum_ErrType.Db );
				}
				return _GetDataAfterRequestCal ( data );
			} catch ( System.Exception ) { 
			}
			return "";
		}

		/// <summary>
		/// 二维码文本解析
		/// </summary>
		/// <param name="v">扫描到的二维码文本</param>
		/// <param name="rtfId">二维码解析，绑定字段id集合（-1表示通过规则解析）</param>
		/// <param name="i">记录序号</param>
		/// <returns></returns>
		public string InterpretQRCode ( string v,int rtfId,int i = 0 ) {
			try {
				// QR text never yields a photo field, so this reference only meets the shared
				// method's signature.
				int photoRtfId = 0;
				// Mode 0 makes the shared method call SplitBarcodeText.
				return SetValueForBindFldStd ( 0,v,rtfId,ref photoRtfId,i );
			} catch ( Exception ex ) {
				base.SetErr ( ex );
				StateManager.log.log ( ErrInfo.ToString (  ) );
				// On failure the error is recorded, logged and returned as a pushResult -1 reply
				// carrying the exception message.
				return JsonConvert.SerializeObject ( new { pushResult = -1,pushInfo = ex.Message } );
			}
		}

        /// <summary>
        /// 处理二代身份证
        /// </summary>
        /// <param name="v">身份证内容</param>
        /// <param name="rtfId">绑定的字段rtfId</param>
        /// <param name="iPhotoRtfId">补充身份证照片的字段rtfId</param>
        /// <param name="rowIndex">记录序号</param>
        /// <returns></returns>
        public string SetIdCardInfo(string v, int rtfId, ref int iPhotoRtfId, int rowIndex = 0) {
            try {
                string jsonStr = "";
                // Mode 1 calls the engine's ID-card handler, which may set iPhotoRtfId to the
                // field that should receive the card photo.
                jsonStr = SetValueForBindFldStd(1,v,rtfId,ref iPhotoRtfId,rowIndex);
                // Zero means no photo field, and the reply from the card text is returned as is.
                if (iPhotoRtfId != 0 ) { //有补充身份证照片字段
                    string tableName = "";
                    string fldName = "";
                    int rttId = 0;
                    MbFormData.GetTableAndFldNameByRtfId(iPhotoRtfId, out tableName, out fldName, out rttId);

                    innerBook = new ESWeb10.ESWeb10.EsFuncBook(thisConn,ctx.Session,m_oMbFormProp.RtId,
                        m_oMbFormProp.ReadOnly,null );
                    ESWeb10.ESWeb10.IEsWebPushResult eswebPushContext = new ESWeb10.ESWeb10.IEsWebPushResult(); // esCore返回的消息容器
                    // This overload gets no cell list, unlike the GetBaseBook calls that pass
                    // param.
                    ESWeb10.ESWeb10.BaseBook ebk = ESWeb10.ESWeb10.EsFuncBook.GetBaseBook(thisConn,ctx.Session,MbFormProp.kk,eswebPushContext );

                    string optVal = "IDC";
                    // Takes the eleventh '|'-separated part of the card text as the server-side
                    // photo path; text with fewer parts throws and ends in the catch below.
                    string rtfv1 = v.Split('|')[10].ToString();
                    string fnameExt = System.IO.Path.GetFileName(rtfv1);//后台服务器端文件名示例：1.android.1022.jpg
                    // Keeps the part before the first dot: the example "1.android.1022.jpg" gives
                    // "1".
                    string fname = fnameExt.Split('.')[0];

                    //处理存放在服务器端的待上传文件名称
                    string filedName = "";
                    int fieldRtfId = 0;
                    _GetFldProp ( iPhotoRtfId,rowIndex,out filedName,out fieldRtfId );
                    // Builds the features key as name|sheet-row-col-rtfId. For example name "1",
                    // cell "2_5_3" and rtfId 17 give "1|2-5-3-17".
                    string features = fname+"|"+filedName.Replace('_','-')+"-"+iPhotoRtfId.ToString();

                    DataRequestCalToMb data = new DataRequestCalToMb();
                    string addType = "";
                    // Attaches the existing file to the photo field with option "IDC"; a failure
                    // is recorded but does not stop the local update below.
                    if (!innerBook.ProcFileWithExistsFile(ctx.Server, 
                        ebk, eswebPushContext, optVal, features, 
                        rtfv1, null, fnameExt, "edit", 
                        "", ref data, ref addType, ""))
                    {
                        base.SetErr(innerBook.err().ErrDescription, innerBook.err().ErrNumber, CESEnum_ErrType.Db);
                    }
                    // The photo field's value becomes the base name and its source the full server
                    // path.
                    SetFldValue(fname, iPhotoRtfId,rowIndex,rtfv1);
                }
                return jsonStr;
            }
            catch (Exception ex) {
                base.SetErr(ex);
                StateManager.log.log(ErrInfo.ToString());
                // On failure the error is recorded and logged and "" is returned, unlike
                // InterpretQRCode, which returns an error reply.
                return "";
            }
        }

		/// <summary>
		/// 处理扫描到的二维码和身份证
		/// </summary>
		/// <param name="BarcodeOrIdCard">0-二维码，1-身份证</param>
		/// <param name="v">扫描到的二维码文本或身份证解析文本</param>
		/// <param name="rtfId">二维码解析，绑定字段id集合（-1表示通过规则解析）</param>
		/// <param name="photoRtfId">补充身份证照片的字段rtfId</param>
		/// <param name="i">记录序号</param>
        /// <returns></returns>
        private string SetValueForBindFldStd(int BarcodeOrIdCard, string v, int rtfId, ref int photoRtfId, int i = 0) {

			string tableName = "";
			string fldName = "";
			int rttId = 0;
			// Resolves the bound field's table so that only that table, plus the single-record
			// tables, is sent.
			MbFormData.GetTableAndFldNameByRtfId ( rtfId,out tableName,out fldName,out rttId );


			innerBook = new ESWeb10.ESWeb10.EsFuncBook ( thisConn,ctx.Session,m_oMbFormProp.RtId,
					m_oMbFormProp.ReadOnly,null );
			// FormTables throws KeyNotFoundException when the rtfId was not found and tableName
			// stayed empty; the public callers catch it.
			string param = _Params4GetBaseBook ( m_oMbFormData.FormTables [ tableName ].RttId,i ); // 获取全部数据
			ESWeb10.ESWeb10.IEsWebPushResult eswebPushContext = new ESWeb10.ESWeb10.IEsWebPushResult ( ); // esCore返回的消息容器
			ESWeb10.ESWeb10.BaseBook baseBook = ESWeb10.ESWeb10.EsFuncBook.GetBaseBook ( thisConn,ctx.Session,m_oMbFormProp.kk,eswebPushContext,param );

			string filedName = "";
			int fieldRtfId = 0;
			// Turns the field and row into the cell id sheet_row_col, for example "2_5_3".
			_GetFldProp ( rtfId,i,out filedName,out fieldRtfId );
			// Builds the suffix "|" + cell id with '_' turned into '-' + "-" + rtfId. For example
			// "2_5_3" and rtfId 17 give "|2-5-3-17".
			string tmpNoExt = @"|"+filedName.Replace ( '_','-' )+"-"+rtfId.ToString ( );

			DataRequestCalToMb data;
            // 0 decodes barcode text and 1 an ID-card read; any other mode gives an empty result
            // object, so the reply carries only pushResult 0.
            switch (BarcodeOrIdCard)
            {
                case 0: data = innerBook.SplitBarcodeText(baseBook,eswebPushContext,tmpNoExt,v);
                    break;
                case 1: data = innerBook.SetIdCardInfo(baseBook, eswebPushContext, tmpNoExt, v, ref photoRtfId);
                    break;
                default: data = new DataRequestCalToMb();
                    break;
            }
			

			// A parse error is recorded and logged, but the reply is still built from whatever
			// data came back.
			if ( innerBook.err (  ).ErrNumber != 0 ) {
                base.SetErr("服务端解析错误，"+innerBook.err().ErrDescription,innerBook.err().ErrNumber,CESEnum_ErrType.Db); 
                StateManager.log.log(ErrInfo.ToString());
			}

            return _GetDataAfterRequestCal ( data );
		}

		/// <summary>
		/// 为表单的某个字段设置新值
		/// </summary>
		/// <param name="v">新值</param>
		/// <param name="rtfId">字段Id</param>
		/// <param name="i">表中的记录号</param>
		/// <param name="coerce">强制更新</param>
		/// <param name="dataValidation">是否进行 数据有效性校验</param>
		/// <returns></returns>
		public string FldChanged (string v, int rtfId, int i = 0, bool coerce = false, bool dataValidation = false) {
			// An unchanged value returns "" without calling the engine unless coerce is true. This
			// and the local write sit outside the try, so an unknown rtfId makes FldValue or
			// SetFldValue throw to the caller.
			if (FldValue(rtfId,i) == v && coerce == false) {
				return "";
			}
			// The new value is stored locally first, so the cell list built below already carries
			// it to the engine.
			SetFldValue(v, rtfId, i,"");   
			string rtName, FldName;
			int iRtId;
			MbFormData.GetTableAndFldNameByRtfId(rtfId, out rtName, out FldName, out iRtId);
			try {
				innerBook = new ESWeb10.ESWeb10.EsFuncBook(thisConn,ctx.Session,m_oMbFormProp.RtId,
					m_oMbFormProp.ReadOnly,null,m_iTaskId);
				// FormTables[rtName].RttId is the changed field's table, so that table's record i
				// plus all single-record tables are sent.
				string param = _Params4GetBaseBook(m_oMbFormData.FormTables[rtName].RttId, i); // 获取全部数据
				ESWeb10.ESWeb10.IEsWebPushResult eswebPushContext = new ESWeb10.ESWeb10.IEsWebPushResult(); // esCore返回的消息容器
				ESWeb10.ESWeb10.BaseBook baseBook = ESWeb10.ESWeb10.EsFuncBook.GetBaseBook(thisConn,ctx.Session,m_oMbFormProp.kk,eswebPushContext,param);
				string filedName = "";				
				int fieldRtfId = 0;
				// fieldRtfId receives the field's Trigger flag for this record, not an rtfId; the
				// cell id says which cell changed.
				_GetFldProp(rtfId, i, out filedName, out fieldRtfId);
				if (dataValidation) {
					// When validation is asked for, the fixed value 16 replaces the trigger flag
					// passed to RequestCal.
					fieldRtfId = 16;
				}
				
				DataRequestCalToMb data = innerBook.RequestCal(baseBook,eswebPushContext,fieldRtfId, filedName, "");

				if (innerBook.err().ErrNumber != 0) {
					base.SetErr("错误，" + innerBook.err().ErrDescription, innerBook.err().ErrNumber, CESEnum_ErrType.Db);
				}
				// Validation replies use the dvRslt format; all other replies merge recalculated
				// values back into the form.
				if (dataValidation) {
                    return _GetDvResultFromESWebCore(data);
				}
				return _GetDataAfterRequestCal(data);
			} catch (Exception ex) {
				base.SetErr(ex);
                return JsonConvert.SerializeObject(new { pushResult = -1,pushInfo = ex.Message });
			}
		}

		/// <summary>
		/// 按表模型中记录存储值取值
		/// </summary>
		/// <param name="rtfId">字段标识Id</param>
		/// <param name="i">表中的记录号</param>
		/// <returns>字段值</returns>
		public string FldValue ( int rtfId,int i = 0 ) {
			string tableName = "";
			string fldName = "";
			int rttId = 0;
			try {
				m_oMbFormData.GetTableAndFldNameByRtfId ( rtfId,out tableName,out fldName,out rttId );
				// Reads the value stored for that record; the table decides what an index out of
				// range gives.
				return m_oMbFormData.FormTables[tableName].FldValue ( fldName,i );
			} catch ( Exception ex ) {
				// Any lookup failure is thrown again to the caller, so FldValue never returns a
				// default on error.
				throw ex;
			}
		}

		/// <summary>
		/// 调用ESWebCore库的删除表行记录函数，删除成功则调用MVC的同名函数删除MVC对应的数据表行
		/// </summary>
		/// <param name="rttId">数据表Id，对应主视图-1</param>
		/// <param name="i">表中数据域行（列）号</param>
		/// <returns>Json格式的加工后的删除反馈对象</returns>
		public string RemoveRow ( int rttId,int i ) {
			// Filled from the engine result at the end; an exception replaces it with a pushResult
			// -1 reply.
			string rtn = "";
			try {
				innerBook = new ESWeb10.ESWeb10.EsFuncBook ( thisConn,ctx.Session,m_oMbFormProp.RtId,
					m_oMbFormProp.ReadOnly,null );
				// The engine receives all data before the delete so its rules see the current
				// values.
				string param = _Params4GetBaseBook ( 0,-1 ); // 获取全部数据
				ESWeb10.ESWeb10.IEsWebPushResult eswebPushContext = new ESWeb10.ESWeb10.IEsWebPushResult ( ); // esCore返回的消息容器
				ESWeb10.ESWeb10.BaseBook baseBook = ESWeb10.ESWeb10.EsFuncBook.GetBaseBook ( thisConn,ctx.Session,m_oMbFormProp.kk,eswebPushContext,param );

				// The result holds the values that rules recalculated after the delete, which the
				// reply builder merges back.
				DataDelRowToMb data = innerBook.DeleteRow ( baseBook,eswebPushContext,rttId,i ); // 调用待办知识类中的删除行的函数,得到删除行的规则触发情况

				if ( innerBook.err (  ).ErrNumber != 0 ) {
					base.SetErr ( "错误，"+innerBook.err (  ).ErrDescription,innerBook.err (  ).ErrNumber,CESEnum_ErrType.Db );
					rtn = JsonConvert.SerializeObject ( new { pushResult = -1,pushInfo = ErrInfo.ToString ( ) } );
				}
				string rttname = m_oMbFormData.GetTableNameByRttId ( rttId );
				// The local table drops one record at i after the engine call, so the reply
				// builder sees the shortened table.
				m_oMbFormData.FormTables [ rttname ].RemoveRow ( i,1 );
				// Reply rows at or beyond the new record count of multi-record tables are skipped,
				// because it calls the merge with fromRequest false.
				rtn = _DealRtnDataFromESWebCore_DelRow ( data );// 按现在流行的前后端分离的方式，把rtn发给前台
			} catch ( Exception ex ) {
				rtn = JsonConvert.SerializeObject ( new { pushResult = -1,pushInfo = ex.Message } );
			}

			return rtn;
		}

		/// <summary>
		/// 调用ESWebCore库的新增空行的函数，返回增加行后的JSON数据
		/// </summary>
		/// <param name="rttId">数据表Id，对应主视图-1</param>
		/// <returns>Json格式的加工后的增加行反馈对象</returns>
		public string AddEmptyRow ( int rttId ) {
			string rtn = "";
			try {
				innerBook = new ESWeb10.ESWeb10.EsFuncBook ( thisConn,ctx.Session,m_oMbFormProp.RtId,
					m_oMbFormProp.ReadOnly,null,TaskId ); 
				string param = _Params4GetBaseBook ( 0,-1 ); // 获取全部数据
				// Unlike most calls, no push context is passed to GetBaseBook here.
				ESWeb10.ESWeb10.BaseBook baseBook = ESWeb10.ESWeb10.EsFuncBook.GetBaseBook ( thisConn,ctx.Session,m_oMbFormProp.kk,null,param );

				// The engine returns the tables with the new row, and the reply builder appends
				// that row to the local table.
				DataAddRowToMb data = innerBook.AddRow ( baseBook,rttId );

				if ( innerBook.err (  ).ErrNumber != 0 ) {
					base.SetErr ( "错误，"+innerBook.err (  ).ErrDescription,innerBook.err (  ).ErrNumber,CESEnum_ErrType.Db );
					rtn = JsonConvert.SerializeObject ( new { pushResult = -1,pushInfo = ErrInfo.ToString ( ) } );
				}
				// Overwrites any error reply built just above with the reply from the add-row
				// result.
				rtn = _DealRtnDataFormESWebCore_AddRow ( data,rttId );
			} catch ( Exception ex ) {
				rtn = JsonConvert.SerializeObject ( new { pushResult = -1,pushInfo = ex.Message } );
			}

			return rtn;
		}

		/// <summary>
		/// 接收明细域内容项的录入
		/// </summary>
		/// <param name="rttId">数据表Id</param>
		/// <param name="rowIndex">表中的记录号</param>
		/// <param name="imgs">上传的图片信息</param>
		/// <returns></returns>
		public string AcceptDetEntry ( int rttId,int rowIndex,Dictionary<string,string> imgs ) {
			string rtn = "";
			try {
				// Connects the book and builds the BaseBook from the given record; the reply is
				// only the incoming image map echoed back with pushResult 0.
				innerBook = new ESWeb10.ESWeb10.EsFuncBook ( thisConn,ctx.Session,m_oMbFormProp.RtId,
					m_oMbFormProp.ReadOnly,null );
				string param = _Params4GetBaseBook ( rttId,rowIndex ); // 获取全部数据
				ESWeb10.ESWeb10.IEsWebPushResult eswebPushContext = new ESWeb10.ESWeb10.IEsWebPushResult ( ); // esCore返回的消息容器
				ESWeb10.ESWeb10.BaseBook baseBook = ESWeb10.ESWeb10.EsFuncBook.GetBaseBook ( thisConn,ctx.Session,m_oMbFormProp.kk,eswebPushContext,param );

				return JsonConvert.SerializeObject ( new { pushResult = 0,imgs } );
			} catch (ESProgException pex) {
				// An ESProgException is reported with its full ToString text, other exceptions
				// with Message only.
				rtn = JsonConvert.SerializeObject ( new { pushResult = -1,pushInfo = pex.ToString() } );
			} catch ( Exception ex ) {
				rtn = JsonConvert.SerializeObject ( new { pushResult = -1,pushInfo = ex.Message } );
			}
			return rtn;
		}

		/// <summary>
		/// 为表单的某个字段设置新值
		/// </summary>
		/// <param name="v">新值</param>
		/// <param name="rtfId">字段Id</param>
		/// <param name="i">表中的记录号</param>
		/// <param name="src">值源</param>
		public void SetFldValue ( string v, int rtfId, int i = 0, string src="" ) {

			string tableName = "";
			string fldName = "";
			int rttId = 0;
			try {
				m_oMbFormData.GetTableAndFldNameByRtfId ( rtfId,out tableName,out fldName,out rttId );
				// src is stored with the value and is what GetFldSource returns later; an empty
				// string clears any earlier source.
				m_oMbFormData.FormTables [ tableName ].SetFldValue ( v,fldName,i,src);
			} catch ( Exception ex ) {
				// Like FldValue, a failed lookup is thrown again rather than recorded.
				throw ex;
			}
		}

		/// <summary>
		/// 为表单的某个字段获取输入源
		/// </summary>
		/// <param name="rtfId">字段Id</param>
		public string GetFldSource ( int rtfId,int i = 0 ) {

			string tableName = "";
			string fldName = "";
			int rttId = 0;
			try {
				m_oMbFormData.GetTableAndFldNameByRtfId ( rtfId,out tableName,out fldName,out rttId );
				// Passes the rtfId to the table, not the field name; any failure, such as an
				// unknown rtfId, returns an empty string.
				return m_oMbFormData.FormTables [ tableName ].FldSource ( rtfId,i );
			} catch ( Exception ) {
				return string.Empty;
			}
		}

		/// <summary>
		/// 调用ESWebCore函数关闭正在打开的案例
		/// </summary>
		/// <returns></returns>
		public bool Close () {
			try {
				ESWeb10.ESWeb10.BookProp bp = new ESWeb10.ESWeb10.BookProp ( true,m_oMbFormProp.RtId,m_oMbFormProp.RcId,m_oMbFormProp.WiId,m_oMbFormProp.ReadOnly );
				// Tells the engine that the book held in the session under kk is being left, with
				// fixed flags true and false.
				ESWeb10.ESWeb10.EsWebCore.checkInAtLeave ( ctx.Session,m_oMbFormProp.kk,true,false );

				return true;
			} catch ( Exception ex ) {
				base.SetErr ( ex );

				return false;
			}
		}

		/// <summary>
		/// 取出填写用列表
		/// </summary>
		/// <param name="listName">要取出的是哪个列表，一般为列表type标记</param>
		/// <param name="rtfId">哪个field需要这个列表，多个field可以指向同一个列表</param>
		/// <param name="i">对于明细域，是第几行（从0开始）</param>
		/// <param name="pageNo">页号</param>
		/// <param name="search">搜索条件</param>
		/// <param name="treeName">可选，是否用于树型的列表</param>
		/// <param name="imgflds">可选，是否用于图文检索列表</param>
		public string GetList(string listName, int rtfId, int i = 0, int pageNo = 1, string search = "", string treeName = "", string imgflds = null) {

            string rtn = "";
			try {
				string tableName, fldName;
				int rttId;
				// Resolves the table and field first; both are needed for the row scope and for
				// the field's filter lookup.
				m_oMbFormData.GetTableAndFldNameByRtfId(rtfId, out tableName, out fldName, out rttId);
				innerBook = new ESWeb10.ESWeb10.EsFuncBook(thisConn,ctx.Session,m_oMbFormProp.RtId,
					m_oMbFormProp.ReadOnly,null,m_iTaskId);
				string param = _Params4GetBaseBook(rttId, i); // 获取某个fCORE_RTTId指定的数据表对象，否则获取全部数据
				ESWeb10.ESWeb10.IEsWebPushResult eswebPushContext = new ESWeb10.ESWeb10.IEsWebPushResult(); // esCore返回的消息容器
				ESWeb10.ESWeb10.BaseBook baseBook = ESWeb10.ESWeb10.EsFuncBook.GetBaseBook(thisConn,ctx.Session,m_oMbFormProp.kk,eswebPushContext,param);


                string callBackTag = "";
                // Callback tag of the form rttId_rtfId_row, for example "3_17_0" for rttId 3,
                // rtfId 17 and row 0.
                callBackTag = rttId.ToString() + '_' + rtfId.ToString() + '_' + i.ToString();
				string addition = "";
                // Filters are keyed by list or tree name and were stored by
                // _GetDataFromInnerObj_treeSpec; with no entry the addition is "".
                if (m_oMbFormData.FormTables[tableName].Flds(fldName).UiProp.StdFilters.ContainsKey(listName))
                {
                    addition = m_oMbFormData.FormTables[tableName].Flds(fldName).UiProp.StdFilters[listName];
                }
				DataListToMb data = innerBook.GetPopListData(baseBook,callBackTag,listName,pageNo,addition,search,treeName);

				if (innerBook.err().ErrNumber != 0) {
					base.SetErr("错误，" + innerBook.err().ErrDescription, innerBook.err().ErrNumber, CESEnum_ErrType.Db);
					// The error reply carries the engine's error number as pushResult, not -1.
					rtn = JsonConvert.SerializeObject(new { pushResult = ErrInfo.ErrNumber, pushInfo = ErrInfo.ToString() });
				} else {
					MbPopList popList = new MbPopList();
                    Dictionary<string, string> imgsInfo = null;
                    //下发图文列表输入相关图片
                    if (!string.IsNullOrEmpty(imgflds)) {
                        string imgsSpec = "";
                        // imgflds is a ';'-separated list of field Ids; empty entries are dropped,
                        // and a non-numeric entry makes int.Parse throw into the catch.
                        string[] flds = imgflds.Split(new string[]{";"}, StringSplitOptions.RemoveEmptyEntries);
                        foreach(string fld in flds) {
                            // Locates the column in the list rows whose field Id matches; a field
                            // Id absent from the list is skipped.
                            int iImgFldIndex = data.fIds.IndexOf(int.Parse(fld));
                            if (iImgFldIndex >= 0) {
                                foreach (DataListToMb.DataItemOfList item in data.items) {
                                    if (!string.IsNullOrEmpty(item.v[iImgFldIndex].ToString())) {
                                        // Each non-empty cell adds "value|nm|ext|*|*;", so two
                                        // pictures "a" and "b" give "a|nm|ext|*|*;b|nm|ext|*|*;".
                                        imgsSpec += item.v[iImgFldIndex].ToString() + "|nm|ext|*|*;";
                                    }
                                }
                            }
                        }
                        if (!string.IsNullOrEmpty(imgsSpec)) {
                            imgsInfo = new Dictionary<string,string>();
							// Finds the Temp folder beside bin: "C:\site\bin\x.dll" cuts to
							// "C:\site\", the second Substring keeps "C:\site\" since it already
							// ends with the separator, and the result is "C:\site\Temp\".
							string toBase = new Uri ( System.Reflection.Assembly.GetExecutingAssembly ( ).CodeBase ).LocalPath;
							toBase = toBase.Substring(0,toBase.LastIndexOf("bin"+Path.DirectorySeparatorChar));
							toBase = toBase.Substring(0,toBase.LastIndexOf(Path.DirectorySeparatorChar)+1);
							toBase += "Temp"+Path.DirectorySeparatorChar;

							ESCasePic onePic = new ESCasePic ( );
							onePic.Connect ( m_st,"",""  );

							// Saves the pictures under that folder; the reply keeps only each
							// picture's extension, such as ".jpg", keyed as the map returns them.
							Dictionary<string,string> saveAsPicFPMap = onePic.GetPicsToLocal ( imgsSpec,toBase );
							foreach (string imgKey in saveAsPicFPMap.Keys) {
								imgsInfo.Add(imgKey,Path.GetExtension(saveAsPicFPMap[imgKey]));
							}
						}
                    }

					// popList turns the engine list and the optional picture map into the reply
					// JSON.
					rtn = popList.GetListData(data,imgsInfo);
				}
			} catch ( Exception ex ) {
				rtn = JsonConvert.SerializeObject ( new { pushResult = -1,pushInfo = ex.Message } );
			}
			return rtn;
		}

		/// <summary>
		/// 取出填写树型下拉列表
		/// </summary>
		/// <param name="treeName">要取出的是哪个列表，一般为列表type标记</param>
		/// <param name="rtfId">哪个field需要这个列表，多个field可以指向同一个列表</param>
		/// <param name="i">对于明细域，是第几行（从0开始）</param>
		public string GetTree ( string treeName, int rtfId,int i = 0 ) {
            string rtn = "";
			try {
				string tableName,fldName;
				int rttId = 0;
				m_oMbFormData.GetTableAndFldNameByRtfId ( rtfId,out tableName,out fldName,out rttId );
				innerBook = new ESWeb10.ESWeb10.EsFuncBook ( thisConn,ctx.Session,m_oMbFormProp.RtId,
					m_oMbFormProp.ReadOnly,null,m_iTaskId );
				string param = _Params4GetBaseBook ( rttId,i ); // 获取某个fCORE_RTTId指定的数据表对象，否则获取全部数据
				ESWeb10.ESWeb10.IEsWebPushResult eswebPushContext = new ESWeb10.ESWeb10.IEsWebPushResult ( ); // esCore返回的消息容器
				ESWeb10.ESWeb10.BaseBook baseBook = ESWeb10.ESWeb10.EsFuncBook.GetBaseBook ( thisConn,ctx.Session,m_oMbFormProp.kk,eswebPushContext,param );

				string callBackTag = "";
				// Same rttId_rtfId_row tag as GetList, for example "3_17_0".
				callBackTag = rttId.ToString (  ) +'_'+ rtfId.ToString ( ) +'_'+ i.ToString ( );

				string addition = "";
                // Looks up the filter under the tree's name, the same key
                // _GetDataFromInnerObj_treeSpec stores.
                if (m_oMbFormData.FormTables[tableName].Flds(fldName).UiProp.StdFilters.ContainsKey(treeName))
                {
                    addition = m_oMbFormData.FormTables[tableName].Flds(fldName).UiProp.StdFilters[treeName];
                }
                DataTreeToMb data = innerBook.GetPopTreeData ( baseBook,callBackTag,treeName,addition );

				if ( innerBook.err (  ).ErrNumber != 0 ) {
					base.SetErr ( "错误，"+innerBook.err (  ).ErrDescription,innerBook.err (  ).ErrNumber,CESEnum_ErrType.Db );
					// As in GetList, the error reply uses the engine's error number as pushResult.
					rtn = JsonConvert.SerializeObject ( new { pushResult = ErrInfo.ErrNumber,pushInfo = ErrInfo.ToString (  ) } );
				} else {
					MbTree tabTree = new MbTree (  );
					rtn = tabTree.GetTreeData ( data );
				}
			} catch ( Exception ex ) {
				rtn = JsonConvert.SerializeObject ( new { pushResult = -1,pushInfo = ex.Message } );
			}
			return rtn;
		}

		/// <summary>
		/// 调用ESWebCore库函数获取录入手写输入域的相关信息
		/// </summary>
		/// <returns></returns>
		public Hashtable GetSigns ( int rtfId,int i = 0 ) {
			// An empty Hashtable is returned on every failure path, so callers check ErrInfo to
			// tell failure from no data.
			Hashtable rtn = new Hashtable (  );
			try {
				string tableName,fldName;
				int rttId = 0;
				m_oMbFormData.GetTableAndFldNameByRtfId ( rtfId,out tableName,out fldName,out rttId );
				string param = _Params4GetBaseBook ( rttId,i ); // 获取某个fCORE_RTTId指定的数据表对象，否则获取全部数据
				ESWeb10.ESWeb10.IEsWebPushResult eswebPushContext = new ESWeb10.ESWeb10.IEsWebPushResult ( ); // esCore返回的消息容器
				// The BaseBook is fetched before the EsFuncBook is created; it is only used by
				// GetFldSign below.
				ESWeb10.ESWeb10.BaseBook baseBook = ESWeb10.ESWeb10.EsFuncBook.GetBaseBook ( thisConn,ctx.Session,m_oMbFormProp.kk,eswebPushContext,param );
				innerBook = new ESWeb10.ESWeb10.EsFuncBook ( thisConn,ctx.Session,m_oMbFormProp.RtId,
					m_oMbFormProp.ReadOnly,null,m_iTaskId );
				// Null here means the sign list failed, and the engine error is recorded.
				DataUserSignToMb data = innerBook.GetUserSigns(0);

				if ( data == null ) {
					base.SetErr ( "错误，"+innerBook.err (  ).ErrDescription,innerBook.err (  ).ErrNumber,CESEnum_ErrType.Db );
					return rtn;
				}

				// 手写输入域可设置是否使用签批板版本 
				ESRtFldSign fs = new ESRtFldSign();
				// Reads the sign-field settings for this rtfId and table; the new ESRtFldSign
				// created just above is replaced by this result.
				fs = innerBook.GetFldSign(baseBook,rtfId,rttId);
				
				// Adds the sign-pad flag and the bound field Ids to the engine's sign data before
				// it goes out.
				data.bUseSignPad = fs.UseSignPad;
				data.SignFlds = fs.BindRtfIds;

				rtn = data.ToJson();
				return rtn;
			} catch ( Exception ex ) {
				base.SetErr ( ex );
				return rtn;
			}
		}

		/// <summary>
		/// 调用ESWebCore库函数由界面签批板保存签批结果
		/// </summary>
		/// <param name="signId">设计时RtFldSign.Id</param>
		/// <returns></returns>
		public bool SetSignContent ( int rtfId,int signId,int i = 0 ) {
			try {
				string tableName,fldName;
				int rttId = 0;
				m_oMbFormData.GetTableAndFldNameByRtfId ( rtfId,out tableName,out fldName,out rttId );
				string param = _Params4GetBaseBook ( rttId,i ); // 获取某个fCORE_RTTId指定的数据表对象，否则获取全部数据
				ESWeb10.ESWeb10.IEsWebPushResult eswebPushContext = new ESWeb10.ESWeb10.IEsWebPushResult ( ); // esCore返回的消息容器
				ESWeb10.ESWeb10.BaseBook baseBook = ESWeb10.ESWeb10.EsFuncBook.GetBaseBook ( thisConn,ctx.Session,m_oMbFormProp.kk,eswebPushContext,param );

				innerBook = new ESWeb10.ESWeb10.EsFuncBook ( thisConn,ctx.Session,m_oMbFormProp.RtId,
					m_oMbFormProp.ReadOnly,null,m_iTaskId );
				// Returns the engine's result as is; only an exception records an error here.
				return innerBook.SetSignContent ( baseBook,rtfId,rttId,signId );
			} catch ( Exception ex ) {
				base.SetErr ( ex );
				return false;
			}
		}

		/// <summary>
		/// 设置指定字段在表单中的界面属性
		/// </summary>
		/// <param name="prop">前台界面属性的新值</param>
		/// <param name="rtfId">字段标识Id</param>
		/// <param name="i">表中的记录号</param>
		private void _SetFldUiProp(FldUiProp prop,int rtfId,int i = 0) {
			string tableName,fldName;
			int rttId;
			m_oMbFormData.GetTableAndFldNameByRtfId ( rtfId,out tableName,out fldName,out rttId );
			// The table stores the property for record i, so different records of one detail table
			// can have different UI states.
			m_oMbFormData.FormTables [ tableName ].SetFldUiProp ( fldName,i,prop );
		}

		/// <summary>
		/// 根据字段Id,行索引获取字段的单元格标识和自动计算标志
		/// </summary>
		/// <param name="rtfId">字段标识Id</param>
		/// <param name="i">表中的记录号</param>
		/// <param name="activeId">单元格标识</param>
		/// <param name="auto">自动计算</param>
		private void _GetFldProp(int rtfId,int i, out string activeId, out int auto ) {
			// The outputs are reset so a failed lookup cannot leave caller values in them.
			activeId = "";
			auto = 0;
			int shtId = 0;
			int r = 0;
			int c = 0;
			_GetFldInfo( rtfId, i, ref shtId, ref r, ref c, ref auto );

			// For example sheet 2, R1 5, C1 3, a ByRow layout and i=2 give r=7, c=3 and activeId
			// "2_7_3".
			activeId=string.Format("{0}_{1}_{2}",shtId,r,c);
		}

		/// <summary>
		/// 根据字段Id，行索引获取字段的单元格坐标和自动计算标志
		/// </summary>
		/// <param name="rtfId">字段标识Id</param>
		/// <param name="i">表中的记录号</param>
		/// <param name="sh">单元格坐标更新，取得单元格sheet编号</param>
		/// <param name="r">单元格坐标更新，取得单元格行号</param>
		/// <param name="c">单元格坐标更新，取得单元格列号</param>
		/// <param name="auto">自动计算</param>
		private void _GetFldInfo ( int rtfId,int i,ref int sh,ref int r,ref int c,ref int auto ) {
			string tableName = "";
			string fldName = "";
			int rttId = 0;
			m_oMbFormData.GetTableAndFldNameByRtfId ( rtfId,out tableName,out fldName,out rttId ); // 获得FormTable的键值
			IESFormTable theTable = m_oMbFormData.FormTables [ tableName ];
			// auto comes from the per-record UI property, not the field-level one, so it can
			// differ between rows.
			auto = theTable.GetFldUiProp ( fldName,i ).Trigger;

			RtFld fld = m_oMbFormData.FormTables [ tableName ].Flds ( fldName );

			sh = fld.Location.SheetId;

			int stepR = 0;
			int stepC = 0;
			// Cross layout steps both row and column by one here, so record i sits on the diagonal
			// from the start cell.
			_GetRcStep ( (CESEnum_RtTableLayout)theTable.LayoutStyle,out stepR,out stepC );
			r = fld.Location.R1+stepR*i;
			c = fld.Location.C1+stepC*i;
		}

		/// <summary>
		/// 将主视图每个字段数据添加到待发送的JsonObj中
		/// </summary>
		/// <param name="rtfIds">rtfids字符串(rtfIds之间使用,连接)，多个rtfId间使用逗号隔开，如果为空表示添加全部Id。</param>
		private void _JsonObjAddMainTable(string rtfIds = "" ) {
			//主视图JSON数据添加到完整的JsonObj中
			Dictionary<string,object> dic = new Dictionary<string,object> ( );
			if ( m_oMbFormData.JsonObj.ContainsKey ( MbFormUiCellType.mvtLoc ) ) {
				dic = (Dictionary<string,object>)m_oMbFormData.JsonObj[MbFormUiCellType.mvtLoc];
			}
			
			string strTabName = "";
			string strFldName = "";
			int iRttId = 0;
			int iRtfId = 0;
			object vv = null;

			if ( rtfIds == "" ) {
                // With no list, every field of every single-record table is added; keys already
                // present are skipped.
                foreach (IESFormTable x in m_oMbFormData.FormTables.Values.Where(x => !x.MultiRecords)) {
					foreach ( RtFld fld in x.Flds (  ) ) {
						if ( dic.ContainsKey ( MbFormUiCellType.mvtNo+fld.RtfId.ToString ( ) ) == false ) {
							vv = x.FldJsonObj ( fld.RtfId,0 );
							dic.Add ( MbFormUiCellType.mvtNo+fld.RtfId.ToString ( ),vv );
						}
					}
				}
			} else {
				// Each listed rtfId must not already be in the dictionary, since Dictionary.Add
				// throws on a duplicate key; values always come from record 0.
				foreach ( string t in rtfIds.Split(',') ) {
					iRtfId = int.Parse ( t );
					m_oMbFormData.GetTableAndFldNameByRtfId ( iRtfId,out strTabName,out strFldName,out iRttId );

					vv = m_oMbFormData.FormTables [ strTabName ].FldJsonObj ( iRtfId,0 );
					dic.Add ( MbFormUiCellType.mvtNo+iRtfId.ToString ( ),vv );
				}
			}

			// Removing and then adding stores the merged dictionary under mvtLoc whether or not it
			// existed before.
			m_oMbFormData.JsonObj.Remove ( MbFormUiCellType.mvtLoc );
			m_oMbFormData.JsonObj.Add ( MbFormUiCellType.mvtLoc,dic );
		}

		/// <summary>
		/// 将一个明细域的数据添加到待发送的JsonObj中
		/// </summary>
		/// <param name="rttId">表模型对象Id</param>
		/// <param name="rows">rows字符串(rows之间使用,连接)，多个rowIndex表示行记录，如果为空表示添加全部记录。</param>
		/// <param name="rtfIds">rtfids字符串(rtfIds之间使用,连接)，多个rtfId间使用逗号隔开，如果为空表示添加全部Id。</param>
		private void _JsonObjAddOneDt ( int rttId,string rows = "", string rtfIds = "" ) {
			// Adds one detail table to the reply under mvtLoc + "_" + RttId with its record count,
			// summary field Ids and record data; the key must not already be in JsonObj.
			IESFormTable table = m_oMbFormData.FormTables [ m_oMbFormData.GetTableNameByRttId ( rttId ) ];

			Dictionary<string,object> dic = new Dictionary<string,object> ( );
			dic.Add ( "rowsCount",table.RecordNum );
			dic.Add ( "summaryFldIds",table.SummaryFldIds );

			List<object> lsts = new List<object> (  );
			if ( rows == "" ) {
				// With no row list every record is sent in index order.
				for ( int i = 0;i<table.RecordNum;i++ ) {
					lsts.Add ( table.Record2JsonObj ( i,rtfIds ) );
				}
			} else {
				// Row numbers are parsed and sorted, so "5,2,3" sends records 2, 3 and 5 in that
				// order; a non-numeric entry throws.
				int[] rws = rows.Split ( ',' ).Select ( x => int.Parse ( x ) ).OrderBy ( x => x ).ToArray ( ); //解析rows字符串为int数组
				for ( int i = 0;i<rws.Length;i++ ) {
					// rtfIds limits each record to those fields; an empty string sends all fields,
					// as Record2JsonObj handles it.
					lsts.Add ( table.Record2JsonObj ( rws [ i ],rtfIds ) );
				}
			}
			dic.Add ( "data",lsts );

			m_oMbFormData.JsonObj.Add ( MbFormUiCellType.mvtLoc+"_"+table.RttId.ToString (  ),dic );
		}

		/// <summary>
		/// 上传文件，设置调用ESWebCore函数并向本地化文件，在被应用触发函数（如保存）后真正上传
		/// </summary>
		/// <param name="fileSpec">文件名FilePath+FileName</param>
		/// <param name="rtfId">字段Id</param>
		/// <param name="rowIndex">字段所在明细域的行记录</param>
		/// <param name="tmpNo">上传无图片名的文件时使用的文件名</param>
		/// <param name="displayName">显示名称</param>
		/// <returns></returns>
		public bool SetFile2Fld(string fileSpec, int rtfId, int rowIndex = 0, string tmpNo = "",string displayName = "") {
			// Only the file name part of fileSpec feeds the stored value; the full path goes to
			// the engine and to the field's source.
			string fName = Path.GetFileName(fileSpec);
			string tableName = "";
			string fldName = "";
			int rttId;
			m_oMbFormData.GetTableAndFldNameByRtfId(rtfId, out tableName, out fldName, out rttId);
			try {
				innerBook = new ESWeb10.ESWeb10.EsFuncBook(thisConn,ctx.Session,m_oMbFormProp.RtId,
					m_oMbFormProp.ReadOnly,null );
				ESWeb10.ESWeb10.IEsWebPushResult eswebPushContext = new ESWeb10.ESWeb10.IEsWebPushResult(); // esCore返回的消息容器
				ESWeb10.ESWeb10.BaseBook ebk = ESWeb10.ESWeb10.EsFuncBook.GetBaseBook(thisConn,ctx.Session,m_oMbFormProp.kk,eswebPushContext );

				// "IDC" is the default and stays for types other than Pic and Doc; Pic switches to
				// IU and Doc to IT.
				string optVal = "IDC";
				CESEnum_BaseType baseType = m_oMbFormData.FormTables[tableName].Flds(fldName).BaseType;
				
				switch (baseType)
				{
					case CESEnum_BaseType.Pic: optVal = FldOptValues.IU;
						break;
					case CESEnum_BaseType.Doc: optVal = FldOptValues.IT;
						break;	
				}	
				string rtfv1 = "";
				
				// Chooses the stored value: IU takes the name before the first dot ("p1.jpg" gives
				// "p1"); otherwise a given tmpNo is used; otherwise the name must contain "}".
				if (optVal == FldOptValues.IU) {
					rtfv1 = fName.Split('.')[0];
				} 
				else if (!string.IsNullOrEmpty (tmpNo)) { //入参tmpNo，用于上传无图片名的文件，处理生成的文件名。
					rtfv1 = tmpNo;
				}
				else {
					// Splits at the first "}": "abc}report.pdf" gives rtfv1 "abc" and fName
					// "report.pdf". A name without "}" gives -1 here, Substring throws, and the
					// method returns false.
					int idxCurlyBracket = fName.IndexOf("}");
					rtfv1 = fName.Substring(0, idxCurlyBracket);
					fName = fName.Substring(idxCurlyBracket+1);
				}

				//处理存放在服务器端的待上传文件名称
				string filedName = "";
				int fieldRtfId = 0;
				_GetFldProp ( rtfId,rowIndex,out filedName,out fieldRtfId );
				// Same key shape as the ID-card photo: value|sheet-row-col-rtfId, for example
				// "p1|2-5-3-17".
				string features = rtfv1+"|"+filedName.Replace ( '_','-' )+"-"+rtfId.ToString ( );

				DataRequestCalToMb data = new DataRequestCalToMb ( );
				string addType = "";
					
				// Registers the existing file with the engine in "edit" mode, with the display
				// name; on failure the local value is left unchanged.
				if (!innerBook.ProcFileWithExistsFile(ctx.Server, 
					ebk, eswebPushContext, optVal, features, 
					fileSpec, null, fName, "edit", 
					"", ref data, ref addType, displayName))
					{
						base.SetErr(innerBook.err().ErrDescription, innerBook.err().ErrNumber, CESEnum_ErrType.Db);		
						return false;
					}

				// The field keeps the short value as its content and the full file path as its
				// source.
				SetFldValue ( rtfv1,rtfId,rowIndex,fileSpec);
				return true;
			} catch ( Exception ex ) {
				base.SetErr ( ex );
				return false;
			}
		}

		/// <summary>
		/// 判断当前办理的工步是否需要访问设备（图片、文档、身份证等字段）
		/// </summary>
		/// <returns></returns>
		public bool NeedDeviceAccess() {
			// Returns false when there are no tables or no field of a matching type.
			bool bDA = false;
			// Stops at the first picture, document, ID card, ciknife or info collection field.
			foreach (IESFormTable t in m_oMbFormData.FormTables.Values) {
				foreach (RtFld f in t.Flds()) {
					if (f.BaseType == CESEnum_BaseType.Pic || f.BaseType == CESEnum_BaseType.Doc 
						|| f.SpecialBaseType == CESEnum_SpecialBaseType.IdCard 
						|| f.SpecialBaseType == CESEnum_SpecialBaseType.ciknife 
						|| f.StdType == (int)CESEnum_StdFldType.stdInfoCollection) 
					{
						bDA = true;
						break;
					}
				}
				if (bDA) {
					break;
				}
			}
			return bDA;
		}

		/// <summary>
		/// 获取字段的动态速录签信息
		/// </summary>
		/// <param name="rtfId">字段标识Id</param>
		/// <param name="rowIndex">表中的记录号</param>
		/// <param name="stdType">速录签类型</param>
		/// <param name="stdName">速录签名称</param>
		/// <param name="mia">手动输入标志</param>
		/// <param name="multiSel">是否多选，1-多选</param>
		public bool GetDynamicStdName(int rtfId, int rowIndex, ref int stdType, ref string stdName,ref int mia, ref int multiSel) {
			try {
				string tableName,fldName;
				int rttId;
				// Resolves the table so the BaseBook contains that table's row plus the
				// single-record tables.
				m_oMbFormData.GetTableAndFldNameByRtfId(rtfId,out tableName,out fldName,out rttId);
				innerBook = new ESWeb10.ESWeb10.EsFuncBook(thisConn,ctx.Session,m_oMbFormProp.RtId,
					m_oMbFormProp.ReadOnly,null );
				string param = _Params4GetBaseBook(rttId,rowIndex); // 获取全部数据
				ESWeb10.ESWeb10.IEsWebPushResult eswebPushContext = new ESWeb10.ESWeb10.IEsWebPushResult(); // esCore返回的消息容器
				ESWeb10.ESWeb10.BaseBook baseBook = ESWeb10.ESWeb10.EsFuncBook.GetBaseBook(thisConn,ctx.Session,m_oMbFormProp.kk,eswebPushContext,param);

				int shtId = 0,r = 0,c = 0,auto = 0;
				// Gives the sheet, row and column of the cell as the engine addresses it; auto is
				// filled but not used.
				_GetFldInfo(rtfId,rowIndex,ref shtId, ref r, ref c, ref auto);
				DataDynamicListToMb data = innerBook.GetDynamicInfo(baseBook,rtfId,shtId, r, c);

				// Null means the engine could not give the dynamic settings, and the outputs are
				// left untouched.
				if (data == null) {
					base.SetErr(innerBook.err(). ErrDescription,innerBook.err(). ErrNumber,CESEnum_ErrType.Db);
					return false;
				}

				stdName = data.sn;
				// style and mia come back as text and are parsed; non-numeric text throws and the
				// method returns false. bMultiSel maps to 1 or 0.
				stdType = int.Parse(data.style);
				mia = int.Parse(data.mia);
				multiSel = data.bMultiSel ? 1 : 0;
				return true;
			} catch ( Exception ex ) {
				base.SetErr ( ex );
				return false;
			}
		}


		/// <summary>
		/// 将调研返回的一个表对象的数据填充到表示表单数据的MbFormTable对象中
		/// </summary>
		/// <param name="theirT">调研数据表对象</param>
		/// <returns>表单数据表对象</returns>
		private MbFormTable _GetDataIntoFormTable ( GardaLia.DataTable theirT, bool atLeast1Row = false ) {
			// Turns one engine table into a local MbFormTable: fields first, then the summary
			// field names, then records with values and per-record UI properties.
			MbFormTable rtnT = new MbFormTable (  );
			rtnT.LayoutStyle = theirT.style;
			rtnT.Extension = theirT.extDownward || theirT.extRightward;
			// Extension is true when the table extends downward or rightward.
			rtnT.RowsCount = theirT.rows.Count;
			// The third argument is true only when the engine style is above 1; style 2 or 3 also
			// switches the row count to maxRn below.
			rtnT.SetTable ( theirT.id,theirT.title,( theirT.style > 1 ) );

			RtFld fld;
			foreach ( GardaLia.DataTable.DataField f in theirT.flds ) {
				RtFld newFld = new RtFld ( );
				newFld.RtfId = f.id;
				newFld.FldName = f.name;
				newFld.FldAlias = f.title;
				newFld.BaseType = (CESEnum_BaseType)f.baseType;
				newFld.SpecialBaseType = (CESEnum_SpecialBaseType)f.specialBaseType;
				newFld.TimeFmt = (CESEnum_TimeFmt)f.timeFmt;
				// A string length is kept only for a string field. Every other type gets 0.
				newFld.StrLen = f.baseType == (int)CESEnum_BaseType.esBaseTypeString ? f.l : 0;
				fld = newFld;
				fld.Location.SheetId = theirT.sh;
				fld.Location.R1 = f.r;
				fld.Location.C1 = f.c;
				fld.Required = f.notNull;
				fld.RequiredPrompt = f.notNullPrompt;
				
                fld.HeadMark = f.headMark;
                fld.MultiSelList = f.multiSelList;
				// Field-level UI state starts from the engine's edit style with no source; records
				// later override it per cell.
				fld.UiProp.Init ( (int)fld.SpecialBaseType,f.s,"" ); // RtFld.UiProp的构造函数中实例化的信息，再根据stYN，src初始化
				fld.UiProp.Dvt=f.dvt;

				// A field whose edit style decodes a 2D barcode is marked as an ID-card barcode field. All others get
				// none.
				fld.UseTypeOf2dBarcode = f.s==(int)CESEnum_ESWebCoreEditStyle.k2dBarcodeUseTypeDecode? CesEnum_UseTypeOf2dBarcode.Idcard : CesEnum_UseTypeOf2dBarcode.None;
				
				rtnT.AddField ( fld );
			}

			// rowIndexSpec is a comma list of field Ids with two marker strings removed, for
			// example "4,7" becomes SummaryFldIds "4,7" and SummaryFldNames such as "amt,qty".
			if ( string.IsNullOrEmpty ( theirT.rowIndexSpec ) == false ) {
				string fldIdStr = theirT.rowIndexSpec;
				fldIdStr = fldIdStr.Replace ( PublicConsts.MINUS_PLUS_EQU,"" );
				fldIdStr = fldIdStr.Replace ( PublicConsts.FAKE_EQU,"" );
				rtnT.SummaryFldIds = fldIdStr;
				string[] strIds = fldIdStr.Split ( ',' );
				int tmpId = 0;
				string tmpFldNamesStr = "";
				for ( int i = 0;i<strIds.Length;i++ ) {
					// Each part must be numeric, or int.Parse throws and the table is not built.
					tmpId = int.Parse ( strIds [ i ] );
					if ( i > 0 ) {
						tmpFldNamesStr += ",";
					}
					tmpFldNamesStr += rtnT.FldName ( tmpId );
				}
				rtnT.SummaryFldNames = tmpFldNamesStr;
			}

			// Usually the number of rows sent; for styles 2 and 3 with a non-zero maxRn that
			// number is used instead, and each index is read from theirT.rows.
			int rw = theirT.rows.Count;
			if ( theirT.maxRn != 0 ) {
				if ( theirT.style == 2 || theirT.style == 3 ) {
					rw = theirT.maxRn;
				}
			}
			if ( rw > 0 ) {
				int rri = 0;
				string fldName = "";
				for ( int i = 0;i<rw;i++ ) {
					rri = rtnT.AddRow ( );
					GardaLia.DataTable.DataRow row = (GardaLia.DataTable.DataRow)theirT.rows [ i ];
					// Cell j is matched to field j by position, so the engine's cell order must
					// follow its field order.
					for ( int j = 0;j<row.cells.Count;j++ ) {
						GardaLia.DataTable.DataRow.DataCell cell = (GardaLia.DataTable.DataRow.DataCell)row.cells [ j ];
						if ( theirT.style > 1 ) {
							rtnT.Flds ( j ).UiProp.InputDsType = CESEnum_InputDsType.general;
						}
						// Field-level Trigger, Readonly and format come from the first record
						// only.
						if (i==0) {
							rtnT.Flds(j).UiProp.Trigger = cell.auto;
							// Edit styles 1 to 4 and 6 are read-only unless manual input is
							// allowed: s=3 with mia=0 is read-only, s=3 with mia=1 is editable,
							// and s=5 is always editable.
							rtnT.Flds(j).UiProp.Readonly = ( cell.s>=1 && cell.s<=4 ) || ( cell.s == 6) ? ( cell.mia == 0 ) : false;
							rtnT.Flds(j).UiProp.format = cell.format;
						}

						
						rtnT.Flds ( j ).UiProp.Init ( (int)rtnT.Flds ( j ).SpecialBaseType,cell.s,cell.sn );
						// Each record gets its own copy of the field's UI property, refreshed with
						// that cell's style, list name, trigger flag and link.
						FldUiProp tmpProp = new FldUiProp(rtnT.Flds ( j ).UiProp);
                        tmpProp.Trigger = cell.auto;
						tmpProp.Refresh ( cell.s,cell.sn );
						tmpProp.Link = cell.lnk;
						fldName = rtnT.Flds ( j ).FldName;


						// Value and source are stored for the record just added.
						rtnT.SetFldValue(cell.v, fldName, rri, cell.src);

						rtnT.SetFldUiProp ( fldName,rri,tmpProp );
					}
				}
			}
			return rtnT;
		}

        

		/// <summary>
		/// 把调研数据模型对象theirObj各个元素复制到本地表示表单数据的mbFormData各个元素中
		/// 该方式解决调研数据结构调整后自己不稳定问题
		/// </summary>
		private void _GetDataFromInnerObj ( DataRepCaseToMb theirObj,bool newCase = false ) {
			// kk is stored first; it is the session key that every later GetBaseBook and Close
			// call uses.
			m_oMbFormProp.kk = theirObj.kk;
			m_oMbFormProp.RtName = theirObj.title;
			m_oMbFormProp.CanDeleteDetails = theirObj.canDeleteDetails;
			m_oMbFormProp.QryOnly=theirObj.qryOnly;
			m_oMbFormProp.ManualRules=theirObj.rulesManual;

			MbFormTable formT;
			// Each engine table is turned into a local table and added to the form data; AddTable
			// decides what happens when a name is already present.
			foreach ( GardaLia.DataTable item in theirObj.tables ) {
				formT = _GetDataIntoFormTable ( item,false );
				if ( formT != null ) {
					m_oMbFormData.AddTable ( formT );
				}
			}

			// Clearing before refilling drops dropdowns of a previous case, so only this case's
			// lists remain.
			m_oMbFormData.Dropdowns.Clear(); // 新建/打开则补充
			if (theirObj.ops != null) {
				if (theirObj.ops.Count > 0) {
					foreach (string key in theirObj.ops.Keys) {
						m_oMbFormData.Dropdowns.Add(key,theirObj.ops [ key ]);
					}
				}
			}

			// Tree filters are applied after the tables are loaded, since they are attached to
			// fields found by rtfId.
			if ( theirObj.treeSpec != null ) {
				if ( theirObj.treeSpec.Count != 0 ) {
					_GetDataFromInnerObj_treeSpec ( theirObj.treeSpec );
				}
			}
		}

		/// <summary>
		/// 将树型列表的过滤条件设置到对应字段的界面属性中
		/// </summary>
		/// <param name="treeSpec">树型列表设置</param>
		private void _GetDataFromInnerObj_treeSpec ( Hashtable treeSpec ) {
			// Any exception is recorded and ends the loop, so entries after a bad one are not
			// applied.
			try {
				string treeName = "";
				int rtfId = 0;
				string addition = "";
				string tableName = "";
				string fldName = "";
				int i = 0;

				foreach ( string key in treeSpec.Keys ) {
					// The tree name is the text before the first '|' of the key; a key without '|'
					// makes Substring throw.
					treeName = key.Substring ( 0,key.IndexOf ( "|" ) );
					var al = (ArrayList)treeSpec [ key ];
					// The value is an ArrayList whose item 0 is the rtfId and item 1 the filter
					// text.
					rtfId = int.Parse ( al [ 0 ].ToString (  ) );
					addition = al [ 1 ].ToString (  );

					// Entries for fields unknown to this form are skipped; StdFilters.Add throws
					// when a field already has a filter of that name.
					if ( m_oMbFormData.RtfIndex.ContainsKey ( rtfId ) ) {
						m_oMbFormData.GetTableAndFldNameByRtfId ( rtfId,out tableName,out fldName,out i ); // 获得FormTable的键值
						m_oMbFormData.FormTables [ tableName ].Flds ( fldName ).UiProp.StdFilters.Add ( treeName,addition );
					}
				}
			} catch ( Exception ex ) {
				base.SetErr ( ex );
			}
		}

		/// <summary>
		/// 明细域中各种子布局方式的步长
		/// </summary>
		/// <param name="style">明细域子布局标识</param>
		/// <param name="stepR">行号步长输出</param>
		/// <param name="stepC">列号步长输出</param>
		private void _GetRcStep ( CESEnum_RtTableLayout style, out int stepR, out int stepC ) {
			// Starts at (0,0), which any layout not listed below keeps, so its records all map to
			// the start cell.
			stepR = 0;
			stepC = 0;

			switch ( style ) {
			// ByRow gives (1,0), ByCol (0,1) and Cross (1,1).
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
			default:
				break;
			}
		}


		/// <summary>
		/// 获取某个CORE_RTTId指定的数据表对象及主视图，或者获取方案中全部数据表对象
		/// </summary>
		/// <param name="rttId">CORE_RTTId</param>
		/// <param name="rowIndex">明细域中的记录号，-1表示全部记录</param>
		/// <returns></returns>
		private string _Params4GetBaseBook ( int rttId = 0, int rowIndex = -1) {
			// Builds the JSON cell list sent with GetBaseBook: one {t,r,c,v} entry per field and
			// record, placed by sheet and grid position.
			List<_FormCell> rtnLst = new List<_FormCell> (  );

			int r = 0;
			int c = 0;
			int cellR = 0;
			int cellC = 0;
			int tid = 0;
			int stepR = 0;
			int stepC = 0;
			string vv = "";

			IEnumerable<IESFormTable> formTs = null;
			// rttId 0 sends every table; otherwise only that table plus every single-record table
			// is sent.
			if ( rttId == 0 ) {
				formTs = m_oMbFormData.FormTables.Values;
			} else {
				formTs = m_oMbFormData.FormTables.Values.Where ( x => x.RttId == rttId || !x.MultiRecords );
			}

			int rnFrom = 0;
			int rnTo = 0;
			foreach ( MbFormTable theT in formTs ) {
				_GetRcStep ( (CESEnum_RtTableLayout)theT.LayoutStyle,out stepR,out stepC );
				// All records are sent when rowIndex is -1 or the table is single-record;
				// otherwise only record rowIndex.
				if ( rowIndex == -1 || !theT.MultiRecords ) {
					rnFrom = 0;
					rnTo = theT.RecordNum-1;
				} else {
					rnFrom = rowIndex;
					rnTo = rowIndex;
				}

				// The cross layout places records by row and column headers, not by a fixed step, so
				// it takes the separate path below.
				if ( theT.LayoutStyle != (int)CESEnum_RtTableLayout.Cross ) {
					foreach ( RtFld f in theT.Flds (  ) ) {
						r = f.Location.R1;
						c = f.Location.C1;
						tid = f.Location.SheetId;
						for ( int i = rnFrom; i<=rnTo; i++ ) {
							// For example a ByRow field at sheet 1, R1 10, C1 2 and record 3 gives
							// cell (1, 13, 2); ByCol would give (1, 10, 5).
							cellR = r + stepR * i;
							cellC = c + stepC * i;

							vv = theT.FldValue ( f.FldName, i );
							rtnLst.Add ( new _FormCell ( ) { t = tid,r = cellR,c = cellC,v = vv} );
						}
					}
					continue;
				}

				// 按行表头、列表头定位的布局：先统计行表头数和列表头数
				int rowHeadsCount = 0;
				int colHeadsCount = 0;
				ArrayList rowHeads = new ArrayList ( );
				// Cross layout always sends all records, whatever rowIndex was. Each record's row
				// key joins its HeadMark 1 values with commas, and equal keys count once.
				for ( int i = 0; i<theT.RecordNum; i++ ) {
					string headKey = "";
					foreach ( RtFld f in theT.Flds ( ) ) {
						if ( f.HeadMark == 1 ) {
							Pubfunc.f_appItemToList ( theT.FldValue ( f.FldName,i ),ref headKey,",",false );
						}
					}
					if ( !rowHeads.Contains ( headKey ) ) {
						rowHeads.Add ( headKey );
					}
				}
				rowHeadsCount = rowHeads.Count;
				if ( rowHeadsCount != 0 ) {
					// Integer division: 6 records with 2 distinct row keys give 3 column heads.
					// This assumes records are grouped row by row with the same number in each
					// row.
					colHeadsCount = theT.RecordNum / rowHeadsCount;
				}

				// 表头单元格
				int headsCount = 0;
				foreach ( RtFld f in theT.Flds ( ) ) {
					if ( f.HeadMark != 0 ) {
						r = f.Location.R1;
						c = f.Location.C1;
						tid = f.Location.SheetId;
						if ( f.HeadMark == 1 ) {
							headsCount = rowHeadsCount;
						} else if ( f.HeadMark == 2 ) {
							headsCount = colHeadsCount;
						}
						// Row-head fields write downward and read records 0, 3, … (every
						// colHeadsCount-th record); column-head fields write across and read
						// records 0, 1, 2, …
						for ( int j = 0; j<headsCount; j++ ) {
							vv = theT.FldValue ( f.FldName,j * ( f.HeadMark == 1 ? colHeadsCount : 1 ) );
							if ( f.HeadMark == 1 ) {
								cellR = r + j;
								cellC = c;
							} else if ( f.HeadMark == 2 ) {
								cellR = r;
								cellC = c + j;
							}
							rtnLst.Add ( new _FormCell ( ) { t = tid,r = cellR,c = cellC,v = vv} );
						}
					}
				}

				// 数据单元格
				if ( rowHeadsCount != 0 && colHeadsCount != 0 ) {
					foreach ( RtFld f in theT.Flds ( ) ) {
						if ( f.HeadMark == 0 ) {
							r = f.Location.R1;
							c = f.Location.C1;
							tid = f.Location.SheetId;
							for ( int k = 0; k<theT.RecordNum; k++ ) {
								// Record k goes to row R1 + k / colHeadsCount and column C1 + k %
								// colHeadsCount; with 3 columns, k=4 lands at (R1+1, C1+1).
								cellR = r + k / colHeadsCount;
								cellC = c + k % colHeadsCount;
								vv = theT.FldValue ( f.FldName,k );
								rtnLst.Add ( new _FormCell ( ) { t = tid,r = cellR,c = cellC,v = vv} );
							}
						}
					}
				}
			}
			// Json.NET writes each cell with its property names as keys.
			return JsonConvert.SerializeObject ( rtnLst );
		}

		/// <summary>
		/// Serialized cell entry: t holds the sheet Id, r the row, c the column and v the value, as
		/// filled in _Params4GetBaseBook.
		/// </summary>
		private class _FormCell {
			public int t { get; set; }
			public int r { get; set; }
			public int c { get; set; }
			public string v { get; set; }
		}

		/// <summary>
		/// 将经过调研库加工过的数据有效性校验结果转化为MVC使用的格式
		/// </summary>
		/// <param name="data"></param>
		/// <returns></returns>
		private string _GetDvResultFromESWebCore ( DataRequestCalToMb data ) {
			// Clears JsonObj first, so the reply holds only the validation result and status.
			m_oMbFormData.JsonObj.Clear (  );
			
			try {
				if (data != null) {
					var resA = data.resArrV;
					if ( resA != null ) {
						if ( resA.Count > 0 ) {
							// Only the first result entry is used; an empty rslt on a failed
							// status is filled with server message resource 5954.
							Hashtable rslt = resA [ 0 ] as Hashtable;
							if (rslt.ContainsKey ( "status" ) && !(bool)rslt["status"] 
								&& rslt.ContainsKey("rslt") && rslt["rslt"].ToString () == ""
								) {
                                    rslt [ "rslt" ] = ResourceControl.LoadResString("5954",ResourceControl.ServerMsgs);
							}
							m_oMbFormData.JsonObj.Add("dvRslt",rslt);
						}
					}
				}
			
				// pushResult 0 is sent even when no result came back, so dvRslt may be absent from
				// a successful reply.
				m_oMbFormData.JsonObj.Add ( "pushResult",0 );
			} catch ( Exception ex ) {
				m_oMbFormData.JsonObj.Add ( "pushResult",-1 );
				m_oMbFormData.JsonObj.Add ( "pushInfo",ex.Message );
			}
			
			return JsonConvert.SerializeObject ( m_oMbFormData.JsonObj );
		}

        /// <summary>
		/// 将经过调研库加工过的返回结果转化为MVC使用的格式
		/// </summary>
		/// <param name="data"></param>
		/// <returns></returns>
		private string _GetDataAfterRequestCal ( DataRequestCalToMb data ) {
			// Clears JsonObj, then adds recalculated values, replaced tables, changed dropdowns
			// and charts in that order, and ends with pushResult.
			m_oMbFormData.JsonObj.Clear (  );
			try {
				if ( data != null ) {
					var resArrV = data.resArrV;  // 全局GRefs的成员值
					if ( resArrV != null ) {
						if ( resArrV.Count > 0 ) {
							// fromRequest true lets results for rows beyond the current record
							// count grow the detail table.
							_DealRtnDataFromESWebCore_resArrV ( resArrV,true );
						}
					}

					var tables = data.tables;
					if ( tables != null ) {
						if ( tables.Count > 0 ) {
							// addRow false makes every returned table replace the local one and be
							// sent in full.
							_DealRtnDataFromESWebCore_tables ( tables,false,0 );
						}
					}
					var ops = data.ops;
					if ( ops != null ) {
						if ( ops.Count > 0 ) {
							_DealRtnDataFromESWebCore_ops ( ops );
						}
					}
					
					if ( Charts != null ) {
						_DealRtnDataFromESWebCore_charts ( );
					}
				}

				// A null data object still gives pushResult 0 with nothing else.
				m_oMbFormData.JsonObj.Add ( "pushResult",0 );
			} catch ( Exception ex ) {
				m_oMbFormData.JsonObj.Add ( "pushResult",-1 );
				m_oMbFormData.JsonObj.Add ( "pushInfo",ex.Message );
			}

			return JsonConvert.SerializeObject ( m_oMbFormData.JsonObj );
		}

		/// <summary>
		/// 更新dropdowns缓存
		/// </summary>
		/// <param name="ops">下发dropdowns规则变化信息</param>
		/// <returns></returns>
		private void _DealRtnDataFromESWebCore_ops ( Hashtable ops ) {
			// Updates existing keys and adds new ones; keys absent from ops stay in the cache.
			foreach ( var key in ops.Keys ) {
				if ( m_oMbFormData.Dropdowns.ContainsKey ( key.ToString ( ) ) ) {
					m_oMbFormData.Dropdowns [ key.ToString ( ) ] = ops [ key ];
				} else {
					m_oMbFormData.Dropdowns.Add ( key.ToString ( ),ops [ key ] );
				}
			}
			// The whole ops table is forwarded so the client can refresh the changed lists.
			m_oMbFormData.JsonObj.Add ( "ops",ops );
		}

		/// <summary>
		/// 将返回的重算结果更新到内在的m_oMbFormData中
		/// </summary>
		/// <param name="resArrV">返回的重算结果</param>
		private List<object> _GetDataAfterRequestCal_resArrV ( ArrayList resArrV ) {
			// Writes each recalculated value into the form and returns them as RtfId, Rn and Val
			// objects; unlike the resArrV merge, it skips UI properties and JsonObj.
			int rtfId = 0;
			string val = "";
			int i = 0;
			List<object> rtn = new List<object> ( );
			foreach ( Hashtable o in resArrV ) {
				rtfId = (int)o [ DataRequestCalToMb.DataSlot.RtfId ];
				val = o [ DataRequestCalToMb.DataSlot.Val ].ToString ( );
				i= (int)o[DataRequestCalToMb.DataSlot.Rn];
				SetFldValue ( val,rtfId,i, "" );

				rtn.Add ( new { RtfId = rtfId,Rn = i,Val = val } );
			}
			return rtn;
		}

		/// <summary>
		/// 将调研库添加明细域空记录返回的结果转化为MVC使用的格式
		/// </summary>
		/// <param name="data"></param>
		/// <returns></returns>
		private string _DealRtnDataFormESWebCore_AddRow ( DataAddRowToMb data, int rttId ) {
			// Builds the add-row reply: new rows merged into the local table, charts refreshed,
			// then pushResult.
			m_oMbFormData.JsonObj.Clear (  );
			try {
				var tables = data.tables;
				if ( tables != null ) {
					if ( tables.Count > 0 ) {
						// addRow true with the target rttId makes the tables merge append rows
						// instead of replacing tables.
						_DealRtnDataFromESWebCore_tables ( tables,true,rttId );
					}
				}

				if ( Charts != null ) {
					_DealRtnDataFromESWebCore_charts ( );
				}
				m_oMbFormData.JsonObj.Add ( "pushResult",0 );
			} catch ( Exception ex ) {
				m_oMbFormData.JsonObj.Add ( "pushResult",-1 );
				m_oMbFormData.JsonObj.Add ( "pushInfo",ex.Message );
			}

			return JsonConvert.SerializeObject ( m_oMbFormData.JsonObj );
		}

		/// <summary>
		/// 将调研库删除明细域一行记录返回的结果转化为MVC使用的格式
		/// </summary>
		/// <param name="data"></param>
		/// <returns></returns>
		private string _DealRtnDataFromESWebCore_DelRow ( DataDelRowToMb data ) {
			// Builds the delete-row reply from recalculated values; rows beyond the new record
			// count of detail tables are skipped.
			m_oMbFormData.JsonObj.Clear (  );
			try {
				var resArrV = data.resArrV;
				if ( resArrV != null ) {
					if ( resArrV.Count > 0 ) {
						_DealRtnDataFromESWebCore_resArrV ( resArrV );
					}
				}
				if ( Charts != null ) {
					_DealRtnDataFromESWebCore_charts ( );
				}
				m_oMbFormData.JsonObj.Add ( "pushResult",0 );
			} catch ( Exception ex ) {
				m_oMbFormData.JsonObj.Add ( "pushResult",-1 );
				m_oMbFormData.JsonObj.Add ( "pushInfo",ex.Message );
			}
			return JsonConvert.SerializeObject ( m_oMbFormData.JsonObj );
		}

		/// <summary>
		/// 将调研库返回的数据表对象更新到表单数据中
		/// </summary>
		/// <param name="tables">返回的数据表对象</param>
		/// <param name="addRow">是否为增加行</param>
		/// <param name="addRowInRttId">增加行的数据表Id</param>
		private void _DealRtnDataFromESWebCore_tables(System.Collections.ArrayList tables, bool addRow = false, int addRowInRttId = 0) {
			// resetDt is 0 when rows were only appended and 1 when whole tables are replaced.
			if ( addRow ) {
				m_oMbFormData.JsonObj.Add ( "resetDt",0 );
			} else {
				m_oMbFormData.JsonObj.Add ( "resetDt",1 );
			}
			IESFormTable nt,ot;
			foreach ( GardaLia.DataTable item in tables ) {
				nt = _GetDataIntoFormTable ( item,(addRow && item.id==addRowInRttId) );
				if ( nt != null ) {
					// Add-row case: the engine's new rows are appended to the existing local
					// table; if that table is not held locally, nothing is done for it.
					if (nt.MultiRecords && addRow == true) { //情形：增加一条空记录
						if ( m_oMbFormData.FormTables.ContainsKey ( nt.TableName ) ) {
							ot = m_oMbFormData.FormTables [ nt.TableName ];

							_CopyTableRngInfo ( ot,nt );  // 复制m_oMbFormData.FormTables中数据表在电子表格中的位置信息
							// Only the requested table gets new rows; other returned tables only
							// have their field positions copied.
							if ( nt.RecordNum > 0 && item.id==addRowInRttId) {
								int idx=0;
								for (int i=0;i<nt.RecordNum;i++ ) {
									idx = ot.AddRow ( );
                            
									foreach ( RtFld f in nt.Flds() ) {
										// Fields are paired by name, so engine fields without a
										// local counterpart are skipped.
										if (ot.Flds(f.FldName) != null){
											ot.SetFldValue ( nt.FldValue(f.RtfId, 0),f.RtfId, idx,nt.FldSource ( f.RtfId,0 ) ); //获取调研返回对象i=0的值
											ot.SetFldUiProp(f.FldName,idx, new FldUiProp(nt.GetFldUiProp(f.FldName,i)));
										}
									}
								}
								// Only the last appended index is sent, so when one row was added
								// the reply holds just that record.
								_JsonObjAddOneDt ( nt.RttId, idx.ToString(),"");
							}
						}
					} else {
						
						// Replacement case: the engine table is added to the form data, and the
						// whole table, or all single-record values, go into the reply.
						m_oMbFormData.AddTable ( nt );
						if ( nt.MultiRecords ) {
							_JsonObjAddOneDt ( nt.RttId );
						} else {
							_JsonObjAddMainTable ( "" );
						}
							
					}
				}
			}
		}

		/// <summary>
		/// 复制m_oMbFormData.FormTables中数据表在电子表格中的位置信息
		/// </summary>
		/// <param name="targetT">目标数据表</param>
		/// <param name="sourceT">源数据表</param>
		private void _CopyTableRngInfo(IESFormTable targetT, IESFormTable sourceT) {
			// Fields are matched by FldName and those absent from the target are skipped; only R1
			// and C1 are assigned, SheetId is not.
			foreach (RtFld s in sourceT.Flds()) {
				if (targetT.Flds(s.FldName) != null) {
					RtLocation rng = targetT.Flds(s.FldName).Location;
					rng.R1 = s.Location.R1;
					rng.C1 = s.Location.C1;
				}
			}
		}

		/// <summary>
		/// 将返回的重算结果更新到内在的mbFormData中
		/// </summary>
		/// <param name="resArrV">返回的重算结果</param>
		private void _DealRtnDataFromESWebCore_resArrV ( ArrayList resArrV,bool fromRequest = false ) {
			// Merges recalculated cells into the form and JsonObj, sending only the rows and
			// fields that changed for each table.
			int rttId = 0;
			int rtfId = 0;
			string val = "";
			int i = 0; // 行号
			string src = ""; // 值源
			IESFormTable theTable = null;
			FldUiProp tmpProp;
			string tableName = "";
			string baseFldName = "";
			string tmpFldStyle = "" ,tmpMia="";
			// Per rttId, element 0 lists the changed row numbers and element 1 the changed field
			// Ids, both without duplicates.
			Dictionary<int, List<int>[]> totalTabCellInfo = new Dictionary<int,List<int>[]>();
			int iResetDt = 0; // 是否需要重置表样
			foreach ( Hashtable o in resArrV ) {
				rttId = (int)o [ DataRequestCalToMb.DataSlot.RttId ];
				rtfId = (int)o [ DataRequestCalToMb.DataSlot.RtfId ];
				val = o [ DataRequestCalToMb.DataSlot.Val ].ToString ( );
				i = (int)o [ DataRequestCalToMb.DataSlot.Rn ];
				// The value source is optional; without it an empty source is stored.
				src = o.ContainsKey ( DataRequestCalToMb.DataSlot.Src ) ? o [ DataRequestCalToMb.DataSlot.Src ].ToString ( ) : "";
				theTable = m_oMbFormData.FormTables [ m_oMbFormData.GetTableNameByRttId ( rttId ) ];
				// A result is applied when its table is single-record, when its row lies within
				// the table's current records, or when it came from a request; an empty detail
				// table accepts only request results.
				if ( theTable.MultiRecords == false || (theTable.RecordNum != 0 && i < theTable.RecordNum) || fromRequest == true ) {
					if (totalTabCellInfo.ContainsKey(rttId)==false) {
						totalTabCellInfo.Add(rttId, new List<int>[]{new List<int>(),new List<int>()});
					}
					if (totalTabCellInfo[rttId][0].Contains(i) == false) {
						totalTabCellInfo[rttId][0].Add(i);
					}
					if (totalTabCellInfo[rttId][1].Contains(rtfId)==false) {
						totalTabCellInfo[rttId][1].Add(rtfId);
					}
					
					// 明细域增行：补足记录并下发该表全部字段
					if (i >= theTable.RecordNum) {
						iResetDt = 1;
						for (int ii = theTable.RecordNum; ii <= i;ii++ ) {
							theTable.AddRow();
						}
						foreach(RtFld f in theTable.Flds()) {
							if(totalTabCellInfo[rttId][1].Contains(f.RtfId) == false) {
								totalTabCellInfo[rttId][1].Add(f.RtfId);
							}
						}
					}

					SetFldValue ( val,rtfId,i,src );

					baseFldName = theTable.FldName ( rtfId );
					tmpProp = new FldUiProp ( theTable.Flds ( baseFldName ).UiProp );
					// Without a style slot, the cell falls back to the numeric text of
					// FldStyle.Readonly, which "D" formatting gives so int.Parse can read it.
					tmpFldStyle = o.ContainsKey ( DataRequestCalToMb.DataSlot.FldStyle ) ? o [ DataRequestCalToMb.DataSlot.FldStyle ].ToString ( ) : FldStyle.Readonly.ToString("D");
					tmpMia = o.ContainsKey(DataRequestCalToMb.DataSlot.Mia) ? o[DataRequestCalToMb.DataSlot.Mia].ToString() : "";
					tmpProp.Refresh ( int.Parse ( tmpFldStyle ),tmpMia );
					// A fresh copy of the field's UI property, refreshed with the style and mia,
					// becomes this record's UI state.
					theTable.SetFldUiProp ( rtfId,i,tmpProp );
				}
			}
			// resetDt goes in before the table data; it is 1 only if some table grew.
			m_oMbFormData.JsonObj.Add ( "resetDt",iResetDt );
			string strR = "";
			string strC = "";
			foreach(int tName in totalTabCellInfo.Keys) {				
				// For example changed rows [0,3] and fields [17,18] become "0,3" and "17,18".
				strR = _List2String ( totalTabCellInfo [ tName ] [ 0 ],"," );
				strC = _List2String ( totalTabCellInfo[tName][1],"," );
				tableName = m_oMbFormData.GetTableNameByRttId ( tName );
				// Detail tables send only the changed rows with the changed fields; single-record
				// tables send only the changed fields.
				if ( m_oMbFormData.FormTables[tableName].MultiRecords) {
					_JsonObjAddOneDt ( tName,strR,strC );
				} else {
					_JsonObjAddMainTable ( strC );
				}
			}
		}

		/// <summary>
		/// 生成各视图的图表数据并添加到待发送的JsonObj中
		/// </summary>
		private void _DealRtnDataFromESWebCore_charts () {
			// For each chart, copies its table's records into a DataTable and adds the chart
			// option text under ChartId in "multCharts".
			Dictionary<string,string> multDics = new Dictionary<string,string>();
			foreach (MbChart item in Charts) {
				IESFormTable theT = MbFormData.FormTables[MbFormData.GetTableNameByRttId(item.TabId)];
				System.Data.DataTable dt = new System.Data.DataTable();
				Dictionary<int,string> i2f = new Dictionary<int,string>(); // key为字段Id，value为字段名称
				// Columns follow field order, and i2f keeps the same order so values line up with
				// their columns.
				foreach (RtFld f in theT.Flds()) {
					dt.Columns.Add(f.FldName);
					i2f.Add(f.RtfId,f.FldName);
				}
				List<string> vals = new List<string>();
				for (int j = 0;j<theT.RecordNum;j++) {
					foreach (string fldName in i2f.Values) {
						vals.Add(theT.FldValue(fldName,j));
					}
					dt.Rows.Add(vals.ToArray());
					vals.Clear();
				}
				// A second chart with the same ChartId makes Dictionary.Add throw, which the
				// calling reply builder reports as pushResult -1.
				multDics.Add(item.ChartId.ToString(),MbFormViewModel.MakeChartOption(item,dt,i2f));
			}
			m_oMbFormData.JsonObj.Add("multCharts",multDics);
		}

		/// <summary>
		/// 将集合元素连接为字符串
		/// </summary>
		/// <param name="lst">集合</param>
		/// <param name="spliter">分隔符</param>
		private string _List2String ( IEnumerable lst,string spliter = "," ) { 
			// Joins items with the separator and no trailing one: [0,3] gives "0,3", and an empty
			// list gives "".
			StringBuilder sb = new StringBuilder ( ); 
			int i = 0;
			foreach ( var x in lst ) {
				if ( i > 0 ) {
					sb.Append ( spliter );
				}
				sb.Append ( x.ToString ( ) );
				i++;
			} 
			return sb.ToString ( );
		}

		/// <summary>
		/// 根据 type和category类型加载人员列表。
		/// </summary>
		/// <param name="type">人员类型</param>
		/// <param name="cls">人员的分群级别</param>
		/// <param name="position">执行角色</param>
		/// <returns>返回人员列表</returns>
		public System.Collections.Hashtable GetUserList ( string type, string cls, int position ) {
			// An empty Hashtable is returned on failure, and the reason goes to ErrInfo.
			System.Collections.Hashtable rtn = new System.Collections.Hashtable ( );	
			try {
				innerBook = new ESWeb10.ESWeb10.EsFuncBook ( thisConn,ctx.Session,m_oMbFormProp.RtId,
					m_oMbFormProp.ReadOnly,null );

				// A null result means the engine could not produce the list.
				DataUsersInfoToMb data = innerBook.GetUserList ( type,cls,position );
           
				if ( data == null ) {
					base.SetErr ( "错误，"+innerBook.err (  ).ErrDescription,innerBook.err (  ).ErrNumber,CESEnum_ErrType.Db );
					return rtn;
				}

				rtn = data.ToJson();
				return rtn;
			} catch ( Exception ex ) {
				base.SetErr ( ex );
				return rtn;
			}
		}

		/// <summary>
		/// 调用ESCore 的工步退回流程
		/// </summary>
		/// <returns></returns>
		public bool BackWorkItem ( ) {
			try {
				innerBook = new ESWeb10.ESWeb10.EsFuncBook ( thisConn,ctx.Session,m_oMbFormProp.RtId,
					m_oMbFormProp.ReadOnly,null );
				// The default arguments (0, -1) send all tables and records before the step is
				// returned.
				string param = _Params4GetBaseBook ( ); // 获取全部数据
				ESWeb10.ESWeb10.IEsWebPushResult eswebPushContext = new ESWeb10.ESWeb10.IEsWebPushResult ( ); // esCore返回的消息容器
				ESWeb10.ESWeb10.BaseBook baseBook = ESWeb10.ESWeb10.EsFuncBook.GetBaseBook ( thisConn,ctx.Session,m_oMbFormProp.kk,eswebPushContext,param );
				int errNum = 0;
				string errInfo = "";
				// The engine reports failure through its return value and the ref error fields,
				// which are recorded when it fails.
				bool b = innerBook.BackWorkItem ( baseBook,eswebPushContext,thisConn,ref errNum,ref errInfo );

				if ( b == false ) {
					base.SetErr ( errInfo,errNum,CESEnum_ErrType.Db );
					return false;
				}
				return true;

			} catch ( Exception e ) {
				base.SetErr ( e );
				// Exceptions are also written to the log.
				StateManager.log.log ( ErrInfo.ToString (  ) );
				return false;
			}
		}

		#region 外链图表处理方法
		/// <summary>
		/// 取出填写表外链计算结果
		/// </summary>
		/// <param name="rttId">数据表Id</param>
		/// <param name="rowIndex">表中的记录号</param>
		/// <param name="rtfId">字段Id</param>
		/// <param name="r">单元格行号</param>
		/// <param name="c">单元格列号</param>
		/// <param name="linkRtId">被打开外链对象的rtId</param>
		/// <returns></returns>
		public string OpenLink (int rttId, int rowIndex, int rtfId, int r, int c, ref string linkRtId ) {
			// Stays null if the engine call throws; a null result gives a reply without the data
			// part.
			DataOpenLinkToMb data = null;
			try {
				innerBook = new ESWeb10.ESWeb10.EsFuncBook ( thisConn,ctx.Session,m_oMbFormProp.RtId,
					m_oMbFormProp.ReadOnly,null );
				string param = _Params4GetBaseBook ( rttId,rowIndex ); // 获取某个CORE_RTTId指定的数据表对象，否则获取全部数据
				ESWeb10.ESWeb10.IEsWebPushResult eswebPushContext = new ESWeb10.ESWeb10.IEsWebPushResult ( ); // esCore返回的消息容器
				ESWeb10.ESWeb10.BaseBook baseBook = ESWeb10.ESWeb10.EsFuncBook.GetBaseBook ( thisConn,ctx.Session,m_oMbFormProp.kk,eswebPushContext,param);
				// BookData is fetched from the session by the same kk as the BaseBook and given to
				// the link call.
				ESWeb10.ESWeb10.BookData bookData = ESWeb10.ESWeb10.EsFuncBook.GetBookData ( ctx.Session,m_oMbFormProp.kk );
				// r and c are used as given; rowIndex only narrows the cells sent.
				data = innerBook.OpenLink (baseBook,bookData,eswebPushContext,thisConn,rtfId,r,c );

				if ( innerBook.err (  ).ErrNumber != 0 ) {
					base.SetErr ( "错误，"+innerBook.err (  ).ErrDescription,innerBook.err (  ).ErrNumber,CESEnum_ErrType.Db );
				} else { // 可以开启链接对象
					// For links other than file objects the target is the linked scheme's RtId; a
					// file object gets the fixed value "item3333".
					if ( data.iLinkType != Enum_LinkType.FileObj ) {
						linkRtId = data.sRtId;
					} else {
						linkRtId = "item3333";
					}
				}

			} catch (Exception) {
				base.SetErr("链接错误，"+innerBook.err().ErrDescription,innerBook.err().ErrNumber,CESEnum_ErrType.Db);
			}
			Hashtable rtn;
			if (data == null) {
				rtn = new Hashtable ( );
			} else {
				rtn=data.ToJson();
			}
			// errNumber and errDesc are added whatever happened, so the client can check them on
			// every reply.
			rtn.Add("errNumber",innerBook.err().ErrNumber);
			rtn.Add("errDesc",innerBook.err().ErrDescription);
			return JsonConvert.SerializeObject(rtn);


		}
		#endregion
    }
}
