using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Web;
using System.Web.Services;
using System.Xml;
using EsWeb.Models;
using EsWeb.Utility;
using EsWeb.Utility.ESWebCore;
using System.Security.Cryptography;
using System.IO;
using System.Resources;

namespace EsWeb.WebService
{
    /// <summary>
    /// Wraps the repository calls behind the web service and returns XML documents. st is assigned
    /// only in InitConn, so InitConn must run before any method here that connects.
    /// </summary>
    public class WsCore
    {
        private CESTypeConnState st;
        private ResourceManager mRm;
        public WsCore()
        {
            mRm = EsWeb.Resources.res.ResourceManager;;
        }
        #region 公用函数
        public void InitConn(string db)
        {
            st = StateManager.StaticConn;
            // userId is always set to 1 here, and NewCaseByXl later passes st.loginInfo.userId to
            // both CaseNew and CaseSave.
            st.loginInfo.userId = 1;
            if (db != st.db){
                st.db = db;
            }
        }

        public XmlDataDocument MakeConfigErr()
        {
            XmlDataDocument xdoc = new XmlDataDocument();
            XmlElement rootNoe = xdoc.CreateElement("errMsg");
            xdoc.AppendChild(rootNoe);
            rootNoe.InnerText = Util.GetString( mRm, "R84731", "请确认安装目录中的WebServiceConfig.config文件是否存在，并已设置开启WebService，如果设置了验证密码，请确认密码填写正确。");
            return xdoc;
        }

        /// <summary>
        /// Same resource key and fallback text as MakeConfigErr, returned as a plain string instead
        /// of inside an errMsg element.
        /// </summary>
        public string MakeConfigErrStr()
        {
            return Util.GetString( mRm, "R84731", "请确认安装目录中的WebServiceConfig.config文件是否存在，并已设置开启WebService，如果设置了验证密码，请确认密码填写正确。");
        }

        #endregion 公用函数
        #region 待办相关

        /// <summary>
        /// 获取待办
        /// </summary>
        public XmlDataDocument GetTodolistByLoginName( string loginName, string outerFields, string orderBy)
        {
            // A null or empty login name throws an Exception that carries no message.
            if (string.IsNullOrEmpty(loginName)) throw new Exception();

            // Escape turns quotes, angle brackets and ampersands into entities, so a login name
            // cannot break out of the single-quoted value attribute.
            string queryParams = "<Params><Param name='UserLoginName' value='" + System.Security.SecurityElement.Escape(loginName) + "'/></Params>";

            return   GetTodolist( queryParams, outerFields, orderBy);
        }

        /// <summary>
        /// queryParams is a Params XML string like the one GetTodolistByLoginName builds. The
        /// result is null when the repository returns no recordset.
        /// </summary>
        public XmlDataDocument GetTodolist( string queryParams, string outerFields, string orderBy)
        {
            string dateFields = "";

            DataTable dt = GetTodolist( ref dateFields, queryParams, outerFields, orderBy);
            return Dt2XmlDataDocument(dt, dateFields);

        }

        internal DataTable GetTodolist( ref string dateFields, string queryParams, string outerFields, string orderBy)
        {
            cESDbQueryRepo oRepo = new cESDbQueryRepo();
            oRepo.Connect(st, "", "", "");
            CLDBCommon.IESRecordset ieRs = oRepo.GetToDoList(queryParams, outerFields, orderBy);
            // A nonzero ErrNumber throws, with the number placed directly in front of the
            // description.
            if (oRepo.ErrNumber != 0) throw new Exception(oRepo.ErrNumber.ToString()+ oRepo.ErrDescription);
            if (ieRs == null) return null;

            dateFields = GetDateFieldsInRs(ieRs);

            return Util.ToDataTable(ieRs);
        }

        #endregion 待办相关

        #region 查询相关

        public XmlDataDocument GetReports(string queryParams, string outerFields, string orderBy, int perPage, int page)
        {
            string dateFields = "";

            DataTable dt = GetReports(ref dateFields,queryParams, outerFields, orderBy, perPage, page);
            return Dt2XmlDataDocument(dt, dateFields);
        }

