/*
 * Web API actions that maintain report definitions: reminder settings of user queries, statistical
 * query commands shown as SmCmd, and fill-style command views of temporary tables, plus shared
 * designer helpers. Most actions create a fresh repository and connect it to the session state st,
 * or to thisConn.m_stateForEsCore3 for the temp-table menu lookups. They then load or create an
 * object, change it, and save, delete or test it, passing repository failures to EchoError and
 * replying through Api. FillSmQry builds the object for both SaveSmQry and ExecSmQry, so saving
 * and test runs read the same form fields. The delete actions ask CheckOpPwd first, and SaveSmQry
 * and SaveSmQryAuth use the same steps to rebuild the ACL and designer lists.
 */
using System;
using System.Collections.Generic;
using System.Collections.Concurrent;
using System.Dynamic;
using System.Linq;
using System.Web;
using System.Web.Http;
using System.Web.Http.Filters;
using System.Web.SessionState;
using System.Xml;
using Newtonsoft.Json;
using EsWeb.Models;

namespace EsWeb.Controllers {
	/// <summary>
	/// 软件维护及二次开发（报表分析平台管理）相关的Api
	/// </summary>
	public partial class ModuleController : BaseApiController
	{
		#region Qry - 用户报表定义相关 //

		/// <summary>
		/// 更新特性 - 自动发送
		/// </summary>
		/// <param name="id">定义对象Id</param>
		/// <param name="autoRmd">启用自动发送</param>
		/// <param name="rmdByMail">通过mail</param>
		/// <param name="rmdByIm">通过im</param>
		/// <param name="rmdBySm">通过sm</param>
		/// <param name="smSpec">sm命令串</param>
		/// <param name="imSpec">im命令串</param>
		/// <param name="emailTitle">email标题</param>
		/// <param name="emailBody">email内容</param>
		/// <param name="schedule">调度策略</param>
		/// <returns>ApiResult</returns>
		public ApiResult SaveQryRmd(int id, bool autoRmd, bool rmdByMail, bool rmdByIm, bool rmdBySm,
				string smSpec, string imSpec, string emailTitle, string emailBody, ESSchedule schedule)
		{
			// The query is loaded with its details (second argument true) because the field list
			// in qry.Flds is needed below to turn the reminder texts into specs.
			var repo = new ESQryRepo();
			repo.Connect(st);
			cESQry qry = repo.GetOne(id, true);
			if (qry == null) {
				EchoError(repo);
			}

			// The three channel flags are forced to false when automatic sending is off, so a
			// disabled query never keeps a channel switched on.
			qry.AutoRmd = autoRmd;
			qry.RmdByMail = autoRmd ? rmdByMail : false;
			qry.RmdByIm = autoRmd ? rmdByIm : false;
			qry.RmdBySm = autoRmd ? rmdBySm : false;
			// Each text is kept only when its own channel is enabled, and is otherwise stored as
			// "". StdQryDesc2Spec returns "" for empty input. Kept texts have their readable field
			// references turned into spec form.
			qry.SmSpec = this.StdQryDesc2Spec(qry.RmdBySm ? smSpec : "", true, qry);
			qry.ImSpec = this.StdQryDesc2Spec(qry.RmdByIm ? imSpec : "", true, qry);
			qry.EmailTitle = this.StdQryDesc2Spec(qry.RmdByMail ? emailTitle : "", true, qry);
			qry.EmailBody = this.StdQryDesc2Spec(qry.RmdByMail ? emailBody : "", true, qry);

			// 调度时间默认为每天执行一次，无须Wks和Months
			if (schedule.Cycle != CESEnum_TimeUnit.tuDay) { schedule.Wks = "0,0,0,0,0,0,0"; }
			// Months is kept only for a monthly cycle. Together with the weekday reset above, the
			// saved schedule keeps only the fields its cycle uses.
			if (schedule.Cycle != CESEnum_TimeUnit.tuMonth) { schedule.Months = ""; }
			// With one run per day the repeat interval means nothing, so Interval becomes 1 and
			// ValUnit 0. Any other TimesOneDay value leaves both as the client sent them.
			if (schedule.TimesOneDay == 1) {
				schedule.Interval = 1;
				schedule.ValUnit = 0;
			}
			qry.Schedule = schedule;

			// Save takes qry by ref, so the repository may replace or update the object it was
			// given.
			if (!repo.Save(ref qry)) {
				EchoError(repo);
			}

			return Api();
		}

