/*
 * Stores and moves SMS messages through a database-backed queue: outgoing messages wait in
 * ES_SmQSend, incoming ones in ES_SmQRecv, and each is copied to a matching _bak table once it has
 * been handled. Init_ registers every table and column, and the typed _GetBO_/_SetBO_ helpers map
 * table rows to CESType_SmSend and CESType_SmRecv objects. The public methods clear leftover
 * filters, set new filters, and read or write rows; changes that touch several tables run inside
 * one transaction. A system log entry is added after most changes. Connect must run first, because
 * it opens both the base connection and the log repository.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.Xml;
using System.Collections.Generic;
using System.IO;

using CLDBCommon;
using ClESRule;

/// <summary>
/// Business object for the SMS queues. ES_SmQSend is the main table; the backup, received, view and
/// command tables are sub-tables reached through SubTable(name).
/// </summary>
public class ESSmsQ : BOSet
{
    /// <summary>
    /// Owned by CreateGridHead, which appends its grid root here. An XmlDocument accepts only one
    /// root element, so each instance can build just one grid head.
    /// </summary>
    XmlDocument gridDoc = new XmlDocument();
    /// <summary>
    /// Log repository that receives the entries written by Push, Remove and Parse. It gets the same
    /// connection state as the queue in Connect.
    /// </summary>
    ESSysLogRepo sysLog = new ESSysLogRepo();

    /// <summary>
    /// Init_ runs at construction, so every table and column used below is registered before any
    /// query is made.
    /// </summary>
    public ESSmsQ() : base()
    {
        Init_();
    }

    /// <summary>
    /// The queue tables are always opened against the "ESSystem" database. The log repository is
    /// connected with the same state so that its entries reach the same server.
    /// </summary>
    public void Connect(CESTypeConnState st, string otherDB = "", string localDbKey = "")
    {
        base.Connect(st, "ESSystem");
        sysLog.Connect(st);
    }

    /// <summary>
    /// Registers the column layout of each table. Column names given here are the names used later
    /// in SetFilter, GetFldValue and the field lists of GetList, GetRs and Update2DB.
    /// </summary>
    protected override void Init_()
    {
        // ES_SmQSend holds messages still waiting to be sent.
        SetMainTable("ES_SmQSend");
        AddFldInMain("SmId", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",0, true, CESEnum_SysId.none, true);
        AddFldInMain("SmType", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInMain("CreTime", ESDataTypes.DateTime, GetDisplayName(Enum_DispName.ES_v_SmQ_CreTime));
        AddFldInMain("MobilePhone", ESDataTypes.NVarChar, GetDisplayName(Enum_DispName.ES_v_SmQ_MobilePhone), "", 500);
        AddFldInMain("SmText", ESDataTypes.NVarChar, GetDisplayName(Enum_DispName.ES_SmQRecv_SmText), "", 500);
        AddFldInMain("AppId", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInMain("RelaId", ESDataTypes.NVarChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20);
        AddFldInMain("UserId", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInMain("UserName", ESDataTypes.NVarChar, GetDisplayName(Enum_DispName.ES_v_SmQ_UserName), "", 300);
        AddFldInMain("Pri", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInMain("State", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInMain("SendTime", ESDataTypes.DateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInMain("ErrCount", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInMain("ErrDesc", ESDataTypes.NVarChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500);
        // Archive of handled outgoing messages. Remove writes State smSucc for a delivered message
        // and smwait for a failed one.
        AddSubTable("ES_SmQSend_bak");
        AddFldInSub("ES_SmQSend_bak" ,"SmId", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id),  "",0, true, CESEnum_SysId.none, false, "", true);
        AddFldInSub("ES_SmQSend_bak" ,"SmType", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id),  "",0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("ES_SmQSend_bak" ,"CreTime", ESDataTypes.DateTime, GetDisplayName(Enum_DispName.ES_v_SmQ_CreTime),  "",0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("ES_SmQSend_bak", "MobilePhone", ESDataTypes.NVarChar, GetDisplayName(Enum_DispName.ES_v_SmQ_MobilePhone), "", 500, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("ES_SmQSend_bak" ,"SmText", ESDataTypes.NVarChar, GetDisplayName(Enum_DispName.ES_SmQRecv_SmText), "", 500, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("ES_SmQSend_bak" ,"AppId", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("ES_SmQSend_bak" ,"RelaId", ESDataTypes.NVarChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("ES_SmQSend_bak" ,"UserId", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("ES_SmQSend_bak" ,"UserName", ESDataTypes.NVarChar, GetDisplayName(Enum_DispName.ES_v_SmQ_UserName), "", 300, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("ES_SmQSend_bak" ,"Pri", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("ES_SmQSend_bak" ,"State", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("ES_SmQSend_bak" ,"SendTime", ESDataTypes.DateTime, GetDisplayName(Enum_DispName.ES_MailQ_sendTime), "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("ES_SmQSend_bak" ,"ErrCount", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("ES_SmQSend_bak" ,"ErrDesc", ESDataTypes.NVarChar, GetDisplayName(Enum_DispName.ES_MailQ_sendResult), "",500, false, CESEnum_SysId.none, false, "", true);
        
        // Builds a SQL CASE expression that turns the numeric State of a received message into a
        // localized label. It covers -1, 0, 1, 2 and -2, and any other code gives an empty string.
        // Parse writes -1 when a message matched no command and 1 when it did.
        string strSqlOrClause = "case State when -1 then '"+ResourceExternal.LoadResString(55214, "不符合格式")+"'";
        strSqlOrClause += " when 0 then '"+ResourceExternal.LoadResString(55215, "待处理")+"'";
        strSqlOrClause += " when 1 then '"+ResourceExternal.LoadResString(55216, "已解析")+"'";
        strSqlOrClause += " when 2 then '"+ResourceExternal.LoadResString(55217, "处理完毕")+"'";
        strSqlOrClause += " when -2 then '"+ResourceExternal.LoadResString(55218, "处理失败")+"'";
        strSqlOrClause += " else '' end";
        AddSubTable("ES_SmQRecv");
        AddFldInSub("ES_SmQRecv" ,"SmId", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id),  "",0, true, CESEnum_SysId.none, true, "", true);
        AddFldInSub("ES_SmQRecv" ,"MobilePhone", ESDataTypes.NVarChar, GetDisplayName(Enum_DispName.ES_SmQRecv_MobilePhone),  "",50, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("ES_SmQRecv" ,"SmText", ESDataTypes.NVarChar, GetDisplayName(Enum_DispName.ES_SmQRecv_SmText),  "",500, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("ES_SmQRecv" ,"Pdu", ESDataTypes.NVarChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id),  "",800, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("ES_SmQRecv" ,"RecvTime", ESDataTypes.NVarChar, GetDisplayName(Enum_DispName.ES_SmQRecv_RecvTime),  "",50, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("ES_SmQRecv" ,"CmdId", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("ES_SmQRecv" ,"AppId", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
        // The CASE expression is attached to State here, so queries on ES_SmQRecv can show the
        // label instead of the raw number.
        AddFldInSub("ES_SmQRecv" ,"State", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_SmQRecv_State), "", 0, false, CESEnum_SysId.none, false, strSqlOrClause, true);
        AddFldInSub("ES_SmQRecv" ,"GetTime", ESDataTypes.DateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id),  "",0, false, CESEnum_SysId.none, false, "", true);
        

        // Archive of handled received messages, filled by Remove(CESType_SmRecv).
        AddSubTable("ES_SmQRecv_bak");
        AddFldInSub("ES_SmQRecv_bak" ,"SmId", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id),  "",0, true, CESEnum_SysId.none, false, "", true);
        AddFldInSub("ES_SmQRecv_bak" ,"MobilePhone", ESDataTypes.NVarChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id),  "",50, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("ES_SmQRecv_bak" ,"SmText", ESDataTypes.NVarChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id),  "",500, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("ES_SmQRecv_bak" ,"Pdu", ESDataTypes.NVarChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id),  "",800, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("ES_SmQRecv_bak" ,"RecvTime", ESDataTypes.NVarChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id),  "",50, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("ES_SmQRecv_bak" ,"CmdId", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("ES_SmQRecv_bak" ,"AppId", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("ES_SmQRecv_bak" ,"State", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("ES_SmQRecv_bak" ,"GetTime", ESDataTypes.DateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id),  "",0, false, CESEnum_SysId.none, false, "", true);

        // ES_v_SmQ is read only by the export and whole-file writing methods. Its State column is
        // text (NVarChar, length 8), not an int.
        AddSubTable("ES_v_SmQ");
        AddFldInSub("ES_v_SmQ" ,"SmId", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id),  "",0, true, CESEnum_SysId.none, false, "", true);
        AddFldInSub("ES_v_SmQ" ,"CreTime", ESDataTypes.DateTime, GetDisplayName(Enum_DispName.ES_v_SmQ_CreTime),  "",0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("ES_v_SmQ" ,"UserName", ESDataTypes.NVarChar, GetDisplayName(Enum_DispName.ES_v_SmQ_UserName), "", 300, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("ES_v_SmQ" ,"MobilePhone", ESDataTypes.NVarChar, GetDisplayName(Enum_DispName.ES_v_SmQ_MobilePhone), "", 50, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("ES_v_SmQ" ,"SmText", ESDataTypes.NVarChar, GetDisplayName(Enum_DispName.ES_SmQRecv_SmText), "", 500, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("ES_v_SmQ" ,"SendTime", ESDataTypes.DateTime, GetDisplayName(Enum_DispName.ES_MailQ_sendTime),  "",0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("ES_v_SmQ" ,"ErrDesc", ESDataTypes.NVarChar, GetDisplayName(Enum_DispName.ES_MailQ_sendResult),  "",500, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("ES_v_SmQ" ,"RecvTime", ESDataTypes.NVarChar, GetDisplayName(Enum_DispName.ES_SmQRecv_RecvTime),  "",50, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("ES_v_SmQ" ,"State", ESDataTypes.NVarChar, GetDisplayName(Enum_DispName.ES_v_SmQ_State),  "",8, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("ES_v_SmQ" ,"AppId", ESDataTypes.Int,"",  "",0, false, CESEnum_SysId.none, false, "", true);

        // Command table that Parse loads into a dictionary keyed by CmdName.
        AddSubTable("ES_SmCmd");
        AddFldInSub("ES_SmCmd", "CmdId", ESDataTypes.Int,"", "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("ES_SmCmd", "CmdName", ESDataTypes.NVarChar,"", "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("ES_SmCmd", "AppId", ESDataTypes.Int,"", "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("ES_SmCmd", "CmdType", ESDataTypes.Int,"", "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("ES_SmCmd", "CmdDesc", ESDataTypes.NVarChar,"", "", 0, false, CESEnum_SysId.none, false, "", true);
    }

    /// <summary>
    /// The generic mapping is not used by this class. The typed _GetBO_ helpers below take its
    /// place, so calling it always throws.
    /// </summary>
    protected override void GetBO_()
    {
        throw new NotSupportedException();
    }

    /// <summary>
    /// Like GetBO_, this is replaced by the typed _SetBO_ helpers and always throws.
    /// </summary>
    protected override void SetBO_()
    {
        throw new NotSupportedException();
    }

    /// <summary>
    /// Maps row index of ES_SmQSend to a send object. SmId_0 keeps the loaded key, and ExistsInDB
    /// marks the object as read from storage. UpdateSendSm later passes SmId_0 with SmId when it
    /// sets the key.
    /// </summary>
    protected CESType_SmSend _GetBO_WaitSend(int index = 0)
    {
        CESType_SmSend smWait = new CESType_SmSend();
        smWait.SmId = this.MainTable.GetFldValue<int>("SmId", index);
        smWait.SmId_0 = smWait.SmId;
        smWait.ExistsInDB = true;
        smWait.SmType = (CESEnum_SmType)this.MainTable.GetFldValue<int>("SmType", index);
        smWait.CreTime = this.MainTable.GetFldValue<DateTime>("CreTime", index);
        smWait.MobilePhone = this.MainTable.GetFldValue<string>("MobilePhone", index);
        smWait.SmText = this.MainTable.GetFldValue<string>("SmText", index);
        smWait.AppId = this.MainTable.GetFldValue<int>("AppId", index);
        smWait.RelaId = this.MainTable.GetFldValue<string>("RelaId", index);
        smWait.UserId = this.MainTable.GetFldValue<int>("UserId", index);
        smWait.UserName = this.MainTable.GetFldValue<string>("UserName", index);
        smWait.Pri = this.MainTable.GetFldValue<int>("Pri", index);
        smWait.State = (CESEnum_SmState)this.MainTable.GetFldValue<int>("State", index);
        smWait.SendTime = this.MainTable.GetFldValue<DateTime>("SendTime", index);
        smWait.ErrCount = this.MainTable.GetFldValue<int>("ErrCount", index);
        smWait.ErrDesc = this.MainTable.GetFldValue<string>("ErrDesc", index);
        return smWait;
    }

    /// <summary>
    /// Maps row index of ES_SmQSend_bak to a send object.
    /// </summary>
    protected CESType_SmSend _GetBO_SendBak(int index = 0)
    {
        CESType_SmSend smSend = new CESType_SmSend();
        smSend.SmId = this.SubTable("ES_SmQSend_bak").GetFldValue<int>("SmId", index);
        smSend.SmType = (CESEnum_SmType)this.SubTable("ES_SmQSend_bak").GetFldValue<int>("SmType", index);
        smSend.CreTime = this.SubTable("ES_SmQSend_bak").GetFldValue<DateTime>("CreTime", index);
        smSend.MobilePhone = this.SubTable("ES_SmQSend_bak").GetFldValue<string>("MobilePhone", index);
        smSend.SmText = this.SubTable("ES_SmQSend_bak").GetFldValue<string>("SmText", index);
        smSend.AppId = this.SubTable("ES_SmQSend_bak").GetFldValue<int>("AppId", index);
        smSend.RelaId = this.SubTable("ES_SmQSend_bak").GetFldValue<string>("RelaId", index);
        smSend.UserId = this.SubTable("ES_SmQSend_bak").GetFldValue<int>("UserId", index);
        smSend.UserName = this.SubTable("ES_SmQSend_bak").GetFldValue<string>("UserName", index);
        smSend.Pri = this.SubTable("ES_SmQSend_bak").GetFldValue<int>("Pri", index);
        // The archived State is reduced to two outcomes. smSucc stays smSucc, and every other
        // value, including the smwait that Remove stores for failures, becomes smFail.
        int state = this.SubTable("ES_SmQSend_bak").GetFldValue<int>("State", index);
        smSend.State = state == (int)CESEnum_SmState.smSucc ? CESEnum_SmState.smSucc : CESEnum_SmState.smFail;
        smSend.SendTime = this.SubTable("ES_SmQSend_bak").GetFldValue<DateTime>("SendTime", index);
        smSend.ErrCount = this.SubTable("ES_SmQSend_bak").GetFldValue<int>("ErrCount", index);
        smSend.ErrDesc = this.SubTable("ES_SmQSend_bak").GetFldValue<string>("ErrDesc", index);
        return smSend;
    }

    /// <summary>
    /// Maps row index of ES_SmQRecv to a receive object, including the CmdId and AppId that Parse
    /// filled in.
    /// </summary>
    protected CESType_SmRecv _GetBO_SmRecv(int index = 0)
    {
        CESType_SmRecv smRecv = new CESType_SmRecv();
        smRecv.SmId = this.SubTable("ES_SmQRecv").GetFldValue<int>("SmId", index);
        smRecv.MobilePhone = this.SubTable("ES_SmQRecv").GetFldValue<string>("MobilePhone", index);
        smRecv.SmText = this.SubTable("ES_SmQRecv").GetFldValue<string>("SmText", index);
        smRecv.Pdu = this.SubTable("ES_SmQRecv").GetFldValue<string>("Pdu", index);
        smRecv.RecvTime = this.SubTable("ES_SmQRecv").GetFldValue<string>("RecvTime", index);
        smRecv.CmdId = this.SubTable("ES_SmQRecv").GetFldValue<int>("CmdId", index);
        smRecv.AppId = this.SubTable("ES_SmQRecv").GetFldValue<int>("AppId", index);
        smRecv.State = (CESEnum_SmState)this.SubTable("ES_SmQRecv").GetFldValue<int>("State", index);
        smRecv.GetTime = this.SubTable("ES_SmQRecv").GetFldValue<DateTime>("GetTime", index);
        return smRecv;
    }


    /// <summary>
    /// Writes a send object into row index of the main table. SmId is not written here;
    /// UpdateSendSm sets it separately.
    /// </summary>
    protected void _SetBO_WaitSend(CESType_SmSend waitSm, int index = 0)
    {
        this.MainTable.SetFldValue("SmType", (int)waitSm.SmType, index);
        this.MainTable.SetFldValue("CreTime", waitSm.CreTime, index);
        this.MainTable.SetFldValue("MobilePhone", waitSm.MobilePhone, index);
        this.MainTable.SetFldValue("SmText", waitSm.SmText, index);
        this.MainTable.SetFldValue("AppId", waitSm.AppId, index);
        this.MainTable.SetFldValue("RelaId", waitSm.RelaId, index);
        this.MainTable.SetFldValue("UserId", waitSm.UserId, index);
        this.MainTable.SetFldValue("UserName", waitSm.UserName, index);
        this.MainTable.SetFldValue("Pri", waitSm.Pri, index);
        this.MainTable.SetFldValue("State", (int)waitSm.State, index);
        this.MainTable.SetFldValue("SendTime", waitSm.SendTime, index);
        this.MainTable.SetFldValue("ErrCount", waitSm.ErrCount, index);
        this.MainTable.SetFldValue("ErrDesc", waitSm.ErrDesc, index);
    }
    /// <summary>
    /// Copies a send object into the backup table, passing both SmId and SmId_0 for the key.
    /// </summary>
    protected void _SetBO_SmQSend_Bak(CESType_SmSend waitSm, int index = 0)
    {
        this.SubTable("ES_SmQSend_bak").SetFldValue("SmId", waitSm.SmId, waitSm.SmId_0, index);
        this.SubTable("ES_SmQSend_bak").SetFldValue("SmType", (int)waitSm.SmType, index);
        this.SubTable("ES_SmQSend_bak").SetFldValue("CreTime", waitSm.CreTime, index);
        this.SubTable("ES_SmQSend_bak").SetFldValue("MobilePhone", waitSm.MobilePhone, index);
        this.SubTable("ES_SmQSend_bak").SetFldValue("SmText", waitSm.SmText, index);
        this.SubTable("ES_SmQSend_bak").SetFldValue("AppId", waitSm.AppId, index);
        this.SubTable("ES_SmQSend_bak").SetFldValue("RelaId", waitSm.RelaId, index);
        this.SubTable("ES_SmQSend_bak").SetFldValue("UserId", waitSm.UserId, index);
        this.SubTable("ES_SmQSend_bak").SetFldValue("UserName", waitSm.UserName, index);
        this.SubTable("ES_SmQSend_bak").SetFldValue("Pri", waitSm.Pri, index);
        this.SubTable("ES_SmQSend_bak").SetFldValue("State", (int)waitSm.State, index);
        // SendTime is stamped with the current time instead of the object's SendTime, so for
        // archived rows it records when the row was archived. DeleteSendBak filters on this value.
        this.SubTable("ES_SmQSend_bak").SetFldValueCurrentTime("SendTime", index);
        this.SubTable("ES_SmQSend_bak").SetFldValue("ErrCount", waitSm.ErrCount, index);
        this.SubTable("ES_SmQSend_bak").SetFldValue("ErrDesc", waitSm.ErrDesc, index);
    }

    /// <summary>
    /// Copies a received message into ES_SmQRecv_bak, keeping its SmId so the archive row matches
    /// the row Remove deletes next.
    /// </summary>
    protected void _SetBO_SmQRecv_Bak(CESType_SmRecv recvSm, int index = 0)
    {
        this.SubTable("ES_SmQRecv_bak").SetFldValue("SmId", recvSm.SmId, recvSm.SmId_0, index);
        this.SubTable("ES_SmQRecv_bak").SetFldValue("MobilePhone", recvSm.MobilePhone, index);
        this.SubTable("ES_SmQRecv_bak").SetFldValue("SmText", recvSm.SmText, index);
        this.SubTable("ES_SmQRecv_bak").SetFldValue("Pdu", recvSm.Pdu, index);
        this.SubTable("ES_SmQRecv_bak").SetFldValue("RecvTime", recvSm.RecvTime, index);
        this.SubTable("ES_SmQRecv_bak").SetFldValue("CmdId", recvSm.CmdId, index);
        this.SubTable("ES_SmQRecv_bak").SetFldValue("AppId", recvSm.AppId, index);
        this.SubTable("ES_SmQRecv_bak").SetFldValue("State", (int)recvSm.State, index);
        this.SubTable("ES_SmQRecv_bak").SetFldValue("GetTime", recvSm.GetTime, index);
    }

    /// <summary>
    /// Fills row index of ES_SmQRecv for insertion. SmId is left out, and Push(CESType_SmRecv) also
    /// leaves it out of the Add2DB column list.
    /// </summary>
    protected void _SetBO_SmRecv(CESType_SmRecv recvSm, int index = 0)
    {
        this.SubTable("ES_SmQRecv").SetFldValue("MobilePhone", recvSm.MobilePhone, index);
        this.SubTable("ES_SmQRecv").SetFldValue("SmText", recvSm.SmText, index);
        this.SubTable("ES_SmQRecv").SetFldValue("Pdu", recvSm.Pdu, index);
        this.SubTable("ES_SmQRecv").SetFldValue("RecvTime", recvSm.RecvTime, index);
        this.SubTable("ES_SmQRecv").SetFldValue("CmdId", recvSm.CmdId, index);
        this.SubTable("ES_SmQRecv").SetFldValue("AppId", recvSm.AppId, index);
        this.SubTable("ES_SmQRecv").SetFldValue("State", (int)recvSm.State, index);
        this.SubTable("ES_SmQRecv").SetFldValue("GetTime", recvSm.GetTime, index);
    }

    /// <summary>
    /// Returns one queue as a typed collection. smwait reads the pending table and smSucc the
    /// backup table. smFail reads backup rows stored as smwait, and smRecv reads received messages.
    /// Any other state returns an empty collection. On error it records the message and returns
    /// null.
    /// </summary>
    public CESType_Sms GetAll(CESEnum_SmState state, int appId = 0)
    {
        try
        {
            ClearErr();
            // Clears values and filters left on the tables by an earlier call on this instance, so
            // an old AppId or State filter does not narrow this query.
            this.ClearValuesAndFilter();
            CESType_Sms all = new CESType_Sms();
            if (state == CESEnum_SmState.smwait)
            {
                all = GetWaitSendList(appId);
            }
            else if (state == CESEnum_SmState.smSucc)
            {
                all = GetSendBakList(appId, state);
            }
            else if (state == CESEnum_SmState.smFail)
            {
                // Failed sends are archived with State smwait, so that value is the one requested
                // here.
                all = GetSendBakList(appId, CESEnum_SmState.smwait);
            }
            else if (state == CESEnum_SmState.smRecv)
            {
                all = GetRecvList(appId);
            }
            return all;
        }
        catch (Exception ex)
        {
            SetErr("Error in ESSmsQ.GetAll:" + ex.Message, CESEnum_ErrType.Customed, "");
            return null;
        }
    }


    /// <summary>
    /// Returns one page of a queue as a recordset for display. It picks the table, the filters, the
    /// returned columns and the default sort from state, then pages through GetRsOnePage. rowCount
    /// is filled with the total number of matching rows. A state outside the four handled cases
    /// leaves smQSendTable null.
    /// </summary>
    public IESRecordset GetAll(CESEnum_SmState state, ref int rowCount, int appId = 0, int pageSize = 0, int pageNo = 0, string sortName = "", int sortType = 0)
    {
        this.ClearErr();
        ClearValuesAndFilter();
        string retFldNames = "";
        string sortNameStr = "";
        BOTable smQSendTable = null;
        if (state == CESEnum_SmState.smFail || state == CESEnum_SmState.smSucc)
        {
            smQSendTable = this.SubTable("ES_SmQSend_bak");

            // Maps smFail to the stored archive value. From here on, state is smwait for failures,
            // which is why the next check adds ErrDesc for failures but not for successes.
            if (state == CESEnum_SmState.smFail)
                state = CESEnum_SmState.smwait;

            smQSendTable.SetFilter("State", (int)state);

            retFldNames = "SmId,CreTime,UserName,MobilePhone,SmText,SendTime";
            if (state != CESEnum_SmState.smSucc)
            {
                retFldNames += ",ErrDesc";
            }

            // A default sort applies only when the caller gave neither a sort name nor a sort
            // type. It sorts by the bracket-quoted name loaded from resource 55308, newest first.
            if (string.IsNullOrEmpty(sortName) && sortType == 0)
            {
                sortName = SqlHelper.AddSquareBrackets(ResourceExternal.LoadResString(55308, "产生时间"), this.st.dbmsType);
                sortType = (int)CESEnum_OrdType.eOrderByDesc;
            }
        }
        else if (state == CESEnum_SmState.smRecv)
        {
            // Received messages have no State filter, so every row of ES_SmQRecv is listed. The
            // default sort uses the name from resource 55211.
            smQSendTable = this.SubTable("ES_SmQRecv");
            retFldNames = "SmId,RecvTime,MobilePhone,SmText,State";
            if (string.IsNullOrEmpty(sortName) && sortType == 0)
            {
                sortName = SqlHelper.AddSquareBrackets(ResourceExternal.LoadResString(55211, "接收时间"), this.st.dbmsType);
                sortType = (int)CESEnum_OrdType.eOrderByDesc;
            }
        }
        else if (state == CESEnum_SmState.smwait)
        {
            smQSendTable = this.MainTable;
            smQSendTable.SetFilter("State", (int)state);
            retFldNames = "SmId,CreTime,UserName,MobilePhone,SmText";
            if (string.IsNullOrEmpty(sortName) && sortType == 0)
            {
                sortName = SqlHelper.AddSquareBrackets(ResourceExternal.LoadResString(55308, "产生时间"), this.st.dbmsType);
                sortType = (int)CESEnum_OrdType.eOrderByDesc;
            }
        }

        // An appId of 0 means no application filter.
        if (appId != 0)
        {
            smQSendTable.SetFilter("AppId", appId);
        }

        sortNameStr = sortName;
        // eOrderByDesc appends desc. Any other sortType sorts ascending.
        if (sortType == (int)CESEnum_OrdType.eOrderByDesc)
        {
            sortNameStr = sortName + " desc";
        }

        // Expands the short column list into the select list that the table builds for the paged
        // query.
        retFldNames = smQSendTable.FldNames(EnumFldPrefix.none, true, true, false, false, retFldNames, true);
        int rowNum = 0;
        IESRecordset rs = smQSendTable.GetRsOnePage(pageSize, ref pageNo, ref rowNum, ref rowCount, retFldNames, sortNameStr);
        // A null recordset means the query failed. The table's error is copied to this object, so
        // callers should check ErrInfo.
        if (rs == null)
        {
            SetErr(smQSendTable.ErrInfo);
        }

        return rs;
    }


    /// <summary>
    /// Returns every matching row, without paging, for export. Each state has a fixed column list
    /// and a fixed newest-first order. For State none the combined view is read, and appId is not
    /// applied in that case.
    /// </summary>
    public IESRecordset GetAllForExport(CESEnum_SmState state, int appId = 0)
    {
        this.ClearErr();
        ClearValuesAndFilter();

        if (state == CESEnum_SmState.none)
        {
            BOTable smAllTable = this.SubTable("ES_v_SmQ");
            return smAllTable.GetRs(true, "SmId,CreTime,UserName,MobilePhone,SmText,State,AppId", "CreTime desc", 0, true);
        }
        else if (state == CESEnum_SmState.smwait)
        {
            BOTable smQSendTable = this.MainTable;
            if (appId != 0)
            {
                smQSendTable.SetFilter("AppId", appId);
            }
            smQSendTable.SetFilter("State", (int)CESEnum_SmState.smwait);
            return smQSendTable.GetRs(true, "SmId,CreTime,UserName,MobilePhone,SmText,State,AppId", "CreTime desc", 0, true);
        }
        else if (state == CESEnum_SmState.smSucc || state == CESEnum_SmState.smFail)
        {
            BOTable smQSendTable = this.SubTable("ES_SmQSend_bak");

            // Failures are stored as smwait in the backup table, so the filter uses that value.
            if (state == CESEnum_SmState.smFail)
                state = CESEnum_SmState.smwait;

            if (appId != 0)
            {
                smQSendTable.SetFilter("AppId", appId);
            }
            smQSendTable.SetFilter("State", (int)state);

            return smQSendTable.GetRs(true, "SmId,CreTime,UserName,MobilePhone,SmText,SendTime,ErrDesc,State,AppId", "CreTime desc", 0, true);
        }
        else if (state == CESEnum_SmState.smRecv)
        {
            BOTable smRecvTable = this.SubTable("ES_SmQRecv");
            if (appId != 0)
            {
                smRecvTable.SetFilter("AppId", appId);
            }

            return smRecvTable.GetRs(true, "SmId,RecvTime,MobilePhone,SmText,State,AppId", "RecvTime desc", 0, true);
        }
        else
        {
            // Any state not handled above is reported through ThrowError.
            this.ThrowError("unknown state "+state);
            return null;
        }
    }



    /// <summary>
    /// Loads pending messages (State smwait), optionally for one application, newest first.
    /// ThrowError on a failed load is caught by the calling GetAll.
    /// </summary>
    private CESType_Sms GetWaitSendList(int appId = 0)
    {
        if (appId != 0)
        {
            this.MainTable.SetFilter("AppId", appId);
        }
        this.MainTable.SetFilter("State", (int)CESEnum_SmState.smwait);
        // Only the listed columns are requested. Each loaded row is then converted with
        // _GetBO_WaitSend.
        bool flag = this.MainTable.GetList(true, "SmId,CreTime,UserName,MobilePhone,SmText,State", "CreTime desc",false,0,false);
        if (!flag)
        {
            this.ThrowError(this.MainTable.ErrInfo);
        }
        CESType_Sms all = new CESType_Sms();
        for (int i = 0; i < this.MainTable.RecordNum; i++)
        {
            all.Add(this._GetBO_WaitSend(i));
        }
        return all;
    }

    /// <summary>
    /// Loads backup rows with the given stored State. The callers pass smSucc, or smwait for
    /// failures.
    /// </summary>
    private CESType_Sms GetSendBakList(int appId = 0, CESEnum_SmState state =CESEnum_SmState.none)
    {
        BOTable smQSendTable = this.SubTable("ES_SmQSend_bak");
        if (appId != 0)
        {
            smQSendTable.SetFilter("AppId", appId);
        }
        smQSendTable.SetFilter("State", (int)state);

        bool flag = smQSendTable.GetList(true, "SmId,CreTime,UserName,MobilePhone,SmText,SendTime,ErrDesc,State", "CreTime desc",false,0,false);
        if (!flag)
        {
            this.ThrowError(smQSendTable.ErrInfo);
        }
        CESType_Sms all = new CESType_Sms();
        for (int i = 0; i < smQSendTable.RecordNum; i++)
        {
            all.Add(this._GetBO_SendBak(i));
        }
        return all;
    }

    /// <summary>
    /// Loads received messages of every state, ordered by RecvTime descending. Because RecvTime is
    /// an NVarChar column, the order is textual.
    /// </summary>
    private CESType_Sms GetRecvList(int appId = 0)
    {
        BOTable smRecvTable = this.SubTable("ES_SmQRecv");
        if (appId != 0)
        {
            smRecvTable.SetFilter("appId", appId);
        }
        bool flag = smRecvTable.GetList(true, "SmId,RecvTime,MobilePhone,SmText,State", "RecvTime desc",false,0,false);
        if (!flag)
        {
            this.ThrowError(smRecvTable.ErrInfo);
        }
        CESType_Sms all = new CESType_Sms();
        for (int i = 0; i < smRecvTable.RecordNum; i++)
        {
            all.Add(this._GetBO_SmRecv(i));
        }
        return all;
    }

    /// <summary>
    /// Same result as GetAll(state, appId): a typed collection, or null when GetAll records an
    /// error.
    /// </summary>
    public CESType_Sms ExportToGrid(CESEnum_SmState state, int appId = 0)
    {
        this.ClearErr();
        CESType_Sms cesType_ = this.GetAll(state, appId);
        return cesType_;
    }

    /// <summary>
    /// Builds the grid header XML: a root "grid" with "head" and "records" children, and one "col"
    /// per visible column. SmId always comes first with width 0. Column counts: 5 for smwait and
    /// for smRecv, 6 for smSucc, 7 for smFail. Column names come from resource ids.
    /// </summary>
    private XmlElement CreateGridHead(CESEnum_SmState state)
    {
        XmlElement xmlElement = this.gridDoc.CreateElement("grid");
        this.gridDoc.AppendChild(xmlElement);
        XmlElement xmlElement2 = this.gridDoc.CreateElement("head");
        xmlElement.AppendChild(xmlElement2);
        xmlElement2.SetAttribute("ChkMultiSelect", "1");
        XmlElement xmlElement3 = this.gridDoc.CreateElement("records");
        xmlElement.AppendChild(xmlElement3);
        if (state != CESEnum_SmState.smRecv)
        {
            XmlElement xmlElement4 = this.gridDoc.CreateElement("col");
            xmlElement4.SetAttribute("name", "SmId");
            xmlElement4.SetAttribute("width", "0");
            xmlElement2.AppendChild(xmlElement4);
            XmlElement xmlElement5 = this.gridDoc.CreateElement("col");
            xmlElement5.SetAttribute("name", ResourceExternal.Name(55308));
            xmlElement5.SetAttribute("width", "200");
            xmlElement2.AppendChild(xmlElement5);
            XmlElement xmlElement6 = this.gridDoc.CreateElement("col");
            xmlElement6.SetAttribute("name", ResourceExternal.Name(55309));
            xmlElement6.SetAttribute("width", "150");
            xmlElement2.AppendChild(xmlElement6);
            XmlElement xmlElement7 = this.gridDoc.CreateElement("col");
            xmlElement7.SetAttribute("name", ResourceExternal.Name(55310));
            xmlElement7.SetAttribute("width", "150");
            xmlElement2.AppendChild(xmlElement7);
            XmlElement xmlElement8 = this.gridDoc.CreateElement("col");
            xmlElement8.SetAttribute("name", ResourceExternal.Name(55311));
            xmlElement8.SetAttribute("width", "150");
            xmlElement2.AppendChild(xmlElement8);
            // Both archive states get one extra column. smFail gets a second extra one, checked
            // next.
            if (state == CESEnum_SmState.smSucc || state == CESEnum_SmState.smFail)
            {
                XmlElement xmlElement9 = this.gridDoc.CreateElement("col");
                xmlElement9.SetAttribute("name", ResourceExternal.Name(55119));
                xmlElement9.SetAttribute("width", "200");
                xmlElement2.AppendChild(xmlElement9);
            }
            if (state == CESEnum_SmState.smFail)
            {
                XmlElement xmlElement10 = this.gridDoc.CreateElement("col");
                xmlElement10.SetAttribute("name", ResourceExternal.Name(55120));
                xmlElement10.SetAttribute("width", "300");
                xmlElement2.AppendChild(xmlElement10);
            }
        }
        else
        {
            XmlElement xmlElement11 = this.gridDoc.CreateElement("col");
            xmlElement11.SetAttribute("name", "SmId");
            xmlElement11.SetAttribute("width", "0");
            xmlElement2.AppendChild(xmlElement11);
            XmlElement xmlElement12 = this.gridDoc.CreateElement("col");
            xmlElement12.SetAttribute("name", ResourceExternal.Name(55211));
            xmlElement12.SetAttribute("width", "200");
            xmlElement2.AppendChild(xmlElement12);
            XmlElement xmlElement13 = this.gridDoc.CreateElement("col");
            xmlElement13.SetAttribute("name", ResourceExternal.Name(55212));
            xmlElement13.SetAttribute("width", "150");
            xmlElement2.AppendChild(xmlElement13);
            XmlElement xmlElement14 = this.gridDoc.CreateElement("col");
            xmlElement14.SetAttribute("name", ResourceExternal.Name(55311));
            xmlElement14.SetAttribute("width", "200");
            xmlElement2.AppendChild(xmlElement14);
            XmlElement xmlElement15 = this.gridDoc.CreateElement("col");
            xmlElement15.SetAttribute("name", ResourceExternal.Name(55213));
            xmlElement15.SetAttribute("width", "200");
            xmlElement2.AppendChild(xmlElement15);
        }
        return xmlElement;
    }
    

    /// <summary>
    /// Writes all rows of the combined view ES_v_SmQ to a text file: a header line of resource
    /// names, then one line per row. Values are joined with single spaces. Errors are not rethrown;
    /// they are stored through SetErr.
    /// </summary>
    public void WriteAllSmQ(string fileName, int appId = 0)
    {
        FileStream fs = null;
        StreamWriter sw = null;
        try
        {
            ClearErr();
            ClearValuesAndFilter();

            BOTable smAllTable = this.SubTable("ES_v_SmQ");
            if (appId != 0)
            {
                smAllTable.SetFilter("AppId", appId);
            }
            // The view is loaded before the file is opened, so a failed load throws before any
            // file is created or truncated.
            if (!smAllTable.GetList(false))
            {
                this.ThrowError(smAllTable.ErrInfo);
            }

            System.Text.StringBuilder sb = new System.Text.StringBuilder();
            sb.Append("SmId ");
            sb.Append(ResourceExternal.Name(55308) + " ");
            sb.Append(ResourceExternal.Name(55309) + " ");
            sb.Append(ResourceExternal.Name(55310) + " ");
            sb.Append(ResourceExternal.Name(55311) + " ");
            sb.Append(ResourceExternal.Name(55119) + " ");
            sb.Append(ResourceExternal.Name(55120) + " ");
            sb.Append(ResourceExternal.Name(55211) + " ");
            sb.Append(ResourceExternal.Name(55121) + " ");
            sb.Append(Environment.NewLine);

            // FileMode.Create replaces an existing file, and FileShare.None keeps other handles
            // off it while it is being written.
            fs = File.Open(fileName, FileMode.Create, FileAccess.Write, FileShare.None);
            sw = new StreamWriter(fs);

            // All rows are gathered into the StringBuilder first and written in a single Write
            // call.
            for (int i = 0; i < smAllTable.RecordNum; i++)
            {
                sb.Append(smAllTable.GetFldValue<int>("SmId", i) + " ");
                sb.Append(smAllTable.GetFldValue<DateTime>("CreTime", i) + " ");
                sb.Append(smAllTable.GetFldValue<string>("UserName", i) + " ");
                sb.Append(smAllTable.GetFldValue<string>("MobilePhone", i) + " ");
                sb.Append(smAllTable.GetFldValue<string>("SmText", i) + " ");
                sb.Append(smAllTable.GetFldValue<DateTime>("SendTime", i) + " ");
                sb.Append(smAllTable.GetFldValue<string>("ErrDesc", i) + " ");
                sb.Append(smAllTable.GetFldValue<string>("RecvTime", i) + " ");
                sb.Append(smAllTable.GetFldValue<string>("State", i) + " ");
                sb.Append(Environment.NewLine);
            }
            // The header and all rows go to the file in one write, after the loop has finished.
            sw.Write(sb.ToString());

            sw.Close();
            fs.Close();

        }
        catch (Exception ex)
        {
            // On failure, any writer or stream that was already opened is closed before the error
            // is recorded.
            if (sw != null)
            {
                sw.Close();
            }

            if (fs != null)
            {
                fs.Close();
            }
            SetErr("Error in ESSmsQ.GetAllSmQ:" + ex.Message, CESEnum_ErrType.Customed, "");
        }
    }

    /// <summary>
    /// Writes one queue to a file. For State none it writes the whole combined view through
    /// WriteAllSmQ. For any other state it loads the typed collection through GetAll and lets that
    /// collection export itself.
    /// </summary>
    public void WriteSms(string fileName, CESEnum_SmState state, int appId = 0)
    {
        try
        {
            ClearErr();
            if (state == CESEnum_SmState.none)
            {
                this.WriteAllSmQ(fileName, appId);
            }
            else
            {
                // GetAll returns null when it fails. The exception that follows here is caught
                // below and recorded with the WriteSms message.
                CESType_Sms smSent = this.GetAll(state, appId);
                smSent.ExportToTxt(fileName);
            }
        }
        catch (Exception ex)
        {
            SetErr("Error in ESSmsQ.WriteSms:" + ex.Message, CESEnum_ErrType.Customed, "");
        }
    }

    /// <summary>
    /// Records one failed send attempt on a pending row, inside a transaction. Only SendTime,
    /// ErrCount and ErrDesc are updated, matched by SmId. For example, an object with ErrCount 2
    /// leaves the row at 3, while the object passed in keeps 2.
    /// </summary>
    public bool UpdateSendSm(CESType_SmSend waitSendSm)
    {
        bool bTrans = false;
        try
        {
            ClearErr();
            ClearValuesAndFilter() ;
            BeginTrans(ref bTrans);

            this.MainTable.SetFldValue("SmId", waitSendSm.SmId, waitSendSm.SmId_0);
            DateTime dtLocalizeTime = DateTime.MinValue;
            DateTime dtUniTime = DateTime.MaxValue;
            // SendTime comes from the database clock instead of the local machine. The universal
            // time returned in dtUniTime is the value stored.
            DBHelper.GetSysDate(this.m_oDba, ref dtLocalizeTime, ref dtUniTime);
            this.MainTable.SetFldValue("SendTime", dtUniTime);
            this.MainTable.SetFldValue("ErrCount", waitSendSm.ErrCount + 1);
            this.MainTable.SetFldValue("ErrDesc", waitSendSm.ErrDesc);
            string updFlds = "SendTime,ErrCount,ErrDesc";
            // The update is restricted to the three columns in updFlds, with SmId as the key.
            bool flag = this.MainTable.Update2DB(-1, "SmId", updFlds);
            if (!flag)
            {
                this.SetErr(this.MainTable.ErrInfo);
                return false;
            }
            return this.CommitTrans(ref bTrans);
        }
        catch (Exception ex)
        {
            SetErr("Error in ESSmsQ.Update:" + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            // Runs on every exit path, including the early return false and the catch. It passes
            // bTrans so that whatever BeginTrans opened is ended.
            EndTrans(bTrans);
        }
    }

    /// <summary>
    /// Queues one outgoing message per number in waitSend.MobilePhone, which holds numbers
    /// separated by spaces. For example, "A B" gives two rows with the same text, inserted in one
    /// transaction. Consecutive spaces produce an empty element, and so a row with an empty number.
    /// </summary>
    public bool Push(CESType_SmSend waitSend)
    {
        bool bTrans = false;
        try
        {
            ClearErr();
            ClearValuesAndFilter();
            BeginTrans(ref bTrans);
            string[] mobilePhones = waitSend.MobilePhone.Split(' ');
            for (int i = 0; i < mobilePhones.Length; i++)
            {
                // The caller's object is changed in place: after the loop its MobilePhone holds
                // the last number only.
                waitSend.MobilePhone = mobilePhones[i];
                this._SetBO_WaitSend(waitSend, i);
            }
            // Add2DB inserts every row filled by the loop (rows 0 to n-1) together.
            bool flag = this.MainTable.Add2DB();
            if (!flag)
            {
                this.ThrowError(this.MainTable.ErrInfo);
            }
            if (!this.CommitTrans(ref bTrans))
            {
                this.ThrowError(this.ErrInfo);
            }
            // The log entry is written only after a successful commit. Its result does not change
            // the value returned.
            ESLogItem log = new ESLogItem(ResourceExternal.Name(55300), ResourceExternal.ErrMsg(55301, waitSend.SmText), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "");
            this.sysLog.Add(log);
            return true;
        }
        catch (Exception ex)
        {
            SetErr("Error in ESSmsQ.Push:" + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            EndTrans(bTrans);
        }

    }
    /// <summary>
    /// Inserts one received message into ES_SmQRecv inside a transaction, then adds a log entry.
    /// The column list leaves out SmId.
    /// </summary>
    public bool Push(CESType_SmRecv recvSm)
    {
        bool bTrans = false;
        try
        {
            ClearErr();
            ClearValuesAndFilter();
            BeginTrans(ref bTrans);
            BOTable smQRecvssend = this.SubTable("ES_SmQRecv");
            this._SetBO_SmRecv(recvSm, 0);
            bool flag = smQRecvssend.Add2DB(-1, "MobilePhone,SmText,Pdu,RecvTime,CmdId,AppId,State,GetTime");
            if (!flag)
            {
                this.ThrowError(smQRecvssend.ErrInfo);
            }
            if (!this.CommitTrans(ref bTrans))
            {
                this.ThrowError(this.ErrInfo);
            }
            ESLogItem log = new ESLogItem(ResourceExternal.Name(55200), ResourceExternal.Name(55201), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "");
            this.sysLog.Add(log);
            return true;
        }
        catch (Exception ex)
        {
            SetErr("Error in ESSmsQ.Push:" + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            EndTrans(bTrans);
        }
    }

    /// <summary>
    /// Loads one pending message by SmId. If the lookup fails, it returns null and records the
    /// error.
    /// </summary>
    public CESType_SmSend GetOneWaitSm(int smId)
    {
        try
        {
            ClearErr();
            this.ClearValuesAndFilter();
            this.MainTable.SetFilter("SmId", smId);
            bool flag = this.MainTable.GetOne();
            if (!flag)
            {
                this.ThrowError(this.MainTable.ErrInfo);
            }
            CESType_SmSend cesType_ = this._GetBO_WaitSend();
            return cesType_;
        }
        catch (Exception ex)
        {
            SetErr("Error in ESSmsQ.GetOneWaitSm:" + ex.Message, CESEnum_ErrType.Customed, "");
            return null;
        }
    }


    /// <summary>
    /// Loads one received message by SmId. If the lookup fails, it returns null and records the
    /// error.
    /// </summary>
    public CESType_SmRecv GetOneRecvSm(int smId)
    {
        try
        {
            ClearErr();
            this.ClearValuesAndFilter();
            this.SubTable("ES_SmQRecv").SetFilter("SmId", smId);
            if (!this.SubTable("ES_SmQRecv").GetOne())
            {
                this.ThrowError(this.SubTable("ES_SmQRecv").ErrInfo);
            }
            CESType_SmRecv cesType_ = this._GetBO_SmRecv();
            return cesType_;
        }
        catch (Exception ex)
        {
            SetErr("Error in ESSmsQ.GetOneRecvSm:" + ex.Message, CESEnum_ErrType.Customed, "");
            return null;
        }
    }

    /// <summary>
    /// Moves a sent message out of the pending queue. A copy goes to ES_SmQSend_bak, then the
    /// pending row is deleted, both in one transaction. The state of the copy records the outcome.
    /// </summary>
    public bool Remove(CESType_SmSend sendSm, bool isError = false, string errDesc = "")
    {
        bool bTrans = false;
        try
        {
            ClearErr();
            ClearValuesAndFilter();
            BeginTrans(ref bTrans);
            // A failure is archived with ErrCount 5, the given description and State smwait. That
            // stored value is what later queries read as smFail.
            if (isError)
            {
                sendSm.ErrCount = 5;
                sendSm.ErrDesc = errDesc;
                sendSm.State = CESEnum_SmState.smwait;
            }
            else
            {
                sendSm.State = CESEnum_SmState.smSucc;
            }

            // The archive insert comes before the delete, so a failed insert throws while the
            // pending row still exists.
            BOTable smQSend_bak = this.SubTable("ES_SmQSend_bak");
            this._SetBO_SmQSend_Bak(sendSm, 0);
            bool flag = smQSend_bak.Add2DB(-1, "");
            if (!flag)
            {
                this.ThrowError(smQSend_bak.ErrInfo);
            }
            this.MainTable.SetFilter("SmId", sendSm.SmId);
            flag = this.MainTable.Delete();
            if (!flag)
            {
                this.ThrowError(this.MainTable.ErrInfo);
            }
            // Unlike Push, the log entry is added before the commit, still inside the transaction.
            ESLogItem log = new ESLogItem(ResourceExternal.Name(55302), ResourceExternal.ErrMsg(55303, sendSm.SmId.ToString()), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "");
            this.sysLog.Add(log);
            return this.CommitTrans(ref bTrans);
        }
        catch (Exception ex)
        {
            SetErr("Error in ESSmsQ.Remove:" + ex.Message, CESEnum_ErrType.Customed, "");
        }
        finally
        {
            EndTrans(bTrans);
        }
        // Reached only after an exception has been recorded in the catch block.
        return false;
    }

    /// <summary>
    /// Moves a received message to ES_SmQRecv_bak and deletes it from ES_SmQRecv in one
    /// transaction, then adds a log entry.
    /// </summary>
    public bool Remove(CESType_SmRecv recvSm)
    {
        bool bTrans = false;
        try
        {
            ClearErr();
            ClearValuesAndFilter();
            BeginTrans(ref bTrans);
            BOTable smQRecv_bak = this.SubTable("ES_SmQRecv_bak");
            this._SetBO_SmQRecv_Bak(recvSm, 0);
            bool flag = smQRecv_bak.Add2DB(-1, "");
            if (!flag)
            {
                this.ThrowError(smQRecv_bak.ErrInfo);
            }
            BOTable smQRecvssend = this.SubTable("ES_SmQRecv");
            smQRecvssend.SetFilter("SmId", recvSm.SmId);
            flag = smQRecvssend.Delete();
            if (!flag)
            {
                this.ThrowError(smQRecvssend.ErrInfo);
            }
            ESLogItem log = new ESLogItem(ResourceExternal.Name(55202), ResourceExternal.ErrMsg(55203, recvSm.SmId.ToString()), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "");
            this.sysLog.Add(log);
            return this.CommitTrans(ref bTrans);
        }
        catch (Exception ex)
        {
            SetErr("Error in ESSmsQ.Remove:" + ex.Message, CESEnum_ErrType.Customed, "");
        }
        finally
        {
            EndTrans(bTrans);
        }
        return false;
    }

    /// <summary>
    /// Deletes rows from one queue, chosen by filter.State, inside one transaction. A state not
    /// listed in the switch deletes nothing, and the method returns the commit result.
    /// </summary>
    public bool Delete(cCESType_FilterSmQ filter)
    {
        bool bTrans = false;
        try
        {
            ClearErr();
            ClearValuesAndFilter();
            BeginTrans(ref bTrans);
            switch (filter.State)
            {
                case CESEnum_SmState.smwait:
                    DeleteWaitSend(filter);
                    break;
                case CESEnum_SmState.smSucc:
                case CESEnum_SmState.smFail:
                    DeleteSendBak(filter);
                    break;
                case CESEnum_SmState.smRecv:
                    DeleteRecv(filter);
                    break;
            }

            return this.CommitTrans(ref bTrans);
        }
        catch (Exception ex)
        {
            SetErr("Error in ESSmsQ.Delete:" + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            EndTrans(bTrans);
        }
    }

    /// <summary>
    /// Deletes received messages. A non-empty Ids list removes exactly those SmIds and ignores
    /// every other filter field. Otherwise the AppId, number, date-range and text filters are
    /// combined. DateTime.MinValue means a date is not set.
    /// </summary>
    private bool DeleteRecv(cCESType_FilterSmQ filter)
    {
        bool flag = false;
        BOTable smQRecvTable = this.SubTable("ES_SmQRecv");
        if (!string.IsNullOrEmpty(filter.Ids))
        {
            smQRecvTable.SetFilterIn("SmId", filter.Ids);
            flag = smQRecvTable.Delete();
            if (!flag)
            {
                this.ThrowError(smQRecvTable.ErrInfo);
            }
            return true;
        }
        if (filter.AppId != 0)
        {
            smQRecvTable.SetFilter("AppId", filter.AppId);
        }
        if (!string.IsNullOrEmpty(filter.ReceiverNumber))
        {
            smQRecvTable.SetFilter("MobilePhone", filter.ReceiverNumber);
        }
        // Both dates set means whole days are covered. A start of day D at 15:00 and an end of day
        // E become the range D 00:00:00 to E 23:59:59.
        if (filter.StartTime != DateTime.MinValue && filter.EndTime != DateTime.MinValue)
        {
            smQRecvTable.SetFilter("GetTime", filter.StartTime.Date, "between", filter.EndTime.Date.AddDays(1).AddSeconds(-1));
        }
        else if (filter.StartTime != DateTime.MinValue && filter.EndTime == DateTime.MinValue)
        {
            smQRecvTable.SetFilter("GetTime", filter.StartTime.Date, ">=");
        }
        else if (filter.StartTime == DateTime.MinValue && filter.EndTime != DateTime.MinValue)
        {
            // With only an end date, the filter is strictly before midnight of the following day,
            // so EndTime's whole day is included.
            smQRecvTable.SetFilter("GetTime", filter.EndTime.Date.AddDays(1), "<");
        }
        if (!string.IsNullOrEmpty(filter.Content))
        {
            smQRecvTable.SetFilter("SmText", filter.Content, "like");
        }
        // If no field narrowed the filter, this delete runs with no conditions on ES_SmQRecv.
        if (!smQRecvTable.Delete())
        {
            this.ThrowError(smQRecvTable.ErrInfo);
        }
        return true;
    }

    /// <summary>
    /// Deletes pending messages with the same rules as DeleteRecv, but dates are compared with
    /// CreTime.
    /// </summary>
    private bool DeleteWaitSend(cCESType_FilterSmQ filter)
    {
        bool flag = false;
        if (!string.IsNullOrEmpty(filter.Ids))
        {
            this.MainTable.SetFilterIn("SmId", filter.Ids);
            flag = this.MainTable.Delete();
            if (!flag)
            {
                this.ThrowError(this.MainTable.ErrInfo);
            }
            return true;
        }
        if (filter.AppId != 0)
        {
            this.MainTable.SetFilter("AppId", filter.AppId);
        }
        if (!string.IsNullOrEmpty(filter.ReceiverNumber))
        {
            this.MainTable.SetFilter("MobilePhone", filter.ReceiverNumber);
        }
        if (filter.StartTime != DateTime.MinValue && filter.EndTime != DateTime.MinValue)
        {
            this.MainTable.SetFilter("CreTime", filter.StartTime.Date, "between", filter.EndTime.Date.AddDays(1).AddSeconds(-1));
        }
        else if (filter.StartTime != DateTime.MinValue && filter.EndTime == DateTime.MinValue)
        {
            this.MainTable.SetFilter("CreTime", filter.StartTime.Date, ">=");
        }
        else if (filter.StartTime == DateTime.MinValue && filter.EndTime != DateTime.MinValue)
        {
            this.MainTable.SetFilter("CreTime", filter.EndTime.Date.AddDays(1), "<");
        }
        if (!string.IsNullOrEmpty(filter.Content))
        {
            this.MainTable.SetFilter("SmText", filter.Content, "like");
        }
        // If no field narrowed the filter, this delete runs with no conditions on the pending
        // table.
        flag = this.MainTable.Delete();
        if (!flag)
        {
            this.ThrowError(this.MainTable.ErrInfo);
        }
        return true;
    }

    /// <summary>
    /// Deletes archived sends. Dates are compared with SendTime, which for archived rows is the
    /// time the row was archived.
    /// </summary>
    private bool DeleteSendBak(cCESType_FilterSmQ filter)
    {
        bool flag = false;
        BOTable smQSendTable = this.SubTable("ES_SmQSend_bak");
        // The State filter is set before the Ids branch, so an id list only removes rows of that
        // state. Failures are archived as smwait (see Remove), so smFail is translated.
        smQSendTable.SetFilter("State", filter.State == CESEnum_SmState.smFail ? (int)CESEnum_SmState.smwait : (int)filter.State);
        if (!string.IsNullOrEmpty(filter.Ids))
        {
            smQSendTable.SetFilterIn("SmId", filter.Ids);
            flag = smQSendTable.Delete();
            if (!flag)
            {
                this.ThrowError(smQSendTable.ErrInfo);
            }
            return true;
        }
        if (filter.AppId != 0)
        {
            smQSendTable.SetFilter("AppId", filter.AppId);
        }
        if (!string.IsNullOrEmpty(filter.ReceiverNumber))
        {
            smQSendTable.SetFilter("MobilePhone", filter.ReceiverNumber);
        }
        if (filter.StartTime != DateTime.MinValue && filter.EndTime != DateTime.MinValue)
        {
            // Both dates set means the range runs from the start of StartTime's day to 23:59:59 of
            // EndTime's day.
            smQSendTable.SetFilter("SendTime", filter.StartTime.Date, "between", filter.EndTime.Date.AddDays(1).AddSeconds(-1));
        }
        else if (filter.StartTime != DateTime.MinValue && filter.EndTime == DateTime.MinValue)
        {
            smQSendTable.SetFilter("SendTime", filter.StartTime.Date, ">=");
        }
        else if (filter.StartTime == DateTime.MinValue && filter.EndTime != DateTime.MinValue)
        {
            // With only an end date, rows must be before the start of EndTime's day, so that day
            // itself is not included.
            smQSendTable.SetFilter("SendTime", filter.EndTime.Date, "<");
        }
        if (!string.IsNullOrEmpty(filter.Content))
        {
            smQSendTable.SetFilter("SmText", filter.Content, "like");
        }
        flag = smQSendTable.Delete();
        if (!flag)
        {
            this.ThrowError(smQSendTable.ErrInfo);
        }
        return true;
    }


    /// <summary>
    /// Picks the next pending message to send, with no State filter. The order is highest Pri
    /// first, then the lowest ErrCount, then the oldest CreTime. For example, with rows of Pri 5
    /// and Pri 3, the Pri 5 row is returned. It returns 1 and fills sm if a row was found, 0 if the
    /// table is empty, and -1 on error, leaving sm unchanged for 0 and -1.
    /// </summary>
    public int GetTop(ref CESType_SmSend sm)
    {
        try
        {
            ClearErr();
            ClearValuesAndFilter() ;
            // Loads at most one row, already in the sending order.
            bool flag = this.MainTable.GetList(false, "", "Pri desc,errCount,creTime",false,1,false);
            if (!flag)
            {
                this.ThrowError(this.MainTable.ErrInfo);
            }
            if (this.MainTable.RecordNum == 0)
            {
                return 0;
            }
            sm = this._GetBO_WaitSend();
            return 1;
        }
        catch (Exception ex)
        {
            SetErr("Error in ESSmsQ.GetTop:" + ex.Message, CESEnum_ErrType.Customed, "");
            return -1;
        }
    }

    /// <summary>
    /// Returns the received message with the smallest RecvTime, compared as text. The return codes
    /// 1, 0 and -1 mean the same as in the send overload.
    /// </summary>
    public int GetTop(ref CESType_SmRecv recvSm)
    {
        try
        {
            ClearErr();
            ClearValuesAndFilter();
            BOTable smQRecvTable = this.SubTable("ES_SmQRecv");
            bool flag = smQRecvTable.GetList(false, "", "recvTime asc",false,1,false);
            if (!flag)
            {
                this.ThrowError(smQRecvTable.ErrInfo);
            }
            if (smQRecvTable.RecordNum == 0)
            {
                return 0;
            }
            recvSm = this._GetBO_SmRecv();
            return 1;
        }
        catch (Exception ex)
        {
            SetErr("Error in ESSmsQ.GetTop:" + ex.Message, CESEnum_ErrType.Customed, "");
            return -1;
        }
    }


    /// <summary>
    /// Matches unparsed received messages (State none) to commands and saves the CmdId, AppId and
    /// State of every row in one transaction. It returns true at once when nothing is waiting.
    /// </summary>
    public bool Parse()
    {
        bool bTrans = false;
        try
        {
            ClearErr();
            ClearValuesAndFilter();
            BeginTrans(ref bTrans);
            BOTable smQRecv = this.SubTable("ES_SmQRecv");
            smQRecv.SetFilter("State", (int)CESEnum_SmState.none);
            bool flag = smQRecv.GetList();
            if (!flag)
            {
                this.ThrowError(smQRecv.ErrInfo);
            }

            if (smQRecv.RecordNum == 0)
                return true;

            // Maps command name to {CmdId, AppId}. If a name appears twice, the first row loaded
            // wins, because later rows are skipped by the ContainsKey check.
            Dictionary<string, int[]> cmdDic = new Dictionary<string, int[]>();
            BOTable smCmd = this.SubTable("ES_SmCmd");
            flag = smCmd.GetList();
            if (!flag)
            {
                this.ThrowError(smCmd.ErrInfo);
            }
            for (int i = 0; i < smCmd.RecordNum; i++)
            {
                int[] cmdId_AppId = new int[2] { smCmd.GetFldValue<int>("CmdId", i), smCmd.GetFldValue<int>("AppId", i) };
                if (!cmdDic.ContainsKey(smCmd.GetFldValue<string>("cmdName", i)))
                {
                    cmdDic.Add(smCmd.GetFldValue<string>("cmdName", i), cmdId_AppId);
                }
            }
            string smIds = "";
            string smText = "";
            for (int i = 0; i < smQRecv.RecordNum; i++)
            {
                smText = smQRecv.GetFldValue<string>("SmText", i);
                // Collects every processed SmId in smIds through Pubfunc.f_appItemToList. The log
                // message written after the commit uses this list.
                Pubfunc.f_appItemToList(smQRecv.GetFldValue<int>("SmId", i).ToString(), ref smIds);
                string[] item;
                int cmdId = 0, appId = 0;
                if (!string.IsNullOrEmpty(smText))
                {
                    // The command is the text before the first '#'. For example, "ABC#x" looks up
                    // "ABC", and "hello" looks up "hello". Empty texts skip the lookup and stay at
                    // 0.
                    item = smText.Split('#');
                    if (cmdDic.ContainsKey(item[0]))
                    {
                        cmdId = cmdDic[item[0]][0];
                        appId = cmdDic[item[0]][1];
                    }
                }
                smQRecv.SetFldValue("CmdId", cmdId, i);
                smQRecv.SetFldValue("AppId", appId, i);
                // A message that matched a command gets State 1 with its CmdId and AppId. One that
                // matched nothing gets 0, 0 and State -1, the code the CASE expression in Init_
                // labels separately.
                smQRecv.SetFldValue("State", cmdId == 0 ? -1 : 1, i);
            }
            {
                string updList = "CmdId,AppId,State";
                {
                    // Saves only CmdId, AppId and State, keyed by SmId, for the rows loaded above.
                    flag = smQRecv.Update2DB(-1, "SmId", updList);
                    if (!flag)
                    {
                        this.ThrowError(smQRecv.ErrInfo);
                    }
                    // A failed commit returns false directly, without writing a log entry.
                    if (!this.CommitTrans(ref bTrans))
                    {
                        return false;
                    }
                    {
                        string desKey = ResourceExternal.Name(55204);
                        int resKey = 55205;
                        ESLogItem log = new ESLogItem(desKey, ResourceExternal.ErrMsg(resKey, smIds), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "");
                        this.sysLog.Add(log);
                        return true;
                    }
                }
            }
        }
        catch (Exception ex)
        {
            SetErr("Error in ESSmsQ.Parse:" + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            EndTrans(bTrans);
        }
    }

    /// <summary>
    /// Moves archived sends, given as a list of SmIds, back into the pending queue in one
    /// transaction. Their data is read first, then the archive rows are deleted, then the rows are
    /// inserted again as pending.
    /// </summary>
    public bool SendAgain(string ids)
    {
        bool bTrans = false;
        try
        {
            ClearErr();
            ClearValuesAndFilter();
            BeginTrans(ref bTrans);
            BOTable smQSend_bak = this.SubTable("ES_SmQSend_bak");
            smQSend_bak.SetFilterIn("SmId", ids);
            bool flag = smQSend_bak.GetList();
            if (!flag)
            {
                this.ThrowError(smQSend_bak.ErrInfo);
            }
            CESType_Sms smWaitList = new CESType_Sms();
            for (int i = 0; i < smQSend_bak.RecordNum; i++)
            {
                // Each message is reset for a new attempt: State smwait, ErrCount 0 and an empty
                // ErrDesc. CreTime, Pri, text and number are kept from the archive.
                CESType_SmSend smWait = this._GetBO_SendBak(i);
                smWait.State = CESEnum_SmState.smwait;
                smWait.ErrCount = 0;
                smWait.ErrDesc = "";
                smWaitList.Add(smWait);
            }
            // The delete uses the same SmId filter as the load, so it removes exactly the rows
            // copied into smWaitList.
            flag = smQSend_bak.Delete();
            if (!flag)
            {
                this.ThrowError(smQSend_bak.ErrInfo);
            }
            for (int i = 0; i < smWaitList.Count; i++)
            {
                // Row i of the main table receives message i. Add2DB then inserts all of them
                // together.
                this._SetBO_WaitSend((CESType_SmSend)smWaitList[i], i);
            }
            flag = this.MainTable.Add2DB();
            if (!flag)
            {
                this.ThrowError(this.MainTable.ErrInfo);
            }
            return this.CommitTrans(ref bTrans); ;
        }
        catch (Exception ex)
        {
            SetErr("Error in ESSmsQ.SendAgain:" + ex.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
        finally
        {
            EndTrans(bTrans);
        }
    }
}
