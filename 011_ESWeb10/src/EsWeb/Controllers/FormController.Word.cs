/*
 * Builds the inputs for a Word template and produces the filled documents for download.
 * GetWordParams returns the template's parameters, the standard list fields and their dropdown
 * tables for the input form. ExportWord then builds a table-keyed data dictionary: rule results
 * from ApplyRule go in first, and user-info defaults and typed input values from MakeInputFldData
 * fill only what is still empty. XmlWord.FillDataToWord writes the file, and the result is placed
 * in Cache under a token. ExportWordByRc fills one document per record through cESM and zips them
 * when there is more than one; ExportWordByRcAsync runs it on a thread and returns after at most
 * two seconds.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Linq.Expressions;
using System.Web;
using System.Web.Mvc;
using System.Web.Http;
using System.Data;
using CLDBCommon;
using EsWeb.Models;
using System.Threading;
using System.Text;
using System.Text.RegularExpressions;

namespace EsWeb.Controllers
{
    public partial class FormController : BaseApiController
    {
        /// <summary>
        /// Collects the template's standard fields (StdId non-zero) and then adds any non-standard
        /// field that a list-fill mapping refers to. For example, a list field with ListFill
        /// "Code-&gt;17,Name-&gt;18" records 17 and 18, so fields 17 and 18 are added in the second
        /// pass unless they were already taken.
        /// </summary>
        private System.Collections.Generic.List<ESDBFieldWord> GetWordStdFlds(string rtId)
        {
            ESDBTableWordRepo repo = new ESDBTableWordRepo();
            repo.Connect(st);

            ESDBTablesWord dbTabs = repo.GetAll(
                new CESType_FilterTable() { rtId = rtId }
                );
            // Reports the repository's error through EchoError when the table lookup returns null.
            if (dbTabs == null) EchoError(repo);

            System.Collections.Generic.List<ESDBFieldWord> fs = new List<ESDBFieldWord>();
            // strListFillRefs and strUsedIds are list strings kept through Pubfunc.f_appItemToList
            // and read back with Pubfunc.f_itemExists.
            string strListFillRefs = "";
            string strUsedIds = "";

            foreach (ESDBTableWord tabWord in dbTabs)
            {
                foreach (ESDBFieldWord f in tabWord.Fields)
                {
                    if (f.StdId == 0) continue;
                    fs.Add(f);

                    //记录以及使用的非标ID
                    Pubfunc.f_appItemToList(f.Id.ToString(), ref strUsedIds);
                    //分析列表填充引用
                    if (f.StdType == CESEnum_StdType.stdList && !string.IsNullOrEmpty(f.ListFill))
                    {
                        // Each comma-separated entry is expected to hold "->"; the part after it
                        // (pair[1]) is the referenced field id.
                        string[] listFills = f.ListFill.Split(',');
                        foreach (string listFill in listFills)
                        {
                            string[] pair = listFill.Split(new string[] { "->" }, StringSplitOptions.None);
                            Pubfunc.f_appItemToList(pair[1], ref strListFillRefs);
                        }
                    }//if
                }//for
            }//for dbTab

            // The second pass runs only when a list field named references; it skips ids already
            // recorded so no field is added twice.
            if (strListFillRefs.Length > 0)
            {
                foreach (var tabWord in dbTabs)
                {
                    foreach (var f in tabWord.Fields)
                    {
                        if (!Pubfunc.f_itemExists(f.Id.ToString(), strUsedIds))
                        {
                            if (Pubfunc.f_itemExists(f.Id.ToString(), strListFillRefs))
                            {
                                fs.Add(f);
                            }//if                            
                        }//if
                    }//for f
                }//for tabWord
            }//if

            return fs;
        }


        //取得工单模板的参数
        public ApiResult GetWordParams(string rtId)
        {   
            // Looks the template up by rtId; a null result is reported through EchoError.
            ESTmpWordRepo repo = new ESTmpWordRepo();
            repo.Connect(st);

            ESTmpWord tmp = repo.GetOne(rtId);
            if (tmp == null) EchoError(repo);

            string strParamNames = "";//参数集合记录

            //如果存在套打线路，则将非输入的参数去掉
            var qryRepo = new cRuleQryRepo();
            qryRepo.Connect(st);
            var rqs = qryRepo.GetAll(
                new CESType_FilterRule() { 
                    rtIds = rtId,
                    SuperRuleType = CESEnum_SuperRuleType.BizRule
                });
            if (rqs == null) EchoError(qryRepo);
            // For each business rule bound to this template, the names of its input variables (the
            // part before ':' in each "name:..." entry) are gathered into strParamNames.
            if (rqs.Count > 0)
            {
                cRuleAgent agent = new cRuleAgent();
                agent.Connect(st);
                string strInputParams = "";

                foreach (var rq in rqs)
                {
                    strInputParams = agent.getInputVar(rq.RuleSpec, null);
                    if(strInputParams.Length>0) foreach (var kv in strInputParams.Split(','))
                    {
                        Pubfunc.f_appItemToList(kv.Split(':')[0],ref strParamNames);
                    }//foreach
                }//foreach
            }//if

            // && binds tighter than ||, so a parameter is kept when (its name is in strParamNames
            // or is not "TmpCode") and TmpLink is not -1, or when it is a user-defined string
            // parameter with TmpLink -1.
            var param1s = from p in tmp.Params
                          where ( strParamNames.IndexOf(p.Name)>-1 || p.Name != "TmpCode")
                          && p.TmpLink != -1   //输入选择的参数
                          || (p.PType==ESParamType.UserDef && p.DType==ESDataType.String && p.TmpLink==-1)//输出参数
                          select new
                          {
                              name = p.Name,
                              tid = (int)p.TmpLink,
                              valType = p.PType,
                              required = p.Required,
                              valSub = p.Range,
                              sysId = p.SysId,
                              isSysVar = p.IsSysVar
                          };

            // Only stdList fields are projected, so isList is always true here and inputVar, which
            // is set only for stdDynamic, is always "".
            var stds = GetWordStdFlds(rtId);
            var std1s = from f in stds
                        where f.StdType == CESEnum_StdType.stdList //其余类型暂不支持
                        select new
                        {
                            name = f.Code,
                            stdType = (CESEnum_BaseType)f.BaseType,
                            stdId = f.StdId,
                            title = f.DefaultValue,
                            readOnly = f.ReadOnly,
                            caption = f.Name,
                            inputVar = f.StdType == CESEnum_StdType.stdDynamic ? f.ListFill : "",
                            optFilter = f.SValid,
                            isList = (f.StdType == CESEnum_StdType.stdList)
                        };

            // Maps each dropdown id to its result table so the client gets the option lists
            // together with the parameters.
            System.Collections.Generic.Dictionary<int, object> stdListObj = new Dictionary<int, object>();
            // Takes linked ids of user-input, external and system parameters plus the ids of
            // string-typed standard fields. Union removes ids found in both sets, so each id is
            // added to the dictionary once.
            foreach (int sid in param1s
                .Where( p=> (p.valType == ESParamType.UserInput || p.valType==ESParamType.External || p.valType==ESParamType.System) && p.tid>0)
                .Select(p => p.tid)
                .Union(std1s.Where(
                f => f.stdType == CESEnum_BaseType.esBaseTypeString
                ).Select(
                f => f.stdId)))
            {
                stdListObj.Add(sid, ExecStdDropDown(sid));
            }

            // The suggested attachment name is the template name, a hyphen and today's date as
            // yyyy-MM-dd.
            string attaName = tmp.Name + "-" + DateTime.Now.ToString("yyyy-MM-dd");
            return Api(new
            {
                Params = param1s, Stds = std1s,
                StdObj = stdListObj,
                AttaName = attaName
            });
        }


        /// <summary>
        /// Loads the dropdown definition by id, executes it, and converts the recordset to a
        /// DataTable; a null at either step is reported through EchoError.
        /// </summary>
        private System.Data.DataTable ExecStdDropDown(int stdId)
        {
            ESStdDropdownRepo stdDrops = new ESStdDropdownRepo();
            stdDrops.Connect(st);
            var stdDrop = stdDrops.GetOne(stdId);
            if (stdDrop == null) EchoError(stdDrops);

            CLDBCommon.IESRecordset drops = stdDrops.Execute(stdDrop);
            if (drops == null) EchoError(stdDrops);

            return Util.ToDataTable(drops);
        }

        private ESRtTablesWord GetRtTablesWord(string rtId)
        {
            ESRtTableWordRepo repoTabs = new ESRtTableWordRepo();
            repoTabs.Connect(st);
            ESRtTablesWord wordTables = repoTabs.GetRtTablesOnRt(rtId);
            if (wordTables == null) EchoError(repoTabs);
            return wordTables;
        }

        /// <summary>
        /// Loads the template by its rt key; withTmpFile and getSub are passed to the repository to
        /// also load the template file and sub items.
        /// </summary>
        private ESTmpWord GetWordTmp(string rtId, bool withTmpFile = false, bool getSub=false)
        {
            ESTmpWordRepo repo = new ESTmpWordRepo();
            repo.Connect(st);

            ESTmpWord tmp = repo.GetOne(rtId, CESEnum_KeyName.esByRt, withTmpFile, "", false, getSub);
            if (tmp == null) EchoError(repo);

            return tmp;
        }

        //完整操作；
        [System.Web.Mvc.ActionName("ExportWordByRcAsync")]
        public ApiResult ExportWordByRcAsync(string rtId, string[] rcIds = null)
        {
            // The cache token joins the session id, the current tick count and a random number
            // below 1000, so calls within the same session get different tokens.
            string tk = st.loginInfo.sesId + "_" + DateTime.Now.Ticks.ToString() + (new Random()).Next(1000);
            ManualResetEvent wait = new ManualResetEvent(false);
            // The task resets the state to 0, runs the export, saves state -1 with the exception
            // message on failure, and always signals wait when done.
            Action<Object> LongTask = delegate
            {                
                try
                {
                    Util.SaveFile(Cache, null, "", "", tk, 0);
                    this.ExportWordByRc(rtId, rcIds, tk);
                }
                catch (Exception ex)
                {
                    Util.SaveFile(Cache, null, "", "", tk, -1, "", ex.Message);
                }
                finally
                {
                    wait.Set();
                }
            };

            //先置为0
            Util.SaveFile(Cache, null, "", "", tk, 0);
            //异步开任务
            Thread t = new Thread(new ParameterizedThreadStart(LongTask));
            t.Start(); //开启线程
            // Waits at most two seconds. If the export finishes first, the final file result is
            // returned; otherwise the result shows whatever state is cached under tk at that
            // moment.
            wait.WaitOne(2000); //等待2秒
            return Api(Util.FileResult(Cache, tk));
        }

        /// <summary>
        /// Fills the template for the given record ids into a fresh tick-named subfolder of the
        /// session work directory, logs the operation, and caches the output under tk.
        /// </summary>
        public ApiResult ExportWordByRc(string rtId, string[] rcIds = null, string tk = "")
        {
            //读取输出文档名称
            //通知填充，获取输出文件名(目录)
            //返回读取成功，等待调用读取下怎数据块；
            string strRcIds = String.Join(",", rcIds);

            // A direct call without a token gets one of its own, "t" plus the tick count.
            if (string.IsNullOrEmpty(tk)) tk = "t" + DateTime.Now.Ticks;
            string sesDir = Util.SesWorkDir(st);
            string tmpDir = sesDir + Path.DirectorySeparatorChar + DateTime.Now.Ticks;
            if (!Directory.Exists(tmpDir)) Directory.CreateDirectory(tmpDir);

            ESTmpWord tmp = GetWordTmp(rtId, true, true);

            cESM esm = new cESM();
            esm.Connect(st);

            // cESM writes the output documents into tmpDir; a failed call is reported through
            // EchoError.
            if (!esm.CreateWordByRc(tmp, strRcIds, tmpDir))
            {
                EchoError(esm);
            }

            ESLogItem logItem = new ESLogItem()
            {
                FuncName = mRm.GetString("R84196"),
                OpDesc = mRm.GetString("R84109") + ":" + tmp.RtName + "," + mRm.GetString("R84196"),
                AppNo = (int)CESEnum_AppNo.WebUpload,
                LogType = (int)CESEnum_LogType.UserOperation,
                RtId = tmp.RtId,
                RtName = tmp.RtName
            };
            Util.AddLog(st, logItem);

            // The files are read back from tmpDir rather than returned by cESM.
            string[] files = Directory.GetFiles(tmpDir);           //读取输出文档名称
            // Several outputs are read into memory streams keyed by file name and zipped into one
            // archive named after the template; a single output is cached as it is, with its
            // content type built from the extension.
            if (files.Length > 1)
            {
                System.Collections.Generic.Dictionary<string, System.IO.MemoryStream> fKvs =
                    files.ToDictionary(f => Path.GetFileName(f), f => EsWeb.Utility.ExportUtil.GetMemoryStream(f));
                System.IO.MemoryStream zustream = EsWeb.Utility.ExportUtil.Zip(fKvs);

                Util.SaveFile(Cache, zustream, tmp.Name + ".zip", "application/octet-stream", tk);
            }
            else
            {
                Util.SaveFile(Cache, EsWeb.Utility.ExportUtil.GetMemoryStream(files[0]),
                    Path.GetFileName(files[0]),
                    "application/" + Path.GetExtension(files[0]),
                    tk);
            }

            // The folder is deleted recursively only after every file has been read into memory.
            Directory.Delete(tmpDir, true);

            return Api(Util.FileResult(Cache, tk));
        }

        /// <summary>
        /// 执行获取结果表填充、创建文档操作
        /// </summary>
        /// <returns></returns>
        #region ActionMethod
        public ApiResult ExportWord(string rtId, List<NameValueParam<string, string>> ps, List<NameValueParam<string, string>> stds)
        {
            // Input values, standard values and rule output all end up in data, keyed by table,
            // and that dictionary is then passed to the Word filler.
            ESTmpWord tmp = GetWordTmp(rtId, true, true);
            ESRtTables tabs = GetRtTables(rtId);

            /*准备数据，通知WordDoc*/
            Dictionary<string, Dictionary<string, object>> data = new Dictionary<string, Dictionary<string, object>>();
            //准备外部参数字典
            Dictionary<string, string> kvs = ps==null? new Dictionary<string,string>(StringComparer.OrdinalIgnoreCase):
                ps.ToDictionary(p => p.Name, p => p.Value,StringComparer.OrdinalIgnoreCase);

            //基于结果表作为参数执行规则
            ApplyRule(rtId, data, kvs, tabs);

            // Standard-field values are keyed case-insensitively, like the parameters, so names
            // from the client match field codes whatever their case.
            Dictionary<string, string> kvStds = stds==null? new Dictionary<string,string>(StringComparer.OrdinalIgnoreCase):
                stds.ToDictionary(p => p.Name, p => p.Value,StringComparer.OrdinalIgnoreCase);

            // User-info defaults are added first, so MakeInputFldData sees them with the client's
            // values; values the client sent take precedence.
            AppendInputFldSysVar(rtId, kvStds);
            MakeInputFldData(data, kvStds, tabs);//处理字段

            //文件输出名规则
            string fileName = tmp.MakeFileName(CESEnum_TmpWordNamingRule.none, data, "", tabs);
            // The work file name is the tick count with the template's own extension, or ".pdf"
            // when the export type is WordOrExcelOnly.
            string fPath = Util.SesWorkDir(st) + Path.DirectorySeparatorChar + DateTime.Now.Ticks + (tmp.ExportFileType != CESEnum_ExportFileType.WordOrExcelOnly ? tmp.FileExt(true) : ".pdf");
            // The returned count is passed back to the client as docState.
            int n = XmlWord.FillDataToWord(tmp, data, fPath, st);

            /*文档输出*/
            List<Object> files = new List<Object>();
            // Each output type is cached under its own token ("tw" or "tp" plus ticks) and added
            // only if its file exists on disk.
            if (tmp.ExportFileType == CESEnum_ExportFileType.WordOrExcelOnly || tmp.ExportFileType == CESEnum_ExportFileType.All)
            {
                string tkw = "tw" + DateTime.Now.Ticks;
                if (System.IO.File.Exists(fPath))
                {
                    Util.SaveFile(Cache, EsWeb.Utility.ExportUtil.GetMemoryStream(fPath), fileName + tmp.FileExt(true), "application/docx", tkw);
                    files.Add(Util.FileResult(Cache, tkw));
                }
            }
            if (tmp.ExportFileType == CESEnum_ExportFileType.PdfOnly || tmp.ExportFileType == CESEnum_ExportFileType.All)
            {
                string tkp = "tp" + DateTime.Now.Ticks;
                // The PDF path is the work file's path with its extension replaced by ".pdf".
                string fPathPdf = Path.GetDirectoryName(fPath) + Path.DirectorySeparatorChar + Path.GetFileNameWithoutExtension(fPath) + ".pdf";
                if (System.IO.File.Exists(fPathPdf))
                {
                    Util.SaveFile(Cache, EsWeb.Utility.ExportUtil.GetMemoryStream(fPathPdf), fileName + ".pdf", "application/pdf", tkp);
                    files.Add(Util.FileResult(Cache, tkp));
                }
            }


            return Api(new { docState = n, files = files });
        }
        #endregion


        /// <summary>
        /// 处理输入参数
        /// </summary>
        /// <param name="agent"></param>
        /// <param name="spec"></param>
        /// <param name="ps"></param>
        private void SetAgentVars(cRuleAgent agent, string spec, Dictionary<string, string> ps)
        {
            // Rewrites the rule's input variables as "entry:value", taking the value from ps by
            // the name before the first ':'. Every such name must be in ps, otherwise the indexer
            // throws KeyNotFoundException.
            string strInputVars = agent.getInputVar(spec, null);
            agent.InputVar = String.Join(",", 
                strInputVars.Split(new char[]{','},StringSplitOptions.RemoveEmptyEntries).Select(
                delegate(String  control)
                {
                    return control + ":" + ps[control.Split(':')[0]];
                })
                ); //将有关项加入
        }

        /// <summary>
        /// 条件加载数据 
        /// </summary>
        /// <param name="data"></param>
        /// <param name="ps"></param>
        private void ApplyRule(string rtId, 
            Dictionary<string, Dictionary<string, object>> data, 
            Dictionary<string, string> ps, ESRtTables tabs)
        {
            var qryRepo = new cRuleQryRepo();
            qryRepo.Connect(st);
            var rqs = qryRepo.GetAll(
                new CESType_FilterRule() { 
                    rtIds = rtId,
                    SuperRuleType = CESEnum_SuperRuleType.BizRule
                });
            if (rqs == null) EchoError(qryRepo);
            
            cRuleAgent agent = new cRuleAgent();
            // The agent is connected with the local database key so the rules run against that
            // connection.
            agent.Connect(st, "", thisConn.localDBKey);
            foreach (var rq in rqs)
            {
                agent.AppendRuleObj(rq);
            }
            
            cRuleQry rule=null;
            // All rules are queued first and then popped one at a time until the agent is empty;
            // each popped rule is cast to cRuleQry.
            while (!agent.IsEmpty)
            {                
                cRuleBase rqBase=null;
                agent.Pop(ref rqBase);
                rule =(cRuleQry)rqBase;
                //执行处理
                SetAgentVars(agent, rule.RuleSpec, ps);
                // Each rule is run with its input variables set from ps; a null recordset is
                // reported through EchoError, and results are merged into data through
                // Rule_doAfterQry_.
                var rs = agent.ApplySimple(rule.RuleSpec, 0, 1, "", "", rtId, "", null, true);
                if (rs == null)  EchoError(agent);
                Rule_doAfterQry_(rs, data, rule, tabs);
            }//while
        }


        /// <summary>
        /// 找出入参中的图片参数，取出在服务器中的图片，返回图片字典
        /// </summary>
        /// <param name="nos"></param>
        /// <param name="dir"></param>
        /// <returns></returns>
        private Dictionary<string,string> GetPics(string nos, string dir)
        {
            ESCasePic pic = new ESCasePic();
            pic.Connect(st);
            // The returned dictionary is keyed by the picture numbers passed in, which
            // MakeInputFldData relies on when it looks values up.
            return pic.GetPicsToLocal(nos, dir);
        }

        /// <summary>
        /// 处理输入变量，包括图片和值
        /// </summary>
        /// <param name="data"></param>
        /// <param name="kvs"></param>
        /// <param name="tabs"></param>
        private void MakeInputFldData(Dictionary<string, Dictionary<string, object>> data, Dictionary<string, string> kvs, ESRtTables tabs)
        {
            // With no input values there is nothing to add, and data stays as the rules left it.
            if (kvs.Count == 0)
            {
                return;
            }


            List<string> nos = new List<string>();
            foreach (var t in tabs)
            {
                // Picture values have the form "P" followed by digits, e.g. "P102"; these are
                // collected so all pictures are fetched in one call. A field name missing from kvs
                // is skipped here.
                var fs = (from f in t.Fields where kvs.ContainsKey(f.Name) && kvs[f.Name] != null && Regex.IsMatch(kvs[f.Name], "^P\\d+$") select f);
                foreach (var f in fs)
                {
                    // This repeats the query's condition, so every field the query yields is
                    // added.
                    if (kvs[f.Name] != null && Regex.IsMatch(kvs[f.Name], "^P\\d+$"))
                    {
                        nos.Add(kvs[f.Name]);
                    }
                }
            }

            Dictionary<string, string> pics = new Dictionary<string, string>();
            // The picture lookup runs only when a picture number was found, and all numbers are
            // sent in one comma-joined call.
            if (nos.Count > 0)
            {
                pics = GetPics(string.Join(",", nos), Util.SesWorkDir(st));
            }


            foreach (ESRtTable tab in tabs)
            {
                // Table entries are keyed by "T", the table id, "|" and the numeric style, e.g.
                // table 12 with style 1 gives "T12|1".
                string key = "T" + tab.Id+"|"+(int)tab.Style;

                // Locked fields never take input values.
                var fs = (from f in tab.Fields where !f.Locked select f);

                foreach (ESRtField f in fs)
                {
                    // A table's entry is created only when it has at least one unlocked field.
                    if (!data.ContainsKey(key))
                    {
                        data.Add(key, new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase));
                    }
                    Dictionary<string, object> f2Data = data[key];

                    // A field already filled by a rule keeps its rule data; input values only fill
                    // fields still absent that were sent.
                    if (!f2Data.ContainsKey(f.Name) && kvs.ContainsKey(f.Name))
                    {
                        System.Collections.ArrayList col = new System.Collections.ArrayList();
                        WordData wd = new WordData();
                        wd.BaseType = f.BaseType;
                        wd.DataFormat = f.DataFormat;
                        if (f.BaseType == CESEnum_BaseType.esBaseTypePic)
                        {
                            // A picture field whose number was not fetched keeps a WordData with
                            // no Val.
                            if (kvs[f.Name] != null && pics.ContainsKey(kvs[f.Name]))
                            {
                                wd.Val = pics[kvs[f.Name]];
                              
                            }
                        }
                        else
                        {
                            wd.Val = kvs[f.Name];
                        }

                        //新增的行，除第一个参数行外，要与前行组的列数相同
                        if (f2Data.Count > 0)
                        {
                            // The first non-null column's row count n sets the padding. The loop
                            // adds n-1 copies and the final Add makes n, e.g. a 3-row table gets a
                            // 3-row column for this input value.
                            foreach (object v in f2Data.Values)
                            {
                                if (v != null)
                                {
                                    for (int i = 1; i < ((System.Collections.ArrayList)v).Count; i++)
                                    {
                                        col.Add(wd);
                                    }
                                    break;
                                }
                            }
                        }


                        col.Add(wd);

                        f2Data.Add(f.Name, col);

                        
                    }//if


                }//foreach f

            }//foreach tab
        }


        /// <summary>
        /// Fills missing standard values for fields flagged LinkInput from the logged-in user's
        /// info.
        /// </summary>
        private void AppendInputFldSysVar(string rtId, Dictionary<string, string> stds)
        {
            var dbTabs = GetWordStdFlds(rtId);
            // LinkInput is tested as a bit flag, so fields with other flags set as well are still
            // included.
            var fdbTabs = from t in dbTabs where (t.IsSysVar & CESEnum_SysVar.LinkInput) == CESEnum_SysVar.LinkInput select t;
            if (fdbTabs.Count() == 0) return;

            cESM esm = new cESM();
            esm.Connect(st);
            
            Dictionary<string, Object> userInfo = new Dictionary<string, Object>(StringComparer.OrdinalIgnoreCase);
            esm.getUserInfo(ref userInfo, st.loginInfo.userId, true);


            ESFillStdRepo repoFillStds = new ESFillStdRepo();
            repoFillStds.Connect(st);
            var fillStds = repoFillStds.GetAll(
                new CESType_FilterDropdown() 
                {   stdType = CESEnum_StdType.stdDropdown,
                    Ids = string.Join(",", fdbTabs.Select(t => t.StdId).Distinct())
                });

            // Only fields whose ListFill begins with "(F)" are used; the user-info key id is the
            // integer after the first ':', e.g. "(F):5" gives id 5. ListFill must have at least
            // three characters for Substring to succeed.
            foreach (var pair in fdbTabs.Where(
                t => !string.IsNullOrEmpty(t.ListFill) && t.ListFill.Substring(0, 3).Equals("(F)", StringComparison.OrdinalIgnoreCase)
            ).Select(
                t => new { name = t.Code, id = Int32.Parse(t.ListFill.Split(':')[1])}
            ))
            {
                // A value the client already sent is kept; the user-info value only fills a
                // missing name.
                if (!stds.ContainsKey(pair.name))
                {
                    stds.Add(pair.name, userInfo[esm.getUserInfoKey(pair.id)].ToString());
                }
            }

        }


        private void Rule_doAfterQry_(CLDBCommon.IESRecordset rs,
            Dictionary<string, Dictionary<string, object>> data, cRuleQry rule, ESRtTables tabs)
        {
            // An empty result adds nothing, so those fields can still be filled from input values.
            if (rs.rowCount == 0)
            {
                return;
            }
            System.Data.DataTable dt = Util.ToDataTable(rs);

            //处理入参
            MakeData(dt, data, rule, tabs);
        }


    }//end class;
}