		/// <summary>
		/// 获取用户临时表菜单清单
		/// </summary>
		/// <param name="qry">基于查询数据表相关的临时表</param>
		/// <param name="rewrite">基于改写数据表相关的临时表</param>
		/// <param name="map">基于映射数据表相关的临时表</param>
		/// <returns></returns>
		public ApiResult GetAllTmpTbs(bool qry = true, bool rewrite = false, bool map = false)
		{
			var repo = new ESRtTableRepo();
			// Temp-table lookups use the core-3 connection state and not st; GetMenus below does
			// the same.
			repo.Connect(thisConn.m_stateForEsCore3);
			var allRooms = repo.GetAllForDesigner(thisConn.m_stateForEsCore3.loginInfo.userId, true);
			if (allRooms == null) {
				EchoError(repo);
			}

			// The menu is built separately for each enabled kind (query, rewrite, map), while data
			// holds the full designer list fetched above.
			var menu = this.GetMenus(qry, rewrite, map);
			return Api(new { data = allRooms, menu = menu });
		}

		/// <summary>
		/// 获取调度描述
		/// </summary>
		/// <param name="sch"></param>
		/// <returns></returns>
		public ApiResult GetSchedulDesc(ESSchedule sch)
		{
			// Only the schedule's own Description() is used; nothing is loaded or saved.
			return Api(new { desc = sch.Description() });
		}

		/// <summary>
		/// 删除查询定义（含查询废弃、SSE自动调度取消）
		/// </summary>
		/// <param name="id"></param>
		/// <returns></returns>
		public ApiResult DeleteQry(int id, string pwd)
		{
			// The second argument selects the DelTmpNeedPwd setting used by CheckOpPwd. On failure
			// the reply is code -1 with a localized message, and nothing is deleted.
			if (!CheckOpPwd(pwd, x => x.DelTmpNeedPwd)) {
				return Api(-1, Util.GetString(mRm, "R84325", "密码不正确。"));
			}

			var repo = new ESQryRepo();
			repo.Connect(st);
			// The full object is loaded before Delete, because Delete takes the object here, while
			// DeleteSmQry deletes by id.
			cESQry obj = repo.GetOne(id, true);
			if (obj == null) {
				EchoError(repo);
			}
			if (!repo.Delete(obj)) { EchoError(repo); }

			return Api();
		}

		#endregion //

		#region 以SmCmd命令方式呈现的统计查询 //

		/// <summary>
		/// 获取某个统计查询命令的定义，即依据objId来查询/关联表内容，要求objId必须固定
		/// <para> （如objId要只指标准统计查询，且必须从映射表实例内容中关联的/直接查询获得，如 163716）</para>
		/// </summary>
		/// <param name="objId"></param>
		/// <returns></returns>
		[Auth("AuthAdmin")]
		public ApiResult GetSmQry(int objId = 0)
		{
			var repo = new ESSmCmdQryRepo();
			repo.Connect(st);
			ESSmCmdQry obj = null;
			// An objId of 0 gives a blank command for a new definition instead of a lookup.
			if (objId == 0)
			{
				obj = new ESSmCmdQry();
			}
			else
			{
				// objId is passed as a string key to GetAll. The first match's Id is then used to
				// load the full object. When nothing matches, FirstOrDefault gives 0 and that is
				// passed to GetOne.
				obj = repo.GetOne(repo.GetAll(objId.ToString(), 0).Select(x => x.Id).FirstOrDefault(), true);
			}
			if (obj == null)
			{
				EchoError(repo);
			}

			// justRead decides how much is returned. It starts true for a new object and becomes
			// true when the current user is in DesignAcl or in the global DesignAllUserIds list.
			// If it is still false, non-admins get only the name, and admins get only the id, name
			// and auth list.
			bool justRead = objId == 0 ? true : false;
			if (obj.DesignAcl.Exists(x => x.DesignerId == st.loginInfo.userId)) {
				justRead = true;
			}
			if (!justRead && GetDgnGlobalSafe().DesignAllUserIds.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries).Contains(this.UserId.ToString())) {
				justRead = true;
			}
			if (!justRead && !this.st.loginInfo.isAuthAdmin)
			{
				return Api(new { NameNoChange = obj.Name });
			}

