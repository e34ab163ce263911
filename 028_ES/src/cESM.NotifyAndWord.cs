/*
 * Builds and queues framework notices for work items, copies Word-template data into local
 * temporary tables, and renders Word or PDF files from stored records. It also sends fill-in
 * reminders by mail, SMS and IM, initialises auto-number maxima, reads local startup values, binds
 * the Spire key, and rewrites stored picture values through casePicRepo. For Word output,
 * CreateWordByRc prepares local tables with CreateTmpData, loads each record with GetRtData, and
 * turns the recordsets into keyed values with CreateData before XmlWord.FillDataToWord writes the
 * file. The code shares state on this object: localDB, fwRepo, casePicRepo and curRtTables. Public
 * bool methods record failures with SetErr and return false, while the private and void methods
 * throw.
 */
#define DEBUG
using System;
using System.IO;
using System.Data;
using System.Collections;
using System.Collections.Generic;
using System.Net.Mail;
using CLDBCommon;
using ESBasic;
using ICSharpCode.SharpZipLib.Zip;
using System.Linq;
using NPOI.HSSF.UserModel;
using NPOI.SS.UserModel;
using NPOI.XSSF.UserModel;
using SpireHelper;

public partial class cESM : BaseDBOperator
{
    #region "报送"



    /// <summary>
    /// Sorts the given work items by their stored state, stores an FW record in Wait state, and
    /// sends a message whose body is the new NotifyId. Nothing is queued when both arguments are
    /// empty.
    /// </summary>
    private void QueueFwNotice(string appId, string todoWis)
    {
        if (string.IsNullOrEmpty(appId) && string.IsNullOrEmpty(todoWis))
        {
            return;
        }

        string rtIds = "";
        string users = "";   //待办用户
        // LoadFrameworkSetting fills rtIds and users through ref. If either stays empty, no notification is queued.
        LoadFrameworkSetting(ref rtIds, ref users);
        if (string.IsNullOrEmpty(rtIds) || string.IsNullOrEmpty(users))
        {
            return;
        }
        string doneWis = "";
        string delWis = "";
        // {0} is later replaced by one '?' placeholder per id, so the ids are passed as
        // parameters.
        string sql = "select wi.wiId,wi.State";
        sql += " from ES_WorkItem wi";
        sql += " where wi.wiId in ({0})";
        CLDBCommon.cESParams ps = new CLDBCommon.cESParams();
        string marks = "";
        string[] ids = appId.Split(',');
        // Parameter index j matches the j-th placeholder. For example, appId "5,7" gives "?,?"
        // with parameters 0 and 1.
        for (int j = 0; j < ids.Length; j++)
        {
            Pubfunc.f_appItemToList("?", ref marks, ",", true);
            ps.SetText(j, "wiId", ids[j]);
        }
        sql = string.Format(sql, marks);
        var tt = this.dba.ExecQuery(sql, ps);
        while (!tt.eof)
        {
            // Completed items go to doneWis, and items still waiting or open go to delWis. Items
            // in any other state are left out of both lists.
            if (tt.get_fieldsInt("State") == (int)CESEnum_wiState.wiState_Com)
            {
                Pubfunc.f_appItemToList(tt.get_fieldsText("wiId"), ref doneWis);
            }
            else if (tt.get_fieldsInt("State") == (int)CESEnum_wiState.wiState_Wait || tt.get_fieldsInt("State") == (int)CESEnum_wiState.wiState_Open)
            {
                Pubfunc.f_appItemToList(tt.get_fieldsText("wiId"), ref delWis);
            }

            tt.MoveNext();
        }

        FW fw = new FW();
        fw.DB = this.st.db;
        fw.TodoWis = delWis;
        fw.DoneWis = doneWis;
        fw.DeleteWis = todoWis;
        fw.SendState = CESEnum_FWSendState.Wait;

        // Add takes fw by ref, so NotifyId is read from the stored record afterwards. A failure
        // throws, and no message is sent.
        if (!this.fwRepo.Add(ref fw))
        {
            this.ThrowError(this.fwRepo.ErrInfo);
        }
        cMsgInfoNew esMsg = new cMsgInfoNew();
        esMsg.MsgInfo.ESop = CESEnum_IMesop.esopFw;
        esMsg.MsgInfo.Body = fw.NotifyId.ToString();
        cIMA.SendMsgNotify(this.st, esMsg);
    }
    /// <summary>
    /// Same queueing as the other overload, but the three id lists are stored as given, with no
    /// lookup of work-item state.
    /// </summary>
    private void QueueFwNotice(string addAppId, string updateAppId, string todoWis)
    {
        if (string.IsNullOrEmpty(addAppId) && string.IsNullOrEmpty(updateAppId) && string.IsNullOrEmpty(todoWis))
        {
            return;
        }

        string rtIds = "";
        string users = "";   //待办用户
        LoadFrameworkSetting(ref rtIds, ref users);
        if (string.IsNullOrEmpty(rtIds) || string.IsNullOrEmpty(users))
        {
            return;
        }

        FW fw = new FW();
        fw.DB = this.st.db;
        fw.TodoWis = addAppId;
        fw.DoneWis = updateAppId;
        fw.DeleteWis = todoWis;
        fw.SendState = CESEnum_FWSendState.Wait;
        if (!this.fwRepo.Add(ref fw))
        {
            this.ThrowError(this.fwRepo.ErrInfo);
        }
        cMsgInfoNew esMsg = new cMsgInfoNew();
        esMsg.MsgInfo.ESop = CESEnum_IMesop.esopFw;
        esMsg.MsgInfo.Body = fw.NotifyId.ToString();
        cIMA.SendMsgNotify(this.st, esMsg);
    }
    /// <summary>
    /// Sends the queued FW notices through fwRepo and reports the result as a bool.
    /// </summary>
    public bool SendFWNotify()
    {
        this.ClearErr();
        // Errors from fwRepo are copied so callers read them from this object.
        bool b = this.fwRepo.Notify();
        if (!b)
        {
            this.SetErr(this.fwRepo.ErrInfo);
        }
        return b;

    }
    #endregion
    /// <summary>
    /// Writes the caller's DataSet into the local temporary tables of template rtId under one
    /// random key kk, then saves the standard fields, all inside one transaction. Any exception
    /// rolls back and is rethrown.
    /// </summary>
    public void SaveWordTmpData(string rtId,DataSet ds)
    {
        bool itrans=false;
        string tempPath="";
        try
        {
            // itrans is passed by ref to BeginTrans and then to CommitTrans, RollbackTrans and
            // EndTrans, so all four act on the same transaction state.
            this.BeginTrans(ref itrans);
            {
                CESType_FilterRtTable filter = new CESType_FilterRtTable();
                filter.CreatedOnly = true;
                filter.RtId = rtId;
                ESRtTableRepo rep = new ESRtTableRepo();
                rep.Connect(this.st, "", "");
                var rtts = rep.GetAll(filter, true, false);
                if (rtts == null)
                {
                    throw new Exception(rep.ErrDescription);
                }
                if (rtts.Count == 0)
                {
                    // Returning here still runs the finally block, so EndTrans is called even
                    // though nothing was committed.
                    return;
                }
                // kk ties together every row and picture written in this call. It is the key the
                // later standard-field save uses.
                string kk = Pubfunc.GetRndName();
                //创建RcId
                string rcId = DBHelper.GetSysId_s(this.st, CESEnum_SysId.SysIdRcId, 1);

                ESTmpWordRepo rep2 = new ESTmpWordRepo();
                rep2.Connect(this.st, "", "");

                // The local temporary tables must exist before the BOTables below connect to
                // localDba.
                rep2.CreateTmpData(this.localDB, rtId);

                this.StartPagingInfo(rtId, ref rcId, ref this.curOperator, "", true);
                //为大事项赋值，避免因为附件数据文件需要大事项数据作为filter。造成赋值失败
                var save1 = this.curRtTables;
                this.curRtTables = rtts;
                bool hasPicLink = false;
                bool hasFile = false;
                bool hasNote = false;
                this.FindPicLinkSpecialFlds(ref hasPicLink, ref hasFile, ref hasNote, true);
                // Restored immediately, so only GetAutoStdId sees rtts through curRtTables.
                this.curRtTables = save1;
                BOTable picTable = this.localDB.GetLocalTable("case_pic", true);
                picTable.Connect(this.localDba);
                foreach (ESRtTable rtt in rtts)
                {
                    // Tables are looked up by "T" + table id + "|" + numeric style. For example,
                    // id 12 with style 1 gives "T12|1", the same key format CreateData builds.
                    DataTable dt = ds.Tables["T" + rtt.Id + "|" + (int)rtt.Style];
                    if (dt != null)
                    {
                        // rn is the 0-based buffer row, while the stored rn field is 1-based. The
                        // first DataRow is buffer row 0 with rn = 1.
                        int rn = 0;
                        BOTable rcTable = rtt.GetBOTable();
                        rcTable.Connect(this.localDba);
                        foreach (DataRow dr in dt.Rows)
                        {
                            rcTable.SetFldValue("kk", kk, rn);
                            rcTable.SetFldValue("rn", rn+1, rn);
                            //非系统字段。

                            foreach (DataColumn dc in dt.Columns)
                            {
                                // Each column name is resolved as a field of the table, and its Id
                                // names the target column "F" + Id. Columns must therefore match
                                // field names.
                                ESRtField rtf = rtt.Fields.Item(dc.ColumnName);
                                WordData wd = null;
                                // Cells may hold a WordData with type information. Any other value
                                // is wrapped as a string-typed WordData.
                                if (dr[dc.ColumnName] is WordData)
                                {
                                    wd = (WordData)dr[dc.ColumnName];
                                }
                                else
                                {
                                    wd = new WordData();
                                    wd.Val = dr[dc.ColumnName];
                                    wd.BaseType = CESEnum_BaseType.esBaseTypeString;
                                }
                                object val = wd.Val;
                                // A null value is stored as an empty string. This also keeps the
                                // picture check from seeing a null.
                                if(val==null)
                                {
                                    val="";
                                }
                                // A non-empty picture value adds a case_pic row whose path is the
                                // value. The random suffix makes the picture name unique, and the
                                // cell stores that name. For example, "a.png" with suffix "123" is
                                // stored as "a.png123".
                                if(wd.BaseType == CESEnum_BaseType.esBaseTypePic && val.ToString() !="")
                                {
                                    //图片
                                    string rndName = Pubfunc.RandomNo();
                                    picTable.ClearValuesAndFilter();
                                    picTable.SetFldValue("kk", kk, 0);
                                    picTable.SetFldValue("no", "", 0);
                                    picTable.SetFldValue("state", 0, 0);
                                    picTable.SetFldValue("name", val + rndName, 0);
                                    picTable.SetFldValue("type", Pubfunc.GetFileExtend(val.ToString()), 0);
                                    picTable.SetFldValue("path", val, 0);
                                    picTable.SetFldValue("rtfId", rtf.Id, 0);
                                    picTable.SetFldValue("sh", 0, 0);
                                    picTable.SetFldValue("r", 0, 0);
                                    picTable.SetFldValue("c", 0, 0);
                                    if (!picTable.Add2DB())
                                    {
                                        this.ThrowError(picTable.ErrInfo);
                                    }
                                    val = val + rndName;
                                }


                                rcTable.SetFldValue("F" + rtf.Id, val, rn);
                            }
                            rn++;
                        }
                        // Every row of the table is buffered first and written in one Add2DB call.
                        if(!rcTable.Add2DB())
                        {
                            this.ThrowError(rtt.ErrInfo);
                        }
                    }
                    else if(rtt.Style == CESEnum_TabStyle.simple)
                    {
                        //简单格式为空的时候，也插入空记录
                        BOTable rcTable = rtt.GetBOTable();
                        rcTable.Connect(this.localDba);
                        rcTable.SetFldValue("kk", kk, 0);
                        rcTable.SetFldValue("rn", 1, 0);
                        // An empty simple table still gets one row with kk and rn = 1, so later
                        // steps find a record for it.
                        if (!rcTable.Add2DB(-1, "kk,rn"))
                        {
                            this.ThrowError(rtt.ErrInfo);
                        }
                    }
                }
                {
                    //处理标准字段
                    Dictionary<string, string> picRndName = new Dictionary<string, string>();
                    if (hasPicLink)
                    {
                        // Only when FindPicLinkSpecialFlds reported picture or link fields are
                        // pictures saved. picRndName is filled by ref and then passed to each
                        // SaveTabData call.
                        this.casePicRepo.CaseSave(CESEnum_PicOrLink.ePic, kk, rtId, rcId, "*", rtts, ref picRndName, true, false, true);
                    }

                    foreach (ESRtTable rtt in rtts)
                    {
                        if (!rtt.Created)
                        {
                            continue;
                        }
                        this.SaveTabData(rtt, kk, rcId, true, "", false, "", picRndName);
                        
                    }
                }
                

                // A failed commit is turned into an exception, so the catch block rolls back.
                if (!this.CommitTrans(ref itrans))
                {
                    throw new Exception(this.ErrInfo.ErrDescription);
                }
            }
        }
        catch (Exception ex)
        {
            this.RollbackTrans(ref itrans);
            throw ex;
        }
        finally
        {
            if (!string.IsNullOrEmpty(tempPath))
            {
                if (Directory.Exists(tempPath))
                {
                    Directory.Delete(tempPath, true);
                }
            }

            this.EndTrans(itrans);
        }
    }
    
