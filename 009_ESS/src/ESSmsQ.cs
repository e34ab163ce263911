using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Xml;
using CLDBCommon;
using System.Runtime.CompilerServices;

public class ESSmsQ : BOSet
{
    /// <summary>
    /// Shared XML document that m_formatTxt_grid appends its Msg root to; it is created once in the
    /// constructor and kept for the life of the instance.
    /// </summary>
    XmlDocument m_oXmlDoc;
    /// <summary>
    /// Log repository to which Push, Remove and Parse add user-operation entries; Connect hands it
    /// the same connection state as this set.
    /// </summary>
    ESSysLogRepo m_oSysLogRepo;

    [MethodImpl(MethodImplOptions.NoInlining)]
    public ESSmsQ()
    {
        m_oXmlDoc = new XmlDocument();
        m_oSysLogRepo = new ESSysLogRepo();
        // Init_ runs after both fields exist and declares the main table and every sub-table that
        // the later methods fetch by name through MainTable and SubTable.
        Init_();
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
	public void Connect(CESTypeConnState st, string otherDB = "", string localDbKey = "")
    {
        // The otherDB and localDbKey arguments are not used here: the set is connected with the
        // SmSvrDB singleton key and an empty third argument whatever the caller passes.
        base.Connect(st, OK_SingletonKey.SmSvrDB, "");
        // The log repository is connected with the same state, so the log entries written by this
        // class go through the same connection setup.
        m_oSysLogRepo.Connect(st);
    }

	[MethodImpl(MethodImplOptions.NoInlining)]
	protected override void Init_()
	{
		// Main table of messages waiting to be sent, keyed by SmId; Push and SendAgain add rows
		// here, UpdateSendSm rewrites the retry fields, and Remove deletes a row once it has been
		// archived.
		SetMainTable("Sm" + ESConsts_TableNames.CommonName + "Q", "", "", "", "", "SmId");
		AddFldInMain("SmId", ESDataTypes.DT_Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, true);
		AddFldInMain("SmType", ESDataTypes.DT_Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none);
		AddFldInMain("CreTime", ESDataTypes.DT_DateTime, GetDisplayName(Enum_DispName.ES_v_SmQ_CreTime));
		AddFldInMain("MobilePhone", ESDataTypes.DT_String, GetDisplayName(Enum_DispName.ES_v_SmQ_MobilePhone), "", 500);
		AddFldInMain("SmText", ESDataTypes.DT_String, GetDisplayName(Enum_DispName.ES_SmQRecv_SmText), "", 500);
		AddFldInMain("AppId", ESDataTypes.DT_Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
		AddFldInMain("RelaId", ESDataTypes.DT_String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20);
		AddFldInMain("UserId", ESDataTypes.DT_Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
		AddFldInMain("UserName", ESDataTypes.DT_String, GetDisplayName(Enum_DispName.ES_v_SmQ_UserName), "", 50);
		AddFldInMain("Pri", ESDataTypes.DT_Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
		AddFldInMain("State", ESDataTypes.DT_Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
		AddFldInMain("SendTime", ESDataTypes.DT_DateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
		AddFldInMain("ErrCount", ESDataTypes.DT_Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
		AddFldInMain("ErrDesc", ESDataTypes.DT_String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500); 

		// Send archive: Remove copies finished messages here. The code-side field SmId is paired
		// with the SendId column, which is why column lists below select SendId while the mapping
		// helpers read SmId. Failed sends are stored here with State smwait, not smFail.
		AddSubTable("Sm" + ESConsts_TableNames.CommonName + "Q" + ESConsts_TableNames.SendBak, "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "SendId", "");
		AddFldInSub("SmId", "SendId", ESDataTypes.DT_Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", true);
		AddFldInSub("SmType", "SmType", ESDataTypes.DT_Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
		AddFldInSub("CreTime", "CreTime", ESDataTypes.DT_DateTime, GetDisplayName(Enum_DispName.ES_v_SmQ_CreTime), "", 0, false, CESEnum_SysId.none, false, "", true);
		AddFldInSub("MobilePhone", "MobilePhone", ESDataTypes.DT_String, GetDisplayName(Enum_DispName.ES_v_SmQ_MobilePhone), "", 500, false, CESEnum_SysId.none, false, "", true);
		AddFldInSub("SmText", "SmText", ESDataTypes.DT_String, GetDisplayName(Enum_DispName.ES_SmQRecv_SmText), "", 500, false, CESEnum_SysId.none, false, "", true);
		AddFldInSub("AppId", "AppId", ESDataTypes.DT_Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
		AddFldInSub("RelaId", "RelaId", ESDataTypes.DT_String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, false, CESEnum_SysId.none, false, "", true);
		AddFldInSub("UserId", "UserId", ESDataTypes.DT_Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
		AddFldInSub("UserName", "UserName", ESDataTypes.DT_String, GetDisplayName(Enum_DispName.ES_v_SmQ_UserName), "", 50, false, CESEnum_SysId.none, false, "", true);
		AddFldInSub("Pri", "Pri", ESDataTypes.DT_Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
		AddFldInSub("State", "State", ESDataTypes.DT_Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
		AddFldInSub("SendTime", "SendTime", ESDataTypes.DT_DateTime, GetDisplayName(Enum_DispName.ES_MailQ_sendTime), "", 0, false, CESEnum_SysId.none, false, "", true);
		AddFldInSub("ErrCount", "ErrCount", ESDataTypes.DT_Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("ErrDesc", "ErrDesc", ESDataTypes.DT_String, GetDisplayName(Enum_DispName.ES_MailQ_sendResult), "", 500, false, CESEnum_SysId.none, false, "", true);

		// Receive queue: Push(CESType_SmRecv) inserts here, Parse resolves the sender, and GetTop,
		// GetOneRecvSm and Remove read from it or delete from it. As in the send archive, the
		// code-side SmId is paired with the RecvId column.
		AddSubTable("Sm" + ESConsts_TableNames.CommonName + "Q" + ESConsts_TableNames.ReceiveBak, "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "RecvId", "");
		AddFldInSub("SmId", "RecvId", ESDataTypes.DT_Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, true, "", true);
		AddFldInSub("MobilePhone", "MobilePhone", ESDataTypes.DT_String, GetDisplayName(Enum_DispName.ES_SmQRecv_MobilePhone), "", 50, false, CESEnum_SysId.none, false, "", true);
		AddFldInSub("SmText", "SmText", ESDataTypes.DT_String, GetDisplayName(Enum_DispName.ES_SmQRecv_SmText), "", 500, false, CESEnum_SysId.none, false, "", true);
		AddFldInSub("Pdu", "Pdu", ESDataTypes.DT_String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 800, false, CESEnum_SysId.none, false, "", true);
        AddFldInSub("RecvTime", "RecvTime", ESDataTypes.DT_String, GetDisplayName(Enum_DispName.ES_SmQRecv_RecvTime), "", 50, false, CESEnum_SysId.none, false, "", true);
		AddFldInSub("CmdId", "CmdId", ESDataTypes.DT_Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
		AddFldInSub("AppId", "AppId", ESDataTypes.DT_Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
		AddFldInSub("State", "State", ESDataTypes.DT_Int, GetDisplayName(Enum_DispName.ES_SmQRecv_State), "", 0, false, CESEnum_SysId.none, false, "", true);
		AddFldInSub("GetTime", "GetTime", ESDataTypes.DT_DateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);

		// Receive archive written by _SetBO_SmQRecv_Bak when Remove(CESType_SmRecv) takes a
		// message off the receive queue; it declares the same fields as the receive queue.
		AddSubTable("Sm" + ESConsts_TableNames.CommonName + "RecvQ", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "RecvId", "");
		AddFldInSub("SmId", "RecvId", ESDataTypes.DT_Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", true);
		AddFldInSub("MobilePhone", "MobilePhone", ESDataTypes.DT_String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", true);
		AddFldInSub("SmText", "SmText", ESDataTypes.DT_String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500, false, CESEnum_SysId.none, false, "", true);
		AddFldInSub("Pdu", "Pdu", ESDataTypes.DT_String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 800, false, CESEnum_SysId.none, false, "", true);
		AddFldInSub("RecvTime", "RecvTime", ESDataTypes.DT_String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", true);
		AddFldInSub("CmdId", "CmdId", ESDataTypes.DT_Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
		AddFldInSub("AppId", "AppId", ESDataTypes.DT_Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
		AddFldInSub("State", "State", ESDataTypes.DT_Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);
		AddFldInSub("GetTime", "GetTime", ESDataTypes.DT_DateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true);

		// View-style column set; its State is declared as a string of length 8, unlike the integer
		// State of the other tables.
		AddSubTable("v_Sm" + ESConsts_TableNames.CommonName + "Q", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "SmId", "");
		AddFldInSub("SmId", "SmId", ESDataTypes.DT_Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", true);
		AddFldInSub("CreTime", "CreTime", ESDataTypes.DT_DateTime, GetDisplayName(Enum_DispName.ES_v_SmQ_CreTime), "", 0, false, CESEnum_SysId.none, false, "", true);
		AddFldInSub("UserName", "UserName", ESDataTypes.DT_String, GetDisplayName(Enum_DispName.ES_v_SmQ_UserName), "", 50, false, CESEnum_SysId.none, false, "", true);
		AddFldInSub("MobilePhone", "MobilePhone", ESDataTypes.DT_String, GetDisplayName(Enum_DispName.ES_v_SmQ_MobilePhone), "", 50, false, CESEnum_SysId.none, false, "", true);
		AddFldInSub("SmText", "SmText", ESDataTypes.DT_String, GetDisplayName(Enum_DispName.ES_SmQRecv_SmText), "", 500, false, CESEnum_SysId.none, false, "", true);
		AddFldInSub("SendTime", "SendTime", ESDataTypes.DT_DateTime, GetDisplayName(Enum_DispName.ES_MailQ_sendTime), "", 0, false, CESEnum_SysId.none, false, "", true);
		AddFldInSub("ErrDesc", "ErrDesc", ESDataTypes.DT_String, GetDisplayName(Enum_DispName.ES_MailQ_sendResult), "", 500, false, CESEnum_SysId.none, false, "", true);
		AddFldInSub("RecvTime", "RecvTime", ESDataTypes.DT_String, GetDisplayName(Enum_DispName.ES_SmQRecv_RecvTime), "", 50, false, CESEnum_SysId.none, false, "", true);
		AddFldInSub("State", "State", ESDataTypes.DT_String, GetDisplayName(Enum_DispName.ES_v_SmQ_State), "", 8, false, CESEnum_SysId.none, false, "", true);
		AddFldInSub("AppId", "AppId", ESDataTypes.DT_Int, "", "", 0, false, CESEnum_SysId.none, false, "", true);

		// Account mapping from MobilePhone to UserId and AppId; Parse loads all of its rows to
		// work out who sent each received message.
		AddSubTable("Sm" + ESConsts_TableNames.CommonName + "Q" + ESConsts_TableNames.RelaUserAccount, "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "Id", "");
		AddFldInSub("Id", "Id", ESDataTypes.DT_Int, "", "", 0, false, CESEnum_SysId.none, false, "", true);
		AddFldInSub("MobilePhone", "MobilePhone", ESDataTypes.DT_String, "", "", 0, false, CESEnum_SysId.none, false, "", true);
		AddFldInSub("UserId", "UserId", ESDataTypes.DT_Int, "", "", 0, false, CESEnum_SysId.none, false, "", true);
		AddFldInSub("AppId", "AppId", ESDataTypes.DT_Int, "", "", 0, false, CESEnum_SysId.none, false, "", true);
		AddFldInSub("UserName", "UserName", ESDataTypes.DT_String, "", "", 0, false, CESEnum_SysId.none, false, "", true);
	}
    
    #region 设置与获取实体信息   

    /// <summary>
    /// The base hooks stay empty; rows and message objects are converted by the typed _GetBO_ and
    /// _SetBO_ helpers below, each of which takes a row index.
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    protected override void GetBO_()
    {
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    protected override void SetBO_()
    {
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    protected CESType_SmSend _GetBO_WaitSend(int index = 0)
    {
        // Converts one loaded main-table row, by index, into a send object; the row must already
        // be loaded by GetList or GetOne.
        CESType_SmSend waitSm = new CESType_SmSend();

        waitSm.SmId = MainTable.GetFldValue<int>("SmId", index);
        // SmId_0 keeps the id as loaded and ExistsInDB marks the object as an existing row;
        // UpdateSendSm and _SetBO_SmQSend_Bak later pass SmId together with SmId_0 when writing
        // the key field.
        waitSm.SmId_0 = waitSm.SmId;
        waitSm.ExistsInDB = true;

        // SmType and State are stored as integers and are cast straight back to their enums, with
        // no range check.
        waitSm.SmType = (CESEnum_SmType)MainTable.GetFldValue<int>("SmType", index);

        waitSm.CreTime = MainTable.GetFldValue<DateTime>("CreTime", index);
        waitSm.MobilePhone = MainTable.GetFldValue<string>("MobilePhone", index);
        waitSm.SmText = MainTable.GetFldValue<string>("SmText", index);

        waitSm.AppId = MainTable.GetFldValue<int>("AppId", index);
        waitSm.RelaId = MainTable.GetFldValue<string>("RelaId", index);

        waitSm.UserId = MainTable.GetFldValue<int>("UserId", index);
        waitSm.UserName = MainTable.GetFldValue<string>("UserName", index);

        waitSm.Pri = MainTable.GetFldValue<int>("Pri", index);
        waitSm.State = (CESEnum_SmState)MainTable.GetFldValue<int>("State", index);
        waitSm.SendTime = MainTable.GetFldValue<DateTime>("SendTime", index);
        waitSm.ErrCount = MainTable.GetFldValue<int>("ErrCount", index);
        waitSm.ErrDesc = MainTable.GetFldValue<string>("ErrDesc", index);

        return waitSm;
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    protected CESType_SmSend _GetBO_SendBak(int index = 0)
    {
        // Reads a send-archive row; unlike _GetBO_WaitSend it sets neither SmId_0 nor ExistsInDB,
        // and SendAgain writes these objects back through _SetBO_WaitSend, which does not set
        // SmId.
        BOTable oSubTable = SubTable("Sm" + ESConsts_TableNames.CommonName + "Q" + ESConsts_TableNames.SendBak);

        CESType_SmSend outSm = new CESType_SmSend();

        outSm.SmId = oSubTable.GetFldValue<int>("SmId", index);

        outSm.SmType = (CESEnum_SmType)oSubTable.GetFldValue<int>("SmType", index);

        outSm.CreTime = oSubTable.GetFldValue<DateTime>("CreTime", index);
        outSm.MobilePhone = oSubTable.GetFldValue<string>("MobilePhone", index);
        outSm.SmText = oSubTable.GetFldValue<string>("SmText", index);

        outSm.AppId = oSubTable.GetFldValue<int>("AppId", index);
        outSm.RelaId = oSubTable.GetFldValue<string>("RelaId", index);

        outSm.UserId = oSubTable.GetFldValue<int>("UserId", index);
        outSm.UserName = oSubTable.GetFldValue<string>("UserName", index);

        outSm.Pri = oSubTable.GetFldValue<int>("Pri", index);
        // Only smSucc is kept as is; any other stored value reads back as smFail. Remove archives
        // failures with State smwait, so those rows are reported as smFail here.
        outSm.State = oSubTable.GetFldValue<int>("State", index) == (int)CESEnum_SmState.smSucc ? CESEnum_SmState.smSucc : CESEnum_SmState.smFail;
        outSm.SendTime = oSubTable.GetFldValue<DateTime>("SendTime", index);
        outSm.ErrCount = oSubTable.GetFldValue<int>("ErrCount", index);
        outSm.ErrDesc = oSubTable.GetFldValue<string>("ErrDesc", index);

        return outSm;
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    protected CESType_SmRecv _GetBO_SmRecv(int index = 0)
    {
        CESType_SmRecv recvSm = new CESType_SmRecv();
        // Reads a receive-queue row, so it serves GetOneRecvSm, GetTop and the list built by
        // get_RecvSm from the same sub-table.
        BOTable oSubTable = SubTable("Sm" + ESConsts_TableNames.CommonName + "Q" + ESConsts_TableNames.ReceiveBak);

        recvSm.SmId = oSubTable.GetFldValue<int>("SmId", index);

        recvSm.MobilePhone = oSubTable.GetFldValue<string>("MobilePhone", index);
        recvSm.SmText = oSubTable.GetFldValue<string>("SmText", index);

        recvSm.Pdu = oSubTable.GetFldValue<string>("Pdu", index);

        recvSm.RecvTime = oSubTable.GetFldValue<string>("RecvTime", index);
        recvSm.CmdId = oSubTable.GetFldValue<int>("CmdId", index);

        recvSm.AppId = oSubTable.GetFldValue<int>("AppId", index);
        // State is cast without mapping: rows Parse has not yet handled read as none, handled ones
        // as smRecv or smWrongRecver.
        recvSm.State = (CESEnum_SmState)oSubTable.GetFldValue<int>("State", index);
        recvSm.GetTime = oSubTable.GetFldValue<DateTime>("GetTime", index);

        return recvSm;
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    protected void _SetBO_WaitSend(CESType_SmSend waitSm, int index = 0)
    {
        // Every field except SmId is written, so Push and SendAgain add rows through this helper
        // without taking the key from the object.
        MainTable.SetFldValue("SmType", (int)waitSm.SmType, index);
        MainTable.SetFldValue("CreTime", waitSm.CreTime, index);
        MainTable.SetFldValue("MobilePhone", waitSm.MobilePhone, index);
        MainTable.SetFldValue("SmText", waitSm.SmText, index);
        MainTable.SetFldValue("AppId", waitSm.AppId, index);
        MainTable.SetFldValue("RelaId", waitSm.RelaId, index);
        MainTable.SetFldValue("UserId", waitSm.UserId, index);
        MainTable.SetFldValue("UserName", waitSm.UserName, index);
        MainTable.SetFldValue("Pri", waitSm.Pri, index);
        MainTable.SetFldValue("State", (int)waitSm.State, index);
        MainTable.SetFldValue("SendTime", waitSm.SendTime, index);
        MainTable.SetFldValue("ErrCount", waitSm.ErrCount, index);
        MainTable.SetFldValue("ErrDesc", waitSm.ErrDesc, index);
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    protected void _SetBO_SmQSend_Bak(CESType_SmSend waitSm, int index = 0)
    {
        BOTable oSubTable = SubTable("Sm" + ESConsts_TableNames.CommonName + "Q" + ESConsts_TableNames.SendBak);

        // The key field is set from SmId together with SmId_0, the value _GetBO_WaitSend copies
        // from SmId on load.
        oSubTable.SetFldValue("SmId", waitSm.SmId, waitSm.SmId_0, index);
        oSubTable.SetFldValue("SmType", (int)waitSm.SmType, index);

        oSubTable.SetFldValue("CreTime", waitSm.CreTime, index);
        oSubTable.SetFldValue("MobilePhone", waitSm.MobilePhone, index);
        oSubTable.SetFldValue("SmText", waitSm.SmText, index);

        oSubTable.SetFldValue("AppId", waitSm.AppId, index);
        oSubTable.SetFldValue("RelaId", waitSm.RelaId, index);

        oSubTable.SetFldValue("UserId", waitSm.UserId, index);
        oSubTable.SetFldValue("UserName", waitSm.UserName, index);

        oSubTable.SetFldValue("Pri", waitSm.Pri, index);
        oSubTable.SetFldValue("State", (int)waitSm.State, index);
        // SendTime is stamped with the current time instead of taken from waitSm, so the archive
        // records when Remove moved the message there.
        oSubTable.SetFldValueCurrentTime("SendTime", index);
        oSubTable.SetFldValue("ErrCount", waitSm.ErrCount, index);
        oSubTable.SetFldValue("ErrDesc", waitSm.ErrDesc, index);
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    protected void _SetBO_SmQRecv_Bak(CESType_SmRecv recvSm, int index = 0)
    {
        // Targets the RecvQ table, the receive archive, not the receive queue;
        // Remove(CESType_SmRecv) adds this row before deleting the queue rows.
        BOTable oSubTable = SubTable("Sm" + ESConsts_TableNames.CommonName + "RecvQ");

        // Unlike _SetBO_SmRecv, the key is written here, from SmId with SmId_0, so the archived
        // row carries an id taken from the received message.
        oSubTable.SetFldValue("SmId", recvSm.SmId, recvSm.SmId_0, index);

        oSubTable.SetFldValue("MobilePhone", recvSm.MobilePhone, index);
        oSubTable.SetFldValue("SmText", recvSm.SmText, index);

        oSubTable.SetFldValue("Pdu", recvSm.Pdu, index);

        oSubTable.SetFldValue("RecvTime", recvSm.RecvTime, index);
        oSubTable.SetFldValue("CmdId", recvSm.CmdId, index);

        oSubTable.SetFldValue("AppId", recvSm.AppId, index);
        oSubTable.SetFldValue("State", (int)recvSm.State, index);
        oSubTable.SetFldValue("GetTime", recvSm.GetTime, index);
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    protected void _SetBO_SmRecv(CESType_SmRecv recvSm, int index = 0)
    {
        // Fills a new receive-queue row for Push(CESType_SmRecv); SmId is left unset, as in
        // _SetBO_WaitSend.
        BOTable oSubTable = SubTable("Sm" + ESConsts_TableNames.CommonName + "Q" + ESConsts_TableNames.ReceiveBak);

        oSubTable.SetFldValue("MobilePhone", recvSm.MobilePhone, index);
        oSubTable.SetFldValue("SmText", recvSm.SmText, index);

        oSubTable.SetFldValue("Pdu", recvSm.Pdu, index);

        oSubTable.SetFldValue("RecvTime", recvSm.RecvTime, index);
        oSubTable.SetFldValue("CmdId", recvSm.CmdId, index);

        oSubTable.SetFldValue("AppId", recvSm.AppId, index);
        oSubTable.SetFldValue("State", (int)recvSm.State, index);
        oSubTable.SetFldValue("GetTime", recvSm.GetTime, index);
    }

    #endregion
    [MethodImpl(MethodImplOptions.NoInlining)]
    public CESType_Sms GetAll(CESEnum_SmState state, int appId = 0)
    {
        try
        {
            // Filters and values set by earlier calls on this instance are cleared before the
            // helpers add their own filters.
            ClearValuesAndFilter();
            CESType_Sms wSms = new CESType_Sms();
            // Dispatch by state: smwait reads the waiting table, smSucc and smFail read the send
            // archive, and smRecv reads the receive queue. Any other state, such as none, returns
            // the empty collection created just above.
            if (state == CESEnum_SmState.smwait)
            {
                wSms=GetAllWaitSm(appId);
            }
            else if (state == CESEnum_SmState.smSucc)
            {
                wSms=get_WaitOrSuccSm(appId, state);
            }
            else if (state == CESEnum_SmState.smFail)
            {
                // Remove stores failures with State smwait, so the smFail list queries the archive
                // for smwait; _GetBO_SendBak then reports those rows as smFail.
                wSms=get_WaitOrSuccSm(appId, CESEnum_SmState.smwait);
            }
            else if (state == CESEnum_SmState.smRecv)
            {
                wSms = get_RecvSm(appId);
            }
            return wSms;
        }
        catch (Exception ex)
        {
            // Any exception from the helpers ends here: the text is kept through SetErr and the
            // caller receives null instead of a list.
            SetErr("在获取短信时发生错误，错误描述:" + ex.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }
    // 获取所有短信（用于Grid视图）
    [MethodImpl(MethodImplOptions.NoInlining)]
    public IESRecordset GetAllForExport(CESEnum_SmState state, int appId = 0)
    {
        // Unlike GetAll this returns a recordset for a grid and has no try/catch, so errors reach
        // the caller.
        ClearValuesAndFilter();
        if (state == CESEnum_SmState.none)
        {
            // none exports the whole send archive, succeeded and failed rows alike, and ignores
            // appId.
            BOTable subTable = SubTable("Sm" + ESConsts_TableNames.CommonName + "Q" + ESConsts_TableNames.SendBak);
            return subTable.GetRs(true, "SmId,CreTime,MobilePhone,SmText,UserName,SendTime,State,ErrCount,ErrDesc", "", 0, true);
        }
        else if(state == CESEnum_SmState.smwait)
        {
            BOTable mainTable = MainTable;
            if (appId != 0)
            {
                mainTable.SetFilter("AppId", appId);
            }
            // Waiting rows are selected by the literal State value 1, the same filter GetAllWaitSm
            // uses.
            mainTable.SetFilter("State", 1);
            // Every branch selects nine columns in the same order (id, time, phone, text, user,
            // send time, state, error count, error text), so a grid can read them by position; the
            // waiting table has no send time, so an empty literal fills that slot.
            return mainTable.GetRs(true, "SmId,CreTime,MobilePhone,SmText,UserName,'',State,ErrCount,ErrDesc");
        }
        else if (state == CESEnum_SmState.smSucc || state == CESEnum_SmState.smFail)
        {
            BOTable subTable = SubTable("Sm" + ESConsts_TableNames.CommonName + "Q" + ESConsts_TableNames.SendBak);
            if (state == CESEnum_SmState.smFail)
            {
                // smFail is turned into smwait because that is the State Remove stores for failed
                // sends in the archive.
                state = CESEnum_SmState.smwait;
            }
            if (appId != 0)
            {
                subTable.SetFilter("AppId", appId);
            }
            subTable.SetFilter("State", (int)state);
            // SendId is the archive's own key column, the one Init_ pairs with the code-side SmId.
            return subTable.GetRs(true, "SendId,CreTime,MobilePhone,SmText,UserName,SendTime,State,ErrCount,ErrDesc");

        }else if( state == CESEnum_SmState.smRecv)
        {
            BOTable subTable = SubTable("Sm" + ESConsts_TableNames.CommonName + "Q" + ESConsts_TableNames.ReceiveBak);
            if (appId != 0)
            {
                subTable.SetFilter("AppId", appId);
            }
            // Receive rows fill the nine slots with GetTime in both time positions, an empty
            // literal for the user, 0 for the error count and mdfTime in the error-text position.
            return subTable.GetRs(true, "RecvId,GetTime,MobilePhone,SmText,'',GetTime,State,0,mdfTime");
        }
        else
        {
            // Any other state, for example smWrongRecver, goes to ThrowError with the state's name
            // in the message.
            ThrowError("待查看的短信类型出现错误:" + state.ToString());
        }
        return null;
    }
    // 查询等待发送的记录
    [MethodImpl(MethodImplOptions.NoInlining)]
    private CESType_Sms GetAllWaitSm(int appId)
    {
        // An appId of 0 means all applications; only a non-zero id adds a filter, and the same
        // rule holds in the other queries and deletes below.
        if (appId != 0)
        {
            MainTable.SetFilter("AppId", appId);
        }
        MainTable.SetFilter("State", 1);
        // The column list matches the fields _GetBO_WaitSend reads, so each loaded row can be
        // converted by index.
        bool re = MainTable.GetList(true, "SmId,SmType,CreTime,MobilePhone,SmText,AppId,RelaId,UserId,UserName,Pri,State,SendTime,ErrCount,ErrDesc");
        if (!re)
        {
            ThrowError(MainTable.ErrInfo);
        }
        CESType_Sms wSms = new CESType_Sms();
        // RecordNum is the number of rows GetList loaded; with no matching rows the loop is
        // skipped and an empty collection is returned.
        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            wSms.Add(_GetBO_WaitSend(i));
        }
        return wSms;
    }
    // 查询成功或失败的发送记录
    [MethodImpl(MethodImplOptions.NoInlining)]
    private CESType_Sms get_WaitOrSuccSm(int appId, CESEnum_SmState state)
    {
        // Reads the send archive filtered by the given state; GetAll passes smSucc, or smwait when
        // failures are wanted.
        BOTable oTable = SubTable("Sm" + ESConsts_TableNames.CommonName + "Q" + ESConsts_TableNames.SendBak);
        if (appId != 0)
        {
            oTable.SetFilter("AppId", appId);
        }
        oTable.SetFilter("State", (int)state);
        bool re = oTable.GetList(true, "SendId,SmType,CreTime,MobilePhone,SmText,AppId,RelaId,UserId,UserName,Pri,State,SendTime,ErrCount,ErrDesc");
        if (!re)
        {
            ThrowError(oTable.ErrInfo);
        }
        CESType_Sms outSms = new CESType_Sms();
        for (int i = 0; i < oTable.RecordNum; i++)
        {
            outSms.Add(_GetBO_SendBak(i));
        }
        return outSms;
    }
    // 查询接收到的短信
    [MethodImpl(MethodImplOptions.NoInlining)]
    private CESType_Sms get_RecvSm(int appId)
    {
        BOTable oTable = SubTable("Sm" + ESConsts_TableNames.CommonName + "Q" + ESConsts_TableNames.ReceiveBak);
        if (appId != 0)
        {
            oTable.SetFilter("AppId", appId);
        }
        // There is no State filter, so rows Parse has not handled and rows marked smWrongRecver
        // are returned along with smRecv ones.
        bool re = oTable.GetList(true, "RecvId,MobilePhone,SmText,Pdu,RecvTime,CmdId,AppId,State,GetTime");
        if (!re)
        {
            ThrowError(oTable.ErrInfo);
        }
        CESType_Sms outSms = new CESType_Sms();
        for (int i = 0; i < oTable.RecordNum; i++)
        {
            // The collection's element type depends on the branch: here it holds CESType_SmRecv
            // objects, in the send lists CESType_SmSend.
            outSms.Add(_GetBO_SmRecv(i));
        }
        return outSms;
    }

    #region 导出

    [MethodImpl(MethodImplOptions.NoInlining)]
    public CESType_Sms ExportToGrid(CESEnum_SmState state, int appId = 0)
    {
        // Returns GetAll's result unchanged, including null when GetAll recorded an error.
        CESType_Sms outList = GetAll(state, appId);
        return outList;
    }
    [MethodImpl(MethodImplOptions.NoInlining)]
    private XmlElement m_formatTxt_grid(CESEnum_SmState state)
    {
        // Builds a Msg root holding a Grid element with Area PD and an empty Field element, then
        // one Fld per visible column, each with the same text as Name and Caption.
        XmlElement xeRoot = m_oXmlDoc.CreateElement("Msg");
        // The root is appended to the shared m_oXmlDoc, so the document keeps it after the method
        // returns.
        m_oXmlDoc.AppendChild(xeRoot);
        XmlElement xeGrid = m_oXmlDoc.CreateElement("Grid");
        xeRoot.AppendChild(xeGrid);
        xeGrid.SetAttribute("Area", "PD");
        XmlElement XeField = m_oXmlDoc.CreateElement("Field");
        xeRoot.AppendChild(XeField);
        // Send-side states share five columns; smSucc and smFail add a send-time column, and
        // smFail alone adds an error column after it.
        if (state != CESEnum_SmState.smRecv)
        {
            XmlElement xFldSmiD = m_oXmlDoc.CreateElement("Fld");
            xFldSmiD.SetAttribute("Name", "序号");
            xFldSmiD.SetAttribute("Caption", "序号");
            xeGrid.AppendChild(xFldSmiD);
            XmlElement xFldCreTime = m_oXmlDoc.CreateElement("Fld");
            xFldCreTime.SetAttribute("Name", ResourceExternal.Name(55308));
            xFldCreTime.SetAttribute("Caption", ResourceExternal.Name(55308));
            xeGrid.AppendChild(xFldCreTime);
            XmlElement XFldMobilePhone = m_oXmlDoc.CreateElement("Fld");
            XFldMobilePhone.SetAttribute("Name", ResourceExternal.Name(55309));
            XFldMobilePhone.SetAttribute("Caption", ResourceExternal.Name(55309));
            xeGrid.AppendChild(XFldMobilePhone);
            XmlElement XFldSmText = m_oXmlDoc.CreateElement("Fld");
            XFldSmText.SetAttribute("Name", ResourceExternal.Name(55310));
            XFldSmText.SetAttribute("Caption", ResourceExternal.Name(55310));
            xeGrid.AppendChild(XFldSmText);
            XmlElement xFldUserName = m_oXmlDoc.CreateElement("Fld");
            xFldUserName.SetAttribute("Name", ResourceExternal.Name(55311));
            xFldUserName.SetAttribute("Caption", ResourceExternal.Name(55311));
            xeGrid.AppendChild(xFldUserName);
            if (state == CESEnum_SmState.smSucc || state == CESEnum_SmState.smFail)
            {
                XmlElement xFldSendTime = m_oXmlDoc.CreateElement("Fld");
                xFldSendTime.SetAttribute("Name", ResourceExternal.Name(55119));
                xFldSendTime.SetAttribute("Caption", ResourceExternal.Name(55119));
                xeGrid.AppendChild(xFldSendTime);
            }
            if (state == CESEnum_SmState.smFail)
            {
                XmlElement xFldErrDesc = m_oXmlDoc.CreateElement("Fld");
                xFldErrDesc.SetAttribute("Name", ResourceExternal.Name(55120));
                xFldErrDesc.SetAttribute("Caption", ResourceExternal.Name(55120));
                xeGrid.AppendChild(xFldErrDesc);
            }
        }
        else
        {
            // Received messages get their own five columns, with different resource names in the
            // time, phone and last positions.
            XmlElement xFldSmId = m_oXmlDoc.CreateElement("Fld");
            xFldSmId.SetAttribute("Name", "序号");
            xFldSmId.SetAttribute("Caption", "序号");
            xeGrid.AppendChild(xFldSmId);
            XmlElement xFldCreTime = m_oXmlDoc.CreateElement("Fld");
            xFldCreTime.SetAttribute("Name", ResourceExternal.Name(55211));
            xFldCreTime.SetAttribute("Caption", ResourceExternal.Name(55211));
            xeGrid.AppendChild(xFldCreTime);
            XmlElement xFldMobilePhone = m_oXmlDoc.CreateElement("Fld");
            xFldMobilePhone.SetAttribute("Name", ResourceExternal.Name(55212));
            xFldMobilePhone.SetAttribute("Caption", ResourceExternal.Name(55212));
            xeGrid.AppendChild(xFldMobilePhone);
            XmlElement xFldSmText = m_oXmlDoc.CreateElement("Fld");
            xFldSmText.SetAttribute("Name", ResourceExternal.Name(55311));
            xFldSmText.SetAttribute("Caption", ResourceExternal.Name(55311));
            xeGrid.AppendChild(xFldSmText);
            XmlElement xFldUserName = m_oXmlDoc.CreateElement("Fld");
            xFldUserName.SetAttribute("Name", ResourceExternal.Name(55213));
            xFldUserName.SetAttribute("Caption", ResourceExternal.Name(55213));
            xeGrid.AppendChild(xFldUserName);
        }
        return xeRoot;
    }
    // 导出到txt文件
    [MethodImpl(MethodImplOptions.NoInlining)]
    public void WriteAllSmQ(string fileName, int appId = 0)
    {
        FileStream oFileStream = null;
        StreamWriter oStreamWriter = null;
        try
        {
            // Exports the whole send archive, both succeeded and failed rows, optionally limited
            // to one AppId.
            ClearValuesAndFilter();
            BOTable ooTable = SubTable("Sm" + ESConsts_TableNames.CommonName + "Q" + ESConsts_TableNames.SendBak);

            if (appId != 0)
            {
                ooTable.SetFilter("AppId", appId);
            }
            bool re = ooTable.GetList(false, "", "");
            if (!re)
            {
                ThrowError(ooTable.ErrInfo);
            }

            // The header is nine labels, each followed by the MinusSign separator, so every line,
            // header included, ends with a separator before the newline.
            StringBuilder outStringBuilder = new StringBuilder();
            outStringBuilder.Append("SendId" + ESCharCons.MinusSign);
            outStringBuilder.Append(ResourceExternal.Name(55308) + ESCharCons.MinusSign);
            outStringBuilder.Append(ResourceExternal.Name(55309) + ESCharCons.MinusSign);
            outStringBuilder.Append(ResourceExternal.Name(55310) + ESCharCons.MinusSign);
            outStringBuilder.Append(ResourceExternal.Name(55311) + ESCharCons.MinusSign);
            outStringBuilder.Append(ResourceExternal.Name(55119) + ESCharCons.MinusSign);
            outStringBuilder.Append(ResourceExternal.Name(55120) + ESCharCons.MinusSign);
            outStringBuilder.Append(ResourceExternal.Name(55211) + ESCharCons.MinusSign);
            outStringBuilder.Append(ResourceExternal.Name(55121) + ESCharCons.MinusSign);
            outStringBuilder.Append(Environment.NewLine);
            // FileMode.Create replaces any existing file and FileShare.None keeps others from
            // opening it until it is closed; since the text is only written after the loop, a
            // failure in the loop leaves the file created but empty.
            oFileStream = File.Open(fileName, FileMode.Create, FileAccess.Write, FileShare.None);
            oStreamWriter = new StreamWriter(oFileStream);
            for (int i = 0; i < ooTable.RecordNum; i++)
            {
                // Each archive row becomes one line in header order; dates go through
                // DateTime.ToString with the current culture, and State is read as a string.
                outStringBuilder.Append(ooTable.GetFldValue<int>("SendId", i).ToString() + ESCharCons.MinusSign);
                outStringBuilder.Append(ooTable.GetFldValue<DateTime>("CreTime", i).ToString() + ESCharCons.MinusSign);
                outStringBuilder.Append(ooTable.GetFldValue<string>("MobilePhone", i) + ESCharCons.MinusSign);
                outStringBuilder.Append(ooTable.GetFldValue<string>("SmText", i) + ESCharCons.MinusSign);
                outStringBuilder.Append(ooTable.GetFldValue<string>("UserName", i) + ESCharCons.MinusSign);
                outStringBuilder.Append(ooTable.GetFldValue<DateTime>("SendTime", i).ToString() + ESCharCons.MinusSign);
                outStringBuilder.Append(ooTable.GetFldValue<string>("ErrDesc", i) + ESCharCons.MinusSign);
                outStringBuilder.Append(ooTable.GetFldValue<string>("mdfTime", i) + ESCharCons.MinusSign);
                outStringBuilder.Append(ooTable.GetFldValue<string>("State", i) + ESCharCons.MinusSign);
                outStringBuilder.Append(Environment.NewLine);
            }
            // All text is written with a single Write, then the writer is closed before the stream
            // it wraps.
            oStreamWriter.Write(outStringBuilder.ToString());
            oStreamWriter.Close();
            oFileStream.Close();
        }
        catch (Exception ex)
        {
            // The null checks cover failures that happen before File.Open or before the writer
            // exists; the error is then recorded through SetErr, not rethrown.
            if (oStreamWriter != null)
            {
                oStreamWriter.Close();
            }
            if (oFileStream != null)
            {
                oFileStream.Close();
            }
            SetErr("在生成短信发送信息时发生错误，错误描述:" + ex.Message, CESEnum_ErrType.Customed);
        }
    }
    // 导出相应状态到txt文件
    [MethodImpl(MethodImplOptions.NoInlining)]
    public void WriteSms(string fileName,  CESEnum_SmState state,int appId = 0)
    {
        try
        {
            // none writes the whole send archive through WriteAllSmQ; every other state writes the
            // list from GetAll through the collection's ExportToTxt.
            if (state == CESEnum_SmState.none)
            {
                WriteAllSmQ(fileName, appId);
            }
            else
            {
                CESType_Sms outList = GetAll(state, appId);
                outList.ExportToTxt(fileName);
            }
        }
        catch (Exception ex)
        {
            SetErr("在生成短信发送信息时发生错误，错误描述:" + ex.Message, CESEnum_ErrType.Customed);
        }
    }

    #endregion
    /// <summary>
    /// 更新待发送短信信息
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public Boolean UpdateSendSm(CESType_SmSend waitSendSm)
    {
        // oldTrans is filled by BeginTrans and handed to CommitTrans and EndTrans; EndTrans sits
        // in finally so it runs on every exit, including the early return and exceptions.
        Boolean oldTrans = false;
        try
        {
            ClearValuesAndFilter();
            BeginTrans(ref oldTrans);
            // SmId is written together with SmId_0, which _GetBO_WaitSend sets on load; objects
            // from GetTop or GetOneWaitSm carry it.
            MainTable.SetFldValue("SmId", waitSendSm.SmId, waitSendSm.SmId_0);
            DateTime oDt = DateTime.MinValue;
            DateTime sysTime = DateTime.MaxValue;
            // The database clock is read through DBHelper.GetSysDate and only its second result,
            // sysTime, is used; CreTime is overwritten with it, so each retry gives the message a
            // new creation time, which DeleteWaitByFilter later matches on.
            DBHelper.GetSysDate(m_oDba, ref oDt, ref sysTime);
            MainTable.SetFldValue("CreTime", sysTime);
            // The stored count is one more than the object's: an object with ErrCount 2 leaves 3
            // in the table, while the object itself still says 2.
            MainTable.SetFldValue("ErrCount", waitSendSm.ErrCount + 1);
            MainTable.SetFldValue("ErrDesc", waitSendSm.ErrDesc);
            Boolean re = MainTable.Update2DB();
            if (!re)
            {
                // A failed update records MainTable's error and returns false; the finally block
                // still calls EndTrans.
                SetErr(MainTable.ErrInfo);
                return false;
            }
            return CommitTrans(ref oldTrans);
        }
        catch (Exception ex)
        {
            SetErr("更新待发送短信失败，错误描述:" + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(oldTrans);
        }
    }
    /// <summary>
    /// 添加记录到待发送
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public Boolean Push(CESType_SmSend waitSend)
    {
        Boolean oldTrans = false;
        try
        {
            ClearValuesAndFilter();
            BeginTrans(ref oldTrans);
            // The phone field may hold several numbers separated by single spaces; each becomes
            // its own row with the same text and other fields, so "A B" gives rows 0 and 1 with
            // phones A and B. Split keeps empty entries, so two spaces in a row add a row with an
            // empty phone, and a null phone throws and ends in the catch.
            String[] waitSendMobilePhones = waitSend.MobilePhone.Split(new char[] { ' ' });
            for(int i=0;i<waitSendMobilePhones.Length;i++)
            {
                // The caller's object is changed: after the loop its MobilePhone holds only the
                // last number.
                waitSend.MobilePhone=waitSendMobilePhones[i];
                _SetBO_WaitSend(waitSend, i);
            }
            // All rows set above go to the database in one Add2DB call inside the transaction.
            Boolean re =MainTable.Add2DB();
            if (!re)
            {
                ThrowError(MainTable.ErrInfo);
            }
            if (!CommitTrans(ref oldTrans))
            {
                ThrowError(ErrInfo);
            }
            // The log entry is added after the commit step; Remove, by contrast, logs before
            // committing.
            ESLogItem oSysLog = new ESLogItem(ResourceExternal.Name(55300), ResourceExternal.Name(55301),
                CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);
            m_oSysLogRepo.Add(oSysLog);
            return true;
        }
        catch (Exception ex)
        {
            SetErr("添加记录到待发送短信队列时失败，错误描述:" + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(oldTrans);
        }
    }
    /// <summary>
    /// 插入记录到接收短信队列
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public Boolean Push(CESType_SmRecv recvSm)
    {
        Boolean oldTrans = false;
        try
        {
            ClearValuesAndFilter();
            BeginTrans(ref oldTrans);
            // _SetBO_SmRecv fills row 0 of this same receive-queue sub-table, which it looks up
            // again by name.
            BOTable osubTable = SubTable("Sm" + ESConsts_TableNames.CommonName + "Q" + ESConsts_TableNames.ReceiveBak);
            _SetBO_SmRecv(recvSm);
            Boolean re = osubTable.Add2DB();
            if (!re)
            {
                ThrowError(osubTable.ErrInfo);
            }
            if (!CommitTrans(ref oldTrans))
            {
                ThrowError(ErrInfo);
            }
            ESLogItem oSysLog = new ESLogItem(ResourceExternal.Name(55200), ResourceExternal.Name(55201),
                CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);
            // As in the send Push, the receive log entry is written only after the commit step has
            // been passed.
            m_oSysLogRepo.Add(oSysLog);
            return true;
        }
        catch (Exception ex)
        {
            SetErr("添加记录到接收短信队列时失败，错误描述:" + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(oldTrans);
        }
    }
    /// <summary>
    /// 获取单条待发送记录
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public CESType_SmSend GetOneWaitSm(int smId)
    {
        try
        {
            ClearValuesAndFilter();
            // Reads one waiting message by id; if GetOne fails, its error becomes the SetErr
            // message and null is returned.
            MainTable.SetFilter("SmId", smId);
            Boolean re = MainTable.GetOne();
            if (!re)
            {
                ThrowError(MainTable.ErrInfo);
            }
            // Row 0 of the main table is converted with SmId_0 set, so the object can go on to
            // UpdateSendSm or Remove.
            return _GetBO_WaitSend();
        }
        catch (Exception ex)
        {
            SetErr("获取记录时失败，错误描述:" + ex.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }
    /// <summary>
    /// 获取单条收到的记录内容
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public CESType_SmRecv GetOneRecvSm(int smId)
    {
        try
        {
            ClearValuesAndFilter();
            BOTable subTable = SubTable("Sm" + ESConsts_TableNames.CommonName + "Q" + ESConsts_TableNames.ReceiveBak);
            // The filter uses the code-side name SmId, which Init_ pairs with the receive queue's
            // RecvId column.
            subTable.SetFilter("SmId", smId);
            Boolean re = subTable.GetOne();
            if (!re)
            {
                ThrowError(subTable.ErrInfo);
            }
            return _GetBO_SmRecv();
        }
        catch (Exception ex)
        {
            SetErr("获取记录时失败，错误描述:" + ex.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }
    /// <summary>
    /// 从待发短信队列中删除记录
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public Boolean Remove(CESType_SmSend sendSm,Boolean isError = false,string errDesc = "")
    {
        Boolean oldTrans = false;
        try
        {
            ClearValuesAndFilter();
            BeginTrans(ref oldTrans);
            // isError marks a failure: ErrCount is set to 5 whatever it was, and State to smwait,
            // the value the archive uses for failures; otherwise State becomes smSucc. The
            // caller's object is changed either way.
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
            // The archive row is added first, then the waiting row is deleted, inside the same
            // transaction.
            BOTable subTable = SubTable("Sm" + ESConsts_TableNames.CommonName + "Q" + ESConsts_TableNames.SendBak);
            _SetBO_SmQSend_Bak(sendSm);
            Boolean re =subTable.Add2DB();
            if (!re)
            {
                ThrowError(subTable.ErrInfo);
            }
            // The delete is driven by a filter on SmId, so it removes every main-table row with
            // that id.
            MainTable.SetFilter("SmId", sendSm.SmId);
            re=MainTable.Delete(true, 0, -1);
            if (!re)
            {
                ThrowError(MainTable.ErrInfo);
            }
            // The log text carries the message's SmId; here the entry is added before CommitTrans.
            ESLogItem oSysLog = new ESLogItem(ResourceExternal.Name(55302), ResourceExternal.ErrMsg(55303, new string[] { sendSm.SmId.ToString() }),
                CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);
            m_oSysLogRepo.Add(oSysLog);
            return CommitTrans(ref oldTrans);
        }
        catch (Exception ex)
        {
            SetErr("从待发短信队列中删除记录时失败，错误描述:" + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(oldTrans);
        }
    }
    /// <summary>
    /// 从接收到短信队列中删除记录
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public Boolean Remove(CESType_SmRecv recvSm)
    {
        Boolean oldTrans = false;
        try
        {
            ClearValuesAndFilter();
            BeginTrans(ref oldTrans);
            // The same variable is later reassigned to the receive queue; at this point Add2DB
            // saves the row in the RecvQ archive.
            BOTable subTable = SubTable("Sm" + ESConsts_TableNames.CommonName + "RecvQ");
            // The receive row is archived before the queue rows with its SmId are deleted, all in
            // one transaction.
            _SetBO_SmQRecv_Bak(recvSm);
            Boolean re = subTable.Add2DB();
            if (!re)
            {
                ThrowError(subTable.ErrInfo);
            }
            // The delete runs on the receive queue itself.
            subTable = SubTable("Sm" + ESConsts_TableNames.CommonName + "Q" + ESConsts_TableNames.ReceiveBak);
            subTable.SetFilter("SmId", recvSm.SmId);
            re = subTable.Delete(true, 0, -1);
            if (!re)
            {
                ThrowError(subTable.ErrInfo);
            }
            // The log message carries the id of the removed message and, as in the send Remove, is
            // added before the commit.
            ESLogItem oSysLog = new ESLogItem(ResourceExternal.Name(55202), ResourceExternal.ErrMsg(55203, new string[] { recvSm.SmId.ToString() }),
                CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);
            m_oSysLogRepo.Add(oSysLog);
            return CommitTrans(ref oldTrans);
        }
        catch (Exception ex)
        {
            SetErr("从接收到的短信队列中删除记录时失败，错误描述:" + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(oldTrans);
        }
    }

    #region 删除过滤条件的数据
    /// <summary>
    /// 删除过滤条件的数据
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public Boolean Delete(cCESType_FilterSmQ filter)
    {
        Boolean oldTrans = false;
        try
        {
            ClearValuesAndFilter();
            BeginTrans(ref oldTrans);
            // Dispatch by filter state, with smSucc and smFail both going to the send archive. Any
            // other state deletes nothing, yet the transaction is still committed and its result
            // returned.
            switch (filter.State)
            {
                case CESEnum_SmState.smwait:
                    // The helpers return true at every return statement, so their results add
                    // nothing; their failures go through ThrowError into the catch.
                    DeleteWaitByFilter(filter);
                    break;

                case CESEnum_SmState.smSucc:
                case CESEnum_SmState.smFail:
                    DeleteSendBakByFilter(filter);
                    break;

                case CESEnum_SmState.smRecv:
                    DeleteRecvByFilter(filter);
                    break;
            }
            return CommitTrans(ref oldTrans);

        }
        catch (Exception ex)
        {
            SetErr("删除过滤条件的短信失败，错误描述:" + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(oldTrans);
        }


    }
    /// <summary>
    /// 删除过滤条件接受短信
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    private Boolean DeleteRecvByFilter(cCESType_FilterSmQ filter)
    {
        Boolean rs;
        BOTable conSubTable = SubTable("Sm" + ESConsts_TableNames.CommonName + "Q" + ESConsts_TableNames.ReceiveBak);
        // A non-empty Ids list takes precedence: only those ids are deleted and every other
        // criterion is ignored. Ids is passed whole as one string to SetFilterIn.
        if (!string.IsNullOrEmpty(filter.Ids))
        {
            conSubTable.SetFilterIn("SmId", filter.Ids);
            rs = conSubTable.Delete(true, 0, -1);
            if (!rs) { ThrowError(conSubTable.ErrInfo); }
            return true;
        }
        // The remaining criteria combine, each added only when set, so a filter with none of them
        // set reaches Delete with no filter at all.
        if (filter.AppId != 0)
        {
            conSubTable.SetFilter("AppId", filter.AppId);
        }
        if (!string.IsNullOrEmpty(filter.ReceiverNumber))
        {
            // Phone and content use the like operator with the filter text passed as given.
            conSubTable.SetFilter("MobilePhone", filter.ReceiverNumber, CESEnum_CompareOperator.like, null);
        }
        // Only the date parts count. With both ends set, the range runs from midnight of the start
        // day to one second before midnight after the end day, so an end day D is covered up to D
        // 23:59:59.
        if (filter.StartTime != DateTime.MinValue && filter.EndTime != DateTime.MinValue)
        {
            conSubTable.SetFilter("GetTime", filter.StartTime.Date, CESEnum_CompareOperator.btw, filter.EndTime.Date.AddDays(1).AddSeconds(-1));
        }
        else if (filter.StartTime != DateTime.MinValue && filter.EndTime == DateTime.MinValue)
        {
            // Only a start time: on or after midnight of that day.
            conSubTable.SetFilter("GetTime", filter.StartTime.Date, CESEnum_CompareOperator.ge);
        }
        else if (filter.StartTime == DateTime.MinValue && filter.EndTime != DateTime.MinValue)
        {
            // Only an end time: up to and including midnight at the start of the following day.
            conSubTable.SetFilter("GetTime", filter.EndTime.Date.AddDays(1), CESEnum_CompareOperator.le);
        }
        if (!string.IsNullOrEmpty(filter.Content))
        {
            conSubTable.SetFilter("SmText", filter.Content, CESEnum_CompareOperator.like, null);
        }
        rs=conSubTable.Delete(true, 0, -1);
        if (!rs) { ThrowError(conSubTable.ErrInfo); }
        return true;

    }
    /// <summary>
    /// 删除过滤条件待发送条件短信
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    private Boolean DeleteWaitByFilter(cCESType_FilterSmQ filter)
    {
        Boolean rs=false;
        // Same rules as DeleteRecvByFilter, applied to the waiting table with CreTime as the time
        // column and no State filter.
        if (!string.IsNullOrEmpty(filter.Ids))
        {
            MainTable.SetFilterIn("SmId", filter.Ids);
            rs = MainTable.Delete(true, 0, -1);
            if (!rs) { ThrowError(MainTable.ErrInfo); }
            return true;
        }
        if (filter.AppId != 0)
        {
            MainTable.SetFilter("AppId", filter.AppId);
        }
        if (!string.IsNullOrEmpty(filter.ReceiverNumber))
        {
            MainTable.SetFilter("MobilePhone", filter.ReceiverNumber, CESEnum_CompareOperator.like, null);
        }
        if (filter.StartTime != DateTime.MinValue && filter.EndTime != DateTime.MinValue)
        {
            MainTable.SetFilter("CreTime", filter.StartTime.Date, CESEnum_CompareOperator.btw, filter.EndTime.Date.AddDays(1).AddSeconds(-1));
        }
        else if (filter.StartTime != DateTime.MinValue && filter.EndTime == DateTime.MinValue)
        {
            MainTable.SetFilter("CreTime", filter.StartTime.Date, CESEnum_CompareOperator.ge);
        }
        else if (filter.StartTime == DateTime.MinValue && filter.EndTime != DateTime.MinValue)
        {
            MainTable.SetFilter("CreTime", filter.EndTime.Date.AddDays(1), CESEnum_CompareOperator.le);
        }
        if (!string.IsNullOrEmpty(filter.Content))
        {
            MainTable.SetFilter("SmText", filter.Content, CESEnum_CompareOperator.like, null);
        }
        rs = MainTable.Delete(true, 0, -1);
        if (!rs) { ThrowError(MainTable.ErrInfo); }
        return true;

    }
    /// <summary>
    /// 删除过滤条件的短信
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    private Boolean DeleteSendBakByFilter(cCESType_FilterSmQ filter)
    {
        Boolean rs= false;
        BOTable conSubTable = SubTable("Sm" + ESConsts_TableNames.CommonName + "Q" + ESConsts_TableNames.SendBak);
        // Same structure on the send archive, with a State criterion added after the Ids branch,
        // so listed ids are deleted whatever their state.
        if (!string.IsNullOrEmpty(filter.Ids))
        {
            conSubTable.SetFilterIn("SmId", filter.Ids);
            rs = conSubTable.Delete(true, 0, -1);
            if (!rs) { ThrowError(conSubTable.ErrInfo); }
            return true;
        }
        if (filter.AppId != 0)
        {
            conSubTable.SetFilter("AppId", filter.AppId);
        }
        // Failures are stored in the send archive as smwait; see Remove.
        conSubTable.SetFilter("State", filter.State == CESEnum_SmState.smFail ? (int)CESEnum_SmState.smwait : (int)filter.State);
        if (!string.IsNullOrEmpty(filter.ReceiverNumber))
        {
            conSubTable.SetFilter("MobilePhone", filter.ReceiverNumber, CESEnum_CompareOperator.like, null);
        }
        if (filter.StartTime != DateTime.MinValue && filter.EndTime != DateTime.MinValue)
        {
            conSubTable.SetFilter("CreTime", filter.StartTime.Date, CESEnum_CompareOperator.btw, filter.EndTime.Date.AddDays(1).AddSeconds(-1));
        }
        else if (filter.StartTime != DateTime.MinValue && filter.EndTime == DateTime.MinValue)
        {
            conSubTable.SetFilter("CreTime", filter.StartTime.Date, CESEnum_CompareOperator.ge);
        }
        else if (filter.StartTime == DateTime.MinValue && filter.EndTime != DateTime.MinValue)
        {
            // Only an end time: the bound here is midnight at the start of the end day itself,
            // with no day added as in the other two helpers, so later times on that day fall
            // outside it.
            conSubTable.SetFilter("CreTime", filter.EndTime.Date, CESEnum_CompareOperator.le);
        }
        if (!string.IsNullOrEmpty(filter.Content))
        {
            conSubTable.SetFilter("SmText", filter.Content, CESEnum_CompareOperator.like, null);
        }
        rs = conSubTable.Delete(true, 0, -1);
        if (!rs) { ThrowError(conSubTable.ErrInfo); }
        return true;

    }
    #endregion
    /// <summary>
    /// 获取第一条记录
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public int GetTop(ref CESType_SmSend sm)
    {
        try
        {
            ClearValuesAndFilter();
            // GetList is given SmId and 1, and row 0 of whatever it loaded becomes the result.
            Boolean re = MainTable.GetList(false, "", "SmId", false, 1);
            if (!re)
            {
                ThrowError(MainTable.ErrInfo);
            }
            // Return codes: 1 with sm filled, 0 when nothing was loaded and sm left as passed in,
            // -1 after an error recorded by SetErr, so callers must check the code, not the
            // object.
            if (MainTable.RecordNum == 0)
            {
                return 0;
            }
            sm = _GetBO_WaitSend();
            return 1;
        }
        catch (Exception ex)
        {
            SetErr("获取待发送的第一条短信失败，错误描述:" + ex.Message, CESEnum_ErrType.Customed);
            return -1;
        }
    }
    /// <summary>
    /// 获取第一行记录
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public int GetTop(ref CESType_SmRecv recvSm)
    {
        try
        {
            ClearValuesAndFilter();
            BOTable subTable = SubTable("Sm" + ESConsts_TableNames.CommonName + "Q" + ESConsts_TableNames.ReceiveBak);
            // Same as the send version but on the receive queue with no State filter, so a message
            // Parse has not yet handled can be returned.
            Boolean re = subTable.GetList(false, "", "SmId", false, 1);
            if(!re){
                ThrowError(subTable.ErrInfo);
            }
            if (subTable.RecordNum == 0)
            {
                return 0;
            }
            recvSm = _GetBO_SmRecv();
            return 1;
        }
        catch (Exception ex)
        {
            SetErr("获取待发送的第一条短信失败，错误描述:" + ex.Message, CESEnum_ErrType.Customed);
            return -1;
        }
    }
    /// <summary>
    /// 解析接收到的短信
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public Boolean Parse()
    {
        Boolean oldTrans = false;
        try
        {
            ClearValuesAndFilter();
            BeginTrans(ref oldTrans);
            BOTable subTable = SubTable("Sm" + ESConsts_TableNames.CommonName + "Q" + ESConsts_TableNames.ReceiveBak);
            // Only rows still at State none are taken; each run moves them to smRecv or
            // smWrongRecver, so the next run does not pick them up again.
            subTable.SetFilter("State", (int)CESEnum_SmState.none);
            Boolean re = subTable.GetList(false, "", "");
            if (!re)
            {
                ThrowError(subTable.ErrInfo);
            }
            if (subTable.RecordNum == 0)
            {
                // With nothing to parse it returns true before the account table is read; EndTrans
                // still runs in finally.
                return true;
            }
            // Maps a phone number to a pair of UserId and AppId taken from the account table.
            Dictionary<string, int[]> dicPhoneId = new Dictionary<string, int[]>();
            BOTable accoutSubTable = SubTable("Sm" + ESConsts_TableNames.CommonName + "Q" + ESConsts_TableNames.RelaUserAccount);
            re = accoutSubTable.GetList(false, "", "");
            if (!re)
            {
                ThrowError(accoutSubTable.ErrInfo);
            }
            for (int i = 0; i < accoutSubTable.RecordNum; i++)
            {
                int[] userIdAppId =new int[]{ accoutSubTable.GetFldValue<int>("UserId", i),  
                    accoutSubTable.GetFldValue<int>("AppId", i)};
                // A phone listed more than once keeps its first row; later duplicates are skipped
                // instead of making Dictionary.Add throw.
                if (!dicPhoneId.ContainsKey(accoutSubTable.GetFldValue<string>("MobilePhone", i)))
                {
                    dicPhoneId.Add(accoutSubTable.GetFldValue<string>("MobilePhone", i), userIdAppId);
                }
            }
            string apps = "";
            string localPhone="";
            for (int i = 0; i < subTable.RecordNum; i++)
            {
                localPhone = subTable.GetFldValue<string>("MobilePhone", i);
                // apps is built through f_appItemToList from each row's stored AppId before that
                // value is overwritten below, and it ends up in the log message.
                Pubfunc.f_appItemToList(subTable.GetFldValue<int>("AppId", i).ToString(), ref apps, ESCharCons.Comma);
                int userId = 0, appId = 0;
                if (!string.IsNullOrEmpty(localPhone))
                {
                    // Only the part before the first '#' is looked up: for "X#Y" the key is X, and
                    // a phone without '#' is used whole.
                    string[] val = localPhone.Split(new char[] { '#' });
                    if (dicPhoneId.ContainsKey(val[0]))
                    {
                        userId = dicPhoneId[val[0]][0];
                        appId = dicPhoneId[val[0]][1];
                    }
                }
                subTable.SetFldValue("UserId", userId,i);
                subTable.SetFldValue("AppId", appId, i);
                // No match, an empty phone, or a matched UserId of 0 all give smWrongRecver with
                // UserId and AppId 0; a match gives smRecv with the account's ids.
                subTable.SetFldValue("State", userId == 0 ? (int)CESEnum_SmState.smWrongRecver : (int)CESEnum_SmState.smRecv, i);
            }
            // All rows changed in the loop are saved by one Update2DB call.
            re = subTable.Update2DB();
            if (!re)
            {
                ThrowError(subTable.ErrInfo);
            }
            if (!CommitTrans(ref oldTrans))
            {
                // A failed commit returns false without adding the log entry.
                return false;
            }
            ESLogItem oSysLog = new ESLogItem(ResourceExternal.Name(55204), ResourceExternal.ErrMsg(55205, new string[] { apps }),
                CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);
            m_oSysLogRepo.Add(oSysLog);
            return true;
        }
        catch (Exception ex)
        {
            SetErr("解析接收到的短信失败，错误描述:" + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(oldTrans);
        }
    }
    /// <summary>
    /// 再次发送
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public Boolean SendAgain(string ids)
    {
        Boolean oldTrans = false;
        try
        {
            ClearValuesAndFilter();
            BeginTrans(ref oldTrans);
            BOTable oSubTable = SubTable("Sm" + ESConsts_TableNames.CommonName + "Q" + ESConsts_TableNames.SendBak);
            // ids is passed as one string to SetFilterIn on the SendId column, so several archive
            // rows can be resent at once.
            oSubTable.SetFilterIn("SendId", ids);
            Boolean re = oSubTable.GetList(false, "", "");
            if (!re)
            {
                ThrowError(oSubTable.ErrInfo);
            }
            CESType_Sms wSms = new CESType_Sms();
            for (int i = 0; i < oSubTable.RecordNum; i++)
            {
                // Each archived row becomes a send object reset to smwait with ErrCount 0 and no
                // error text; SendTime, phone, text and the other fields keep their archived
                // values.
                CESType_SmSend waitSm = _GetBO_SendBak(i);
                waitSm.State = CESEnum_SmState.smwait;
                waitSm.ErrCount = 0;
                waitSm.ErrDesc = "";
                wSms.Add(waitSm);
            }
            // The same filter that loaded the rows drives the delete; the objects are built first,
            // so their data is already held before the archive rows are removed.
            re = oSubTable.Delete(true, 0, -1);
            if (!re)
            {
                ThrowError(oSubTable.ErrInfo);
            }
            for (int i = 0; i < wSms.Count; i++)
            {
                // Rows are written at indexes 0 to Count-1 of the main table; _SetBO_WaitSend
                // skips SmId, so the resent messages are added without their archived id.
                _SetBO_WaitSend((CESType_SmSend)wSms[i], i);
            }
            re = MainTable.Add2DB();
            if (!re)
            {
                ThrowError(MainTable.ErrInfo);
            }
            // Deleting from the archive and adding to the waiting table commit together, and the
            // commit's result is returned.
            return CommitTrans(ref oldTrans);
        }
        catch (Exception ex)
        {
            SetErr("对发送失败的短信信息重新设置时失败，错误描述:" + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(oldTrans);
        }
    }
}