			// Each ACL entry is flattened. Id and Name come from the user fields when AuthBy is
			// by-user, and from the role fields otherwise. DeptScope is 1 whenever DeptIds is
			// non-empty.
			var auth = obj.Acl.Select(x => new { Id = x.AuthBy == (int)CESEnum_AuthBy.AebyUser ? x.UserId : x.RoleId, Name = x.AuthBy == (int)CESEnum_AuthBy.AebyUser ? x.UserName : x.RoleName, AuthBy = x.AuthBy, DeptScope = x.DeptIds.Length > 0 ? 1 : 0, DeptIds = x.DeptIds, DeptNames = x.DeptNames });
			if (!justRead)
			{
				return Api(new
				{
					Id = obj.Id,
					Name = obj.Name,
					Auth = auth,
				});
			}
			var obj2 = new { Name = obj.Name, Id = obj.Id, QryParams = ExpParamModel.FromXml(obj.QryParams), DataSrc = obj.DataSrc, Filter = obj.Filter, RtnSyntax = obj.RtnSyntax, RtnVars = obj.RtnVars, FillManner = SmQryFillMannerModel.FromXml(obj.FillManner) };
			// DesignerIds is a comma-separated id list. A null value is treated as "", which
			// yields no ids.
			var exists = ((obj as cBO).DesignerIds ?? "").Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
			// Dgn marks designers whose id is in DesignerIds. WF is true only when the id is in
			// that list and also has an entry in DesignAcl.
			var designers = _GetAllDesigners().Select(x => new { Id = x.Id, Name = x.Name,
					Dgn = exists.Contains(x.Id.ToString()),
					WF = !exists.Contains(x.Id.ToString()) ? false : (obj.DesignAcl.Exists(y => y.DesignerId.Equals(x.Id)) ? true : false),
				});

			// The Schedule key carries the join conditions parsed from JoinCond.
			var schedule = new List<LinkCondParam>();
			schedule.AddRange(LinkCondParam.FromXml(obj.JoinCond));

			return Api(new
			{
				Name = obj.Name,
				Main = obj2,
				Auth = auth,
				Designers = designers,
				Schedule = schedule,
			});
		}

		/// <summary>
		/// 把表单信息装配成统计查询实例
		/// </summary>
		/// <param name="id">等于0为新建</param>
		/// <param name="cmd">统计查询名称</param>
		/// <param name="inputs">变量定义</param>
		/// <param name="desc">查询描述</param>
		/// <param name="result">返回值定义</param>
		/// <param name="ds">数据源</param>
		/// <param name="conds">连接条件</param>
		/// <param name="filter">过滤条件</param>
		/// <param name="fills">字段映射</param>
		/// <returns></returns>
		private ESSmCmdQry FillSmQry(int id, string cmd, ExpParamModel inputs, string desc, string result, string ds, List<LinkCondParam> conds, string filter, SmQryFillMannerModel fills)
		{
			var repo = new ESSmCmdQryRepo();
			repo.Connect(st);
			// An id of 0 creates a new command; any other id loads the stored one with details, so
			// the Acl and DesignAcl already saved are kept.
			var obj = id == 0 ? new ESSmCmdQry() : repo.GetOne(id, true);
			if (obj == null)
			{
				EchoError(repo);
			}

			// Line breaks are removed from the name. QryDesc and QrySpec are reset to "" on every
			// fill.
			obj.Name = Util.ClearCrLf(cmd);
			obj.AppId = this.st.loginInfo.appId;
			obj.CmdType = (int)CESEnum_SmCmdType.SctQry;
			obj.CmdDesc = desc;
			obj.QryParams = inputs.ToXml();
			obj.RtnSyntax = result;
			obj.DataSrc = ds;
			obj.JoinCond = LinkCondParam.ToXml(conds);
			obj.Filter = filter;
			obj.FillManner = fills.ToXml();
			obj.QryDesc = "";
			obj.QrySpec = "";

			return obj;
		}

