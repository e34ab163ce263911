/*
 * Defines two data classes with no methods: FldCellSize, a small record of an Id and integer Width
 * and Height, and the serializable CaseBookInfo, a flat set of public fields for flags,
 * identifiers, rule lists and export and protection settings. All behaviour lives in whatever code
 * reads and writes these fields. Only a few fields have initializers. Visible and IsNew start
 * true, five strings start empty, and ExportFileType and WorkSectionPromptUseType start at fixed
 * enum members. Every list, the dictionary and the other strings start null, bools start false and
 * numbers start 0.
 */
using System;
using System.Collections.Generic;

namespace EsWeb.Utility.ESWebCore
{
    /// <summary>
    /// CaseBookInfo.BarcodeSize holds a list of these, and nothing here checks that Ids are unique
    /// or that Width and Height are positive.
    /// </summary>
    public class FldCellSize
    {
        /// <summary>
        /// 1基表0基
        /// </summary>
        public int Id { get; set; }
        public int Width { get; set; }
        public int Height { get; set; }
    }

	#region "CaseBookInfo 单元格表"
	/// <summary>
	/// 不能为MarshalByRefObject
	/// 1.Account, 属于Session的范畴，放在第一层较合适
	/// 2.AppId在后续版本中，会加入其它应用程序类型
	/// </summary>
	[Serializable]
	public class CaseBookInfo
	{        
		/// <summary>
		/// Visible and IsNew are the only booleans that start true; every other bool field stays
		/// false until a caller sets it.
		/// </summary>
		public bool Visible = true;
		public bool IsNew = true;
		
        /// <summary>
        /// TpXml and TpXml_old are independent strings, so keeping the old copy in step with the
        /// current one is up to the code that writes them.
        /// </summary>
        public string TpXml;//b6jfile`range`Captions|七位数字+编码类型+编码元数据`顺序fills`规则
        public string TpXml_old; //编码表用，为了性能考虑，修改后，也马上请求到服务端，字段隐藏等信息生效
        public string StsXmlToJson;//b6jfile`range`最近使用sheets; 修改规则为空；工具栏关闭
        public string RtId;//wiroot.Open(RtId, RcId, WiId,"EChild");这个是workitem配置罢了。
        public string RcId;
        public string WiId;
        public string Flag;
        public bool IsReadOnly;
        public string RtName;
        public bool WiIsTempSaved ;      
        public string piId; //icase(impl/eris)                      
        public int wftId;
        public string wftName;
        public string kk;
        public string Para;
        public string AepUrl;
        public bool IsNotice; //回退流程回退到顶点，看看是否第1次收到这个工作项,IsNew
        public bool IsLink;//测试是否是联动,比如二院额，需要一个专门的登记号，以便自携带数据进入工作项，传递数据包要慎重，打开子工作项，urlparam是否能传递过去。session倒是可以，但不能是子工作项打开的session。误人，就没加这个
        public bool hasTransData;
        public bool CanSaveTempWi; //读取处理转换过的数据的时候，让工作项立刻暂存，确保数据不丢失
        public bool CanUntreadWi; //处理员退回工作项，确保数据不丢失；主要是围绕着工作状态和表单状态的转变,wiroot。Untread(WiName, WiId);
        public bool NoTempSave; //自动启动的工作项，不允许暂存，避免工作项之间的串行问题。防止误操作造成数据的丢失(最初就没丢)，如果自动启动的工作项在有数据的明细表中插入新行保存时，会把数据偷走(数据一直在)。如果confirm暂存，那么处理员会上当(no).ExecRuntimeRule
        public bool IsNewWi;//workitemconsole--No matter how many user editor the case.IsNew only be true at first, for rule initiation 替换IsNotice(工作状态为新创建的替换用于添加数据规则的判断)。IsNotice一旦在判断IsNew时被置false，就认为是非新创建，存在隐患。以后IsNotice取消使用(不为原始状态)
        public bool ForbidCopy;
        public string LinkFlds; //联动字段??
        public bool QryOnly;//查询者
        public long TipDelay;//toggle with alt+s
        public bool canPrintCase;                             
        public bool PopWinOnSave; //保存时，模拟弹出界面提示,保证错误消息不被其它仪器刷掉
        public bool PromptPrint;  //仪器接口模式，打印顺序，先界面提示，而后仪器通告(tobecheck), tobe dropped ，改为promptprint
        public string fn;
        /// <summary>
        /// version is a long with no initializer, so it starts at 0.
        /// </summary>
        public long version;
        public bool NoSaveNoPrint;
        public bool TimingSave ; //定时自动暂存
        /// <summary>
        /// TimingSaveInterval only makes sense together with TimingSaveIntervalUnit. For example,
        /// an interval of 30 with unit 2 means thirty minutes under the unit codes on the next
        /// line. Both start at 0.
        /// </summary>
        public int TimingSaveInterval ; //定时保存的时间频率	
        public int TimingSaveIntervalUnit; ///0 为Day ,1为Hour, 2为Minute，3为second