    /// <summary>
    /// Writes one file per id in the comma-separated rcIds into savePath. It returns true with no
    /// files when rcIds is empty or the template has no created tables.
    /// </summary>
    public bool CreateWordByRc(ESTmpWord tmpWord, string rcIds, string savePath)
    {
        this.ClearErr();
        try
        {
            if (string.IsNullOrEmpty(rcIds))
            {
                return true;
            }
            ESTmpWordRepo rep2 = new ESTmpWordRepo();
            rep2.Connect(this.st, "", "");
            rep2.CreateTmpData(this.localDB, tmpWord.RtId);


            CESType_FilterRtTable filter = new CESType_FilterRtTable();
            filter.CreatedOnly = true;
            filter.RtId = tmpWord.RtId;
            ESRtTableRepo rep = new ESRtTableRepo();
            rep.Connect(this.st, "", "");
            var rtts = rep.GetAll(filter, true, false);
            if (rtts == null)
            {
                this.SetErr(rep.ErrInfo);
                return false;
            }
            if (rtts.Count == 0)
            {
                return true;
            }
            //必须清空写入的表，否则跨表的SQL，因数据问题结果可能会变。
            this.localDB.ClearCaseTables();
            IDBAccessor dba = new IDBAccessor();

            string exportType;
            // PdfOnly forces a ".pdf" extension. Otherwise the template's own file extension is
            // used.
            if (tmpWord.ExportFileType == CESEnum_ExportFileType.PdfOnly)
            {
                exportType = "pdf";
            }
            else
            {
                exportType = tmpWord.FileExt();
            }
            string fileName = "";
            foreach (string rcId in rcIds.Split(','))
            {
                // GetRtData loads this record's recordsets into dba. CreateData reads them and
                // clears the list again, so dba can be reused for the next id.
                if (!rep.GetRtData(ref dba, tmpWord.RtId, rtts, false, rcId))
                {
                    this.SetErr(rep.ErrInfo);
                    return false;
                }
                Dictionary<string, Dictionary<string, object>> fldValue = this.CreateData(rcId, rtts, dba);
                // MakeFileName builds the name from this record's values, and the extension is
                // added after it.
                fileName = tmpWord.MakeFileName(CESEnum_TmpWordNamingRule.reCreate, fldValue, rcId, rtts) + "." + exportType;
                int r=XmlWord.FillDataToWord(tmpWord, fldValue, Pubfunc.FileSpec(savePath, fileName), this.st,false);
                // Only results -1 and -2 raise an error, each with its own resource message. Other
                // results go on to the next id. The catch block converts any exception into SetErr
                // and false.
                if (r < 0)
                {
                    if(r == -1)
                    {
                        throw new Exception(ResourceExternal.Name(53146));
                    }
                    else if (r == -2)
                    {
                        throw new Exception(ResourceExternal.Name(53147));
                    }
                }
               
            }
            return true;
        }
        catch (Exception ex)
        {
            this.SetErr(ex);
            return false;
        }
    }
   
    
    