		/// <summary>
		/// 保存统计查询命令的定义到映射表实例相关的命令表中
		/// </summary>
		/// <param name="id"></param>
		/// <param name="cmd"></param>
		/// <param name="inputs"></param>
		/// <param name="desc"></param>
		/// <param name="result"></param>
		/// <param name="ds"></param>
		/// <param name="conds"></param>
		/// <param name="filter"></param>
		/// <param name="fills"></param>
		/// <returns></returns>
		public ApiResult SaveSmQry(int id, string cmd, ExpParamModel inputs, string desc, string result, string ds, List<LinkCondParam> conds, string filter, SmQryFillMannerModel fills,
				List<AuthModel> auths, List<int> designers, bool withAuth = false)
		{
			var repo = new ESSmCmdQryRepo();
			repo.Connect(st);
			var obj = FillSmQry(id, cmd, inputs, desc, result, ds, conds, filter, fills);
			// The ACL and designer lists are rebuilt only when withAuth is requested and the
			// caller is an auth admin; otherwise the loaded lists stay untouched.
			if (withAuth && this.st.loginInfo.isAuthAdmin)
			{
				obj.Acl.Clear();
				if (auths != null)
				{
					foreach (var a in auths)
					{
						var acl = new cBOAci();
						acl.AuthBy = a.AuthBy;
						// A by-user entry sets UserId/UserName and leaves RoleId 0 and RoleName
						// "". Every other AuthBy value stores Id/Name as the role.
						acl.RoleId = a.AuthBy == (int)CESEnum_AuthBy.AebyUser ? 0 : a.Id;
						acl.RoleName = a.AuthBy == (int)CESEnum_AuthBy.AebyUser ? "" : a.Name;
						acl.UserId = a.AuthBy == (int)CESEnum_AuthBy.AebyUser ? a.Id : 0;
						acl.UserName = a.AuthBy == (int)CESEnum_AuthBy.AebyUser ? a.Name : "";
						acl.DeptScope = String.IsNullOrEmpty(a.DeptIds) ? 0 : 1;
						acl.DeptIds = a.DeptIds;
						acl.DeptNames = a.DeptNames;
						obj.Acl.Add(acl);
					}
				}

				obj.DesignAcl.Clear();
				var allDesigners = _GetAllDesigners();
				if (designers == null) { designers = new List<int>(); }
				// The saving user is added to the chosen designers when missing, but only if they
				// appear in the allowed designer list. Ids not in that list are dropped by the
				// filter on the next line.
				if (!designers.Contains(UserId) && allDesigners.Where(x => x.Id.Equals(UserId)).Count() > 0) { designers.Add(UserId); }
				obj.DesignAcl.AddRange(allDesigners.Where(x => designers.Contains(x.Id)).Select(x => new cBODesignAci { DesignerId = x.Id, DesignerName = x.Name }));
			}

			if (id == 0) // 新建给一个默认设计师（保存时的用户）
			{
				// This runs whether or not the branch above did, so a new command always gets the
				// saving user in DesignAcl.
				obj.DesignAcl.Add(new cBODesignAci { DesignerId = st.loginInfo.userId, DesignerName = st.loginInfo.userName });
			}

			if (!repo.Save(ref obj))
			{
				EchoError(repo);
			}

			// The reply carries ObjId, read after Save, which may have set it for a new command.
			return Api(new { Id = obj.ObjId });
		}