        private DataTable GetReports(ref string dateFields, string queryParams, string outerFields, string orderBy, int perPage, int page)
        {
            cESDbQueryRepo oRepo = new cESDbQueryRepo();
            oRepo.Connect(st, "", "", "");
            CLDBCommon.IESRecordset ieRs = oRepo.GetReports(queryParams, outerFields, orderBy, perPage, page);
            if (oRepo.ErrNumber != 0) throw new Exception(oRepo.ErrNumber.ToString() + oRepo.ErrDescription);
            if (ieRs == null) return null;

            dateFields = GetDateFieldsInRs(ieRs);

            return Util.ToDataTable(ieRs);
        }

        public XmlDataDocument GetReportData(string rcId)
        {
            string dateFields = "";

            DataSet ds = GetReportData(ref dateFields, rcId);
            return Ds2XmlDataDocument(ds, dateFields);
        }

        /// <summary>
        /// tablesName must hold at least num comma-separated names, one per table in the same
        /// order, because table i takes the name at position i.
        /// </summary>
        private DataSet GetReportData(ref string dateFields, string rcId)
        {
            cESDbQueryRepo oRepo = new cESDbQueryRepo();
            oRepo.Connect(st, "", "", "");
            string tablesName = "";
            int num = oRepo.GetReportData(rcId, ref tablesName);
            if (oRepo.ErrNumber != 0) throw new Exception(oRepo.ErrNumber.ToString() + oRepo.ErrDescription);
            // Zero tables returns null, and the public overload then returns a null document.
            if (num == 0) return null;
            
            dateFields = "";
            DataSet ds = new DataSet("DataSet");
            string[] allTablesName = tablesName.Split(',');
            CLDBCommon.IESRecordset ieRs;
            string tableDateFields;
            DataTable dt;

            for(int i=0; i < num; i++)
            {
                ieRs = oRepo.GetReportDataOfOneTable(i);

                tableDateFields = GetDateFieldsInRs(ieRs);
                if (!string.IsNullOrEmpty(tableDateFields))
                {
                    // Each table's list stays comma-separated and tables are joined with a bar,
                    // e.g. "A,B" and "C" give "A,B|C".
                    if (!string.IsNullOrEmpty(dateFields)) dateFields += "|";
                    dateFields += tableDateFields;
                }

                dt = Util.ToDataTable(ieRs);

                dt.TableName = allTablesName[i];

                ds.Tables.Add(dt);
            }
                         
            return ds;

        }

        /// <param name="dateFields">用逗号,或竖线|隔开</param>
        private XmlDataDocument Ds2XmlDataDocument(DataSet ds, string dateFields)
        {
            XmlDataDocument xdoc = null;

            if (ds != null && ds.Tables.Count > 0)
            {
                xdoc = new XmlDataDocument(ds);

                if (xdoc.DocumentElement == null) return xdoc;

                if (!string.IsNullOrEmpty(dateFields))
                {
                    //把日期格式的field， 由逗号,隔开 变为 由 |.// 隔开
                    string s = dateFields.Replace(",", "|");
                    // Example: "A,B|C" becomes "A|B|C", then ".//A|.//B|.//C", an XPath union of
                    // every A, B or C element at any depth.
                    s = s.Replace("|", "|.//");
                    s = ".//" + s;

                    XmlNode xNode = xdoc.DocumentElement;

                    //查找日期格式的字段
                    XmlNodeList xnList = xNode.SelectNodes(s);

                    // XmlDataDocument keeps the DataSet in step with node edits, and constraint
                    // checking is switched off before the date rewrites below.
                    ds.EnforceConstraints = false;

                    //修改每个日期格式的字段，把它变为:yyyy-MM-dd HH:mm:ss
                    foreach (XmlNode item in xnList)
                    {
                        // Convert.ToDateTime uses the current culture and throws FormatException
                        // on empty or unparsable text. HH gives 24-hour time.
                        item.InnerText = Convert.ToDateTime(item.InnerText.ToString()).ToString("yyyy-MM-dd HH:mm:ss");
                    }
                }
            }

            return xdoc;
        }