    /// <summary>
    /// key：tableId|style,value:table filed collection
    /// </summary>
    /// <param name="rcId"></param>
    /// <param name="rtts"></param>
    /// <param name="dba"></param>
    /// <returns></returns>
    private Dictionary<string, Dictionary<string, object>> CreateData(string rcId, ESRtTables rtts,IDBAccessor dba)
    {
        // Holds one entry per table that has values, keyed by "T" + Id + "|" + style. Each entry
        // maps a field name to an ArrayList of WordData, one item per matching row.
        Dictionary<string, Dictionary<string, object>> dict = new Dictionary<string, Dictionary<string, object>>();

        int listIndex = 0;
        foreach(ESRtTable rtt in rtts)
        {
            Dictionary<string, object> dict2 = new Dictionary<string, object>();
            // Recordset list index i is read for the i-th table of rtts. The list order must
            // therefore match the table order.
            var rs = dba.get_rsListItem(listIndex);
            // refName maps a stored picture value to a local file name. Picture cells found in it
            // use the mapped name.
            Dictionary<string, string> refName = this.GetPicsToLocal(rs, rtts, "", false, false, rtt.Name);
            while (!rs.eof)
            {
                string rc = rs.get_fieldsText("ExcelServerRcId");
                // Rows of other records in the same recordset are skipped.
                if (rc != rcId)
                {
                    rs.MoveNext();
                    continue;
                }
                for (int j = 0; j < rs.fieldCount - 1; j++)
                {
                    string fldName = rs.get_fieldName(j);
                    // System columns are skipped. The prefix test ignores letter case.
                    if (fldName.ToLower().StartsWith("excelserver"))
                    {
                        continue;
                    }

                     WordData wd = new WordData();
                    ESRtField rtf = rtt.Fields.Item(fldName);
                    // Columns that are not fields of this table are ignored.
                    if (rtf == null)
                    {
                        continue;
                    }
                    ArrayList vals;
                    // Repeated rows append to the same field's list. A table with three matching
                    // rows gives three WordData items per field, in row order.
                    if(dict2.ContainsKey(rtf.Name))
                    {
                        vals = (ArrayList)dict2[rtf.Name];
                    }
                    else
                    {
                        vals = new ArrayList();
                    }
                    wd.BaseType = rtf.BaseType;
                    wd.TimeFmt = rtf.TimeFmt;
                    wd.DataFormat = rtf.DataFormat;
                    if(wd.BaseType == CESEnum_BaseType.esBaseTypePic)
                    {
                        if (refName.ContainsKey(rs.get_fieldsText(j)))
                        {
                            //解决引用编号后，图片对不上
                            wd.Val = refName[rs.get_fieldsText(j)];
                        }
                        else
                        {
                            wd.Val =rs.get_fieldsText( j);
                        }
                        
                    }
                    else
                    {
                        wd.Val = rs.get_fields(j);

                    }
                    

                    vals.Add(wd);
                    if (dict2.ContainsKey(rtf.Name))
                    {
                        dict2[rtf.Name] = vals;
                    }
                    else
                    {
                        dict2.Add(rtf.Name, vals);
                    }

                }
                
                rs.MoveNext();
            }
            // Tables with no matching values get no key, so the template sees them as absent.
            if (dict2.Count > 0)
            {
                string key = "T" + rtt.Id + "|" + (int)rtt.Style;
                dict.Add(key, dict2);
            }
            listIndex++;
        }
        // The recordset list is cleared so the next GetRtData call starts from index 0.
        dba.ClearRsList();
        return dict;
    }
    #region 被发起表，通知自己（填报提醒）