		/// <summary>
		/// 保存统计查询命令的授权及设计者
		/// </summary>
		/// <param name="id"></param>
		/// <param name="auths"></param>
		/// <param name="designers"></param>
		/// <param name="onlyDgn"></param>
		/// <param name="onlyAuth"></param>
		/// <returns></returns>
		[Auth("AuthAdmin")]
		public ApiResult SaveSmQryAuth(int id, List<AuthModel> auths, List<int> designers, bool onlyDgn = false, bool onlyAuth = false)
		{
			var repo = new ESSmCmdQryRepo();
			repo.Connect(st);
			var obj = repo.GetOne(id, true);
			if (obj == null)
			{
				EchoError(repo);
			}

			// onlyAuth and onlyDgn act independently. Both true rebuilds both lists, and both
			// false saves the object unchanged.
			if (onlyAuth) {
				obj.Acl.Clear();
				if (auths != null) {
					foreach (var a in auths) {
						var acl = new cBOAci();
						acl.AuthBy = a.AuthBy;
						acl.RoleId = a.AuthBy == (int)CESEnum_AuthBy.AebyUser ? 0 : a.Id;
						acl.RoleName = a.AuthBy == (int)CESEnum_AuthBy.AebyUser ? "" : a.Name;
						acl.UserId = a.AuthBy == (int)CESEnum_AuthBy.AebyUser ? a.Id : 0;
						acl.UserName = a.AuthBy == (int)CESEnum_AuthBy.AebyUser ? a.Name : "";
						acl.DeptScope = String.IsNullOrEmpty(a.DeptIds) ? 0 : 1;
						acl.DeptIds = a.DeptIds;
						acl.DeptNames = a.DeptNames;
						obj.Acl.Add(acl);
					}
				}
			}

			if (onlyDgn) {
				obj.DesignAcl.Clear();
				var allDesigners = _GetAllDesigners();
				if (designers == null) { designers = new List<int>(); }
				if (!designers.Contains(UserId) && allDesigners.Where(x => x.Id.Equals(UserId)).Count() > 0) { designers.Add(UserId); }
				obj.DesignAcl.AddRange(allDesigners.Where(x => designers.Contains(x.Id)).Select(x => new cBODesignAci { DesignerId = x.Id, DesignerName = x.Name }));
			}

			if (!repo.Save(ref obj))
			{
				EchoError(repo);
			}

			return Api(new { Id = obj.ObjId });
		}

		/// <summary>
		/// 获取报表平台统计查询命令的参数
		/// </summary>
		/// <param name="ps"></param>
		/// <returns></returns>
		public ApiResult GetSmQryParams(ExpParamModel ps)
		{
			var doc = new XmlDocument();
			// The parameter model is serialized to XML and parsed back, and the root element is
			// returned as Main.
			doc.LoadXml(ps.ToXml());
			return Api(new { Main = doc.DocumentElement });
		}

		/// <summary>
		/// 执行统计查询，如果失败返回失败原因
		/// </summary>
		/// <param name="id">为对象Id，为0时表示新加，不为0时表示要替换原值</param>
		/// <param name="cmd">查询名称</param>
		/// <param name="input">输入串，JSON格式，替代<params>内容</param>
		/// <param name="inputs">输入设置</param>
		/// <param name="desc">查询描述</param>
		/// <param name="result">输出返回</param>
		/// <param name="ds">数据源</param>
		/// <param name="conds">连接条件</param>
		/// <param name="filter">过滤条件</param>
		/// <param name="fills">字段映射</param>
		/// <returns></returns>
		public ApiResult ExecSmQry(int id, string cmd, string input, ExpParamModel inputs, string desc, string result, string ds, List<LinkCondParam> conds, string filter, SmQryFillMannerModel fills)
		{
			var repo = new ESSmCmdQryRepo();
			repo.Connect(st);
			// The object is filled but not saved. Execute_Test runs it against the JSON input, and
			// RtnVars is read from the object after the run.
			var obj = FillSmQry(id, cmd, inputs, desc, result, ds, conds, filter, fills);
			if (!repo.Execute_Test(ref obj, input))
			{
				EchoError(repo);
			}

			return Api(new { Data = obj.RtnVars });
		}

