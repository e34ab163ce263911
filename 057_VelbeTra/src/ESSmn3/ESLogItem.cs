/*
 * Two plain data holders for log records. ESLogItem describes one operation: who did it, from
 * where, in which function and application, against which record, plus the SQL text. ESLoginLog
 * describes one login attempt with its state and error message. Neither class has any logic, and
 * each property reads and writes only its own backing field. Values are therefore stored exactly
 * as assigned, and nothing is validated, derived or kept in sync between fields.
 */
using ESBasic;
using ESBasic.Security;
using System;

namespace ESSmn3
{
    /// <summary>
    /// Until assigned, strings are null, ints are 0 and OpTime is DateTime.MinValue. A half-filled
    /// item therefore looks the same as one whose values really are zero.
    /// </summary>
    public class ESLogItem
    {
        private string logid;

        public string LogId
        {
            get { return logid; }
            set { logid = value; }
        }
        /// <summary>
        /// LogType is a bare int, so no enum or range check limits it here.
        /// </summary>
        private int logtype;

        public int LogType
        {
            get { return logtype; }
            set { logtype = value; }
        }
        private DateTime optime;

        public DateTime OpTime
        {
            get { return optime; }
            set { optime = value; }
        }
        private string sesid;

        public string SesId
        {
            get { return sesid; }
            set { sesid = value; }
        }
        /// <summary>
        /// UserId is a string here but an int in ESLoginLog, so copying between the two needs a
        /// conversion.
        /// </summary>
        private string userid;

        public string UserId
        {
            get { return userid; }
            set { userid = value; }
        }
        private string userlogin;

        public string UserLogin
        {
            get { return userlogin; }
            set { userlogin = value; }
        }
        private string username;

        public string UserName
        {
            get { return username; }
            set { username = value; }
        }
        private string computer;

        public string Computer
        {
            get { return computer; }
            set { computer = value; }
        }
        private string ip;

        public string Ip
        {
            get { return ip; }
            set { ip = value; }
        }
        private string funcname;

        public string FuncName
        {
            get { return funcname; }
            set { funcname = value; }
        }
        private string opdesc;

        public string OpDesc
        {
            get { return opdesc; }
            set { opdesc = value; }
        }
        private string rtid;

        public string RtId
        {
            get { return rtid; }
            set { rtid = value; }
        }
        private string rtname;

        public string RtName
        {
            get { return rtname; }
            set { rtname = value; }
        }
        private string rcid;

        public string RcId
        {
            get { return rcid; }
            set { rcid = value; }
        }
        private string wiid;

        public string WiId
        {
            get { return wiid; }
            set { wiid = value; }
        }
        private int appno;

        public int AppNo
        {
            get { return appno; }
            set { appno = value; }
        }
        private string appname;

        public string AppName
        {
            get { return appname; }
            set { appname = value; }
        }
        private string agentid;

        public string AgentId
        {
            get { return agentid; }
            set { agentid = value; }
        }
        private string agentlogin;

        public string AgentLogin
        {
            get { return agentlogin; }
            set { agentlogin = value; }
        }
        private string agentname;

        public string AgentName
        {
            get { return agentname; }
            set { agentname = value; }
        }
        /// <summary>
        /// YY, MM and DD are stored apart from OpTime and are never computed from it. For example,
        /// assigning only OpTime leaves all three at 0, so a caller must set them itself if they
        /// are meant to match.
        /// </summary>
        private int yy;

        public int YY
        {
            get { return yy; }
            set { yy = value; }
        }
        private int mm;

        public int MM
        {
            get { return mm; }
            set { mm = value; }
        }
        private int dd;

        public int DD
        {
            get { return dd; }
            set { dd = value; }
        }
        /// <summary>
        /// SqlStmt holds statement text as given, and this class neither escapes nor runs it.
        /// </summary>
        private string sqlstmt;

        public string SqlStmt
        {
            get { return sqlstmt; }
            set { sqlstmt = value; }
        }
        /// <summary>
        /// LoginTypeDesc is a free string here, with no LoginType enum beside it as there is in
        /// ESLoginLog.
        /// </summary>
        private string logintypedesc;
        public string LoginTypeDesc
        {
            get { return logintypedesc; }
            set { logintypedesc = value; }
        }

    }

    /// <summary>
    /// ESLoginLog pairs coded values with text: State with StateDesc, and LoginType with
    /// LoginTypeDesc. The descriptions are separate fields, so changing State or LoginType does not
    /// update them.
    /// </summary>
    public class ESLoginLog
    {
        private string logid;

        public string LogId
        {
            get { return logid; }
            set { logid = value; }
        }
        private DateTime optime;

        public DateTime OpTime
        {
            get { return optime; }
            set { optime = value; }
        }
        private int userid;

        public int UserId
        {
            get { return userid; }
            set { userid = value; }
        }
        private string username;

        public string UserName
        {
            get { return username; }
            set { username = value; }
        }
        private string userlogin;

        public string UserLogin
        {
            get { return userlogin; }
            set { userlogin = value; }
        }
        private string computer;

        public string Computer
        {
            get { return computer; }
            set { computer = value; }
        }
        private string ip;

        public string Ip
        {
            get { return ip; }
            set { ip = value; }
        }
        private int state;

        public int State
        {
            get { return state; }
            set { state = value; }
        }
        private string statedesc;

        public string StateDesc
        {
            get { return statedesc; }
            set { statedesc = value; }
        }
        /// <summary>
        /// ErrMsg stays null until assigned, and nothing ties it to State.
        /// </summary>
        private string errMsg;

        public string ErrMsg
        {
            get { return errMsg; }
            set { errMsg = value; }
        }

        private CESEnum_LoginType logintype;

        public CESEnum_LoginType LoginType
        {
            get { return logintype; }
            set { logintype = value; }
        }
        private string loginTypeDesc;

        public string LoginTypeDesc
        {
            get { return loginTypeDesc; }
            set { this.loginTypeDesc = value; }
        }
    }
}