    /// <summary>
    /// Sends a fill-in reminder for template afPlan.RtIds to the users in afPlan.UserIds who pass
    /// the access check. Each user is reached by every channel they have enabled.
    /// </summary>
    public bool NewCaseNotify(ESAFPlan afPlan)
    {
        try
        {
            this.ClearErr();
            CESTypeConnState st = this.m_oConnState;
            // The notification queues connect to the ESSystem database.
            st.db = "ESSystem";
            ESMailQ mail = new ESMailQ();
            mail.Connect(st);

            // The SMS and IM queues join the mail queue's accessor, so all pushed items are
            // committed together at the end.
            IDBAccessor workAccessor = mail.dba;
            ESSmsQ sms = new ESSmsQ();
            sms.JoinTrans(workAccessor);

            ESImQ im = new ESImQ();
            im.JoinTrans(workAccessor);

            cTmpRepo tRep = new cTmpRepo();
            tRep.Connect(this.m_oConnState);
            cTmp tmp = tRep.GetOne(afPlan.RtIds, CESEnum_KeyName.esById);
            if (tmp == null)
            {
                this.SetErr(tRep.ErrInfo);
                return false;
            }
            DateTime now = DateTime.Now;
            // The '@' in the resource text is replaced with the template name.
            string body = ResourceExternal.ErrMsg(ResourceExternal.LoadResString(53166, "请及时填报 @ 模板。"), tmp.RtName);

            string subject = ResourceExternal.LoadResString(53167, "填报提醒");

            string smsText;
            string imText;
            smsText = body;
            imText = body;

            CLDBCommon.cESParams ad = new CLDBCommon.cESParams();
            string aj = "select a.userId,a.userName,a.MobilePhone,a.Email,a.UserLogin,o.NoticeByMail,o.NoticeBySm,o.NoticeByIm";
            aj += " from ES_User a, ES_UserOption o, ES_v_TmpAclUser b";
            // The access filter keeps only users with c = 1 for this template. The {0} user list
            // is filled with placeholders below.
            aj += " where b.RtId = ? and b.c = 1 and a.userId=o.userId and a.userId = b.userId and a.userId in ({0})";
            ad.SetText(0, "RtId", afPlan.RtIds);
            string dsn = "";
            string[] aa = afPlan.UserIds.Split(',');
            for (int j = 0; j < aa.Length; j++)
            {
                Pubfunc.f_appItemToList("?", ref dsn, ",", true);
                // Parameter 0 is the RtId placeholder, which comes first in the SQL, so user ids
                // start at index 1.
                ad.SetText(j+1, "userId", aa[j]);
            }
            aj = string.Format(aj,dsn);
            var rcNotify = this.m_oDba.ExecQuery(aj, ad);
            while (!rcNotify.eof)
            {
                string phone = rcNotify.get_fieldsText("MobilePhone");
                string mail1 = rcNotify.get_fieldsText("Email");
                int userId = rcNotify.get_fieldsInt("UserId");
                string userName = rcNotify.get_fieldsText("UserName");

                int noticeByMail = rcNotify.get_fieldsInt("NoticeByMail");
                int noticeBySm = rcNotify.get_fieldsInt("NoticeBySm");
                int noticeByIm = rcNotify.get_fieldsInt("NoticeByIm");
                // Mail needs both the option set and a non-empty address. SMS likewise needs a
                // phone number, while IM only checks its option.
                if (noticeByMail == 1 && mail1 != "")
                {
                    CESType_mail m = new CESType_mail();
                    m.AppId = this.m_oConnState.loginInfo.appId;
                    m.Body = body;
                    m.EmType = CESEnum_mailType.emWi;
                    m.MailTo = mail1;
                    m.Subject = subject;
                    m.State = CESEnum_mailState.mailWait;
                    m.CreTime = now;
                    mail.Push(m,workAccessor);
                }
                if (noticeBySm == 1 && phone!="")
                {
                    CESType_SmSend sm = new CESType_SmSend();
                    sm.AppId = this.m_oConnState.loginInfo.appId;
                    sm.MobilePhone = phone;
                    sm.UserId = userId;
                    sm.SmText = smsText;
                    sm.SmType = CESEnum_SmType.smWi;
                    sm.State = CESEnum_SmState.smwait;
                    sm.RelaId = afPlan.Id.ToString();

                    sm.Pri = 1;
                    sm.UserName = userName;
                    sm.CreTime = now;
                    sms.Push(sm);
                }
                if (noticeByIm == 1)
                {
                    CESType_Im sm = new CESType_Im();
                    sm.AppId = this.m_oConnState.loginInfo.appId;
                    sm.ImBody = body;
                    sm.TaskId = afPlan.Id;
                    sm.UserId = userId;
                    sm.UserName = userName;
                    sm.UserLogin = rcNotify.get_fieldsText("UserLogin");
                    sm.CreTime = now;
                    sm.SendTime = now;
                    sm.SourceType = CESEnum_ImQSourceType.caseFill;
                    sm.SourceId = afPlan.RtIds;
                    sm.Target = CESEnum_ImQTarget.client;
                    sm.FromDisp = "system";
                    im.Push(sm,true,false);
                }
                rcNotify.MoveNext();
            }
            // The commit happens only after every user was processed. An exception before it skips
            // the commit and returns false.
            workAccessor.CommitTrans();
            return true;
        }
        catch (Exception ex)
        {
            this.SetErr(ex);
            return false;
        }
    }

    
    #endregion