		/// <summary>
		/// 删除一个统计查询命令
		/// </summary>
		/// <param name="objId"></param>
		/// <returns></returns>
		public ApiResult DeleteSmQry(int objId, string pwd)
		{
			if (!CheckOpPwd(pwd, x => x.DelTmpNeedPwd)) {
				return Api(-1, Util.GetString(mRm, "R84325", "密码不正确。"));
			}

			var repo = new ESSmCmdQryRepo();
			repo.Connect(st);
			// Deletion is by id alone, with no load beforehand.
			if (!repo.Delete(objId))
			{
				EchoError(repo);
			}

			return Api();
		}

		#endregion //

		#region 以Fill命令方式呈现的统计查询

		/// <summary>
		/// 获取某个临时表的表定义及其已存在的命令呈现方式
		/// </summary>
		/// <param name="rtId">临时表Id</param>
		/// <returns></returns>
		public ApiResult GetSmFill(string rtId)
		{
			// The table definition comes from the ApiResult built by GetTmpTblDef with fields
			// included; its data is taken out here.
			object tb = new { Table = GetTmpTblDef(rtId, true).data };
			var repo = new ESSmCmdFillRepo();
			repo.Connect(st);
			ESSmCmd_Fill obj = repo.GetOne(CESEnum_KeyName.esByRt, rtId);
			if (obj != null)
			{
				List<int> assigns = new List<int>();
				// Spec is a '|'-separated list. In each segment the text from the first comma
				// onward is split on commas, and every piece is parsed as an int. For example,
				// "x,3,5" gives 3 and 5.
				var ss = obj.Spec.Split(new char[] { '|' }, StringSplitOptions.RemoveEmptyEntries);
				foreach (var s in ss)
				{
					var sss = s.Substring(s.IndexOf(",")).Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
					foreach (var ssss in sss)
					{
						assigns.Add(int.Parse(ssss));
					}
				}
				// The command settings and assigned ids are mixed into the reply only when a fill
				// command exists for this table.
				tb = Util.Mixin(tb, new { fillCmd = new { CmdId = obj.CmdId, CmdName = obj.CmdName, SigT = obj.SepaSigT, SigR = obj.SepaSigR, SigF = obj.SepaSigF }, Assigns = assigns });
			}
			return Api(tb);
		}

		/// <summary>
		/// 测试一个临时表的命令呈现方式，如果执行失败返回提示信息
		/// </summary>
		/// <param name="rtId">交易名，作为临时表Id使用</param>
		/// <param name="spec">命令描述，核心查询规格</param>
		/// <param name="t">数据源与条件分隔符</param>
		/// <param name="r">核心查询规格间列描述之间的分隔符</param>
		/// <param name="f">映射字段分隔符</param>
		/// <param name="input">测试报文</param>
		/// <returns></returns>
		public ApiResult TestSmFill(string rtId, string cmd, string spec, string t, string r, string f, string input)
		{
			var fill = new ESSmCmd_Fill { RtId = rtId, CmdName = cmd, Spec = spec, SepaSigT = t, SepaSigR = r, SepaSigF = f, };
			var repo = new ESSmCmdFillRepo();
			repo.Connect(st);
			string error = "", output = "";
			// Both parse steps run on an unsaved object. The second runs only if the first
			// succeeds, and receives the string the first wrote through its ref argument. Error is
			// null on success, and otherwise holds the repository's ErrDescription.
			var succ = repo.parseXml2(fill, input, ref error);
			succ = succ ? repo.parseStr2(fill, error, ref output) : false;
			return Api(new { Error = succ ? null : repo.ErrDescription, Output = output });
		}