        /// <summary>
        /// A null table gives a null document. The new DataSet is named "DataSet", which becomes
        /// the root element name.
        /// </summary>
        private XmlDataDocument Dt2XmlDataDocument(DataTable dt, string dateFields = "")
        {
            if(dt == null) return null;

            DataSet ds = new DataSet("DataSet");
            ds.Tables.Add(dt);
            return Ds2XmlDataDocument(ds, dateFields);
        }

        /// <summary>
        /// Returns the date column names, passed through GetSysFldNameIgnoreCase and joined by
        /// commas. It returns an empty string when there are none, which makes Ds2XmlDataDocument
        /// skip date formatting.
        /// </summary>
        private string GetDateFieldsInRs(CLDBCommon.IESRecordset rs)
        {
            List<string> retDateFields = new List<string>();
            for (int i =0; i< rs.fieldCount; i++)
            {
                if (rs.get_fieldType(i) == CLDBCommon.ESDataTypes.esTypeDate)
                {
                    retDateFields.Add(Util.GetSysFldNameIgnoreCase(rs.get_fieldName(i)));
                }
            }
            return string.Join("," , retDateFields);
        }

        #endregion 查询相关
        #region 工作记录相关

        /// <summary>
        /// Returns null when the user may create no templates.
        /// </summary>
        public XmlDataDocument GetCanNewCaseTmplist(string loginName)
        {
            DataTable dtTmplist = GetTmplist_(loginName, "C");
            
            return Dt2XmlDataDocument(dtTmplist);
        }

        internal DataTable GetTmplist_(string loginName, string authType)
        {
            // Upper-cased first, so "c" and "C" both pass the range check below.
            authType = authType.ToUpper();

            if (string.IsNullOrEmpty(loginName)) throw new Exception(Util.GetString( mRm, "R84297", "参数 loginName 需要输入值"));
            if (string.IsNullOrEmpty(authType)) throw new Exception(Util.GetString( mRm, "R84299", "参数 authType 需要输入值"));
            if (!Pubfunc.f_itemExists(authType, "R,C,U,D", ",")) throw new Exception(Util.GetString( mRm, "RR84298", "参数 authType 需要在以下范围取值：R,C,U,D"));


            ESUserRepo uRepo = new ESUserRepo();
            uRepo.Connect(this.st, "", "");
            ESUser user = uRepo.GetOne(loginName, CESEnum_KeyName.esbylogin, null, false, false, false, false, "UserId");
            if (uRepo.ErrNumber != 0) throw new Exception(uRepo.ErrNumber.ToString()+ uRepo.ErrDescription);

            int userId = user.Id;

            cTmpRepo tRepo = new cTmpRepo();
            tRepo.Connect(st, "", "");
            // authType is one of R, C, U or D, so exactly one of these four flags is true.
            cTmps tmps = tRepo.GetAllByUserAuth(userId, authType == "R", authType == "C", authType == "U", authType == "D", "");
            if (tRepo.ErrNumber != 0) throw new Exception(tRepo.ErrNumber.ToString() + tRepo.ErrDescription);

            // No templates gives null, not an empty table.
            if (tmps == null || tmps.Count == 0) return null;

            //rtName显示ClassName冲突的一个解决办法
            DataTable dtTmplist = new DataTable();
            DataColumn dc = new DataColumn();
            dc.ColumnName = "RtName";
            dtTmplist.Columns.Add(dc);
            dc = new DataColumn();
            dc.ColumnName = "ClassName";

            dtTmplist.Columns.Add(dc);
            dc = new DataColumn();
            dc.ColumnName = "ClassFullName";

            dtTmplist.Columns.Add(dc);

            cTmp tmp;
            for (int i = 0; i < tmps.Count; i++)
            {
                tmp = tmps[i];

                DataRow dRow = dtTmplist.NewRow();
                dRow[0]= tmp.Name;//添加  
                dRow[1]= tmp.ClassName;//添加  
                dRow[2]= tmp.ClassFullName;//添加  
                dtTmplist.Rows.Add(dRow);//追加  
            }

            return dtTmplist;
        }