    #region 字段管理
    /// <summary>
    /// 批量初始化自动编号
    /// </summary>
    /// <param name="rtId"></param>
    /// <returns></returns>
    public bool InitMaxAutoId(string rtId)
    {
        
        try
        {
            this.ClearErr();
            ESRtTableRepo rep = new ESRtTableRepo();
            rep.Connect(this.st);
            ESRtTables rtts = rep.GetAll(rtId, true, true);
            if (rtts == null)
            {
                this.SetErr(rep.ErrInfo);
                return false;
            }
            string ids = "";
            ESRtFields rtfs = new ESRtFields();
            foreach (ESRtTable rtt in rtts)
            {
               
                foreach (ESRtField rtf in rtt.Fields)
                {
                    if (rtf.StdType == CESEnum_StdType.stdAutoId)
                    {
                        // ids holds the standard ids for one GetAll call. rtfs keeps the fields
                        // themselves, keyed by field id.
                        Pubfunc.f_appItemToList(rtf.StdId.ToString(), ref ids);
                        rtfs.Add(rtf.Id.ToString(), rtf, rtf.Id);
                    }
                }
            }
            if (string.IsNullOrEmpty (ids))
            {
                return true;
            }
            ESStdAutoIdRepo rep1 = new ESStdAutoIdRepo();
            rep1.Connect(this.st);
            var stds = rep1.GetAll(ids, true);
            if (stds == null)
            {
                this.SetErr(rep1.ErrInfo);
                return false;
            }
            foreach(ESRtField rtf in rtfs)
            {
                ESStdAutoId std = stds.ItemById(rtf.StdId);
                {
                    // GetMaxNumFromFldValue updates std by ref from the stored data of this field,
                    // and InitMax then saves it. The first failure stops the loop.
                    if (!rep1.GetMaxNumFromFldValue(ref std, rtf.Id, rtf.StdId))
                    {
                        this.SetErr(rep1.ErrInfo);
                        return false;
                    }
                }
                if (!rep1.InitMax(ref std))
                {
                    this.SetErr(rep1.ErrInfo);
                    return false;
                }
            }
            return true;
        }
        catch (Exception ex)
        {
            this.SetErr(ex);
        }
        return false;
    }
    #endregion
    

