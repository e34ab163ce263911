/*
 * Keeps an outgoing mail queue in the ES_MailQ table, a history table ES_MailQ_Bak, an attachment
 * table ES_MailQAtt and a reduced view ES_v_MailQ, and reads SMTP settings from the ES_SysInfo row
 * whose Id is 1. Push adds rows to the queue inside a caller's transaction. SendWaitingEmail reads
 * rows with State 0, collects their attachments through GetAttFile, sends them over one
 * ESSmtpClient connection, and marks each row 1 (ok) or 2 (failed). It then copies every
 * non-waiting row into the history table and deletes it from the queue. Resend moves history rows
 * back into the queue, and the Get and Delete methods list or remove rows from either table. The
 * main table and sub tables are shared by all methods, so each method clears filters or values
 * before it builds its own.
 */
using System;
using System.Linq;
using System.IO;
using CLDBCommon;
using System.Data.Common;
namespace ESCore3
{
    /// <summary>
    /// Business-object set over the mail tables; the table layout is declared in Init_, and every
    /// query or write below goes through MainTable or a named SubTable.
    /// </summary>
    public class ESMailQ:BOSet
    { 
        private string m_mailPath;
        private string m_sendOkPath;
        private string m_sendFailPath;
        /// <summary>
        /// Cached SMTP settings. Only SendOneEmail assigns this field, loading it on first use, so
        /// later changes to ES_SysInfo are not seen by that method on the same instance;
        /// SendWaitingEmail reloads the settings on every call instead.
        /// </summary>
        private ESSmtpSetting setting = null; 
        public ESMailQ()
            : base()
        {
            // Declares the table schema at construction, so the tables exist before Connect or any
            // query runs.
            Init_();
        }
        /// <summary>
        /// The otherDB and localDbKey arguments are not used; the base connection always targets
        /// the ESSystem database.
        /// </summary>
        public void Connect(CESTypeConnState st, string otherDB="", string localDbKey="")
        {
            base.Connect(st, "ESSystem");          
        }
        protected override void Init_()
        {
            // ES_MailQ is the live queue; SendWaitingEmail picks its rows by State and later moves
            // the processed ones out.
            this.SetMainTable("ES_MailQ", "");
            this.AddFldInMain("EmId", ESDataTypes.ES_Char, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, true, CESEnum_SysId.none, false, "");
            this.AddFldInMain("AppId", ESDataTypes.ES_Int32, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
            this.AddFldInMain("CreTime", ESDataTypes.ES_DateTime, this.GetDisplayName(Enum_DispName.ES_MailQ_CreTime), "");
            this.AddFldInMain("EmType", ESDataTypes.ES_Int32, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
            this.AddFldInMain("MailTo", ESDataTypes.ES_Char, this.GetDisplayName(Enum_DispName.ES_MailQ_MailTo), "", 2000);
            this.AddFldInMain("EmSubject", ESDataTypes.ES_Char, this.GetDisplayName(Enum_DispName.ES_MailQ_EmSubject), "", 200);
            this.AddFldInMain("EmBody", ESDataTypes.ES_Char, this.GetDisplayName(Enum_DispName.ES_MailQ_EmBody), "");
            this.AddFldInMain("WiId", ESDataTypes.ES_Char, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20);
            this.AddFldInMain("State", ESDataTypes.ES_Int32, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
            this.AddFldInMain("SendTime", ESDataTypes.ES_DateTime, this.GetDisplayName(Enum_DispName.ES_MailQ_sendTime), "");
            this.AddFldInMain("SendResult", ESDataTypes.ES_Char, this.GetDisplayName(Enum_DispName.ES_MailQ_sendResult), "", 500);
            this.AddFldInMain("RcId", ESDataTypes.ES_Char, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20);

            // History table with the same twelve columns as the queue; SendWaitingEmail's final
            // SQL and InsertIntoSendTable write into it, and Resend reads from it.
            this.AddSubTable("ES_MailQ_Bak", "");
            this.AddFldInSub("ES_MailQ_Bak", "EmId", ESDataTypes.ES_Char, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, true);
            this.AddFldInSub("ES_MailQ_Bak", "AppId", ESDataTypes.ES_Int32, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
            this.AddFldInSub("ES_MailQ_Bak", "CreTime", ESDataTypes.ES_DateTime, this.GetDisplayName(Enum_DispName.ES_MailQ_CreTime), "");
            this.AddFldInSub("ES_MailQ_Bak", "EmType", ESDataTypes.ES_Int32, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
            this.AddFldInSub("ES_MailQ_Bak", "MailTo", ESDataTypes.ES_Char, this.GetDisplayName(Enum_DispName.ES_MailQ_MailTo), "", 2000);
            this.AddFldInSub("ES_MailQ_Bak", "EmSubject", ESDataTypes.ES_Char, this.GetDisplayName(Enum_DispName.ES_MailQ_EmSubject), "", 200);
            this.AddFldInSub("ES_MailQ_Bak", "EmBody", ESDataTypes.ES_Char, this.GetDisplayName(Enum_DispName.ES_MailQ_EmBody), "");
            this.AddFldInSub("ES_MailQ_Bak", "WiId", ESDataTypes.ES_Char, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20);
            this.AddFldInSub("ES_MailQ_Bak", "State", ESDataTypes.ES_Int32, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
            this.AddFldInSub("ES_MailQ_Bak", "SendTime", ESDataTypes.ES_DateTime, this.GetDisplayName(Enum_DispName.ES_MailQ_sendTime), "");
            this.AddFldInSub("ES_MailQ_Bak", "SendResult", ESDataTypes.ES_Char, this.GetDisplayName(Enum_DispName.ES_MailQ_sendResult), "", 500);
            this.AddFldInSub("ES_MailQ_Bak", "RcId", ESDataTypes.ES_Char, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20);
            

            // View used only by GetAllMail; it holds fewer columns than the queue, and EmBody is
            // declared here as ES_Image while the other two tables declare it as ES_Char.
            this.AddSubTable("ES_v_MailQ", ""); 
            this.AddFldInSub("ES_v_MailQ", "EmId", ESDataTypes.ES_Char, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, true);
            this.AddFldInSub("ES_v_MailQ", "SendTime", ESDataTypes.ES_DateTime, this.GetDisplayName(Enum_DispName.ES_MailQ_sendTime), "");
            this.AddFldInSub("ES_v_MailQ", "SendResult", ESDataTypes.ES_Char, this.GetDisplayName(Enum_DispName.ES_MailQ_sendResult), "", 500);
            this.AddFldInSub("ES_v_MailQ", "CreTime", ESDataTypes.ES_DateTime, this.GetDisplayName(Enum_DispName.ES_MailQ_CreTime), "");
            this.AddFldInSub("ES_v_MailQ", "MailTo", ESDataTypes.ES_Char, this.GetDisplayName(Enum_DispName.ES_MailQ_MailTo), "", 2000);
            this.AddFldInSub("ES_v_MailQ", "EmSubject", ESDataTypes.ES_Char, this.GetDisplayName(Enum_DispName.ES_MailQ_EmSubject), "", 200);
            this.AddFldInSub("ES_v_MailQ", "EmBody", ESDataTypes.ES_Image, this.GetDisplayName(Enum_DispName.ES_MailQ_EmBody), "");
            this.AddFldInSub("ES_v_MailQ", "State", ESDataTypes.ES_Int32, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
            this.AddFldInSub("ES_v_MailQ", "AppId", ESDataTypes.ES_Int32, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");

            // Attachments of a queued mail, joined to it through EmId; GetAttFile handles AttType
            // 0 (stored file in XlsFile), 1 (picture by PicNo) and 2 (linked file by LinkNo).
            this.AddSubTable("ES_MailQAtt", "");
            this.AddFldInSub("ES_MailQAtt", "AttId", ESDataTypes.ES_Int32, "", "", 0, true);
            this.AddFldInSub("ES_MailQAtt", "EmId", ESDataTypes.ES_Char, "", "", 20);//对应ES_MailQ的emId
            this.AddFldInSub("ES_MailQAtt", "AttType", ESDataTypes.ES_Int32, "", "");
            this.AddFldInSub("ES_MailQAtt", "FileName", ESDataTypes.ES_Char, "", "",256);
            this.AddFldInSub("ES_MailQAtt", "RcId", ESDataTypes.ES_Char, "", "", 20);
            this.AddFldInSub("ES_MailQAtt", "LinkNo", ESDataTypes.ES_Char, "", "", 20);
            this.AddFldInSub("ES_MailQAtt", "PicNo", ESDataTypes.ES_Char, "", "", 20);
            this.AddFldInSub("ES_MailQAtt", "Partial", ESDataTypes.ES_Int32, "", "");
            this.AddFldInSub("ES_MailQAtt", "XlsFile", ESDataTypes.ES_Image, "", "");
            // Links ES_MailQAtt.EmId to the main table's EmId, declared with cascade as its first
            // delete action.
            this.AddFk("ES_MailQAtt"
                , "EmId"
                , "EmId"
                , Enum_DelAction.cascade, Enum_DelAction.none);

            // SMTP configuration; GetSmtpSetting loads only the row with Id 1 and maps it through
            // GetSmtpSettingFromBOTable.
            this.AddSubTable("ES_SysInfo", "");
            this.AddFldInSub("ES_SysInfo", "Id", ESDataTypes.ES_Int32, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
            this.AddFldInSub("ES_SysInfo", "UseSmtp", ESDataTypes.ES_Int32, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
            this.AddFldInSub("ES_SysInfo", "SmtpServer", ESDataTypes.ES_Char, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
            this.AddFldInSub("ES_SysInfo", "SmtpPort", ESDataTypes.ES_Int32, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
            this.AddFldInSub("ES_SysInfo", "SmtpAuth", ESDataTypes.ES_Int32, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
            this.AddFldInSub("ES_SysInfo", "SmtpUseSSL", ESDataTypes.ES_Int32, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
            this.AddFldInSub("ES_SysInfo", "SmtpMaxNum", ESDataTypes.ES_Int32, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
            this.AddFldInSub("ES_SysInfo", "EmailSender", ESDataTypes.ES_Char, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
            this.AddFldInSub("ES_SysInfo", "EmailAddress", ESDataTypes.ES_Char, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
            this.AddFldInSub("ES_SysInfo", "EmailPassword", ESDataTypes.ES_Char, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200);
            this.AddFldInSub("ES_SysInfo", "NickName", ESDataTypes.ES_Char, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",200);
            this.AddFldInSub("ES_SysInfo", "UpdTime", ESDataTypes.ES_DateTime, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "");
        }

        protected override void GetBO_()
        {
        }
        /// <summary>
        /// Must run after ES_SysInfo has been loaded by GetOne. nullInt is passed as the row
        /// argument, the same position where Resend passes its loop index. UseSmtp and SmtpUseSSL
        /// become true only when the stored value is exactly 1, so 0, 2 or any other value gives
        /// false. SmtpAuth stays an int, and callers compare it to 1 themselves.
        /// </summary>
        private ESSmtpSetting GetSmtpSettingFromBOTable() {
            ESSmtpSetting pp = new ESSmtpSetting();
            BOTable ftmail = this.SubTable("ES_SysInfo");
            int nullInt = 0;
            pp.UseSmtp = ftmail.GetFldValue<int>("UseSmtp", nullInt) == 1;
            pp.SmtpServer = ftmail.GetFldValue<string>("SmtpServer", nullInt);
            pp.SmtpPort = ftmail.GetFldValue<int>("SmtpPort", nullInt);
            pp.SmtpAuth = ftmail.GetFldValue<int>("SmtpAuth", nullInt);
            pp.UseSSL = ftmail.GetFldValue<int>("SmtpUseSSL", nullInt) == 1;
            pp.SmtpMaxNum = ftmail.GetFldValue<int>("SmtpMaxNum", nullInt);
            pp.EmailAccount = ftmail.GetFldValue<string>("EmailSender", nullInt);
            pp.EmailAddress = ftmail.GetFldValue<string>("EmailAddress", nullInt);
            pp.EmailPassword = ftmail.GetFldValue<string>("EmailPassword", nullInt);
            pp.NickName = ftmail.GetFldValue<string>("NickName", nullInt);
            return pp;
        }
        protected override void SetBO_()
        {
        }
        /// <summary>
        /// Writes one history row from a CESType_mail through a standalone BOTable rather than the
        /// declared sub table. Every field is added as ES_Char, and the two enum fields are stored
        /// as numbers through GetHashCode.
        /// </summary>
        private void InsertIntoSendTable(CESType_mail mail) {
            BOTable newTb = new BOTable();
            newTb.SetTableName("ES_MailQ_Bak");
            newTb.AddField("EmId", ESDataTypes.ES_Char);
            newTb.AddField("AppId", ESDataTypes.ES_Char);
            newTb.AddField("CreTime", ESDataTypes.ES_Char);
            newTb.AddField("EmType", ESDataTypes.ES_Char);
            newTb.AddField("MailTo", ESDataTypes.ES_Char);
            newTb.AddField("EmSubject", ESDataTypes.ES_Char);
            newTb.AddField("EmBody", ESDataTypes.ES_Char);
            newTb.AddField("WiId", ESDataTypes.ES_Char);
            newTb.AddField("State", ESDataTypes.ES_Char);
            newTb.AddField("SendTime", ESDataTypes.ES_Char);
            newTb.AddField("SendResult", ESDataTypes.ES_Char);
            newTb.AddField("RcId", ESDataTypes.ES_Char);
            newTb.SetFldValue("EmId", mail.Id);
            newTb.SetFldValue("AppId", mail.AppId);
            newTb.SetFldValue("CreTime", mail.CreTime);
            newTb.SetFldValue("EmType", mail.EmType.GetHashCode());
            newTb.SetFldValue("MailTo", mail.MailTo);
            newTb.SetFldValue("EmSubject", mail.Subject);
            newTb.SetFldValue("EmBody", mail.Body);
            newTb.SetFldValue("WiId", mail.WiId);
            newTb.SetFldValue("State", mail.State.GetHashCode());
            newTb.SetFldValue("SendTime", mail.SendTime);
            newTb.SetFldValue("SendResult", mail.SendResult);
            newTb.SetFldValue("RcId", mail.RcId);
            // The standalone table has no connection of its own, so it is connected to ESSystem
            // with this set's connection state before the single insert.
            newTb.Connect(this.m_oConnState, "ESSystem");
            newTb.Add2DB();
        }
        /// <summary>
        /// Returns null, and copies the table's error into this object, when no ES_SysInfo row with
        /// Id 1 can be read; SendOneEmail checks for that null.
        /// </summary>
        private ESSmtpSetting GetSmtpSetting()
        {
            BOTable ftmail=this.SubTable("ES_SysInfo");

            ftmail.SetFilter("Id", 1);
            if (!ftmail.GetOne())
            {
                this.SetErr(ftmail.ErrInfo);
                return null;
            }
            return GetSmtpSettingFromBOTable();
        }
        /// <summary>
        /// Sends one message at once without going through the queue, then always logs the attempt
        /// as a history row. For example, if Send throws, the exception is recorded through SetErr,
        /// the row is written with mailFail, and the method returns false. The return value reports
        /// only the SMTP outcome.
        /// </summary>
        public bool SendOneEmail(string mailTo, string subject, string body) {
            // Loads settings on the first call; after a failed load the field stays null, so the
            // next call tries again.
            if (setting == null)
            {
                setting = GetSmtpSetting();
            }
            // When settings cannot be loaded, nothing is sent and no history row is written.
            if (setting == null) {
                return false;
            }
            ESSmtpClient sc = new ESSmtpClient();
            sc.Host = setting.SmtpServer;
            sc.Port = setting.SmtpPort;
            sc.EnableSSL = setting.UseSSL;
            ESMailMessage newMessage = new ESMailMessage();
            newMessage.From = setting.EmailAddress;
            newMessage.To = mailTo;
            newMessage.Subject = subject;
            newMessage.Body = body;
            bool retValue = false;
            try
            {
                sc.Connect();
                // Login happens only when SmtpAuth is exactly 1; any other value sends without
                // authenticating.
                if (setting.SmtpAuth == 1)
                {
                    sc.Authenticate(setting.EmailAccount, setting.EmailPassword);
                }
                sc.Send(newMessage);
                retValue = true;
            }
            catch (Exception ex)
            {
                this.SetErr(ex);
                retValue = false;
            }
            finally {
                // Close runs even when Connect or Authenticate threw, because it sits in the
                // finally block.
                sc.Close();
            }
            CESType_mail mail = new CESType_mail();
            // The history row gets a fresh id from the system id generator and type emUnknow.
            // SendTime is copied from CreTime, so both hold the local time taken after the send
            // attempt.
            mail.Id = DBHelper.GetSysId(this.m_oDba, CESEnum_SysId.SysIdEmailId, 1).ToString();
            mail.AppId = this.m_oConnState.loginInfo.appId;
            mail.CreTime = DateTime.Now;
            mail.EmType = CESEnum_mailType.emUnknow;
            mail.MailTo = mailTo;            
            mail.Subject = subject;
            mail.Body = body;
            mail.SendTime = mail.CreTime;
            if (retValue)
            {
                mail.State = CESEnum_mailState.mailSucc;
            }
            else {
                mail.State = CESEnum_mailState.mailFail;
            }
            // The history insert runs after the connection is closed and whatever the send outcome
            // was.
            InsertIntoSendTable(mail);
            return retValue; 
        }
        /// <summary>
        /// 获取所有邮件根据appId
        /// </summary>
        /// <param name="appId">为0时返回所有app邮件</param>
        /// <returns></returns>
        public IESRecordset GetAll(CESType_mailFilter filter, ref int rowCount,
            CESEnum_mailState state,int appId = 0, 
            int pageSize = 0, int pageNo = 0, string sortName = "", int sortType = 0)
        {
            // Waiting mail (mailWait) is read from the queue table, and every other state from the
            // history table. State is always filtered by the state parameter, and appId 0 means
            // all applications.
            BOTable bo;
            if (state == CESEnum_mailState.mailWait)
            {
                bo = MainTable;
            }
            else {
                bo = SubTable("ES_MailQ_Bak");
            }
            bo.ClearValuesAndFilter();
            bo.SetFilter("State", (int)state);
            if (appId != 0)
            {
                bo.SetFilter("AppId", appId);
            }
            // nullTime marks an unset date. With start D1 and end D5, the filter is SendTime
            // between D1 and D5 plus one day, so the whole end day is included. With only a start,
            // or an end not after the start, the filter is SendTime >= start. With only an end, it
            // is SendTime <= end plus one day.
            DateTime nullTime = new DateTime(1900, 1, 1);
            if (filter.startDate > nullTime || filter.endDate > nullTime)
            {
                if (filter.startDate > nullTime)
                {
                    if (filter.endDate > filter.startDate)
                    {
                        bo.SetFilter("SendTime", filter.startDate,
                            "between", filter.endDate.AddDays(1));
                    }
                    else
                    {
                        bo.SetFilter("SendTime", filter.startDate,
                            ">=");
                    }
                }
                else {
                    bo.SetFilter("SendTime", filter.endDate.AddDays(1),
                        "<=");
                }
            }
            // Empty filter strings are skipped; non-empty ones become "like" filters on recipient,
            // subject or body.
            if (filter.mailTo != "")
            {
                bo.SetFilter("MailTo", filter.mailTo, "like");
            }
            if (filter.subject != "")
            {
                bo.SetFilter("EmSubject", filter.subject, "like");
            }
            if (filter.body != "")
            {
                bo.SetFilter("EmBody", filter.body, "like");
            }
            // The filter object's own state is added as a further State filter next to the one
            // from the state parameter, unless it is mailAll.
            if (filter.state != CESEnum_mailState.mailAll)
            {
                bo.SetFilter("State", filter.state);
            }
            string columns = "";
            // Columns returned depend on the state: waiting rows have no send time, and failed
            // rows also include SendResult. Any other state leaves the list empty before it goes
            // to FldNames.
            switch (state)
            {
                case CESEnum_mailState.mailWait:
                    columns = "EmId,CreTime,MailTo,EmSubject,EmBody";
                    break;
                case CESEnum_mailState.mailSucc:
                    columns = "EmId,SendTime,CreTime,MailTo,EmSubject,EmBody";
                    break;
                case CESEnum_mailState.mailFail:
                    columns = "EmId,SendTime,SendResult,CreTime,MailTo,EmSubject,EmBody";
                    break;
                default:
                    break;
            }
            // FldNames rewrites the chosen column list into the string that GetRsOnePage receives.
            columns = bo.FldNames(EnumFldPrefix.none, true, false,false,false,columns,true, false, false, false, false, true);
            if (state == CESEnum_mailState.mailSucc
                || state == CESEnum_mailState.mailFail)
            {
                // With no sort given, history rows sort by send time and waiting rows by creation
                // time, newest first. The sort names a localized display label from the resource
                // text, wrapped in square brackets by SqlHelper for the current DBMS, not the raw
                // field name.
                if (string.IsNullOrEmpty(sortName) && sortType == 0)
                {
                    sortName = SqlHelper.AddSquareBrackets(ResourceExternal.LoadResString(
                        63000, "发送时间"), st.dbmsType);
                    sortType = 2;
                }
            }
            if (state == CESEnum_mailState.mailWait && string.IsNullOrEmpty(sortName) && sortType == 0)
            {
                sortName = SqlHelper.AddSquareBrackets(ResourceExternal.LoadResString(
                        63007, "创建时间"), st.dbmsType);
                sortType = 2;
            }
            // sortType 2 appends " desc"; any other value leaves the default ascending order. For
            // example, a sortName of EmSubject with sortType 2 gives "EmSubject desc".
            string sort = sortName;
            if (sortType == 2)
            {
                sort += " desc";
            }
            // moreRecordFlag is discarded. pageNo is passed by ref to GetRsOnePage, but the
            // method's own parameter is not ref, so callers get back only rowCount.
            int moreRecordFlag = 0;
            IESRecordset rs =  
                bo.GetRsOnePage(pageSize,
                ref pageNo, ref moreRecordFlag, ref rowCount, columns, sort);
            return rs;
        }
        /// <summary>
        /// 获取所有未发送的邮件，可根据appId分类
        /// </summary>
        /// <param name="appId">0：获取所有应用的邮件，>0:获取appId的邮件</param>
        /// <returns>返回符合的邮件集合</returns>
        public IESRecordset GetAllMail(int appId = 0)
        {
            // Reads from the view with only an optional AppId filter; no State filter is applied
            // here.
            BOTable bo = this.SubTable("ES_v_MailQ");
            bo.ClearValuesAndFilter();
            if (appId != 0)
            {
                bo.SetFilter("AppId", appId);
            }           
            IESRecordset rs =  bo.GetRs();
            return rs;
        } 
        /// <summary>
        /// 将邮件添加到内部维护的邮件中
        /// </summary>
        /// <param name="mail">要排队发送的邮件</param>
        /// <param name="dba"></param>
        public void Push(CESType_mail mail, IDBAccessor dba)
        {
            // Joins the caller's transaction through dba and does not commit, so the row is kept
            // only if the caller commits.
            BOTable mailView = this.MainTable;
            mailView.ClearValuesAndFilter();
            mailView.JoinTrans(dba);
            // A missing id is generated and written back into the mail object, so the caller can
            // read the new id after the call.
            if (string.IsNullOrEmpty(mail.Id))
            {
                mail.Id = DBHelper.GetSysId_s(this.m_oConnState, CESEnum_SysId.SysIdEmailId, 1, "ESSystem");                
            }
            mailView.SetFldValue("EmId", mail.Id);
            mailView.SetFldValue("AppId", mail.AppId);
            mailView.SetFldValue("rcId", mail.RcId);
            mailView.SetFldValue("EmType", mail.EmType);
            // CreTime is taken from the current time at insert, not from the mail object. State,
            // WiId and SendTime are not set by this method.
            mailView.SetFldValueCurrentTime("CreTime", 0);
            mailView.SetFldValue("MailTo", mail.MailTo);
            mailView.SetFldValue("EmSubject", mail.Subject);
            mailView.SetFldValue("EmBody", mail.Body);
            mailView.Add2DB();
        }
        /// <summary>
        /// 清除发送过的邮件，可按发送的状态、appId进行过滤
        /// </summary>
        /// <param name="appId">0：不按appId进行过滤，>0：按照指定的appId过滤</param>
        /// <param name="state">state=-1:所有邮件，state>=0:指定状态的邮件</param>
        /// <returns>返回操作结果，true：删除成功，false：操作失败</returns>
        public bool ClearSent(int appId = 0, int state = -1)
        {
            // Deletes history rows. appId 0 means any application and state -1 means any state, so
            // calling with both defaults removes every history row. blocal is passed by ref to
            // BeginTrans and CommitTrans and handed to EndTrans in finally, so every exit path,
            // including the early false return, reaches EndTrans.
            bool blocal = false;
            try
            {
                // Filters left on the shared tables by earlier calls are cleared first, so they
                // cannot narrow or widen this delete.
                this.ClearFilter();
                BOTable bo = SubTable("ES_MailQ_Bak");
                if (appId != 0)
                {
                    bo.SetFilter("AppId", appId, "=");
                }
                if (state >= 0)
                {
                    bo.SetFilter("State", state, "=");
                }
                this.BeginTrans(ref blocal);
                // A failed delete copies the table's error into this object and returns false
                // before CommitTrans is reached.
                if (!bo.Delete())
                {
                    this.SetErr(bo.ErrInfo);
                    return false;
                }
                return this.CommitTrans(ref blocal);
            }
            catch (Exception ex)
            {
                this.SetErr("Error in ESMailQ.ClearSent: " + ex.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally {
                this.EndTrans(blocal);
            }
        }
        /// <summary>
        /// 清空内部维护的状态为待发送的邮件
        /// </summary>
        /// <returns></returns>
        public bool ClearMailWait()
        {
            bool blocal = false;
            try
            {
                this.ClearFilter();
                // Only queue rows with State 0 are removed. Rows with other states stay in the
                // queue until SendWaitingEmail moves them to history.
                this.MainTable.SetFilter("State", 0, "=");//==0：未发送的邮件
                this.BeginTrans(ref blocal);
                this.MainTable.Delete();
                return this.CommitTrans(ref blocal);
            }
            catch (Exception ex)
            {
                this.SetErr("Error in ESMailQ.ClearMailWait: " + ex.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                this.EndTrans(blocal);
            }
        }
        /// <summary>
        /// Deletes rows that match a filter. The table and date column are chosen from
        /// filter.state: queue rows by CreTime when waiting, and history rows by SendTime
        /// otherwise. sortName holds that date column and is not used for sorting. The date,
        /// recipient, subject and body rules match GetAll. A failed delete goes through ThrowError
        /// into the catch, which records the message and returns false.
        /// </summary>
        public bool DeleteByFilter(CESType_mailFilter filter)
        {
            this.ClearValuesAndFilter();
            bool blocal = false;
            try
            {
                BeginTrans(ref blocal);
                bool retB = false;
                BOTable bo;
                string sortName = "SendTime";
                if (filter.state == CESEnum_mailState.mailWait)
                {
                    sortName = "CreTime";
                    bo = this.MainTable;
                }
                else
                {
                    bo = this.SubTable("ES_MailQ_Bak");
                }
                bo.SetFilter("State", (int)filter.state);
                DateTime nullTime = new DateTime(1900, 1, 1);
                if (filter.startDate > nullTime || filter.endDate > nullTime)
                {
                    if (filter.startDate > nullTime)
                    {
                        if (filter.endDate > filter.startDate)
                        {
                            bo.SetFilter(sortName, filter.startDate,
                                "between", filter.endDate.AddDays(1));
                        }
                        else
                        {
                            bo.SetFilter(sortName, filter.startDate,
                                ">=");
                        }
                    }
                    else
                    {
                        bo.SetFilter(sortName, filter.endDate.AddDays(1),
                            "<=");
                    }
                }
                if (filter.mailTo != "")
                {
                    bo.SetFilter("MailTo", filter.mailTo, "like");
                }
                if (filter.subject != "")
                {
                    bo.SetFilter("EmSubject", filter.subject, "like");
                }
                if (filter.body != "")
                {
                    bo.SetFilter("EmBody", filter.body, "like");
                }
                retB = bo.Delete();
                if (!retB)
                {
                    ThrowError(bo.ErrInfo);
                }
                return CommitTrans(ref blocal);
            }
            catch (Exception ex)
            {
                this.SetErr("Error in DeleteByFilter:" + ex.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally {
                EndTrans(blocal);
            }
        }
        /// <summary>
        /// 重新发送邮件列表中的邮件
        /// </summary>
        /// <param name="emIds">重新发送的邮件id，以,隔开</param>
        /// <returns>返回操作结果，true为成功，fase为失败</returns>
        public bool Resend(string emIds)
        {
            // Moves history rows back into the queue as waiting. An empty id string returns true
            // and does nothing. For "A,B,C", the filter starts as EmId in (A), and B and C are
            // then added to it.
            if (emIds == "")
            {
                return true;
            }
            bool blocal = false;
            try
            {
                this.ClearValuesAndFilter();
                BOTable boSend = SubTable("ES_MailQ_Bak");
                string[] ids = emIds.Split(',');
                boSend.SetFilter("EmId", ids[0],
                    "in");
                for (int i = 1; i < ids.Length; i++)
                {
                    boSend.AddValue2Filter("EmId", ids[i]);
                }
                if (!boSend.GetList())
                {
                    this.SetErr(boSend.ErrInfo);
                    return false;
                }
                // If none of the ids exist in history, nothing is moved and the call still
                // succeeds.
                if (boSend.RecordNum == 0)
                {
                    return true;
                }
                // Each history row i becomes queue row i with State mailWait. SendTime and
                // SendResult are not copied, so the row looks unsent again.
                for (int i = 0; i < boSend.RecordNum; i++)
                {
                    MainTable.SetFldValue("EmId", boSend.GetFldValue<string>("EmId", i), i);
                    MainTable.SetFldValue("AppId", boSend.GetFldValue<int>("AppId", i), i);
                    MainTable.SetFldValue("CreTime", boSend.GetFldValue<DateTime>("CreTime", i), i);
                    MainTable.SetFldValue("EmType", boSend.GetFldValue<int>("EmType", i), i);
                    MainTable.SetFldValue("MailTo", boSend.GetFldValue<string>("MailTo", i), i);
                    MainTable.SetFldValue("EmSubject", boSend.GetFldValue<string>("EmSubject", i), i);
                    MainTable.SetFldValue("EmBody", boSend.GetFldValue<string>("EmBody", i), i);
                    MainTable.SetFldValue("WiId", boSend.GetFldValue<string>("WiId", i), i);
                    MainTable.SetFldValue("State", CESEnum_mailState.mailWait, i);
                    MainTable.SetFldValue("RcId", boSend.GetFldValue<string>("RcId", i), i);
                }                
                // The transaction covers only the writes: the insert into the queue and the delete
                // from history commit together or not at all.
                BeginTrans(ref blocal);
                if (!MainTable.Add2DB())
                {
                    this.SetErr(MainTable.ErrInfo);
                    return false;
                }
                if (!boSend.Delete())
                {
                    this.SetErr(boSend.ErrInfo);
                    return false;
                }
                return CommitTrans(ref blocal);
            }
            catch (Exception ex) {
                this.SetErr("Error in ESMailQ.Resend: " + ex.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                this.EndTrans(blocal);
            }
        }
        /// <summary>
        /// Deletes queue rows by comma-separated id, whatever their State. An empty string returns
        /// true. Ids are split the same way as in Resend.
        /// </summary>
        public bool DeleteMailWait(string emIds)
        {
            if (emIds == "")
            {
                return true;
            }
            bool blocal = false;
            try
            {
                this.ClearFilter();
                string[] ids = emIds.Split(',');
                this.MainTable.SetFilter("EmId", ids[0],
                    "in");
                for (int i = 1; i < ids.Length; i++)
                {
                    this.MainTable.AddValue2Filter("EmId", ids[i]);
                }
                this.BeginTrans(ref blocal);
                this.MainTable.Delete();
                return this.CommitTrans(ref blocal);
            }
            catch (Exception ex)
            {
                this.SetErr("Error in ESMailQ.DeleteMailWait: " + ex.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                this.EndTrans(blocal);
            }
        }
        /// <summary>
        /// Checks settings supplied by the caller rather than the stored ones. It connects, logs in
        /// when SmtpAuth is 1, and sends a test message from the sender address to itself. It
        /// returns true only if all of these succeed, records any exception, and writes nothing to
        /// the tables.
        /// </summary>
        public bool TestConnect(ESSmtpSetting smtpSetting)
        {
            ESSmtpClient sc = new ESSmtpClient();
            sc.Host = smtpSetting.SmtpServer;
            sc.Port = smtpSetting.SmtpPort;
            sc.EnableSSL = smtpSetting.UseSSL;
            try
            {
                sc.Connect();
                if (smtpSetting.SmtpAuth == 1)
                {
                    sc.Authenticate(smtpSetting.EmailAccount, smtpSetting.EmailPassword);
                }
                ESMailMessage newMessage = new ESMailMessage();
                newMessage.From = smtpSetting.EmailAddress;
                newMessage.NickName = smtpSetting.NickName;
                newMessage.To = smtpSetting.EmailAddress;
                newMessage.Subject = "mailserver test connection";
                newMessage.Body = "mailserver test connection";
                sc.Send(newMessage);
                return true;
            }
            catch (Exception ex)
            {
                this.SetErr(ex);
                return false;
            }
            finally {
                sc.Close();
            }
        }
        /// <summary>
        /// Runs the batch send and discards the error text; the result is the same bool as the full
        /// overload.
        /// </summary>
        public bool SendWaitingEmail()
        {
            string errMsg = "";
            return SendWaitingEmail("", ref errMsg);
        }
        /// <summary>
        /// 发送等待发送邮件
        /// </summary>
        /// <returns>返回发送结果</returns>
        public bool SendWaitingEmail(string emId, ref string errMsg)
        {
            try
            {
                this.ClearValuesAndFilter();
                this.MainTable.SetFilter("State", 0);
                // ErrNumber is checked right after the read so that a failed query is not taken
                // for an empty queue.
                IESRecordset rs  =  this.MainTable.GetRs();
                if (this.ErrNumber != 0)
                {
                    return false;
                }
                // An empty queue returns false and leaves errMsg unchanged.
                if (rs.rowCount == 0)
                {
                    return false;
                }
                // Settings are reloaded here on each call instead of using the cached field.
                ESSmtpSetting sms = GetSmtpSetting();
                if (string.IsNullOrEmpty(sms.SmtpServer))
                {
                    errMsg = "SmtpServer is null";
                    return false;
                }
                ESSmtpClient sc = new ESSmtpClient();
                sc.Host = sms.SmtpServer;
                sc.Port = sms.SmtpPort;
                sc.EnableSSL = sms.UseSSL;
                // Connect and Authenticate are outside the per-row try blocks, so a connection
                // failure goes to the outer catch before any row is changed.
                sc.Connect();
                if (sms.SmtpAuth == 1)
                {
                    sc.Authenticate(sms.EmailAccount, sms.EmailPassword);
                }
                int newMsgCount = 0;
                string t_fileNames = "";
                string errrlist = "";
                string succList = "";
                string t_mailTo = "";
                string[] t_attFile;
                string[] t_sendMail;
                ESMailMessage newMsg;

                // SmtpMaxNum 0 means no limit. Otherwise each sent message counts toward it. For
                // example, with a limit of 3 and five single-message rows, three rows are sent and
                // two stay waiting for the next call.
                while (!rs.eof && (newMsgCount < sms.SmtpMaxNum || sms.SmtpMaxNum == 0))
                {
                    newMsg = new ESMailMessage();
                    t_fileNames = "";
                    try
                    {
                        // An attachment error does not skip the mail. An entry such as
                        // "emId:description" is added to errrlist, and the message is still sent
                        // with whatever paths GetAttFile collected before it failed.
                        if (!GetAttFile(ref t_fileNames, rs.get_fieldsText("emId")))
                        {
                            Pubfunc.f_appItemToList(rs.get_fieldsText("emId") + ":" + this.ErrDescription,
                                ref errrlist, ",");
                        }
                    }
                    catch (Exception ex6)
                    {
                        Pubfunc.f_appItemToList(rs.get_fieldsText("emId") + ":" + ex6.Message,
                            ref errrlist, ",");
                    }
                    bool needMove = false;
                    string t_failList = "";
                    string subjectCon = "";
                    string netException = "";
                    t_mailTo = rs.get_fieldsText("MailTo");
                    // MailTo holds a comma-separated recipient list; empty entries are skipped in
                    // both branches below.
                    t_sendMail = t_mailTo.Split(',');
                    newMsg.From = sms.EmailAddress;
                    newMsg.NickName = sms.NickName;
                    newMsg.Subject = rs.get_fieldsText("EmSubject");
                    
                    newMsg.Body = rs.get_fieldsText("EmBody");
                    if (!string.IsNullOrEmpty(t_fileNames))
                    {
                        t_attFile = t_fileNames.Split('|');
                        for (int i = 0; i < t_attFile.Length; i++)
                        {
                            newMsg.AddAttachment(t_attFile[i]);
                        }
                    }
                    string t_succList = "";
                    int emType = rs.get_fieldsInt("EmType");
                    // Two modes. Any type other than emWi sends one message to all addresses that
                    // pass Pubfunc.IsMail, and invalid ones are dropped without notice. The emWi
                    // type sends one message per recipient, and each one counts toward SmtpMaxNum.
                    if (emType != CESEnum_mailType.emWi.GetHashCode())
                    {
                        for (int i = 0; i < t_sendMail.Length; i++)
                        {
                            if (!string.IsNullOrEmpty(t_sendMail[i]))
                            {
                                if (Pubfunc.IsMail(t_sendMail[i]))
                                {
                                    Pubfunc.f_appItemToList(t_sendMail[i], ref t_succList, ",");
                                }
                            }
                        }
                        newMsg.To = t_succList;
                        netException = "";
                        try
                        {
                            sc.Send(newMsg);
                        }
                        catch (Exception SmtpEx)
                        {
                            // A failed send marks the whole recipient list as failed. Its message
                            // is appended to subjectCon with ';' and later stored as SendResult.
                            netException = SmtpEx.Message;
                            Pubfunc.f_appItemToList(t_succList,
                                ref t_failList, ",");
                            Pubfunc.f_appItemToList(netException,
                            ref subjectCon, ";");
                            errMsg = netException;
                        }
                        // The message counts once toward the limit however many recipients it had,
                        // and the row is always finished.
                        newMsgCount++;
                        needMove = true;
                    }
                    else
                    {
                        for (int i = 0; i < t_sendMail.Length; i++)
                        {
                            if (!string.IsNullOrEmpty(t_sendMail[i]))
                            {
                                newMsg.To = t_sendMail[i];
                                netException = "";
                                try
                                {
                                    sc.Send(newMsg);
                                    Pubfunc.f_appItemToList(t_sendMail[i], ref succList, ",");
                                }
                                catch (Exception SmtpEx)
                                {
                                    netException = SmtpEx.Message;
                                    Pubfunc.f_appItemToList(t_sendMail[i],
                                        ref t_failList, ",");
                                    Pubfunc.f_appItemToList(netException,
                                    ref subjectCon, ";");
                                    errMsg = netException;
                                }
                                newMsgCount++;
                                // When the limit is reached in the middle of an emWi list, the
                                // recipients after position i are written back to MailTo and the
                                // row stays waiting. For recipients a,b,c with the limit reached
                                // after a, MailTo becomes "b,c", and the next run continues from
                                // b.
                                if (sms.SmtpMaxNum != 0 && newMsgCount >= sms.SmtpMaxNum)
                                {
                                    if (i == t_sendMail.Length - 1)
                                    {
                                        needMove = true;
                                        // i is the last index here, so continue simply ends the
                                        // recipient loop and leaves the row marked to be finished.
                                        continue;
                                    }
                                    else
                                    {
                                        needMove = false;
                                        for (int j = i + 1; j < t_sendMail.Length; j++)
                                        {
                                            Pubfunc.f_appItemToList(t_sendMail[j], ref t_succList, ",");
                                        }
                                        if (string.IsNullOrEmpty(t_succList))
                                        {
                                            break;
                                        }
                                        this.MainTable.ClearValuesAndFilter();
                                        this.MainTable.SetFldValue("EmId", rs.get_fieldsText("emId"), rs.get_fieldsText("emId"), 0);
                                        this.MainTable.SetFldValue("MailTo", t_succList, 0, false, null, Enum_FldValueState.normal, true, false);//修改收件人信息
                                        this.MainTable.Update2DB(-1, "EmId", "MailTo");
                                        // Commits the shortened recipient list right away, then
                                        // break leaves the row waiting with needMove false.
                                        dba.CommitTrans();
                                        break;
                                    }
                                }
                                else
                                {
                                    needMove = true;
                                }
                            }
                        }
                    }
                    // Finishes the row: State 1 with "ok" when no recipient failed, otherwise
                    // State 2 with the joined error messages. In the emWi mode a single failed
                    // recipient marks the whole row 2. Only EmId-keyed State, SendResult and
                    // SendTime are updated.
                    if (needMove)
                    {
                        this.MainTable.ClearValuesAndFilter();
                        this.MainTable.SetFldValue("EmId", rs.get_fieldsText("emId"), rs.get_fieldsText("emId"), 0);
                        if (string.IsNullOrEmpty(t_failList))
                        {
                            this.MainTable.SetFldValue("State", 1, 0, false, null, Enum_FldValueState.normal, true, false);
                            this.MainTable.SetFldValue("SendResult", "ok", 0, false, null, Enum_FldValueState.normal, true, false);
                        }
                        else
                        {
                            this.MainTable.SetFldValue("State", 2, 0, false, null, Enum_FldValueState.normal, true, false);
                            this.MainTable.SetFldValue("SendResult", subjectCon, 0, false, null, Enum_FldValueState.normal, true, false);
                        }
                        this.MainTable.SetFldValueCurrentTime("SendTime", 0);
                        this.MainTable.Update2DB(-1, "EmId", "State,SendResult,SendTime");
                        // Attachment rows are deleted only for fully successful mail, so failed
                        // rows keep their attachments for a later Resend.
                        if (string.IsNullOrEmpty(t_failList))
                        {
                            BOTable emAtt = this.SubTable("ES_MailQAtt");
                            emAtt.ClearFilter();
                            emAtt.ClearValues();
                            emAtt.SetFilter("EmId", rs.get_fieldsText("emId"), "=");
                            emAtt.Delete();
                        }
                        dba.CommitTrans();
                    }
                    // The recordset moves to the next row before cleanup, so a cleanup error
                    // cannot stall the loop. Every collected path that exists is deleted,
                    // including files returned by the picture and link lookups, and errors are
                    // ignored.
                    rs.MoveNext();
                    try
                    {
                        if (!string.IsNullOrEmpty(t_fileNames))
                        {
                            t_attFile = t_fileNames.Split('|');
                            for (int i = 0; i < t_attFile.Length; i++)
                            {
                                if (File.Exists(t_attFile[i]))
                                {
                                    File.Delete(t_attFile[i]);
                                }
                            }
                        }
                    }
                    catch { }
                }
                // After the loop, three statements run in order: copy every non-waiting queue row
                // into history, delete the attachments of successful queue rows, then delete the
                // non-waiting queue rows. The copy and the attachment subquery both read ES_MailQ,
                // so they must run before the final delete. This also sweeps rows finished in
                // earlier runs.
                sc.Close();
                string t_insSql = "insert into es_mailq_bak";
                t_insSql += "(emId,appId,creTime,emType,mailto,emSubject,wiId,state,sendTime,sendResult,emBody,rcId)";
                t_insSql = t_insSql + " select";
                t_insSql = t_insSql + " emId,AppId,CreTime,emType,mailTo,emSubject,wiId,State,SendTime,sendResult,emBody,rcId";
                t_insSql = t_insSql + " From es_mailq";
                t_insSql = t_insSql + " where state<>" + CESEnum_mailState.mailWait.GetHashCode().ToString();
                CLDBCommon.cESParams t_param = new cESParams();
                dba.ExecSql(ref t_insSql, t_param);
                t_insSql = "delete from ESSystem..ES_mailQAtt where EmId in (select Emid from ES_mailQ where state="
                    + CESEnum_mailState.mailSucc.GetHashCode().ToString() + ")";
                // The two-dot cross-database name is SQL Server syntax. For other DBMS types
                // "ESSystem..ES_mailQAtt" becomes "ESSystem.ES_mailQAtt".
                if (dba.DBMSType != DBMSTypes.SqlServer)
                {
                    t_insSql = t_insSql.Replace("ESSystem..", "ESSystem.");
                }
                dba.ExecSql(ref t_insSql, t_param);
                t_insSql = "delete from ES_MailQ where state <> " + CESEnum_mailState.mailWait.GetHashCode().ToString();
                dba.ExecSql(ref t_insSql, t_param);
                dba.CommitTrans();
                // Attachment errors are raised only after all sends and the history move have been
                // committed, so the caller gets false even though mail went out.
                if (!string.IsNullOrEmpty(errrlist))
                {
                    ThrowError(55109, errrlist);
                }
                return true;
            }
            catch (Exception ex)
            {
                this.SetErr(ex);
                errMsg = ex.Message;
                return false;
            }
        }
        /// <summary>
        /// Builds a '|'-separated list of local file paths for one queued mail's attachments and
        /// appends it to retFile. An empty emId, or a mail with no attachment rows, returns true
        /// and adds nothing. The mail's AppId selects the application database used by the picture
        /// and link lookups.
        /// </summary>
        private bool GetAttFile(ref string retFile,string emId = "") 
        {
            if (string.IsNullOrEmpty(emId))
            {
                return true;
            }
            this.MainTable.ClearFilter();
            this.MainTable.ClearValues();
            this.MainTable.SetFilter("EmId", emId);
            // MainTable is reused here, so its filter and values are replaced; SendWaitingEmail
            // reads its rows from the separate recordset rs, which is not affected.
            this.MainTable.GetOne("AppId");
            int appId = this.MainTable.GetFldValue<int>("AppId");
            ESApplicationRepo repo = new ESApplicationRepo();
            repo.Connect(this.st);
            string dbName = repo.GetDBNameByAppId(appId);
            BOTable attTb = this.SubTable("ES_MailQAtt");
            attTb.ClearFilter();
            attTb.ClearValues();
            attTb.SetFilter("EmId", emId);
            attTb.GetList();
            if (attTb.RecordNum == 0)
            {
                return true;
            }
            int attType = 0;
            bool retB = false;
            string retStr = "";
            ESFormFileRepo repoForm = new ESFormFileRepo();
            repoForm.Connect(this.st);
            for (int i = 0; i < attTb.RecordNum; i++)
            {
                attType = attTb.GetFldValue<int>("AttType", i);
                if (attType == 1 && !string.IsNullOrEmpty(attTb.GetFldValue<string>("picNo", i)))
                {
                    retB = repoForm.GetPicFile(attTb.GetFldValue<string>("RcId", i)
                        , attTb.GetFldValue<string>("PicNo", i), ref retStr,dbName);
                    // A failed picture or link lookup returns false at once; paths already
                    // appended to retFile stay there.
                    if (!retB)
                    {
                        this.SetErr(repoForm.ErrInfo);
                        return false;
                    }
                }
                else if (attType == 2 && !string.IsNullOrEmpty(attTb.GetFldValue<string>("linkNo", i)))
                {
                    retB = repoForm.GetLinkFile(attTb.GetFldValue<string>("RcId", i)
                        , attTb.GetFldValue<string>("LinkNo", i), ref retStr, dbName);
                    if (!retB)
                    {
                        this.SetErr(repoForm.ErrInfo);
                        return false;
                    }       
                }
                else if (attType == 0)
                {
                    // For AttType 0 the stored file name is cleaned with PureFileName. If the
                    // result still holds a directory separator or ':', as in "c:report.xlsx", it
                    // becomes RcId plus the extension, here RcId + ".xlsx". An empty name becomes
                    // RcId + ".xls".
                    retStr = attTb.GetFldValue<string>("FileName", i);
                    retStr = Pubfunc.PureFileName(retStr);
                    if (!string.IsNullOrEmpty(retStr))
                    {
                        if (retStr.IndexOf(System.IO.Path.DirectorySeparatorChar) > -1
                            || retStr.IndexOf(":") > -1) { //文件名中包含路径的按照rcid加扩展名来存储   
                            string extName = Path.GetExtension(retStr);
                            retStr = attTb.GetFldValue<string>("RcId", i) + extName;
                        }
                    }
                    else
                    {
                        retStr = attTb.GetFldValue<string>("RcId", i) + ".xls";
                    }
                    //复制文件到工作目录下
                    retStr = DBHelper.GetKKWkDir(this.m_oConnState, "")
                        + System.IO.Path.DirectorySeparatorChar + retStr;
                    // The source is the path that GetFldSource returns for the XlsFile field of
                    // attachment row i.
                    File.Copy(attTb.GetFldSource("XlsFile", i), retStr,true);
                    retB = true;
                }
                if (retB)
                {
                    Pubfunc.f_appItemToList(retStr,ref retFile,"|");
                }
            }
            return true;
        }
        /// <summary>
        /// Deletes history rows by comma-separated id, in the same way DeleteMailWait deletes queue
        /// rows. An empty string returns true.
        /// </summary>
        public bool DeleteMailSend(string emIds)
        {
            if (emIds == "")
            {
                return true;
            }
            bool blocal = false;
            try
            {
                this.ClearFilter();
                string[] ids = emIds.Split(',');
                BOTable bo = SubTable("ES_MailQ_Bak");
                bo.SetFilter("EmId", ids[0],
                    "in");
                for (int i = 1; i < ids.Length; i++)
                {
                    bo.AddValue2Filter("EmId", ids[i]);
                }
                this.BeginTrans(ref blocal);
                bo.Delete();
                return this.CommitTrans(ref blocal);
            }
            catch (Exception ex)
            {
                this.SetErr("Error in ESMailQ.DeleteMailSend: " + ex.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                this.EndTrans(blocal);
            }
        }
        /// <summary>
        /// 导出至txt
        /// </summary>
        /// <param name="filePath"></param>
        /// <param name="rs"></param>
        /// <returns></returns>
        public bool ExportToTxt(string filePath, IESRecordset rs)
        {
            this.ClearErr();
            StreamWriter sw = null;
            try
            {
                sw = new StreamWriter(filePath);
                string lineText = "";
                for (int i = 0; i < rs.fieldCount; i++)
                {
                    lineText += rs.get_fieldName(i) + "\t";
                }
                sw.WriteLine(lineText);
                // No move-to-first is done, so the output starts at the recordset's current row
                // and reads rowCount rows from there.
                for (int i = 0; i < rs.rowCount; i++)
                {
                    lineText = "";
                    for (int j = 0; j < rs.fieldCount; j++)
                    {
                        lineText += rs.get_fields(j) + "\t";
                    }
                    // Any recordset with at least one field always produces a non-empty line
                    // because of the tabs; with zero fields, data rows are skipped.
                    if (!string.IsNullOrEmpty(lineText))
                    {
                        sw.WriteLine(lineText);
                    }
                    rs.MoveNext();
                }
                return true;
            }
            catch (Exception ex)
            {
                this.SetErr("Error in ESMailQ.ExportToTxt: " + ex.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally {
                // Closing in finally flushes and releases the file even when a write fails partway
                // through.
                if(sw != null){
                    sw.Close();
                }
            }
        }
    }
}