		/// <summary>
		/// 删除某个映射临时表的命令呈现方式
		/// </summary>
		/// <param name="cmdId"></param>
		/// <returns></returns>
		public ApiResult DeleteSmFill(int cmdId)
		{
			var repo = new ESSmCmdFillRepo();
			repo.Connect(st);
			if (!repo.Delete(cmdId))
			{
				EchoError(repo);
			}
			return Api();
		}

		/// <summary>
		/// 保存某个映射临时表的命令呈现方式
		/// </summary>
		/// <param name="cmdId"></param>
		/// <param name="rtId"></param>
		/// <param name="cmd"></param>
		/// <param name="spec"></param>
		/// <param name="t"></param>
		/// <param name="r"></param>
		/// <param name="f"></param>
		/// <returns></returns>
		public ApiResult SaveSmFill(int cmdId, string rtId, string cmd, string spec, string t, string r, string f)
		{
			var repo = new ESSmCmdFillRepo();
			repo.Connect(st);
			// cmdId 0 makes a new command bound to rtId; otherwise the existing one is loaded by
			// id and its RtId is kept.
			var obj = cmdId == 0 ? new ESSmCmd_Fill { RtId = rtId } : repo.GetOne(CESEnum_KeyName.esById, cmdId);
			if (obj == null)
			{
				EchoError(repo);
			}

			// Uniqueness is checked only when the name changes. A clash returns code -1 with
			// "unique", and nothing is saved.
			if (obj.CmdName != cmd && !repo.CheckUnique(obj, cmd))
			{
				return Api(-1, "unique");
			}

			obj.CmdName = cmd;
			obj.Spec = spec;
			obj.SepaSigT = t;
			obj.SepaSigR = r;
			obj.SepaSigF = f;
			obj.CmdType = (int)CESEnum_SmCmdType.SctCmp;
			obj.AppId = this.st.loginInfo.appId;

			if (!repo.Save(ref obj))
			{
				EchoError(repo);
			}

			return Api();
		}

		#endregion //

		#region 设计器公用方法

		/// <summary>
		/// 查询提醒的描述与规格互转：描述中的字段写作 &lt;查询名.字段名&gt;，规格中写作 &lt;查询名.F字段Id&gt;（ESQryRepo 发送提醒时按此替换）
		/// </summary>
		protected string StdQryDesc2Spec(string desc, bool desc2Spec, cESQry qry)
		{
			// Null or empty input returns "" at once.
			if (string.IsNullOrEmpty(desc)) { return ""; }
			foreach (cESQryFld f in qry.Flds)
			{
				// Fields are named by Alias when it is set, else by FldName. For example, query
				// "Sales" with alias "Amt" and id 7 maps "<Sales.Amt>" to "<Sales.F7>", or back
				// when desc2Spec is false.
				string name = "<" + qry.Name + "." + (string.IsNullOrEmpty(f.Alias) ? f.FldName : f.Alias) + ">";
				string spec = "<" + qry.Name + ".F" + f.FldId + ">";
				desc = desc2Spec ? desc.Replace(name, spec) : desc.Replace(spec, name);
			}
			return desc;
		}