        private cTmp GetTmp(string rtName)
        {
            cTmpRepo tRepo = new cTmpRepo();
            tRepo.Connect(st, "", "");
            cTmp tmp = tRepo.GetOne(rtName, CESEnum_KeyName.esbyname, false, false);

            return tmp;
        }

        public string NewCase(string rtName, string base64, ExcelType type)
        {
            cTmp tmp = GetTmp(rtName);

            if (!Directory.Exists(Util.SesWorkDir(st))) Directory.CreateDirectory(Util.SesWorkDir(st));

            // The file name is the current tick count. ExcelType's default value gives .xls and
            // any other value gives .xlsx.
            string filePath = Path.Combine(Util.SesWorkDir(st), DateTime.Now.Ticks + ((type == default(ExcelType))? ".xls":".xlsx"));

            // Invalid base64 throws FormatException here, before any case is created.
            Util.Save(Convert.FromBase64String(base64), filePath);

            string errMsg = "";

            // The result is not checked, so only errMsg reaches the caller.
            NewCaseByXl(tmp, filePath, ref errMsg);
                        

            if( File.Exists(filePath)) File.Delete(filePath);

            return errMsg;
        }

        /// <summary>
        /// 输入同步数据到病历，并提交，完成后删除filePath
        /// </summary>
        public string NewCase(string rtName, string filePath)
        {
            cTmp tmp = GetTmp(rtName);

            string errMsg = "";
            NewCaseByXl(tmp, filePath, ref errMsg);

            if (File.Exists(filePath)) File.Delete(filePath);
            return errMsg;
        }