    #region 单机分发的附属函数
   

    /// <summary>
    /// sub is appended directly to the application base directory, with no separator added.
    /// </summary>
    private void SaveLocalDBAs(string sub)
    {
        this.localDB.CopyDBToFile(AppDomain.CurrentDomain.BaseDirectory + sub);
    }

    /// <summary>
    /// Reads startup values from two local stores named s + "_a" and s + "_b", taking the first
    /// column of table t1 in each.
    /// </summary>
    public void GetInitInfo(ref CESTypeConnState conn, string s,out string asisSer)
    {
        string fileName = s + "_a";
        CLDBCommon.IDBAccessor dba = new CLDBCommon.cDBAccessorCreator().CreateAccessor_Local(fileName, null);
        CLDBCommon.IESRecordset rs = dba.SelectTable("t1", "*", null, null, null, null);
        string val;
        using (rs)
        {
            val = rs.get_fieldsText(0);
            // The first value is split on a backslash. For example, "3\x\y" gives feature 3,
            // asisSer "x" and token "y".
            string[] arr = val.Split(new string[] { "\\" }, StringSplitOptions.None);
            int.TryParse(arr[0], out conn.loginInfo.feature);
            asisSer = arr[1];
            conn.token = arr[2];
        }
        fileName = s + "_b";
        dba = new CLDBCommon.cDBAccessorCreator().CreateAccessor_Local(fileName, null);
        rs = dba.SelectTable("t1", "*", null, null, null, null);
        using (rs)
        {
            val = rs.get_fieldsText(0);
            // The second value is split on "//". Parts 1 and 2 become featureName and RegState,
            // and part 0 is not used.
            string[] arr = val.Split(new string[] { "//" }, StringSplitOptions.None);
            conn.loginInfo.featureName = arr[1];
            int.TryParse(arr[2], out conn.loginInfo.RegState);
        }
    }
    #endregion