		/// <summary>
		/// 用户临时表菜单：按查询、改写、映射权限各列出当前设计者可用的临时表
		/// </summary>
		protected List<MenuItem> GetMenus(bool qry, bool rewrite, bool map)
		{
			var menus = new List<MenuItem>();
			// Kinds are handled in the fixed order qry, rewrite, map. Each enabled kind becomes
			// one top-level item with its own repository query, where exactly one of the three
			// flags is true.
			var kinds = new[] { new { Type = "qry", On = qry }, new { Type = "rewrite", On = rewrite }, new { Type = "map", On = map } };
			foreach (var kind in kinds.Where(k => k.On))
			{
				var repo = new ESRtTableRepo();
				repo.Connect(thisConn.m_stateForEsCore3);
				var tbs = repo.GetAllForDesigner(UserId, kind.Type == "qry", kind.Type == "rewrite", kind.Type == "map");
				if (tbs == null) { EchoError(repo); }
				// Child items use the table's numeric Id as Id and carry RtId in Data.
				menus.Add(new MenuItem { Id = kind.Type, Type = kind.Type, Children = tbs.Select(t => new MenuItem { Id = t.Id.ToString(), Name = t.Name, Data = t.RtId }).ToList() });
			}
			return menus;
		}

		protected ESUsers _GetAllDesigners()
		{
			var repo = new ESUserRepo();
			repo.Connect(st);
			// The current user is loaded first, because the designer list is looked up by that
			// user's id, department and organization.
			var designer = repo.GetOne(UserId);
			return repo.GetAllDesigner(designer.Id, designer.DeptId, designer.OrgId);
		}

		/// <summary>
		/// 模板的全部类别
		/// </summary>
		protected List<ESTmpClass> GetTmpClasses()
		{
			var repo = new ESTmpClassRepo();
			repo.Connect(st);
			var all = repo.GetAll();
			if (all == null) { EchoError(repo); }
			return all;
		}

		/// <summary>
		/// 模板类别按 Path（以点分隔的类别Id）组成树
		/// </summary>
		protected List<MenuItem> MakeTmpClassesForTree(List<ESTmpClass> tmpClasses)
		{
			var root = new MenuItem();
			foreach (var c in tmpClasses)
			{
				var par = root;
				// Each dot-separated key is one level of the tree. Missing levels are created with
				// only an Id. For example, Path "1.4" walks or creates node "1" and then node "4",
				// and the class's name, ClassId and Path go on the last node.
				foreach (var key in c.Path.Split(new[] { '.' }, StringSplitOptions.RemoveEmptyEntries))
				{
					var it = par.Children.FirstOrDefault(m => m.Id == key);
					if (it == null)
					{
						it = new MenuItem { Id = key };
						par.Children.Add(it);
					}
					par = it;
				}
				par.Name = c.ClassName;
				par.ClassId = c.ClassId;
				par.Data = c.Path;
			}
			// The root is only a container and is not returned; its children form the top level.
			return root.Children;
		}

		/// <summary>The objects of these types that the user may design (all when userId is 0), in the class classId (0: any).</summary>
		protected cBOs GetAllBOsForDesigner(int opType, int userId, int classId, params CESEnum_objType[] objType)
		{
			cBORepo repo = new cBORepo();
			repo.Connect(st);
			cBOs list = repo.GetAllForDesigner(new CESType_FilterObj
			{
				OpType = opType,
				ObjTypes = string.Join(",", objType.Select(t => ((int)t).ToString())),
				UserId = userId,
				rtClassId = classId
			});
			if (list == null)
			{
				EchoError(repo);
			}
			return list;
		}

		/// <summary>
		/// 临时表（模板）的表定义：各表及（withFlds 时）其字段
		/// </summary>
		protected ApiResult GetTmpTblDef(string rtId, bool withFlds)
		{
			var repo = new ESRtTableRepo();
			repo.Connect(st);
			var tbs = repo.GetAll(rtId, withFlds);
			if (tbs == null) { EchoError(repo); }
			// Fields are mapped for every table. When withFlds is false the repository call was
			// asked not to load them.
			return Api(tbs.Select(t => new TblDef
			{
				Id = t.Id,
				Name = t.Name,
				Style = t.Style,
				Flds = t.Fields.Select(f => new FldDef { Id = f.Id, Name = f.Name, Type = (int)f.BaseType, StdType = (int)f.StdType, StdId = f.StdId, IsPk = f.IsPk }).ToList()
			}).ToList());
		}

		#endregion //
	}
}