        /// <summary>
        /// Steps run in order: create the case, adjust the template XML, read the workbook into
        /// XML, write it to the local database, reload, apply rules, validate, then save. Any
        /// failing step returns false.
        /// </summary>
        public bool NewCaseByXl(cTmp tmp, string path, ref string errMsg, Dictionary<string, string> attrs=null)
        {
            WebBookRepo oWebBook = new WebBookRepo(st);

            WebContentHelper oHelper = new WebContentHelper(oWebBook.localDba);
            oHelper.CreateTab();

            if(!oWebBook.CaseNew(tmp.RtId, "", null, false, st.loginInfo.userId, 0, false, null, null, 0))
            {
                errMsg = oWebBook.ErrDescription;

                return false;
            }


            XmlElement rootTs = (XmlElement)oWebBook.GetTpRoot().SelectSingleNode("ts");
            // Only fields with s equal to 1 (dropdown) or s equal to 2 (tree) lose nn=1 before the
            // template goes to GetXmls. Other nn=1 fields keep it.
            XmlNodeList txfs = rootTs.SelectNodes("./t/f[@nn=1]");
            foreach (XmlElement txf in txfs)
            {
                if (txf.GetAttribute("s") == "1" || txf.GetAttribute("s") == ((int)editStyle.tree).ToString() )
                {
                    //序号都有nn=1
                    Util.SetAttribute(txf, "nn", 0);
                }
            }

            string xmlStr = rootTs.OuterXml;


            ESCalCln10.SaveByXl oSave = new ESCalCln10.SaveByXl();
            string xmlContent = oSave.GetXmls(xmlStr, path, null);
            if (oSave.ErrNumber != 0)
            {
                errMsg = oSave.ErrDesc;
                return false;
            }
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(xmlContent);
            XmlElement importXeltek = doc.DocumentElement;

            //要用另一个Dba
            try
            {
                // Errors from opening the local accessor or from the import are caught, and their
                // message becomes errMsg.
                CLDBCommon.IDBAccessor oDba2Local = DBHelper.CreateDba2Local(Util.localDbKey(st), "");
                localDB.RcXml2LocalDB(importXeltek, oWebBook.thisBook.RtId, oWebBook.thisBook.kk, oDba2Local, Util.localDbKey(st), true, true, attrs);
            }
            catch (Exception ex)
            {
                errMsg = ex.Message;
                return false;
            }

            //重新加载界面
            oWebBook.showDataOnOpenCase_(false, false, false, false);

            // Runs after the imported data is reloaded, so the rules act on the spreadsheet
            // values.
            ApplyRulesAtPreSave(oWebBook);


            //验证数据
            if (tmp.Prop.CheckValid)
            {
                Dictionary<string, Dictionary<string, object>> refParas = new Dictionary<string, Dictionary<string, object>>();
                oWebBook.AppDataValidation(ref refParas);
                // Any validation entry stops the method before saving, and errMsg is left
                // unchanged.
                if (refParas.Count != 0) return false;
                
            }

            string fullRcId = "";
            string fullWiId = "";

            if (!oWebBook.CaseSave(false, "", ref fullRcId, ref fullWiId, 0, ref errMsg, st.loginInfo.userId, "", null, false, null, null, "", ""))
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Collects the middle and last rules for this template, workflow and operation (New or
        /// Edit), applies them, then writes the workbook state back to the local database.
        /// </summary>
        private void ApplyRulesAtPreSave(WebBookRepo oWebBook)
        {
            //应用保存前 自动执行的中间，最后规则
            cRuleQrys rules = new cRuleQrys();
            cRuleQryRepo rRepo = new cRuleQryRepo();
            string useIds = "";
            rRepo.Connect(oWebBook.m_conn, "", "");

            CESType_FilterRule queryCon;
            queryCon = new CESType_FilterRule();
            queryCon.rtIds = oWebBook.thisBook.RtId;
            queryCon.RuleType = ((int)Enum_RuleType.eRuleQry ).ToString() + "," + ((int)Enum_RuleType.eRuleQrySimple).ToString();
            // A nonpositive wftId is sent as 0.
            queryCon.wftId = oWebBook.thisBook.wftId > 0 ? oWebBook.thisBook.wftId : 0;
            queryCon.Op = (!oWebBook.thisBook.IsNew ? (int)Enum_esRuleOp.eFill_PreSave_upd : (int)Enum_esRuleOp.eFill_PreSave_new).ToString();

            rules = rRepo.GetAll(queryCon);
            // If the query fails or finds nothing, useIds stays empty and the list passed to
            // Rule_Apply holds a single empty string.
            if(rRepo.ErrNumber == 0)
            {
                for (int i = 0; i < rules.Count; i++)
                {
                    Pubfunc.f_appItemToList(rules[i].RuleId, ref useIds, ",", false);
                }
            }


            oWebBook.showDataOnOpenCase_(false, false, false, false);

            Rules oRules = new Rules(oWebBook, oWebBook.m_conn);

            bool dataChanged = false;
            bool formCtrlChanged = false;
            bool mustSaveForDoNextWI = true;
            string oldDftTData = "";
            string newDftTData = "";

            oRules.Rule_Apply("manualApply", new List<string>(useIds.Split(',')), null,
                              ref dataChanged, ref formCtrlChanged, ref oldDftTData, ref newDftTData,
                              mustSaveForDoNextWI, -1, -1, -1, -1, -1, true);


            // After the rules run, the book data, record and tabs go into an XlCaseBook with a
            // fresh local accessor and are written through xl_2_localDb.
            XlCaseBook oBook_  = new XlCaseBook();
            oBook_.m_oXlBookData = oWebBook.m_oXlBookData;
            oBook_.thisBook = oWebBook.thisBook;
            oBook_.m_oTabs = oWebBook.Tabs;
            oBook_.m_oDba = DBHelper.CreateDba2Local(Util.localDbKey(oWebBook.m_conn), "");
            oBook_.xl_2_localDb(null, "", false);
            

        }
        #endregion 工作记录相关

    }
}