        /// <summary>
        /// 自3.1.2.0加入新属性，单元格保护时贴排列格式能改单元格但数据清空问题
        /// </summary>
        public bool SelLockedCell ; 
        public bool SetFormat; 
        #region 保存到服务器后是否保存Excel文件到指定目录
        public bool SaveFile; //是否保存Excel文件到指定目录
        /// <summary>
        /// XlsFilePath, AutoSaveFillRtfIds, WorkSectionPromptStyle, ProtectSheetIds and ProtectPwd
        /// start as empty strings rather than null, so their Length can be read before any
        /// assignment; the other string fields start null.
        /// </summary>
        public string XlsFilePath = ""; //在Excel文档中岸号.xls格式
        /// <summary>
        /// Xls is used unless a caller sets another export file type.
        /// </summary>
        public CESEnum_ExportFileType ExportFileType = CESEnum_ExportFileType.Xls; //可以在数据库中存入具体Excel文件格式
        public string AutoSaveFillRtfIds = ""; //需要保存的文字表格,以“|”分隔	
        #endregion 保存到服务器后是否保存Excel文件到指定目录

        #region "工作部分提示使用策略"         
        /// <summary>
        /// The default is None, set separately from WorkSectionPromptStyle, which is a free string;
        /// nothing in this class keeps the two consistent.
        /// </summary>
        public CESEnum_WorkSectionPromptUseType WorkSectionPromptUseType = CESEnum_WorkSectionPromptUseType.None;
        /// <summary>
        /// 工作部分提示使用方案，0-强制提示使用方案；1-指导提示方案；2-都不用
        /// </summary>
        public string WorkSectionPromptStyle = "";		
        #endregion
        public bool LocalUnprotect; //此标记在Cln本地也经常会用到，主要是用于本地判断是否启动资源释放的规则。	
		public bool CalculationFormula;
		public bool CalculationFormulaUpd;

        /// <summary>
        /// 整个工作簿的保护类型
        /// </summary>
        public CESEnum_ProtectType ProtectType ;
        public string ProtectSheetIds = "";
        public string ProtectPwd = "";

        /// <summary>
        /// 根据病人及工作项ID，而计算出的规则动态参数，根据所涉及的单元格ID，其中包含三个动作：
        /// 1. 传入(N)，所有规则（response），这部分后续传给前端的均为Cln层的规则。所有的标准违反，需要给出明确提示。
        /// 2. 规则判定（cln)，不需要给出明确提示。
        /// 3. 写回(Y)，写回单元格内容。
        /// 规则拥有自己在CaseTp中的一组单元格若干。
        /// </summary>
        public List<RuleInputParam> RulesParam;
        public List<CaseBookRule> RulesAll ;
        public List<CaseBookRuleManul> RulesManul; //动作规则
        public List<CaseBookRule> RulesOnOpen ; //打开规则

        public List<CaseBookRule> MailRulesOnSave ; //邮件规则
        public List<CaseBookRuleInterval> RulesInterval ; //time interval elapsing，时间轮询规则
        public List<CaseBookRule> RulesPreSave ; 
        public List<FldCellSize> BarcodeSize;//一维码、二维码大小规则

        #region 工具条上部分按钮
        public string BtnSaveCaption;
        /// <summary>
        /// 保存按钮是否属于首次保存；首次保存下一步工作按钮需绑定暂存不同的规则
        /// 在服务器端将此值默认为0(不属于第一次),所以要做操作后都要将其值重置才能正确保存
        /// </summary>
        public int isFirst;
        public bool bLogoutAfterCommit;
        public bool RCIsEqualMArrV;
        public bool LockFormula;
        public bool bSaveRetData; 
        public bool bWiIsReadOnly;
        public bool CanDeleteDetails; 
        public bool PromptNext;
        /// <summary>
        /// 为了节约时间，不提示用时，静默下一步与保存当前工作项。
        /// 工作项1W1F与workitem配置的投影，所以，一些带着工作项的底屎在投影没有反应过来之前。
        /// </summary>
        public bool PromptNextSilent;
        public bool NoPromptAfterSave; 
        public bool CanWatchWfProc;
        /// <summary>
        /// 非常规打开，现在只是EMR中用到，awfp.Open(OpenWiId);
        /// </summary>
        public string OpenWiId;
        public bool bCaseEdit;
        public bool bCaseRedo;
        public string PrintProp; //是否需要按键打印,属性是更新caseinfo时候要用到，所以只有助okprint使用 
        #endregion

        public bool CheckValid;
        public bool CheckDataType;
        public bool CloseAfterSave; //保存后是否关闭窗口
        public bool ProtectOnExport; //导出到Excel前是否把文档保护起来     
        public bool ProtectOnExportChg;       
        public bool SaveLocal;
        public bool Export; //是否需要多人联数||
        #region WebBook特色功能
        public bool WebFillable; //回填Data                                         
        #endregion 

        #region "入口模式，比如EMR"
        public bool CanUnLock; //在无操作异常退出后再次进来允许释放资源(wianager(default)是否锁定工作项)
        public bool CaseLocked; //表明病例被锁定（读取正在服务器处理的病例）
        public bool NfsErr;
        public bool CanUnprotect;
        #endregion

        public bool ForbiddenCopyNew;
        public bool ForbiddenSearch;

        public bool isWps;
        #region 禁止粘贴和只允许粘贴值==================================================
		public bool NoPaste ; //禁止粘贴
		public bool PasteVOnly ; //只允许粘贴值
        #endregion 禁止粘贴和只允许粘贴值==================================================

        /// <summary>
        /// vInDb maps string keys to untyped values and starts null, so readers must check for null
        /// and cast each value.
        /// </summary>
        public Dictionary<string, object> vInDb;
        public bool EnableShareDoc;

        public bool LockSyncData;
        public bool NoSaveNoExport;

        public bool WebFormCenter;
	}
	#endregion
}