    #region spire
    /// <summary>
    /// 绑定spire key，这样不显示提示的水印。
    /// </summary>
    public void BindSpireKey()
    {

        try
        {

            BOTable table = new BOTable();
            table.Connect(this.st, "ESSystem", "", "");
            table.SetTableName("ES_SysInfo", "", "", "", "");
            table.AddField("SpireKey");

            // Reads the SpireKey field of ES_SysInfo. A missing row or empty key leaves the
            // library unbound.
            if (!table.GetOne(""))
            {
                this.ThrowError(table.ErrInfo);
            }
            if (table.RecordNum == 0)
            {
                return;
            }

            string key = table.GetFldText("SpireKey");
            if (string.IsNullOrEmpty(key))
            {
                return;
            }
            SpireHelper.SpireHelper.BindSpireKey(key);
        }
        catch
        {
        }
    }
    #endregion

    /// <summary>
    /// Checks the main table first, then the _wi and _bak tables. Each extra table is checked only
    /// if it exists and nothing was found so far.
    /// </summary>
    public bool HasPicData(ESRtTable rtt, string fld)
    {
        //需要检查临时数据表。
        bool wi = DBHelper.CheckTableExists(this.m_oDba, rtt.Name + "_wi");
        bool bak = DBHelper.CheckTableExists(this.m_oDba, rtt.Name + "_bak");
        bool hasPicData = this.IfHasData(rtt, fld, "");
        if(!hasPicData)
        {
            if (wi)
            {
                hasPicData = this.IfHasData(rtt, fld, "_wi");
            }
        }
        if (!hasPicData)
        {
            if (bak)
            {
                hasPicData = this.IfHasData(rtt, fld, "_bak");
            }
        }
        return hasPicData;
    }
    private bool IfHasData(ESRtTable rtt, string fld, string tableSuffix)
    {
        BOTable t = rtt.GetExcuBOTable(this.m_oDba.DBMSType, tableSuffix, true);
        t.JoinTrans(this);
        // A match is a row of this template whose field value starts with "P". At most one row is
        // fetched.
        t.SetFilter(SqlHelper.SysFldName(CESEnum_SysFld.sysRtId),rtt.RtId);
        t.SetFilter(fld, "P%", "like");
        t.GetList(false, "", "", false, 1);
        return t.RecordNum > 0;
    }
    /// <summary>
    /// Converts picture values in the main table, then in _wi and _bak when they exist. It stops at
    /// the first failure.
    /// </summary>
    public bool ChangePic2Link(ESRtTable rtt,string fld,Action<int> callback = null)
    {
        //需要检查临时数据表。
        bool wi = DBHelper.CheckTableExists(this.m_oDba, rtt.Name + "_wi");
        bool bak = DBHelper.CheckTableExists(this.m_oDba, rtt.Name + "_bak");
        // The wrapper passes the percentage through unchanged, so callback receives the raw 0-100
        // value.
        Func<int, string, int> Model1 = (percent, table) =>
        {
            return percent;
        };
        // verDict is shared across all three tables, so each distinct picture value is converted
        // only once.
        Dictionary<string, string> verDict = new Dictionary<string, string>();
        bool res = this.ChangePic2Link1(rtt, fld, callback, "", verDict, Model1);
        if (res && wi)
        {
            res = this.ChangePic2Link1(rtt, fld, callback, "_wi", verDict, Model1);
        }
        if (res && bak)
        {
            res = this.ChangePic2Link1(rtt, fld, callback, "_bak", verDict, Model1);
        }
        return res;

    }
    private bool ChangePic2Link1(ESRtTable rtt, string fld, Action<int> callback, string tableSuffix, Dictionary<string, string> verDict, Func<int, string,int> wrapper)
    {
        BOTable t = rtt.GetExcuBOTable(this.m_oDba.DBMSType, tableSuffix, true);
        t.JoinTrans(this);
        t.SetFilter(SqlHelper.SysFldName(CESEnum_SysFld.sysRtId), rtt.RtId);
        t.SetFilter(fld, "P%", "like");
        int currentPage = 0, pageCount = 0, recordNum = 0;
        // This call supplies recordNum, the total number of matching rows, which sets the progress
        // percentage.
        t.GetRsOnePage(1, ref currentPage, ref pageCount, ref recordNum, fld, "");
        string wherestr = SqlHelper.SysFldName(CESEnum_SysFld.sysRtId) + "," + SqlHelper.SysFldName(CESEnum_SysFld.sysRcId) + "," + fld;
        // Up to 100 rows are fetched per batch, keyed by RtId, RcId and the field for the update.
        t.GetList(false, wherestr, "", false, 100);
        int k = 0;
        // The loop ends only when a fresh query returns no rows. It therefore depends on updated
        // values no longer starting with "P".
        while (t.RecordNum > 0)
        {
            k += t.RecordNum;
            bool iTrans = false;
            try
            {
                // Each batch commits in its own transaction. If a later batch fails, the earlier
                // ones stay committed and the method returns false.
                this.BeginTrans(ref iTrans);
                string str = "";
                for (int i = 0; i < t.RecordNum; i++)
                {
                    string picstr = t.GetFldText(fld, i);
                    if (verDict.ContainsKey(picstr))
                    {
                        str = verDict[picstr];
                    }
                    else
                    {
                        str = this.casePicRepo.ChangeSavePic(picstr);
                        verDict.Add(picstr, str);
                    }
                    t.SetFldValue(fld, str, i);
                }
                if (!t.Update2DB(-1, wherestr, fld))
                {
                    this.ThrowError(t.ErrInfo);
                }



                this.CommitTrans(ref iTrans);
                //继续查询
                t.GetList(false, wherestr, "", false, 100);
            }
            catch (Exception ex)
            {
                this.SetErr("Error in cESM.ChangePic2Link: " + ex.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                this.EndTrans(iTrans);
            }
            if (callback != null)
            {
                // Progress counts processed rows. For example, 200 of 800 rows gives 200 * 100 /
                // 800 = 25.
                callback(wrapper.Invoke(k * 100 / recordNum, tableSuffix));
            }
        }
        return true;
    }
}
