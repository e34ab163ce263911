/*
 * Maps workflow work items onto the ES_WorkItem table and its related sub tables. It loads,
 * creates, completes, restarts and deletes them. Init_ declares the table layout once, from the
 * constructor. Most query methods then clear values and filters, set filters on MainTable or a
 * SubTable and fetch rows. getOneWorkItem turns each main row into a cWorkItem, and helpers fill
 * predecessor, successor and to-do lists from sub table rows loaded by the same fetch. Every
 * method reuses the same MainTable and sub table buffers, so each call overwrites the rows and
 * filters left by the one before. Several methods skip the table objects and run SQL through
 * m_oDba, picking the syntax per DBMS type.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using CLDBCommon;

/// <summary>
/// All state lives in the inherited MainTable and sub table buffers, which almost every method
/// clears before filling. A cWorkItem returned by one call is a separate object, but anything still
/// held in the buffers is overwritten by the next call on the same instance.
/// </summary>
public class cWorkItemRepo :BOSet
{
	public cWorkItemRepo()
	{
		// Init_ runs here so that table and field definitions exist before any filter, field value
		// or SubTable lookup made by the other methods.
		this.Init_();
	}


    /// <summary>
    /// Declares ES_WorkItem as the main table and the sub tables joined to it. The sub tables
    /// declared with Enum_SaveAction.add are ES_WiTodo, ES_WiLink, ES_VirtualWi and ES_VWiGroup,
    /// which are the ones setWiLinkAndWiTodo fills before addWi calls Add. The others are filtered,
    /// read or deleted through their tables but never filled there.
    /// </summary>
    protected override void Init_()
    {
        SetMainTable("ES_WorkItem", "", "", "", "","");
        // WiId is the only main-table field declared with the trailing true flag. The WiId and
        // UserId columns of ES_WiTodo carry the same flag, and setWiOpened names them in Update2DB
        // next to the written column HaveRead. The lengths given here (20 for ids, 50 for names,
        // 500 for WiDesc) match the cut setOneWiIntoMainTable applies to WiDesc.
        this.AddFldInMain("WiId", ESDataTypes.eString, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, true);
        this.AddFldInMain("RcId", ESDataTypes.eString, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20);
        this.AddFldInMain("TId", ESDataTypes.eNumber, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        this.AddFldInMain("PiId", ESDataTypes.eString, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20);
        this.AddFldInMain("WiType", ESDataTypes.eNumber, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        this.AddFldInMain("State", ESDataTypes.eNumber, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        this.AddFldInMain("CreBy", ESDataTypes.eNumber, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        this.AddFldInMain("CreByName", ESDataTypes.eString, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
        this.AddFldInMain("CreBy_A", ESDataTypes.eNumber, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        this.AddFldInMain("CreByName_A", ESDataTypes.eString, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
        this.AddFldInMain("CreDate", ESDataTypes.eDate, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        this.AddFldInMain("DlDate", ESDataTypes.eDate, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        this.AddFldInMain("WiDesc", ESDataTypes.eString, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500);
        this.AddFldInMain("ComBy", ESDataTypes.eNumber, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        this.AddFldInMain("ComByName", ESDataTypes.eString, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
        this.AddFldInMain("ComBy_A", ESDataTypes.eNumber, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        this.AddFldInMain("ComByName_A", ESDataTypes.eString, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
        this.AddFldInMain("ComDate", ESDataTypes.eDate, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        this.AddFldInMain("CheckoutBy", ESDataTypes.eNumber, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        this.AddFldInMain("CheckoutByName", ESDataTypes.eString, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
        this.AddFldInMain("CheckoutBySesId", ESDataTypes.eString, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20);
        this.AddFldInMain("State1", ESDataTypes.eNumber, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        this.AddFldInMain("RtnBy", ESDataTypes.eNumber, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        this.AddFldInMain("RtnByName", ESDataTypes.eString, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
        this.AddFldInMain("RtnTime", ESDataTypes.eDate, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        this.AddFldInMain("RmdTime", ESDataTypes.eDate, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        this.AddFldInMain("IsFirst", ESDataTypes.eNumber, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        this.AddFldInMain("Temp1", ESDataTypes.eNumber, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        this.AddFldInMain("AutoCommit", ESDataTypes.eNumber, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        this.AddFldInMain("RemindText", ESDataTypes.eString, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        this.MainTable.AddAk("WiType,State,TId,WiId,RcId");
        this.AddSubTable("ES_WiTodo", "", "", "", false, Enum_SaveAction.add);
        this.AddFldInSub("ES_WiTodo", "WiId", ESDataTypes.eString, "", "", 20, true);
        this.AddFldInSub("ES_WiTodo", "UserId", ESDataTypes.eNumber, "", "", 0, true);
        this.AddFldInSub("ES_WiTodo", "HaveRead", ESDataTypes.eNumber, "", "", 0);
        this.AddFk("ES_WiTodo", "WiId", "WiId", Enum_DelAction.cascade);
        this.AddSubTable("ES_WiTodo_Done", "", "", "", false);
        this.AddFldInSub("ES_WiTodo_Done", "WiId", ESDataTypes.eString, "", "", 20, true);
        this.AddFldInSub("ES_WiTodo_Done", "UserId", ESDataTypes.eNumber, "", "", 0, true);
        this.AddFk("ES_WiTodo_Done", "WiId", "WiId", Enum_DelAction.cascade);
        // ES_WiLink rows are tied to the main table twice, through WiId and through PrevWiId, both
        // with cascade. A link row names its successor in WiId and its predecessor in PrevWiId,
        // and getWiprevWiNextWi reads both ends.
        this.AddSubTable("ES_WiLink", "", "", "", false, Enum_SaveAction.add);
        this.AddFldInSub("ES_WiLink", "PrevWiId", ESDataTypes.eString, "", "", 20, true);
        this.AddFldInSub("ES_WiLink", "WiId", ESDataTypes.eString, "", "", 20, true);
        this.AddFk("ES_WiLink", "WiId", "WiId", Enum_DelAction.cascade);
        this.AddFk("ES_WiLink", "WiId", "PrevWiId", Enum_DelAction.cascade);
        // ES_VirtualWi is one-to-one with its work item and keeps SubWiNum, the member count, and
        // SubWiComp, the count of members taken as done. completeVirtualWi and completeWi raise
        // SubWiComp with a SQL expression, and reStartWorkItem lowers it. ES_v_VirtualWi is given
        // as a second name next to the table, as ES_v_VWiGroup is for ES_VWiGroup.
        this.AddSubTable("ES_VirtualWi", "ES_v_VirtualWi", "", "", false, Enum_SaveAction.add, BOSet.Enum_RelaType.One2One);
        this.AddFldInSub("ES_VirtualWi", "WiId", ESDataTypes.eString, "", "", 20, true);
        this.AddFldInSub("ES_VirtualWi", "WiType", ESDataTypes.eNumber, "", "");
        this.AddFldInSub("ES_VirtualWi", "SubWiNum", ESDataTypes.eNumber, "", "");
        this.AddFldInSub("ES_VirtualWi", "SubWiComp", ESDataTypes.eNumber, "", "");
        this.AddFldInSub("ES_VirtualWi", "State", ESDataTypes.eNumber, "", "");
        this.AddFldInSub("ES_VirtualWi", "TId", ESDataTypes.eNumber, "","",0, false, CESEnum_SysId.none,true);
        this.AddFk("ES_VirtualWi", "WiId", "WiId", Enum_DelAction.cascade);
 
        
        // ES_VWiGroup links a grouping work item (WiId) to each member (SubWiId), and both columns
        // point at ES_WorkItem. SubState is compared with wiState_Com by getWorkItemsBelongToP and
        // getWi to count completed members.
        this.AddSubTable("ES_VWiGroup", "ES_v_VWiGroup", "", "", false, Enum_SaveAction.add);
        this.AddFldInSub("ES_VWiGroup", "SubWiId", ESDataTypes.eString, "", "", 20, true);
        this.AddFldInSub("ES_VWiGroup", "WiId", ESDataTypes.eString, "", "", 20, true);
        this.AddFldInSub("ES_VWiGroup", "TId", ESDataTypes.eNumber, "", "", 0, false, CESEnum_SysId.none, true);
        this.AddFldInSub("ES_VWiGroup", "SubState", ESDataTypes.eNumber, "", "", 0, false, CESEnum_SysId.none, true);
        this.AddFk("ES_VWiGroup", "WiId", "WiId", Enum_DelAction.cascade);
        this.AddFk("ES_VWiGroup", "WiId", "SubWiId", Enum_DelAction.cascade);
        
        
        // ES_WfTask is matched on TId and supplies the task settings getOneWorkItem copies into
        // each work item. Queries that need those settings name ES_WfTask in their link list.
        this.AddSubTable("ES_WfTask", "", "", "", false);
        this.AddFldInSub("ES_WfTask", "TId", ESDataTypes.eNumber, "", "", 0, true);
        this.AddFldInSub("ES_WfTask", "RtId", ESDataTypes.eString, "", "", 20);
        this.AddFldInSub("ES_WfTask", "PId", ESDataTypes.eNumber, "", "");
        this.AddFldInSub("ES_WfTask", "TType", ESDataTypes.eNumber, "", "");
        this.AddFldInSub("ES_WfTask", "TName", ESDataTypes.eString, "", "", 50);
        this.AddFldInSub("ES_WfTask", "TDesc", ESDataTypes.eString, "", "", 500);
        this.AddFldInSub("ES_WfTask", "Flag", ESDataTypes.eNumber, "", "", 0);
        this.AddFldInSub("ES_WfTask", "IfReadOnly", ESDataTypes.eNumber, "", "");
        this.AddFldInSub("ES_WfTask", "CanReturn", ESDataTypes.eNumber, "", "");
        this.AddFldInSub("ES_WfTask", "SavePrompt", ESDataTypes.eString, "", "", 500);
        this.AddFldInSub("ES_WfTask", "DelFlag", ESDataTypes.eNumber, "", "");
        this.AddFldInSub("ES_WfTask", "LogoutAfterCommit", ESDataTypes.eNumber, "", "");
        this.AddFldInSub("ES_WfTask", "SaveRetData", ESDataTypes.eNumber, "", "");
        this.AddFldInSub("ES_WfTask", "BackData", ESDataTypes.eNumber, "", "");
         
        this.AddFk("ES_WfTask", "TId", "TId", Enum_DelAction.none);

        // Holds notice rows per TId and NoticeType. getNormalWiUnReadOrComLst filters on
        // NoticeType 2, both to check whether any such notice exists and to narrow the items it
        // returns.
        this.AddSubTable("ES_WftNotices", "", "", "", false);
        this.AddFldInSub("ES_WftNotices", "TId", ESDataTypes.eNumber, "", "", 0, true);
        this.AddFldInSub("ES_WftNotices", "NoticeType", ESDataTypes.eNumber, "", "", 0, true);

        this.AddFk("ES_WftNotices", "TId", "TId", Enum_DelAction.none);

        // Read-only source of PrevLstComDate per WiId, copied into prevWiLstComDate by
        // getWiprevWiLstComDate.
        this.AddSubTable("ES_v_PrevWiLstComDate", "", "", "", false);
        this.AddFldInSub("ES_v_PrevWiLstComDate", "WiId", ESDataTypes.eString, "", "");
        this.AddFldInSub("ES_v_PrevWiLstComDate", "PrevLstComDate", ESDataTypes.eDate, "", "");
        this.AddFk("ES_v_PrevWiLstComDate", "WiId", "WiId", Enum_DelAction.none);

        // Declared with Enum_SaveAction.none and read by getWiTodo to build the recipient lists.
        // The trailing OrdNum argument names the field declared last in this block.
        this.AddSubTable("ES_v_Witodo", "", "", "", false,Enum_SaveAction.none,Enum_RelaType.One2Many,"","OrdNum");
        this.AddFldInSub("ES_v_Witodo", "WiId", ESDataTypes.eString, "", "");
        this.AddFldInSub("ES_v_Witodo", "UserId", ESDataTypes.eNumber, "", "");
        this.AddFldInSub("ES_v_Witodo", "UserName", ESDataTypes.eString, "", "");
        this.AddFldInSub("ES_v_Witodo", "AccState", ESDataTypes.eNumber, "", "");
        this.AddFldInSub("ES_v_Witodo", "Email", ESDataTypes.eString, "", "");
        this.AddFldInSub("ES_v_Witodo", "OrdNum", ESDataTypes.eNumber, "", "");
        this.AddFk("ES_v_Witodo", "WiId", "WiId", Enum_DelAction.none);

       
        // Declared without a foreign key, so getLinkedRcIds queries it on its own through FromRcId
        // and ToRcId instead of joining it to work items.
        this.AddSubTable("ES_v_WiLinkRc", "", "", "", false);
        this.AddFldInSub("ES_v_WiLinkRc", "PiId", ESDataTypes.eString, "", "");
        this.AddFldInSub("ES_v_WiLinkRc", "FromRcId", ESDataTypes.eString, "", "");
        this.AddFldInSub("ES_v_WiLinkRc", "ToRcId", ESDataTypes.eString, "", "");

        // Maps a case RcId to its RtId. getRcWorkItems reads RtId from it, and getOneTodoWorkItem
        // requires a row here with a non-empty RcId.
        this.AddSubTable("ES_RepCase", "", "", "", false);
        this.AddFldInSub("ES_RepCase", "RcId", ESDataTypes.eString, "", "");
        this.AddFldInSub("ES_RepCase", "RtId", ESDataTypes.eString, "", "");
        this.AddFk("ES_RepCase", "RcId", "RcId", Enum_DelAction.none);
        this.AddFk("ES_CasePrtLog", "WiId", "WiId", Enum_DelAction.cascade);

        // Workflow case rows by PiId. deleteWis deletes them for the process instances whose items
        // it removes.
        this.AddSubTable("ES_WfCase", "", "", "", false);
        this.AddFldInSub("ES_WfCase", "PiId", ESDataTypes.eString, "", "", 20, true);
        this.AddFldInSub("ES_WfCase", "PId", ESDataTypes.eNumber, "", "");
        this.AddFk("ES_WfCase", "PiId", "PiId", Enum_DelAction.none);
        
    }
    /// <summary>
    /// Adds the three list views used by GetList(userId, ...), which calls this method on every
    /// run; Init_ does not declare them. Fields whose names start with an underscore are always
    /// selected by getGetListSelectStr, whatever showField says. The others carry display names and
    /// can be chosen or used for sorting. Each view table is then attached to this repository
    /// through JoinTrans, the same call setWiCompleted makes for ESImQ.
    /// </summary>
    private void joinCaseInfoTable()
    {
        this.AddSubTable("ES_v_Wi_todo", "", "", "", false);
        AddFldInSub("ES_v_Wi_todo", "TName", ESDataTypes.eString, GetDisplayName(Enum_DispName.ColName_TNAME));
        AddFldInSub("ES_v_Wi_todo", "CreByName", ESDataTypes.eString, GetDisplayName(Enum_DispName.ColName_CREBYNAME));
        AddFldInSub("ES_v_Wi_todo", "CreDate", ESDataTypes.eDate, GetDisplayName(Enum_DispName.ColName_CREDATE));
        AddFldInSub("ES_v_Wi_todo", "WiDesc", ESDataTypes.eString, GetDisplayName(Enum_DispName.ColName_RCDESC));
        AddFldInSub("ES_v_Wi_todo", "DlDate", ESDataTypes.eDate, GetDisplayName(Enum_DispName.ColName_DLDATE));
        AddFldInSub("ES_v_Wi_todo", "TodoUserId", ESDataTypes.eNumber);
        AddFldInSub("ES_v_Wi_todo", "_rcId", ESDataTypes.eString);
        AddFldInSub("ES_v_Wi_todo", "_wiId", ESDataTypes.eString);
        AddFldInSub("ES_v_Wi_todo", "_state1", ESDataTypes.eNumber);
        AddFldInSub("ES_v_Wi_todo", "_dlDate", ESDataTypes.eDate);
        AddFldInSub("ES_v_Wi_todo", "_First", ESDataTypes.eNumber);
        AddFldInSub("ES_v_Wi_todo", "_lockState", ESDataTypes.eNumber);
        AddFldInSub("ES_v_Wi_todo", "_lockDeleteState", ESDataTypes.eNumber);
        AddFldInSub("ES_v_Wi_todo", "_lstFiller", ESDataTypes.eString);
        AddFldInSub("ES_v_Wi_todo", "_del", ESDataTypes.eNumber);
        AddFldInSub("ES_v_Wi_todo", "_canWatchWfProc", ESDataTypes.eNumber);
        AddFldInSub("ES_v_Wi_todo", "_read", ESDataTypes.eNumber);
        AddFldInSub("ES_v_Wi_todo", "_tId", ESDataTypes.eNumber);
        AddFldInSub("ES_v_Wi_todo", "_canReturn", ESDataTypes.eNumber);
        AddFldInSub("ES_v_Wi_todo", "_saveRetData", ESDataTypes.eNumber);
        AddFldInSub("ES_v_Wi_todo", "_todoUserCanDel", ESDataTypes.eNumber);
        this.AddSubTable("ES_v_Wi_done", "", "", "", false);
        AddFldInSub("ES_v_Wi_done", "TName", ESDataTypes.eString, GetDisplayName(Enum_DispName.ColName_TNAME));
        AddFldInSub("ES_v_Wi_done", "CreByName", ESDataTypes.eString, GetDisplayName(Enum_DispName.ColName_CREBYNAME));
        AddFldInSub("ES_v_Wi_done", "CreDate", ESDataTypes.eDate, GetDisplayName(Enum_DispName.ColName_CREDATE));
        AddFldInSub("ES_v_Wi_done", "WiDesc", ESDataTypes.eString, GetDisplayName(Enum_DispName.ColName_RCDESC));
        AddFldInSub("ES_v_Wi_done", "DlDate", ESDataTypes.eDate, GetDisplayName(Enum_DispName.ColName_DLDATE));
        AddFldInSub("ES_v_Wi_done", "ComDate", ESDataTypes.eDate, GetDisplayName(Enum_DispName.ColName_COMDATE));
        AddFldInSub("ES_v_Wi_done", "ComByName_A", ESDataTypes.eString, GetDisplayName(Enum_DispName.ColName_REPLACERNAME_LSTFILL));
        AddFldInSub("ES_v_Wi_done", "ComBy", ESDataTypes.eNumber);
        AddFldInSub("ES_v_Wi_done", "_rcId", ESDataTypes.eString);
        AddFldInSub("ES_v_Wi_done", "_wiId", ESDataTypes.eString);
        AddFldInSub("ES_v_Wi_done", "_state1", ESDataTypes.eNumber);
        AddFldInSub("ES_v_Wi_done", "_dlDate", ESDataTypes.eDate);
        AddFldInSub("ES_v_Wi_done", "_First", ESDataTypes.eNumber);
        AddFldInSub("ES_v_Wi_done", "_lockState", ESDataTypes.eNumber);
        AddFldInSub("ES_v_Wi_done", "_lockDeleteState", ESDataTypes.eNumber); 
        AddFldInSub("ES_v_Wi_done", "_lstFiller", ESDataTypes.eString);
        AddFldInSub("ES_v_Wi_done", "_del", ESDataTypes.eNumber);
        AddFldInSub("ES_v_Wi_done", "_canWatchWfProc", ESDataTypes.eNumber);
        this.AddSubTable("ES_v_Wi_open", "", "", "", false);
        AddFldInSub("ES_v_Wi_open", "TName", ESDataTypes.eString, GetDisplayName(Enum_DispName.ColName_TNAME));
        AddFldInSub("ES_v_Wi_open", "CreByName", ESDataTypes.eString, GetDisplayName(Enum_DispName.ColName_CREBYNAME));
        AddFldInSub("ES_v_Wi_open", "CreDate", ESDataTypes.eDate, GetDisplayName(Enum_DispName.ColName_CREDATE));
        AddFldInSub("ES_v_Wi_open", "WiDesc", ESDataTypes.eString, GetDisplayName(Enum_DispName.ColName_RCDESC));
        AddFldInSub("ES_v_Wi_open", "DlDate", ESDataTypes.eDate, GetDisplayName(Enum_DispName.ColName_DLDATE));
        AddFldInSub("ES_v_Wi_open", "CheckoutBy", ESDataTypes.eNumber);
        AddFldInSub("ES_v_Wi_open", "_rcId", ESDataTypes.eString);
        AddFldInSub("ES_v_Wi_open", "_wiId", ESDataTypes.eString);
        AddFldInSub("ES_v_Wi_open", "_state1", ESDataTypes.eNumber);
        AddFldInSub("ES_v_Wi_open", "_dlDate", ESDataTypes.eDate);
        AddFldInSub("ES_v_Wi_open", "_First", ESDataTypes.eNumber);
        AddFldInSub("ES_v_Wi_open", "_lockState", ESDataTypes.eNumber);
        AddFldInSub("ES_v_Wi_open", "_lockDeleteState", ESDataTypes.eNumber);
        AddFldInSub("ES_v_Wi_open", "_lstFiller", ESDataTypes.eString);
        AddFldInSub("ES_v_Wi_open", "_del", ESDataTypes.eNumber);
        AddFldInSub("ES_v_Wi_open", "_canWatchWfProc", ESDataTypes.eNumber);
        BOTable t = SubTable("ES_v_Wi_todo");
        t.JoinTrans(this);
        t = SubTable("ES_v_Wi_done");
        t.JoinTrans(this);
        t = SubTable("ES_v_Wi_open");
        t.JoinTrans(this);
    }

    /// <summary>
    /// Builds a cWorkItem from main row recNo and marks it ExistsInDB. Enum fields are cast from
    /// stored ints without range checks. Task settings come from a linear scan of the ES_WfTask
    /// rows already in the buffer, and every row with a matching TId overwrites them, so the last
    /// match wins. When the current fetch loaded no ES_WfTask rows, or none match, RtId, TName and
    /// the task flags keep their cWorkItem defaults.
    /// </summary>
    private cWorkItem getOneWorkItem(int recNo = 0)
    {
        cWorkItem tmpWi = new cWorkItem();
        tmpWi.ExistsInDB = true;
        tmpWi.WiId = this.MainTable.GetFldValue<string>("WiId", recNo);
        tmpWi.RcId = this.MainTable.GetFldValue<string>("RcId", recNo);
        tmpWi.TId = this.MainTable.GetFldValue<int>("TId", recNo);
        tmpWi.PiId = this.MainTable.GetFldValue<string>("PiId", recNo);
        tmpWi.WiType = (CESEnum_wiType)this.MainTable.GetFldValue<int>("WiType", recNo);
        tmpWi.State = (CESEnum_wiState)this.MainTable.GetFldValue<int>("State", recNo);
        tmpWi.CreBy = this.MainTable.GetFldValue<int>("CreBy", recNo);
        tmpWi.CreByName = this.MainTable.GetFldValue<string>("CreByName", recNo);
        tmpWi.CreBy_A = this.MainTable.GetFldValue<int>("CreBy_A", recNo);
        tmpWi.CreByName_A = this.MainTable.GetFldValue<string>("CreByName_A", recNo);
        tmpWi.CreDate = this.MainTable.GetFldValue<DateTime>("CreDate", recNo);
        tmpWi.DlDate = this.MainTable.GetFldValue<DateTime>("DlDate", recNo);
        tmpWi.Desc = this.MainTable.GetFldValue<string>("WiDesc", recNo);
        tmpWi.ComBy = this.MainTable.GetFldValue<int>("ComBy", recNo);
        tmpWi.ComByName = this.MainTable.GetFldValue<string>("ComByName", recNo);
        tmpWi.ComBy_A = this.MainTable.GetFldValue<int>("ComBy_A", recNo);
        tmpWi.ComByName_A = this.MainTable.GetFldValue<string>("ComByName_A", recNo);
        tmpWi.ComDate = this.MainTable.GetFldValue<DateTime>("ComDate", recNo);
        tmpWi.CheckOutBy = this.MainTable.GetFldValue<int>("CheckoutBy", recNo);
        tmpWi.CheckOutByName = this.MainTable.GetFldValue<string>("CheckoutByName", recNo);
        tmpWi.State1 = (CESEnum_wiState1)this.MainTable.GetFldValue<int>("State1", recNo);
        tmpWi.RtnBy = this.MainTable.GetFldValue<int>("RtnBy", recNo);
        tmpWi.RtnByName = this.MainTable.GetFldValue<string>("RtnByName", recNo);
        tmpWi.RtnTime = this.MainTable.GetFldValue<DateTime>("RtnTime", recNo);
        tmpWi.RmdTime = this.MainTable.GetFldValue<DateTime>("RmdTime", recNo);
        tmpWi.First = this.MainTable.GetFldValue<int>("IsFirst", recNo);
        tmpWi.RemindText = this.MainTable.GetFldValue<string>("RemindText", recNo);
        tmpWi.AutoCommitType = (Enum_AutoCommitType)this.MainTable.GetFldValue<int>("AutoCommit", recNo);
        // canWatchWfProc starts true when the logged-in user completed this item. getWiTodo can
        // also set it later for to-do users, and nothing here sets it back to false.
        if (tmpWi.ComBy == this.m_oConnState.loginInfo.userId)
        {
            tmpWi.canWatchWfProc = true;
        }
        BOTable bots = null;
        bots = this.SubTable("ES_WfTask");
        for (int i = 0; i < bots.RecordNum; i++)
        {
            if (bots.GetFldValue<int>("TId", i) == tmpWi.TId)
            {
                tmpWi.RtId = bots.GetFldValue<string>("RtId", i);
                tmpWi.TName = bots.GetFldValue<string>("TName", i);
                tmpWi.wftaskCoManner = (CESEnum_wftaskCoManner)bots.GetFldValue<int>("Flag", i);
                tmpWi.IfReadOnly = bots.GetFldValue<int>("IfReadOnly", i) != 0 ? true : false;
                tmpWi.LogoutAfterCommit = bots.GetFldValue<int>("LogoutAfterCommit", i) != 0 ? true : false;
                tmpWi.SaveRetData = bots.GetFldValue<int>("SaveRetData", i) != 0 ? true : false;

                tmpWi.ReturnType = (CESEnum_wfTaskReturnType)bots.GetFldValue<int>("CanReturn", i);
                tmpWi.SavePrompt = bots.GetFldValue<string>("SavePrompt", i);
                tmpWi.BackData = bots.GetFldValue<int>("BackData", i) != 0 ? true : false;
            }
        }
        return tmpWi; 
    }
    /// <summary>
    /// Turns the ES_WiLink rows now in the buffer into the comma lists nextWi and prevWi. A row
    /// with PrevWiId=A and WiId=B appends B to A.nextWi and A to B.prevWi. A row is skipped unless
    /// both ids are keys of wis, so links to items outside the loaded set never show up.
    /// </summary>
    private void getWiprevWiNextWi(ref cWorkItems wis)
    {
        BOTable b = null;
        b = this.SubTable("ES_WiLink");
        cWorkItem tmpWi=null; 
        string wiId="";
        string prevWi = "";
        for (int i = 0; i < b.RecordNum; i++)
        { 
            prevWi = b.GetFldValue<string>("PrevWiId", i);
            wiId = b.GetFldValue<string>("WiId", i);
            if (wis.ContainsKey(prevWi) && wis.ContainsKey(wiId))
            {
                tmpWi = wis.Item(prevWi);
                Pubfunc.f_appItemToList(wiId, ref tmpWi.nextWi);
                tmpWi = wis.Item(wiId); 
                Pubfunc.f_appItemToList(prevWi, ref tmpWi.prevWi);
            }
        }
    }
    /// <summary>
    /// Copies PrevLstComDate onto each loaded item named in the view rows. Rows for ids not in wis
    /// are ignored, and when one id has several rows the last one read wins.
    /// </summary>
    private void getWiprevWiLstComDate(ref cWorkItems wis)
    {
        BOTable b = null;
        b = this.SubTable("ES_v_PrevWiLstComDate");
        cWorkItem tmpWi = null;
        string wiId = "";
        for (int i = 0; i < b.RecordNum; i++)
        {
            wiId = b.GetFldValue<string>("WiId", i);
            if (wis.ContainsKey(wiId))
            {
                tmpWi = wis.Item(wiId);
                tmpWi.prevWiLstComDate=b.GetFldValue<DateTime>("PrevLstComDate", i); 
            }
        }
    }
    /// <summary>
    /// Fills toUser and MailTo from the ES_v_Witodo rows in the buffer. A row is taken unless its
    /// item is in wiState_Wait or wiState_Open and the row's AccState is 2. For example, an item in
    /// wiState_Open with an AccState 2 row is skipped, while the same row for a completed item is
    /// kept. A kept row for the logged-in user also grants canWatchWfProc.
    /// </summary>
    private void getWiTodo(ref cWorkItems wis)
    {
        string userName="";
        string wiId="";
        cWorkItem tmpWi = null;
        BOTable b = null;
        b = this.SubTable("ES_v_Witodo"); 
        for (int i = 0; i < b.RecordNum; i++)
        {
            wiId = b.GetFldText("WiId",i);
            if (!wis.ContainsKey(wiId))
            {
                continue;
            }
            userName = b.GetFldText("UserName", i);
            tmpWi = wis.Item(wiId);
            if ((tmpWi.State != CESEnum_wiState.wiState_Wait && tmpWi.State != CESEnum_wiState.wiState_Open)
                || b.GetFldValue<int>("AccState", i) != 2)
            {
                Pubfunc.f_appItemToList(userName, ref tmpWi.toUser);
                Pubfunc.f_appItemToList(b.GetFldText("Email", i), ref tmpWi.MailTo);
                if (b.GetFldValue<int>("UserId", i) == this.m_oConnState.loginInfo.userId)
                {
                    tmpWi.canWatchWfProc = true;
                }
            }
        }
    }
 
    /// <summary>
    /// Writes one work item into main row recNo, then adds its link, to-do and virtual-item sub
    /// rows. CreDate is always set to the current time, and wi.CreDate is not used. WiId is passed
    /// twice, as the value and as the extra argument SetFldValue takes for that field.
    /// </summary>
    private void setOneWiIntoMainTable(cWorkItem wi,int recNo=0)
    {
        MainTable.SetFldValue("WiId", wi.WiId, wi.WiId, recNo);
        MainTable.SetFldValue("RcId", wi.RcId, recNo);
        MainTable.SetFldValue("TId", wi.TId, recNo);
        MainTable.SetFldValue("PiId", wi.PiId, recNo);
        MainTable.SetFldValue("WiType", wi.WiType, recNo);
        MainTable.SetFldValue("State", wi.State, recNo);
        MainTable.SetFldValue("CreBy", wi.CreBy, recNo);
        MainTable.SetFldValue("CreByName", wi.CreByName, recNo);
        MainTable.SetFldValue("CreBy_A", wi.CreBy_A, recNo);
        MainTable.SetFldValue("CreByName_A", wi.CreByName_A, recNo);
        MainTable.SetFldValueCurrentTime("CreDate",recNo);
        // A date whose year is below the previous calendar year counts as unset. A default
        // DateTime (year 1) always takes this branch and is stored as NULL. RmdTime below follows
        // the same rule.
        if (wi.DlDate.Year < (DateTime.Now.Year - 1))
        {
            MainTable.SetFldValue("DlDate", null, recNo, false, null, Enum_FldValueState.isNull);
        }
        else
        {
            MainTable.SetFldValue("DlDate", wi.DlDate, recNo);
        }
        // Cut to the 500 characters declared for WiDesc. Because wi is the caller's instance, this
        // also shortens Desc on the caller's object.
        if (wi.Desc.Length > 500)
        {
            wi.Desc = wi.Desc.Substring(0, 500);
        }
        MainTable.SetFldValue("WiDesc", wi.Desc, recNo);
        MainTable.SetFldValue("ComBy", wi.ComBy, recNo);
        MainTable.SetFldValue("ComByName", wi.ComByName, recNo);
        MainTable.SetFldValue("ComBy_A", wi.ComBy_A, recNo);
        MainTable.SetFldValue("ComByName_A", wi.ComByName_A, recNo);
        // ComDate is written only for completed items. A completed item whose ComDate fails the
        // same year test gets the current time instead, and for other states the column is left
        // unset.
        if (wi.State == CESEnum_wiState.wiState_Com)
        {
            if (wi.ComDate.Year < (DateTime.Now.Year - 1))
            {
                MainTable.SetFldValueCurrentTime("ComDate", recNo);
            }
            else
            {
                MainTable.SetFldValue("ComDate", wi.ComDate, recNo);
            }
        }
        MainTable.SetFldValue("State1", wi.State1, recNo);
        if (wi.RmdTime.Year < (DateTime.Now.Year - 1))
            MainTable.SetFldValue("RmdTime", null, recNo, false, null, Enum_FldValueState.isNull);
        else
            MainTable.SetFldValue("RmdTime", wi.RmdTime, recNo);
        MainTable.SetFldValue("IsFirst", wi.First, recNo);
        MainTable.SetFldValue("RemindText", wi.RemindText, recNo);
        MainTable.SetFldValue("AutoCommit", (int)wi.AutoCommitType, recNo);
        setWiLinkAndWiTodo(ref wi);
    }
    /// <summary>
    /// Appends sub rows after the rows already in each sub table buffer, starting at RecordNum.
    /// Calling it for several items in addWi(cWorkItems) therefore stacks their rows instead of
    /// overwriting them. One ES_WiLink row is written per comma-separated entry of prevWi. One
    /// ES_WiTodo row is written per entry of toId, and only when toId is non-empty.
    /// </summary>
    private void setWiLinkAndWiTodo(ref cWorkItem wi)
    {
        BOTable b = null;
        int maxRec = 0;
        int recNo=0;
        b = this.SubTable("ES_WiLink");
        maxRec = b.RecordNum; 
        string[] prevWiIds = wi.prevWi.Split(',');
        for (int i = 0; i < prevWiIds.Length; i++)
        {
            recNo = maxRec + i;
            b.SetFldValue("PrevWiId", prevWiIds[i], recNo);
            b.SetFldValue("WiId", wi.WiId, recNo);
        } 
        if (!string.IsNullOrEmpty(wi.toId))
        {
            b = this.SubTable("ES_WiTodo");
            maxRec = b.RecordNum;
            string[] userIds = wi.toId.Split(','); 
            for (int i = 0; i < userIds.Length; i++)
            {
                recNo = maxRec + i;
                b.SetFldValue("WiId", wi.WiId, recNo);
                b.SetFldValue("UserId", userIds[i],recNo);
            }
        }
        // Grouping items of type JointWi or MultiFillVWi also get one ES_VirtualWi row carrying
        // SubWiNum and SubWiComp. They also get one ES_VWiGroup row per comma-separated member id
        // in subWi.
        if (wi.WiType == CESEnum_wiType.JointWi || wi.WiType == CESEnum_wiType.MultiFillVWi)
        {
            string[] tmpWiIds = wi.subWi.Split(',');
            b = this.SubTable("ES_VirtualWi");
            maxRec = b.RecordNum;
            recNo = maxRec;

            b.SetFldValue("WiId", wi.WiId, recNo);
            b.SetFldValue("WiType", wi.WiType, recNo);
            b.SetFldValue("SubWiNum", wi.SubWiNum, recNo);
            b.SetFldValue("SubWiComp", wi.SubWiComp, recNo);
            b = this.SubTable("ES_VWiGroup");
            maxRec = b.RecordNum;
            for (int i = 0; i < tmpWiIds.Length; i++)
            {
                recNo = maxRec + i;
                b.SetFldValue("SubWiId", tmpWiIds[i], recNo);
                b.SetFldValue("WiId", wi.WiId, recNo);
            }
        } 
    }

    /// <summary>
    /// Sets readOnlyOrCheckedOut in two steps. First the item is looked up together with an
    /// ES_WfTask filter IfReadOnly = 1; any row means its task is read-only, and the method returns
    /// true. Otherwise a CheckOutBysesId filter is added to the WiId filter still in place from the
    /// first query, so the second lookup finds the item only when that session holds it.
    /// </summary>
    internal void getWiReadOnlyOrCheckedOut(string wiId, string sesId, ref bool readOnlyOrCheckedOut)
    {
        ClearValuesAndFilter();
        MainTable.SetFilter("WiId", wiId);
        SubTable("ES_WfTask").SetFilter("IfReadOnly", 1);
        if (!GetOne(true, "", "", false, false))
        {
            ThrowError(MainTable.ErrInfo);
        }
        if (MainTable.RecordNum > 0)
        {
            readOnlyOrCheckedOut = true;
            return;
        }
        MainTable.SetFilter("CheckOutBysesId", sesId);
        if (!MainTable.GetOne("WiId", false))
        {
            ThrowError(MainTable.ErrInfo);
        }
        readOnlyOrCheckedOut = MainTable.RecordNum > 0;
    }

    /// <summary>
    /// Builds the schedule XML for one process instance. It loads the items with links, task
    /// settings, to-do users and predecessor dates, adds template names, folds away transfer and
    /// joint items, sorts, and emits one wi element per item. With simple set, items the user may
    /// not watch are hidden unless they neighbour a visible one. _wiId receives the first emitted
    /// item's id, and any exception is recorded with SetErr and gives false.
    /// </summary>
    internal bool getSchedule(string rcId, ref string outXmlStr, ref string _wiId,bool simple=false)
    {
        try
        {
            ClearValuesAndFilter();
            // The rcId argument is matched against PiId, so callers pass a process instance id
            // here.
            MainTable.SetFilter("PiId", rcId);
            string links = "ES_WiLink,ES_WfTask,ES_v_Witodo,ES_v_PrevWiLstComDate";
            string cols = "WiId,WiDesc,TId,State,State1,ComDate,ComBy,ComByName,CreDate,RtnByName,"
                + "CheckOutBy,CheckOutByName,WiType,RcId,AutoCommit";
            // The link list makes the fetch also load ES_WiLink, ES_WfTask, ES_v_Witodo and
            // ES_v_PrevWiLstComDate rows, which getOneWorkItem and the helpers below read from the
            // buffers. A failed fetch returns false directly, outside the catch.
            if (!GetList(true, false, "CreDate", false,cols,links)) return false;
            //--获取环节名称
            cTmpRepo tp = new cTmpRepo();
            // Template names are looked up by RtId in the full list cTmpRepo returns. An item
            // whose RtId is empty or unknown keeps its default RtName.
            tp.Connect(this.st);
            cTmps tps = tp.GetAll();
            cWorkItems wis = new cWorkItems();
            cWorkItem wi = null;
            for (int i = 0; i < this.MainTable.RecordNum; i++)
            {
                wi = getOneWorkItem(i);
                if (!string.IsNullOrEmpty(wi.RtId) && tps.ContainsKey(wi.RtId))
                {
                    wi.RtName = tps.Item(wi.RtId).RtName;
                }
                wis.Add(wi.WiId, wi);
            }
            // Order matters. prevWi and nextWi must be filled before getTransOrInof rewrites them,
            // and getWiTodo must run before the loop below reads canWatchWfProc for the show
            // attribute.
            getWiprevWiNextWi(ref wis);
            getWiprevWiLstComDate(ref wis);
            getWiTodo(ref wis);
            // Items removed here never get a Count, so their ids are also dropped from prevwiCount
            // further down.
            getTransOrInof(ref wis);
            // Sorting comes after removal, so Count is the 1-based position in the sorted list of
            // remaining items.
            wis.Sort();
            System.Xml.XmlDocument dom = new System.Xml.XmlDocument();
            System.Xml.XmlElement domEle = dom.CreateElement("wis");
            XmlElement xE = null;
            DateTime dateStart;
            dateStart = new DateTime();
            // oCount maps each WiId to its Count so prevwi ids can later be turned into positions.
            // It is filled before simple mode removes hidden nodes, so positions keep their gaps
            // after filtering.
            Dictionary<string, int> oCount = new Dictionary<string, int>();
            for (int i = 0; i < wis.Count; i++)
            {
                wi = wis.Item(i);
                xE = dom.CreateElement("wi");
                domEle.AppendChild(xE);
                xE.SetAttribute("Count", (i + 1).ToString());
                oCount.Add(wi.WiId, i + 1); 
                // Without simple every node is shown. With it, show is 0 only for items that
                // canWatchWfProc did not mark.
                xE.SetAttribute("show", simple && !wi.canWatchWfProc ? "0" : "1");
                xE.SetAttribute("name", wi.TName);
                xE.SetAttribute("rtId", wi.RtId);
                xE.SetAttribute("rtName", wi.RtName);
                xE.SetAttribute("credate",wi.CreDate.ToString("G"));
                xE.SetAttribute("state", wi.StateDesc);
                xE.SetAttribute("type", ((int)wi.WiType).ToString());
                xE.SetAttribute("comname", wi.ComByName);
                xE.SetAttribute("comby", wi.ComBy.ToString());
                // dateStart is the default DateTime. comdate is therefore written only for
                // completed items whose ComDate is later than that, and all others get an empty
                // attribute.
                if (wi.State == CESEnum_wiState.wiState_Com && wi.ComDate > dateStart)
                    xE.SetAttribute("comdate", wi.ComDate.ToString("G"));
                else
                    xE.SetAttribute("comdate", "");
                xE.SetAttribute("desc", wi.Desc);
                xE.SetAttribute("i", wi.WiId);
                xE.SetAttribute("s", ((int)wi.State).ToString());
                xE.SetAttribute("fg", ((int)wi.wftaskCoManner).ToString());
                xE.SetAttribute("s1", ((int)wi.State1).ToString());
                xE.SetAttribute("rtn", wi.RtnByName);
                xE.SetAttribute("touser", wi.toUser);
                xE.SetAttribute("prevwi", wi.prevWi);
                xE.SetAttribute("nextwi", wi.nextWi);
                xE.SetAttribute("NextCount", wi.NextCount.ToString());
                xE.SetAttribute("prevCount", wi.prevCount.ToString());
                // Placeholder, replaced after filtering by the positions of the predecessors.
                xE.SetAttribute("prevwiCount", "");
                xE.SetAttribute("rcId", wi.RcId);
                xE.SetAttribute("autoCommitTypeDesc", wi.AutoCommitDesc);
            }
            //-- 过滤简单模式.
            string[] strArr = null;
            // Widens the visible set by one neighbour step and repeats until the count of show=1
            // nodes stops changing. s2 holds every id that is either processed or already marked,
            // and a node is processed only while its id is absent from s2. A node made visible as
            // a neighbour therefore enters s2 before it is processed, and its own neighbours are
            // not marked. With A→B→C and only C visible, C marks B, the next pass finds both in
            // s2, and A stays hidden.
            if (simple)
            {
                int wiCo = 0;
                int wiAc = 0;
                XmlNodeList nodeList = domEle.SelectNodes("wi[@show=1]");
                wiAc = nodeList.Count;
                string ss = "";
                string s2 = "";
                string wiId = "";
                while (wiAc != wiCo)
                {
                    wiCo = wiAc;
                    foreach (XmlElement xEle in nodeList)
                    {
                        wiId = xEle.GetAttribute("i");
                        if (!Pubfunc.f_itemExists(wiId, s2))
                        {
                            Pubfunc.f_appItemToList(wiId, ref s2);
                            ss = xEle.GetAttribute("prevwi");
                            Pubfunc.f_mergeSet(xEle.GetAttribute("nextwi"), ref ss);
                            strArr = ss.Split(',');
                            for (int i = 0; i < strArr.Length; i++)
                            {
                                if (!Pubfunc.f_itemExists(strArr[i], s2))
                                {
                                    // The id is placed inside a single-quoted XPath literal. A
                                    // missing node is skipped, but its id is still recorded in s2.
                                    xE = (XmlElement)domEle.SelectSingleNode(String.Format("wi[@i='{0}']", strArr[i]));
                                    if (xE != null) xE.SetAttribute("show", "1");
                                    Pubfunc.f_appItemToList(strArr[i], ref s2);
                                }
                            }
                        }
                    }
                    nodeList = domEle.SelectNodes("wi[@show=1]");
                    wiAc = nodeList.Count;
                }
                // Once the loop settles, every node still marked show=0 is removed, so the output
                // holds only visible items.
                nodeList = domEle.SelectNodes("wi[@show=0]");
                foreach (XmlNode xN in nodeList)
                {
                    domEle.RemoveChild(xN);
                }
            }
            string s = "";
            string s3 = "";
            // Rewrites each node's prevwi as the Count positions of its predecessors. For example,
            // prevwi "W5,W9" with oCount entries 3 and 7 gives prevwiCount "3,7". Ids without an
            // entry in oCount are left out, and nodes with an empty prevwi keep the empty
            // placeholder.
            foreach (XmlElement xEle in domEle.ChildNodes)
            {
                s = Pubfunc.getNodeAttr(xEle, "prevwi", "");
                if (s == "") continue;
                s3 = "";
                strArr = s.Split(',');
                for (int i = 0; i < strArr.Length; i++)
                {
                    if (oCount.ContainsKey(strArr[i]))
                        Pubfunc.f_appItemToList(oCount[strArr[i]].ToString(), ref s3);
                }
                xEle.SetAttribute("prevwiCount", s3);
            }
            // _wiId keeps the value the caller passed in when no nodes remain.
            if (domEle.ChildNodes.Count > 0)
            {
                xE = (XmlElement)domEle.ChildNodes.Item(0);
                _wiId = xE.GetAttribute("i");
            }
            outXmlStr = domEle.OuterXml;
            return true;
        }
        catch (Exception e)
        {
            SetErr("Error in cProcInst.GetSchedule: " + e.Message, CESEnum_ErrType.Customed);
            return false;
        }
    }
    /// <summary>
    /// Folds items of type TransWi, JointWi, InWi or ParallelTransWi out of the graph. For each
    /// such item T, the walk over prevWi gives the nearest predecessors with isRouteOrOutWi set,
    /// and the walk over nextWi gives the nearest such successors. Every item listing T in prevWi
    /// gets T replaced by T's predecessors, every item listing T in nextWi gets T's successors, and
    /// T is then removed from wis. For example, A→T→B, with A and B route items, ends as A→B.
    /// </summary>
    private void getTransOrInof(ref cWorkItems wis)
    {
        string tIds = "";
        string tNames = "";
        Dictionary<string, string> oPrevCountByWi = new Dictionary<string, string>();
        Dictionary<string, string> oNextCountByWi = new Dictionary<string, string>();
        foreach (cWorkItem wi in wis)
        {
            //对转交任务和协作任务，计算其节点下有无并行路由的到达环节。
            if (wi.WiType == CESEnum_wiType.TransWi || wi.WiType == CESEnum_wiType.JointWi
                ||wi.WiType==CESEnum_wiType.InWi ||wi.WiType==CESEnum_wiType.ParallelTransWi)
            {
                HashSet<string> hsWiId = null;
                tIds = f_getParallelNextCount(wis, wi, ref hsWiId);
                oPrevCountByWi.Add(wi.WiId, tIds);
                // hsWiId is reset to null before each walk, so both walks start with an empty
                // visited set.
                hsWiId = null; 
                tNames = f_getParallelPrevCount(wis, wi,ref hsWiId);
                oNextCountByWi.Add(wi.WiId, tNames);
            }
        }
        //所有上级列表或下级列表为转交任务和协作或会签或跳转/不计入的环节时，用有效的下级任务或上级任务替换该环节. 
        foreach (string wiId in oPrevCountByWi.Keys)
        {
            foreach (cWorkItem wi in wis)
            {
                if (Pubfunc.f_itemExists(wiId, wi.prevWi))
                {
                    Pubfunc.f_removeItemFromList(wiId, ref wi.prevWi);
                    Pubfunc.f_mergeSet(oPrevCountByWi[wiId], ref wi.prevWi);
                }
            }
        }
        foreach (string wiId in oNextCountByWi.Keys)
        {
            foreach (cWorkItem wi in wis)
            {
                if (Pubfunc.f_itemExists(wiId, wi.nextWi))
                {
                    Pubfunc.f_removeItemFromList(wiId, ref wi.nextWi);
                    Pubfunc.f_mergeSet(oNextCountByWi[wiId], ref wi.nextWi);
                }
            }
        }
        // Removal happens only after both rewrite passes have enumerated wis. Both dictionaries
        // hold the same keys, so either one lists the items to remove.
        foreach (string wiId in oPrevCountByWi.Keys)
        {
            wis.Remove(wiId);
        }
    }
    /// <summary>
    /// Depth-first walk backwards over prevWi. Each predecessor found in wis is collected when
    /// isRouteOrOutWi is true and walked through recursively otherwise; ids absent from wis are
    /// ignored. hsWiId is shared by reference across the recursion, so an item reached twice or
    /// through a cycle is walked once and the recursion ends. An empty prevWi returns an empty
    /// string.
    /// </summary>
    private string f_getParallelNextCount(cWorkItems wis, cWorkItem wi,ref HashSet<string> hsWiId)
    {
        string preWis = wi.prevWi;
        if (string.IsNullOrEmpty(preWis))
            return "";
        string rtStr = "";
        string[] strArr = preWis.Split(',');
        cWorkItem tmpWi = null;
        if (hsWiId == null)
            hsWiId = new HashSet<string>();
        hsWiId.Add(wi.WiId);
        for (int i = 0; i < strArr.Length; i++)
        {
            if (wis.ContainsKey(strArr[i]))
            {
                tmpWi = wis.Item(strArr[i]);
                if (tmpWi.isRouteOrOutWi)
                {
                    Pubfunc.f_appItemToList(tmpWi.WiId, ref rtStr);
                }
                else if (!hsWiId.Contains(tmpWi.WiId))
                {
                    Pubfunc.f_mergeSet(f_getParallelNextCount(wis, tmpWi,ref hsWiId), ref rtStr);
                }
            }
        }
        return rtStr;
    }
    /// <summary>
    /// Mirror of f_getParallelNextCount that walks forwards over nextWi, with the same stop, skip
    /// and visited-set rules.
    /// </summary>
    private string f_getParallelPrevCount(cWorkItems wis, cWorkItem wi,ref HashSet<string> hsWiId)
    {
        string nextWis = wi.nextWi;
        if (string.IsNullOrEmpty(nextWis))
            return "";
        string rtStr = "";
        string[] strArr = nextWis.Split(',');
        cWorkItem tmpWi =  null;
        if (hsWiId == null)
            hsWiId = new HashSet<string>();
        hsWiId.Add(wi.WiId);
        for (int i = 0; i < strArr.Length; i++)
        {
            if (wis.ContainsKey(strArr[i]))
            {
                tmpWi = wis.Item(strArr[i]);
                if (tmpWi.isRouteOrOutWi)
                {
                    Pubfunc.f_appItemToList(tmpWi.WiId, ref rtStr);
                }
                else if (!hsWiId.Contains(tmpWi.WiId))
                {
                    Pubfunc.f_mergeSet(f_getParallelPrevCount(wis, tmpWi,ref hsWiId), ref rtStr);
                }
            }
        }
        return rtStr;
    }
    /// <summary>
    /// Collects into wis the successors of wiId. It continues through successors that are
    /// delByProcess, or read-only and completed, so the caller also gets the first successors that
    /// are neither. The start item is fetched with getWorkItem when missing, before the buffers are
    /// cleared for the link query. Only items not yet in wis are recursed into, which bounds the
    /// recursion even when links form a cycle.
    /// </summary>
    internal void getNextWis(string wiId, ref cWorkItems wis)
    {
        cWorkItem wi;
        if (!wis.ContainsKey(wiId))
        {
            wi = getWorkItem(wiId);
            wis.Add(wiId, wi);
        }
        ClearValuesAndFilter();
        BOTable b = SubTable("ES_WiLink");
        // The filter sits on ES_WiLink, so main rows are limited to items that have a link row
        // whose PrevWiId is wiId.
        b.SetFilter("PrevWiId", wiId);
        if (!GetList(false, false, "", false, "WiId,WiType,State,State1,ComByName,IsFirst,WiType,TId,RcId,ComDate", "ES_WiLink,ES_WfTask"))
        {
            ThrowError(ErrInfo);
        }
        cWorkItems nextWis = new cWorkItems();
        cWorkItem tmpWi = null;
        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            tmpWi = getOneWorkItem(i);
            if (!wis.ContainsKey(tmpWi.WiId))
            {
                nextWis.Add(tmpWi.WiId, tmpWi);
                wis.Add(tmpWi.WiId, tmpWi);
            }
        }
        // Relinks the whole wis with this fetch's link rows, so the new items and wiId get their
        // prevWi and nextWi entries.
        getWiprevWiNextWi(ref wis);
        foreach (cWorkItem nextWi in nextWis)
        {
            if (nextWi.delByProcess)
            {
                getNextWis(nextWi.WiId, ref wis);
            }
            if (nextWi.IfReadOnly && nextWi.State == CESEnum_wiState.wiState_Com)
            {
                getNextWis(nextWi.WiId, ref wis);
            }
        }
    }
    /// <summary>
    /// Resolves the case's RtId from ES_RepCase, calling ThrowError when no row exists. It then
    /// loads all items of the case with links, task settings and predecessor dates. The items are
    /// sorted and appended to wis from the last sorted position to the first, so wis receives them
    /// in reverse of the cWorkItems sort order. An empty case leaves wis unchanged, but rtId is
    /// still set.
    /// </summary>
    internal void getRcWorkItems(string rcId, ref string rtId, ref cWorkItems wis)
    {
        ClearValuesAndFilter();
        BOTable bo = SubTable("ES_RepCase");
        bo.SetFilter("RcId", rcId);
        if (!bo.GetOne("RtId", false))
        {
            ThrowError(bo.ErrInfo);
        }
        if (bo.RecordNum == 0)
        {
            ThrowError(string.Format("Cannot find the rtId of '{0}'", rcId));
        }
        rtId = bo.GetFldText("RtId", 0);
        ClearValuesAndFilter();
        MainTable.SetFilter("RcId", rcId);
        if (!GetList(false, false, "", false, "WiId,WiType,State,State1,ComByName,IsFirst,WiType,TId,RcId,ComDate,PiId", "ES_WiLink,ES_WfTask,ES_v_PrevWiLstComDate"))
        {
            ThrowError(ErrInfo);
        }
        if (MainTable.RecordNum == 0)
        {
            return;
        }
        cWorkItems rcWis = new cWorkItems();
        cWorkItem tmpWi = null;
        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            tmpWi = getOneWorkItem(i);
            rcWis.Add(tmpWi.WiId, tmpWi);
        }
        getWiprevWiNextWi(ref rcWis);
        getWiprevWiLstComDate(ref rcWis);
        rcWis.Sort();
        for (int i = rcWis.Count - 1; i >= 0; i--)
        {
            tmpWi = rcWis.Item(i);
            wis.Add(tmpWi.WiId, tmpWi);
        }
    }
    /// <summary>
    /// Adds to rcIds every case reachable from fromRcIds through ES_v_WiLinkRc, following links
    /// transitively. Each round queries only the ids first seen in the previous round, and an id
    /// already in rcIds is not followed again, so cycles end. For example, with links R1→R2 and
    /// R2→R1 and a start of "R1" with empty rcIds, round one adds R2 and round two adds R1. Round
    /// three finds R2 already present and stops.
    /// </summary>
    internal void getLinkedRcIds(string fromRcIds, ref string rcIds)
    {
        BOTable b = SubTable("ES_v_WiLinkRc");
        b.ClearValuesAndFilter();
        b.SetFilterIn("fromRcId", fromRcIds, false, ',');
        if (!b.GetList(true, "toRcId", "", false, 0))
        {
            ThrowError(b.ErrInfo);
        }
        if (b.RecordNum == 0)
        {
            return;
        }
        string newRcIds = "";
        string toRcId = "";
        for (int i = 0; i < b.RecordNum; i++)
        {
            toRcId = b.GetFldText("toRcId", i);
            if (!Pubfunc.f_itemExists(toRcId, rcIds))
            {
                Pubfunc.f_appItemToList(toRcId, ref rcIds);
                Pubfunc.f_appItemToList(toRcId, ref newRcIds);
            }
        }
        if (string.IsNullOrEmpty(newRcIds))
        {
            return;
        }
        getLinkedRcIds(newRcIds, ref rcIds);
    }
    /// <summary>
    /// Runs two queries. The first gets the PiId values of the items in the cases listed in rcIds,
    /// joined by LinkFldValue into one comma list. The second gets the RcId of every ParallelWi
    /// item in those process instances, and each is appended to parallelRcIds. An empty result at
    /// either step returns with parallelRcIds unchanged.
    /// </summary>
    internal void getParallelRcIds(string rcIds, ref string parallelRcIds)
    {
        MainTable.ClearValuesAndFilter();
        MainTable.SetFilterIn("RcId", rcIds, false, ',');
        if (!MainTable.GetList(true, "PiId", "", false, 0))
        {
            ThrowError(MainTable.ErrInfo);
        }
        if (MainTable.RecordNum == 0)
        {
            return;
        }
        string piIds = MainTable.LinkFldValue("PiId", "", ",");
        MainTable.ClearValuesAndFilter();
        MainTable.SetFilterIn("PiId", piIds, false, ',');
        MainTable.SetFilter("WiType", CESEnum_wiType.ParallelWi);
        if (!MainTable.GetList(false, "RcId", "wiId", false, 0))
        {
            ThrowError(MainTable.ErrInfo);
        }
        if (MainTable.RecordNum == 0)
        {
            return;
        }
        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            Pubfunc.f_appItemToList(MainTable.GetFldText("RcId", i), ref parallelRcIds);
        }
    }
    /// <summary>
    /// Loads one item with its ES_WfTask settings. ThrowError is called on a failed query and again
    /// when no row matches the id.
    /// </summary>
    internal cWorkItem getWorkItem(string wiId)
    {
        ClearValuesAndFilter();
        MainTable.SetFilter("WiId", wiId);
        string cols = "WiId,RcId,TId,PiId,WiType,State,CreBy,CreByName,CreBy_A,CreByName_A,CreDate,DlDate,WiDesc,ComBy,ComByName,ComBy_A,ComByName_A,COmDate,CheckoutBY,"
                       + "CheckoutByName,State1,RtnBy,RtnByName,RtnTime,RmdTime,IsFirst,RemindText"; 
        if (!GetOne(false, "ES_WfTask", cols, true, false))
        {
            ThrowError(this.ErrInfo);
        }
        if (this.MainTable.RecordNum == 0)
        {
            ThrowError(string.Format("Workitem {0} does not exist.", wiId));
        }
        cWorkItem wi = getOneWorkItem();
        return wi;
    }
    public cWorkItem GetOne(string wiId)
    {
        return getWorkItem(wiId);
    }
    /// <summary>
    /// Returns the first item by ComDate descending among those matching the instance, case, task
    /// and state with IsFirst above 0. Returns null when none match.
    /// </summary>
    internal cWorkItem getOne(string piId, string rcId, int tId, CESEnum_wiState state)
    {
        this.ClearValues();
        this.ClearFilter();
        this.MainTable.SetFilter("PiId", piId);
        this.MainTable.SetFilter("RcId", rcId);
        this.MainTable.SetFilter("TId", tId);
        this.MainTable.SetFilter("State", (int)state);
        this.MainTable.SetFilter("IsFirst", 0, ">");
        
        string cols = "WiId,WiType,State,State1,ComByName,IsFirst,WiType,RcId,TId,PiId,ComBy";
        bool isDesc = true;
        if (!GetList(true, false, "ComDate Desc", isDesc, cols))
        {
            this.ThrowError(ErrInfo);
        }
        if (this.MainTable.RecordNum == 0)
        {
            return null;
        }
        cWorkItem tmpWi =getOneWorkItem(0);
        return tmpWi;
    }

    /// <summary>
    /// Loads the waiting items of one task in one process instance. allFinished is set true when at
    /// least one such item exists; otherwise it is false and an empty collection comes back. For
    /// found items, predecessor lists are filled from ES_WiLink and member lists from ES_VWiGroup,
    /// both queried with an IN filter over the comma-joined ids.
    /// </summary>
    internal cWorkItems getWorkItemsBelongToP(cWfTask preTask, string pi, ref bool allFinished)
    {
        ClearValuesAndFilter();//清除已有条件。
        MainTable.SetFilter("PiId", pi);
        MainTable.SetFilter("TId", preTask.TId);
        MainTable.SetFilter("State", CESEnum_wiState.wiState_Wait);
        if (!GetList(true, false, "", false, "WiId,WiType,State,State1,ComByName,IsFirst,WiType,RcId,TId,PiId,ComBy", "ES_WfTask"))
        {
            this.ThrowError(ErrInfo);
        }
        cWorkItems rtWorkItems = new cWorkItems();
        allFinished = this.MainTable.RecordNum > 0;
        if (!allFinished)
            return rtWorkItems;

        cWorkItem tmpWi = null;
        string tmpStr = "";
        for (int i = 0; i < this.MainTable.RecordNum; i++)
        {
            tmpWi = getOneWorkItem(i);
            rtWorkItems.Add(tmpWi.WiId, tmpWi);
            if (i > 0)
                tmpStr += ",";
            tmpStr += tmpWi.WiId;
        }
        BOTable b = SubTable("ES_WiLink");
        b.ClearValuesAndFilter();
        b.SetFilterIn("WiId", tmpStr,false);
        if (!b.GetList(false, "WiId,PrevWiId", "", false, 0))
        {
            this.ThrowError(b.ErrInfo);
        }
        string tmpWiId = "";
        for (int i = 0; i < b.RecordNum; i++)
        {
            tmpWiId = b.GetFldText("WiId", i);
            tmpWi = rtWorkItems.Item(tmpWiId);
            Pubfunc.f_appItemToList(b.GetFldText("PrevWiId", i), ref tmpWi.prevWi);
        }

        b = SubTable("ES_VWiGroup");
        b.ClearValuesAndFilter();
        b.SetFilterIn("WiId", tmpStr,false);
        if (!b.GetList(false, "WiId,SubWiId,SubState", "", false, 0))
        {
            this.ThrowError(b.ErrInfo);
        }
        // Each member row adds its SubWiId to subWi and raises SubWiComp by one when SubState
        // equals wiState_Com. The count is added on top of whatever SubWiComp the item already
        // held, so three member rows with two completed add 2.
        for (int i = 0; i < b.RecordNum; i++)
        {
            tmpWiId = b.GetFldText("WiId", i);
            tmpWi = rtWorkItems.Item(tmpWiId);
            Pubfunc.f_appItemToList(b.GetFldText("SubWiId", i), ref tmpWi.subWi);
            if (b.GetFldValue<int>("SubState", i) == (int)CESEnum_wiState.wiState_Com)
                tmpWi.SubWiComp++;
        }
        return rtWorkItems;
       
    }

    /// <summary>
    /// Single-item form of getWorkItemsBelongToP, with the same filters and allFinished rule. Only
    /// the first row is used, and its predecessors and members are queried by its WiId. Returns
    /// null when nothing is waiting.
    /// </summary>
    internal cWorkItem getWi(cWfTask preTask, string pi, ref bool allFinished)
    {
        ClearValuesAndFilter();//清除已有条件。
        MainTable.SetFilter("PiId", pi);
        MainTable.SetFilter("TId", preTask.TId);
        MainTable.SetFilter("State", CESEnum_wiState.wiState_Wait);
        if (!GetList(true, false, "", false, "WiId,WiType,State,State1,ComByName,IsFirst,WiType,RcId,TId,PiId,ComBy", "ES_WfTask"))
        {
            this.ThrowError(ErrInfo);
        }
        allFinished = this.MainTable.RecordNum > 0;
        if (!allFinished)
            return null;
        cWorkItem rtWi = getOneWorkItem(0);
        BOTable b = SubTable("ES_WiLink");
        b.ClearValuesAndFilter();
        b.SetFilter("WiId", rtWi.WiId);
        if (!b.GetList(false, "PrevWiId", "", false, 0))
        {
            this.ThrowError(b.ErrInfo);
        }
        for (int i = 0; i < b.RecordNum; i++)
        {
            Pubfunc.f_appItemToList(b.GetFldText("PrevWiId", i), ref rtWi.prevWi);
        }

        b = SubTable("ES_VWiGroup");
        b.ClearValuesAndFilter();
        b.SetFilter("WiId", rtWi.WiId);
        if (!b.GetList(false, "SubWiId,SubState", "", false, 0))
        {
            this.ThrowError(b.ErrInfo);
        }
        for (int i = 0; i < b.RecordNum; i++)
        {
            Pubfunc.f_appItemToList(b.GetFldText("SubWiId", i), ref rtWi.subWi);
            if (b.GetFldValue<int>("SubState", i) == (int)CESEnum_wiState.wiState_Com)
                rtWi.SubWiComp++;
        }
        return rtWi;
    }
    /// <summary>
    /// Undoes the completion of a grouping item of type JointWi or MultiFillVWi; other types return
    /// at once. Members in State 3 have their done rows copied back to ES_WiTodo and deleted from
    /// ES_WiTodo_Done, then are set to State 0. The grouping item is reset to State 0 with its
    /// completer fields cleared. The copy must come before the delete, and both before the member
    /// state update, because all three select members by State 3. The same paras object supplies
    /// the single WiId parameter to each statement.
    /// </summary>
    internal void deleteVirtualWi(cWorkItem wi)
    {
        if (wi.WiType != CESEnum_wiType.JointWi && wi.WiType != CESEnum_wiType.MultiFillVWi)
            return;
        string sql = "";
        cESParams paras = new cESParams();
        DBHelper.SetCol(ref paras, "WiId", wi.WiId, CLDBCommon.ESDataTypes.eString);
      
        sql = "insert into ES_WiTodo(WiId,UserId) select d.WiId,d.UserId from ES_WiTodo_Done d, ES_WorkItem wi, ES_VWiGroup g"
            + " where g.WiId=? and wi.State=3 and g.SubWiId=wi.WiId and wi.WiId=d.WiId";
        m_oDba.ExecSql(ref sql, paras, null);
        sql = "delete d from ES_WiTodo_Done d, ES_WorkItem wi, ES_VWiGroup g"
            + " where g.WiId=? and wi.State=3 and g.SubWiId=wi.WiId and wi.WiId=d.WiId";
        // SQL Server accepts the DELETE alias FROM join form, while other systems get an EXISTS
        // subquery that selects the same done rows. The UPDATE below switches syntax the same way.
        if (m_oDba.DBMSType != DBMSTypes.eSqlServer)
        {
            sql = "delete from ES_WiTodo_Done d"
            + " where exists( select * from ES_WorkItem wi, ES_VWiGroup g"
            + " where g.WiId=? and wi.State=3 and g.SubWiId=wi.WiId and wi.WiId=d.WiId)";
        }
        m_oDba.ExecSql(ref sql, paras, null);
        sql = "update wi set State=0 from ES_WorkItem wi,ES_VWiGroup g where g.WiId=? and wi.State=3 and wi.WiId=g.SubWiId";
        if (m_oDba.DBMSType != DBMSTypes.eSqlServer)
        {
            sql = "update ES_WorkItem wi set State=0 from ES_VWiGroup g where g.WiId=? and wi.State=3 and wi.WiId=g.SubWiId";
        }
        m_oDba.ExecSql(ref sql, paras, null);
        sql = "update ES_WorkItem set State=0,ComBy=0,ComByName='',ComBy_A=0,ComByName_A='' where WiId=?";
        m_oDba.ExecSql(ref sql, paras, null);
        // A JointWi is deleted outright when none of its members has State 2 or above. Group and
        // virtual rows whose WiId no longer exists in ES_WorkItem are then removed. A MultiFillVWi
        // is only reset.
        if (wi.WiType == CESEnum_wiType.JointWi)
        {
            sql = "delete {0} from ES_WorkItem wi where wi.WiId=? and not exists(select 1 from ES_VWiGroup g, ES_WorkItem swi "
                + "               where g.WiId=wi.WiId and g.SubWiId=swi.WiId and swi.State>=2)";
            // The SQL Server form needs the alias right after DELETE, so it is filled into {0};
            // other systems get nothing there.
            sql = string.Format(sql, ((this.m_oDba.DBMSType == DBMSTypes.eSqlServer) ? "wi" : ""));
            m_oDba.ExecSql(ref sql, paras, null);
            sql = "delete from ES_VWiGroup where WiId not in (select WiId from ES_WorkItem)";
            m_oDba.ExecSql(ref sql, paras, null);
            sql = "delete from ES_VirtualWi where WiId not in (select WiId from ES_WorkItem)";
            m_oDba.ExecSql(ref sql, paras, null);
        }
    }
    /// <summary>
    /// The wiIds argument is used as a PiId. Items of WiType 7 in that instance are selected, and
    /// those that head no ES_VWiGroup row are deleted along with their ES_VirtualWi rows. The
    /// selected ids are embedded as a comma list, each escaped through SqlHelper._insteadQuotes and
    /// wrapped in single quotes.
    /// </summary>
    internal void deleteUnusedVCharRoutItem(string wiIds)
    { 
        if (string.IsNullOrEmpty(wiIds))
        {
            return;
        }
        string sql = "";
        IESRecordset rs = new IESRecordset();
        cESParams paras = new cESParams();
        DBHelper.SetCol(ref paras, "PiId", wiIds, CLDBCommon.ESDataTypes.eString);
        DBHelper.SetCol(ref paras, "WiType", 7, CLDBCommon.ESDataTypes.eNumber);
        sql = "select wiId from ES_WorkItem wi where wi.PiId = ? and WiType = ?";
        rs = this.m_oDba.ExecQuery(sql, paras);
        // An empty result returns before any delete runs, so workItemIds is never empty inside the
        // IN list.
        if (rs.eof) return;
        if (rs.rowCount == 0) return;
        string workItemIds = "";
        while (!rs.eof)
        {
            Pubfunc.f_appItemToList("'" + SqlHelper._insteadQuotes(rs.get_fieldsText(0)) + "'", ref workItemIds);
            rs.MoveNext();
        }
        sql = "delete {0} from ES_WorkItem wi where wi.WiId in (" + workItemIds +") "
                + " and not exists(select 1 from ES_VWiGroup g "
                + "               where g.WiId = wi.WiId)";
        sql = string.Format(sql, ((this.m_oDba.DBMSType == DBMSTypes.eSqlServer) ? "wi" : ""));
        m_oDba.ExecSql(ref sql, paras, null);

        sql = "delete {0} from ES_VirtualWi wi where wi.WiId in (" + workItemIds + ") "
            + " and not exists(select 1 from ES_VWiGroup g "
            + "               where g.WiId = wi.WiId)";
        sql = string.Format(sql, ((this.m_oDba.DBMSType == DBMSTypes.eSqlServer) ? "wi" : ""));
        m_oDba.ExecSql(ref sql, paras, null);
    }

    /// <summary>
    /// Items flagged needDel return true without touching the database or deleteWis. Unless
    /// delByProcess is set, completed items, opened items and saved items (State 0 with State1
    /// wiState_Save) are refused through ThrowError. A successful Delete appends the id to
    /// deleteWis; a failed one returns false.
    /// </summary>
    internal bool deleteWorkItem(cWorkItem wi, ref string deleteWis)
    {
        if (wi.needDel)
        {
            return true;
        }
        if (!wi.delByProcess)
        {
            if (wi.State == CESEnum_wiState.wiState_Com)
            {
                ThrowError("已完成，不可删。");
            }

            if (wi.State == CESEnum_wiState.wiState_Open)
            {
                ThrowError("被打开");
            }
            if (wi.State == 0 && wi.State1 == CESEnum_wiState1.wiState_Save)
            {
                ThrowError("被暂存");
            }
        }
        ClearValuesAndFilter(); 
        MainTable.SetFilter("WiId", wi.WiId); 
        if (!this.Delete(true, true, true))
        {
            return false;
        }
        Pubfunc.f_appItemToList(wi.WiId, ref deleteWis);
        return true;
    }

    /// <summary>
    /// Puts an item back to State 0, writing only the columns listed in cols. When First is 2 the
    /// completer fields stay and State1 becomes wiState_Save; otherwise the completer and agent
    /// fields are cleared. For a return (isRtn) the returner, time and State1 wiState_Back are also
    /// written, and login user 0 is recorded as RtnBy 1 named Admin. Done rows are then moved back
    /// to to-do. Every path that reaches the end returns false.
    /// </summary>
    internal bool reStartWorkItem(cWorkItem wi, ref cWorkItems wis, bool isRtn=false)
    {
        ClearValues();
        string cols = "State";
        MainTable.SetFldValue("WiId",wi.WiId, wi.WiId);
        MainTable.SetFldValue("State", 0);
        if (wi.First == 2)
        {
            MainTable.SetFldValue("State1", (int)CESEnum_wiState1.wiState_Save);
            cols += ",State1";
        }
        else
        {
            MainTable.SetFldValue("ComBy",0);
            MainTable.SetFldValue("ComByName", "");
            MainTable.SetFldValue("ComBy_A", 0);
            MainTable.SetFldValue("ComByName_A","");
            cols += ",ComBy,ComByName,ComBy_A,ComByName_A";
        }
        if (isRtn)
        {
            if (m_oConnState.loginInfo.userId == 0)
            {
                MainTable.SetFldValue("RtnBy", 1);
                MainTable.SetFldValue("RtnByName", "Admin");
            }
            else
            {
                MainTable.SetFldValue("RtnBy", m_oConnState.loginInfo.userId);
                MainTable.SetFldValue("RtnByName", m_oConnState.loginInfo.userName);
            }
            MainTable.SetFldValueCurrentTime("RtnTime", 0);
            MainTable.SetFldValue("State1", (int)CESEnum_wiState1.wiState_Back);
            cols += ",RtnBy,RtnByName,RtnTime";
            Pubfunc.f_appItemToList("State1", ref cols);
        }
        if (!this.MainTable.Update2DB(-1, "", cols))
        {
            ThrowError(MainTable.ErrInfo);
        }
        todoDoneTableExchange(wi.WiId);
        wi.State = CESEnum_wiState.wiState_Wait;
        if (wi.First > 0)
        {
            wi.State1 = CESEnum_wiState1.wiState_Save;
        }
        // Each successor in wis marked needDel loses one from SubWiComp. In memory this happens
        // only while the value is above 0, and in the database through a CASE expression that
        // stops at 0, so a stored 1 becomes 0 and a stored 0 stays 0. jj counts the rows placed in
        // the buffer, and the database update runs only when there is at least one.
        if (!string.IsNullOrEmpty(wi.nextWi))
        {
            BOTable bo = SubTable("ES_VirtualWi");
            bo.ClearValues();
            bo.SetFilter("SubWiComp", 0, ">");
            cWorkItem wi1 = null;
            string[] strArr = wi.nextWi.Split(',');
            int jj = -1;
            for (int i = 0; i < strArr.Length; i++)
            {
                if (wis.ContainsKey(strArr[i]))
                {
                    wi1 = wis.Item(strArr[i]);
                    if (wi1.needDel)
                    {
                        if (wi1.SubWiComp > 0) wi1.SubWiComp--;
                        jj++;
                        bo.SetFldValue("WiId",wi1.WiId, wi1.WiId, jj);
                        bo.SetFldValue("SubWiComp", "case when SubWiComp>0 then SubWiComp-1 else 0 end", jj,false, null,Enum_FldValueState.plainText);
                    }
                }
            }
            if (jj >= 0)
            {
                if (!bo.Update2DB(-1, "", "SubWiComp"))
                {
                    ThrowError(bo.ErrInfo);
                }
            }
        }
        return false;
    }
    /// <summary>
    /// Moves the done rows of one item back to ES_WiTodo as unread (HaveRead 0). The insert must
    /// come first, since the delete removes the rows it copies.
    /// </summary>
    private void todoDoneTableExchange(string wiId)
    {
        string sql = "insert into ES_WiTodo(WiId,UserId,HaveRead)";
        sql += " select WiId,UserId,0 from ES_WiTodo_Done where WiId=?";
        cESParams paras = new cESParams();
        DBHelper.SetCol(ref paras, "WiId", wiId, CLDBCommon.ESDataTypes.eString);
        m_oDba.ExecSql(ref sql, paras, null);
        sql = "delete from ES_WiTodo_Done where WiId=?";
        m_oDba.ExecSql(ref sql, paras, null);
    }
    /// <summary>
    /// Checks and locks one item before its successor counts change. The userId argument is used as
    /// the TId filter value. Nothing happens when no row matches, and ThrowError(53121) is called
    /// when the stored State is wiState_Com or above. Next comes a select with row and update lock
    /// hints on SQL Server. Then a database-side block re-checks for the item in state 2 and raises
    /// the text of error 53121 there, with separate syntax for Oracle and Dm, for PostgreSQL, and
    /// for SQL Server.
    /// </summary>
    internal void setWorkItemNextWiCompNums(int userId, string wiId)
    {
        ClearValuesAndFilter();
        MainTable.SetFilter("WiId", wiId);
        MainTable.SetFilter("TId", userId);
        if (!this.MainTable.GetOne("State",false))
        {
            ThrowError(MainTable.ErrInfo);
        }
        if (MainTable.RecordNum == 0)
        {
            return;
        }
        if (MainTable.GetFldValue<int>("State", 0) >= (int)CESEnum_wiState.wiState_Com)
        {
            ThrowError(53121);
        }
        string sql = "";
        cESParams paras = new cESParams();
        if (this.DBMSType2 != DBMSTypes.eSqlServer)
            sql = "select 1 from ES_WorkItem where WiId='{0}'";
        else
            sql = "select 1 from ES_WorkItem with (rowlock,updlock) where WiId='{0}'";
        sql = string.Format(sql, SqlHelper._insteadQuotes(wiId));
        m_oDba.ExecSql(ref sql, paras);
        if (this.DBMSType2 == DBMSTypes.eOracle || this.DBMSType2 == DBMSTypes.eDm)
        {
            sql = "BEGIN";
            sql += " IF (SELECT COUNT(*) FROM ES_WorkItem where state=2 and WiId='{0}') > 0 THEN";
            sql += "  RAISE_APPLICATION_ERROR(-20001, '{1}');";
            sql += " END IF;";
            sql += "END;";
        }
        else if (this.DBMSType2 == DBMSTypes.ePgSql)
        {
            sql = "DECLARE ";
            sql += "BEGIN";
            sql += " IF (SELECT COUNT(*) FROM ES_WorkItem where state=2 and WiId='{0}') > 0 THEN";
            sql += "  RAISE EXCEPTION '{1}' USING ERRCODE = '20001';";
            sql += " END IF;";
            sql += "END;";
        }
        else
        {
            sql = "select 1 from ES_WorkItem with(rowlock,updlock) where state=2 and WiId='{0}'; if @@rowcount>0 raiserror(N'{1}',11,1)";
        }; 
        // Both the id and the message are escaped with SqlHelper._insteadQuotes before being
        // placed inside single-quoted literals.
        sql = string.Format(sql, SqlHelper._insteadQuotes(wiId), SqlHelper._insteadQuotes(this.GetErrMsg(53121)));
        m_oDba.ExecSql(ref sql, paras);
    }
    /// <summary>
    /// With getFirstWi, the item must be in State 2 and completed by userId. Otherwise it must be
    /// at most wiState_Open and have a to-do row for userId. Returns false when nothing matches,
    /// leaving wi as passed; on a match, wi is replaced by a new object read with its ES_WfTask
    /// settings.
    /// </summary>
    internal bool getCheckOutWi(string wiId, int userId, bool getFirstWi, ref cWorkItem wi)
    {
        ClearValuesAndFilter();
        MainTable.SetFilter("WiId",wiId);
        if (getFirstWi)
        {
            MainTable.SetFilter("State", 2);
            MainTable.SetFilter("ComBy", userId);
        }
        else {
            MainTable.SetFilter("State", (int)CESEnum_wiState.wiState_Open, "<=");
            BOTable t = SubTable("ES_WiTodo");
            t.SetFilter("UserId", userId);
        }
        if (!GetOne(false,"ES_WfTask", "PiId,TId,State,State1,CheckoutBy,ComBy,IsFirst"))
        {
            ThrowError(ErrInfo); 
        }
        if (MainTable.RecordNum == 0) return false;
        wi = getOneWorkItem(0);

        return true;

    }
    /// <summary>
    /// Counts one completed member toward its grouping item. It returns false, changing nothing,
    /// when subWiId belongs to no group, the grouping item is missing or in State 3, or it has no
    /// ES_VirtualWi row; only the first group row is used. Otherwise SubWiComp is raised by one in
    /// the database. hitCntAndGetTTInfo then checks the new count, which is the stored value
    /// clamped at 0 plus one; SubWiNum 3 with a stored 1 checks 2 of 3. When it reports done, the
    /// grouping item is completed and its id goes into compWiId.
    /// </summary>
    internal bool completeVirtualWi(string subWiId, CESType_Operator oper, ref string compWiId, ref string allDoneRtTName, ref cWorkflow wf, string rcId, string data = "")
    {
        BOTable bo = SubTable("ES_VWiGroup");
        bo.ClearValuesAndFilter();
        bo.SetFilter("SubWiId", subWiId);
        if (!bo.GetList(false, "WiId,TId", "", false, 0))
        {
            ThrowError(bo.ErrInfo);
        }
        if (bo.RecordNum == 0)
        {
            return false;
        }
        string wiId = bo.GetFldText("WiId", 0);
        int tId = bo.GetFldValue<int>("TId", 0);
        MainTable.ClearValuesAndFilter();
        MainTable.SetFilter("WiId", wiId);
        if (!GetOne(true, "", "State", true, true))
        {
            ThrowError(MainTable.ErrInfo);
        }
        if (MainTable.RecordNum == 0)
        {
            return false;
        }
        if (MainTable.GetFldValue<int>("State", 0) == 3)
        {
            return false;
        }
        bo = SubTable("ES_VirtualWi");
        bo.ClearValuesAndFilter();
        bo.SetFilter("WiId", wiId);
        if (!bo.GetOne("SubWiNum,SubWiComp", false))
        {
            ThrowError(bo.ErrInfo);
        }
        if (bo.RecordNum == 0)
        {
            return false;
        }
        int subWiComp = 0;
        int subWiNum = 0;
        subWiNum = bo.GetFldValue<int>("SubWiNum", 0);
        subWiComp = bo.GetFldValue<int>("SubWiComp", 0);
        if (subWiComp < 0)
        {
            subWiComp = 0;
        }
        bo = SubTable("ES_VirtualWi");
        bo.ClearValuesAndFilter();
        bo.SetFilter("WiId", wiId);
        // The value is a plain SQL expression, so the increment applies to the stored count rather
        // than to the value read above.
        bo.SetFldValue("SubWiComp", "SubWiComp+1", 0, false, null, Enum_FldValueState.plainText);
        if (!bo.UpdateByFilter("SubWiComp"))
        {
            ThrowError(bo.ErrInfo);
        }
        bool allDone = hitCntAndGetTTInfo(rcId, data, tId, wiId, subWiNum, subWiComp + 1, ref allDoneRtTName, ref wf);
        compWiId = "";
        if (allDone)
        {
            setWiCompleted(wiId, oper, false, Enum_AutoCommitType.None, 0, "", true);
            compWiId = wiId;
        }
        return true;
    }
    /// <summary>
    /// Same increment and check, but SubWiNum and SubWiComp come from wi instead of being re-read,
    /// so wi must carry current counts. Returns whether the group was completed.
    /// </summary>
    internal bool completeVirtualWi(CESType_Operator oper, cWorkItem wi, ref string allDoneRtTName, ref cWorkflow wf, string rcId, string data = "")
    {
        BOTable bo = SubTable("ES_VirtualWi");
        bo.ClearValuesAndFilter();
        bo.SetFilter("WiId", wi.WiId);
        bo.SetFldValue("SubWiComp", "SubWiComp+1", 0, false, null, Enum_FldValueState.plainText);
        if (!bo.UpdateByFilter("SubWiComp"))
        {
            ThrowError(bo.ErrInfo);
        }
        bool allDone = hitCntAndGetTTInfo(rcId, data, wi.TId, wi.WiId, wi.SubWiNum, wi.SubWiComp + 1, ref allDoneRtTName, ref wf);
        if (allDone)
        {
            setWiCompleted(wi.WiId, oper, false, Enum_AutoCommitType.None, 0, "", true);
        }
        return allDone;
    }
    /// <summary>
    /// Records a completion or, with onlySave, a save. Completer and agent, the current time, the
    /// auto-commit type and a cleared checkout are always written. State/State1 become
    /// wiState_Com/wiState_Normal, or wiState_Wait/wiState_Save when saving, and descMode 2 also
    /// replaces WiDesc. A real completion moves the to-do rows to ES_WiTodo_Done and deletes the
    /// item's ESImQ entries. With isVirtualWi, the ES_VirtualWi row gets State 2 and every member
    /// below State 2 gets State 3 with State1 0, even when onlySave is true.
    /// </summary>
    internal void setWiCompleted(string wiId, CESType_Operator oper, bool onlySave = false, Enum_AutoCommitType autoCommitType = Enum_AutoCommitType.None, int descMode = 0, string desc = "", bool isVirtualWi = false)
    {
        string cols = "ComBy,ComByName,ComBy_A,ComByName_A,ComDate,AutoCommit,CheckOutBy,CheckOutByName,CheckOutBySesId,State,State1";
        MainTable.ClearValuesAndFilter();
        MainTable.SetFilter("WiId", wiId);
        MainTable.SetFldValue("ComBy", oper.UserId);
        MainTable.SetFldValue("ComByName", oper.UserName);
        MainTable.SetFldValue("ComBy_A", oper.AgentId);
        MainTable.SetFldValue("ComByName_A", oper.AgentName);
        MainTable.SetFldValueCurrentTime("ComDate", 0);
        MainTable.SetFldValue("AutoCommit", (int)autoCommitType);
        MainTable.SetFldValue("CheckOutBy", 0);
        MainTable.SetFldValue("CheckOutByName", "");
        MainTable.SetFldValue("CheckOutBySesId", "");
        if (onlySave)
        {
            MainTable.SetFldValue("State", CESEnum_wiState.wiState_Wait);
            MainTable.SetFldValue("State1", CESEnum_wiState1.wiState_Save);
        }
        else
        {
            MainTable.SetFldValue("State", CESEnum_wiState.wiState_Com);
            MainTable.SetFldValue("State1", CESEnum_wiState1.wiState_Normal);
        }
        if (descMode == 2)
        {
            MainTable.SetFldValue("WiDesc", desc);
            cols += ",WiDesc";
        }
        if (!MainTable.UpdateByFilter(cols))
        {
            ThrowError(MainTable.ErrInfo);
        }
        string sql = "";
        cESParams paras = new cESParams();
        if (!onlySave)
        {
            // The NOT EXISTS guard makes the copy all-or-nothing per item. Once any done row
            // exists for the WiId, no to-do row is copied again, while the delete below still
            // clears ES_WiTodo.
            sql = "insert into ES_WiTodo_Done(WiId,UserId) select WiId,UserId from ES_WiTodo where WiId='{0}' and not exists(select 1 from ES_WiTodo_Done where WiId='{0}')";
            sql = string.Format(sql, SqlHelper._insteadQuotes(wiId));
            m_oDba.ExecSql(ref sql, paras, null);
            sql = "delete from ES_WiTodo where WiId='{0}'";
            sql = string.Format(sql, SqlHelper._insteadQuotes(wiId));
            m_oDba.ExecSql(ref sql, paras, null);
            ESImQ imQ = new ESImQ();
            imQ.JoinTrans(this);
            imQ.Delete(st.loginInfo.appId, wiId);
        }
        if (!isVirtualWi)
        {
            return;
        }
        sql = "update ES_VirtualWi set State=? where WiId=?";
        paras.Clear();
        DBHelper.SetCol(ref paras, "State", 2, ESDataTypes.eNumber);
        DBHelper.SetCol(ref paras, "WiId", wiId, ESDataTypes.eString);
        m_oDba.ExecSql(ref sql, paras, null);
        sql = "update wi set State=3, State1=0 from ES_WorkItem wi, ES_VWiGroup g where g.WiId=? and g.SubWiId=wi.WiId and wi.State<2";
        if (m_oDba.DBMSType != DBMSTypes.eSqlServer)
        {
            sql = "update ES_WorkItem wi set State=3, State1=0 from ES_VWiGroup g where g.WiId=? and g.SubWiId=wi.WiId and wi.State<2";
        }
        paras.Clear();
        DBHelper.SetCol(ref paras, "WiId", wiId, ESDataTypes.eString);
        m_oDba.ExecSql(ref sql, paras, null);
    }
    /// <summary>
    /// Returns true when the case has any item whose TId is in the comma list tIds.
    /// </summary>
    internal bool existsWiOfTasks(string rcId, string tIds)
    {
        MainTable.ClearValuesAndFilter();
        MainTable.SetFilter("RcId", rcId);
        MainTable.SetFilterIn("TId", tIds, false, ',');
        if (!MainTable.GetOne("WiId", false))
        {
            ThrowError(MainTable.ErrInfo);
        }
        return MainTable.RecordNum > 0;
    }
    /// <summary>
    /// Clears buffered values, fills row 0 with the item and its sub rows, and inserts them all
    /// with one Add.
    /// </summary>
    internal void addWi(cWorkItem wi)
    {
        ClearValues();
        setOneWiIntoMainTable(wi, 0);
        if (!Add(true, "", true))
        {
            ThrowError(ErrInfo);
        }
    }
    /// <summary>
    /// Main rows go to index i while sub rows stack after each other, so all items and their links
    /// go in with a single Add.
    /// </summary>
    internal void addWi(cWorkItems wis)
    {
        ClearValues();
        for (int i = 0; i < wis.Count; i++)
        {
            setOneWiIntoMainTable(wis.Item(i), i);
        }
        if (!Add(true, "", true))
        {
            ThrowError(ErrInfo);
        }
    }
    /// <summary>
    /// Adds subWiId as a member of wi, returning early when the id is already in wi.subWi. The
    /// group row and a link row, with the member as the group's predecessor, are inserted only when
    /// absent, so repeated calls do not duplicate them. ES_VirtualWi.SubWiNum is set to
    /// wi.SubWiNum, which this method reads but never changes, and only when the group row exists.
    /// </summary>
    internal void addSubWi(ref cWorkItem wi, string subWiId)
    {
        if (Pubfunc.f_itemExists(subWiId, wi.subWi))
        {
            return;
        }
        Pubfunc.f_appItemToList(subWiId, ref wi.subWi);
        string sql = "";
        cESParams paras = new cESParams();
        string wiIdQ = SqlHelper._insteadQuotes(wi.WiId);
        string subWiIdQ = SqlHelper._insteadQuotes(subWiId);
        sql = "insert into ES_VWiGroup(WiId,SubWiId) select '{0}','{1}' where not exists(select 1 from ES_VWiGroup where wiId='{0}' and SubWiId='{1}')";
        sql = string.Format(sql, wiIdQ, subWiIdQ);
        m_oDba.ExecSql(ref sql, paras, null);
        sql = "update ES_VirtualWi set SubWiNum={0}";
        sql += " where WiId='{1}'";
        sql += " and exists(select 1 from ES_VWiGroup where wiId='{1}' and SubWiId='{2}')";
        sql = string.Format(sql, wi.SubWiNum, wiIdQ, subWiIdQ);
        m_oDba.ExecSql(ref sql, paras, null);
        sql = "insert into ES_WiLink(WiId,PrevWiId) select '{0}','{1}' where not exists(select 1 from ES_WiLink where wiId='{0}' and PrevWiId='{1}')";
        sql = string.Format(sql, wiIdQ, subWiIdQ);
        m_oDba.ExecSql(ref sql, paras, null);
    }
    /// <summary>
    /// Returns the task name of a predecessor of wiId, or an empty string when it has none. With
    /// several predecessors, the first row the database returns is used. The empty using block
    /// disposes rs when the query returned one.
    /// </summary>
    internal string getPrevTaskName(string wiId)
    {
        IESRecordset rs = null;
        try
        {
            string sql = "";
            cESParams paras = new cESParams();
            sql = "select wft.TName from ES_WorkItem wi, ES_WfTask wft, ES_WiLink l where l.WiId=? and l.PrevWiId=wi.WiId and wi.TId=wft.TId";
            DBHelper.SetCol(ref paras, "prevWiId", wiId, ESDataTypes.eString);
            rs = m_oDba.ExecQuery(sql, paras);
            if (rs.eof)
            {
                return "";
            }
            return rs.get_fieldsText(0);
        }
        finally
        {
            using (rs) { }
        }
    }
    /// <summary>
    /// Decides whether a grouping item is finished, using the workflow that follows task tId. No
    /// following tasks means done, and no links means done only when subWiComp equals subWiNum.
    /// Otherwise each link whose condition is absent or true for the first task's RtId is tested.
    /// JointType 0 needs all members, JointNumType 0 needs at least JointNum members, and any other
    /// type needs a percentage computed with integer division. For example, 2 of 3 gives 66, which
    /// passes a JointNum of 60. The TTId of every passing link is appended to allDoneRtTName.
    /// </summary>
    private bool hitCntAndGetTTInfo(string rcId, string data, int tId, string wiId, int subWiNum, int subWiComp, ref string allDoneRtTName, ref cWorkflow wf)
    {
        allDoneRtTName = "";
        bool hit = false;
        cWorkflowRepo wfBo = new cWorkflowRepo();
        wfBo.ConnectLocal(m_sLocalDbKey, "");
        wf = wfBo.getTaskNextWf("", tId);
        if (wf.TaskCount == 0)
        {
            return true;
        }
        if (wf.Links.Count == 0)
        {
            return subWiComp == subWiNum;
        }
        string rtId = wf.Tasks.Item(0).RtId;
        cRuleAgent ruleAgent = new cRuleAgent();
        ruleAgent.Connect(m_oConnState, "", m_sLocalDbKey);
        foreach (cWfLink link in wf.Links)
        {
            if (!link.HasExp || ruleAgent.AnswerIsTrue(link.ExpSpec, rtId, rcId, data, link.FromTaskName))
            {
                if (link.JointType == 0)
                {
                    if (subWiComp == subWiNum)
                    {
                        hit = true;
                        Pubfunc.f_appItemToList(link.TTId.ToString(), ref allDoneRtTName);
                    }
                }
                else if (link.JointNumType == 0)
                {
                    if (subWiComp >= link.JointNum)
                    {
                        hit = true;
                        Pubfunc.f_appItemToList(link.TTId.ToString(), ref allDoneRtTName);
                    }
                }
                else if (100 * subWiComp / subWiNum >= link.JointNum)
                {
                    hit = true;
                    Pubfunc.f_appItemToList(link.TTId.ToString(), ref allDoneRtTName);
                }
            }
        }
        return hit;
    }
    /// <summary>
    /// Handles one arrival at a joint task, first raising SubWiComp by one in the database. The
    /// required count is SubWiNum, or the number of distinct branch tasks if that is larger. Branch
    /// tasks are counted over paths for which f_existsAllStreamWisCompGivenTIdStr returns true. A
    /// path is a comma list of task ids, and its branch task is the second-to-last entry. For
    /// example, paths "5,8,12" and "6,9,12" give branches 8 and 9, so jointNum is 2.
    /// hitCntAndGetTTInfo then decides, and a positive answer completes the item as virtual.
    /// </summary>
    internal bool completeWi(CESType_Operator oper, cWfTask preTask, cWorkItem wi, ref string allDoneRtTName, ref cWorkflow wf,string data)
    {
        BOTable bo= SubTable("ES_VirtualWi");
        bo.ClearValuesAndFilter();
        bo.SetFilter("WiId", wi.WiId);
        bo.SetFldValue("SubWiComp", "SubWiComp+1", 0, false, null, Enum_FldValueState.plainText);
        if (!bo.UpdateByFilter("SubWiComp"))
        {
            ThrowError(bo.ErrInfo); 
        }
        int jointNum = 0;
        List<string> prevBranchTaskColl = new List<string>();
        cWorkflowRepo wfBo = new cWorkflowRepo();
        wfBo.Connect(m_oDba);
        // ThrowError is called when the workflow repository reports no branch point for the joint
        // task.
        if (!wfBo.getPrevJointBranchTask(preTask.TId, ref prevBranchTaskColl))
        {
            ThrowError(string.Format("Can not find branch point of joint point {0}", preTask.TName));
        }
        List<string> pastTaskColl = new List<string>();
        string[] tmpArr;
        string prevBranchTask;
        foreach (string tmpStr in prevBranchTaskColl)
        {
            if (f_existsAllStreamWisCompGivenTIdStr(wi.PiId, tmpStr))
            {
                tmpArr = tmpStr.Split(',');
                prevBranchTask = tmpArr[tmpArr.Length - 2];
                if (!pastTaskColl.Contains(prevBranchTask))
                    pastTaskColl.Add(prevBranchTask);
            }
        }
        jointNum = pastTaskColl.Count;
        // npass takes the larger of the stored member count and the branch count, so the joint
        // waits for at least jointNum arrivals.
        int npass = wi.SubWiNum;
        if (npass < jointNum)
            npass = jointNum;
        // wi.SubWiComp + 1 is the count including this arrival, matching the increment written
        // above.
        bool allDone = hitCntAndGetTTInfo(wi.RcId, data, wi.TId, wi.WiId, npass, wi.SubWiComp + 1, ref allDoneRtTName, ref wf);
        if (allDone)
        {
            setWiCompleted(wi.WiId, oper, false, Enum_AutoCommitType.None, 0, "", true);
        }
        return allDone;
    }
    /// <summary>
    /// Follows one path of task ids through the items of process instance pi. Step 0 takes the
    /// newest item of the first task. Each later step looks for an item of the next task that is
    /// linked from the previous item and created after the step 0 item. Reaching the last task
    /// returns true. If the chain stops earlier, the result is false when the first task had no
    /// item or the last item found is in wiState_Com, and true otherwise. Ids that are not integers
    /// make int.Parse throw.
    /// </summary>
    private bool f_existsAllStreamWisCompGivenTIdStr(string pi, string tIdStr)
    {
        //返回所有tIdStr中的任务均在流程实例中存在已完成工作，
        //且tIdStr有至少两个环节以上。
        if (string.IsNullOrEmpty(tIdStr)) return false;
        string[] tmpArr = tIdStr.Split(',');
        cESParams paras = new cESParams();
        string sql = "";
        string prevWi = "";
        IESRecordset rs = null;
        bool rtBool = true;
        int state = (int)CESEnum_wiState.wiState_Wait;
        int recNo = tmpArr.Length;
        bool hasData = false,hasDone=false;
        DateTime wiCreDate = DateTime.MinValue;
        for (int i = 0; i < recNo; i++)
        {
            paras.Clear();
            DBHelper.SetCol(ref paras, "piId", pi, ESDataTypes.eString);
            DBHelper.SetCol(ref paras, "tId", int.Parse(tmpArr[i]), ESDataTypes.eNumber);
            sql = "select wiId,state,creDate from ES_WorkItem where piId=? and tId=?";
            if (i > 0)
            {
                sql += " and wiId in (select wiId from ES_WiLink where prevWiId=?)";
                DBHelper.SetCol(ref paras, "prevWiId", prevWi, ESDataTypes.eString);
                sql += " and creDate > ?";
                DBHelper.SetCol(ref paras, "creDate", wiCreDate, ESDataTypes.eDate);
            }
            else {
                sql += " order by creDate desc";
            }
            rs = this.m_oDba.ExecQuery(sql, paras);
            if (rs.eof)
            {
                break;
            }
            hasData = true;
            if (i == recNo - 1)
            {
                hasDone = true;
                break;
            }
            if (i == 0)
            {
                wiCreDate = rs.get_fieldsDate("creDate");
            }
            prevWi = rs.get_fieldsText("wiId");
            state = rs.get_fieldsInt("state");
        }
        if (!hasDone)
        {
            if (!hasData)
                rtBool = false;
            if (state == (int)CESEnum_wiState.wiState_Com || !hasData)
                rtBool = false;
        }
        return rtBool;
    }
    /// <summary>
    /// Removes or releases the listed items according to their stored state. Items in wiState_No
    /// are deleted together with their to-do rows, and their process instances lose their ES_WfCase
    /// rows. Items in wiState_Open go back to State 0 with checkout cleared, when delCheckOutWi is
    /// set or the current session holds them. Items in other states are left untouched, and the
    /// method returns early when none of the ids exist.
    /// </summary>
    internal void deleteWis(string wiIds, bool delCheckOutWi = false)
    {
        ClearValuesAndFilter();  
        //--删除办理任务
        string todoWis = "";
        string rmdWis = "";
        string rmdPis = "";
        MainTable.SetFilterIn("WiId", wiIds,false);
        if (!MainTable.GetList(false, "WiId,PiId,State,CheckOutBySesId"))
        {
            ThrowError(MainTable.ErrInfo);
        }
        if (MainTable.RecordNum <= 0) return;
        string wiId = "";
        int wiState = 0;
        for (int i=0;i<MainTable.RecordNum;i++)
        {
            wiId = MainTable.GetFldValue<string>("WiId",i);
            wiState = MainTable.GetFldValue<int>("State", i);
            if (wiState == (int)CESEnum_wiState.wiState_No)
            {
                Pubfunc.f_appItemToList(wiId, ref todoWis);
                Pubfunc.f_appItemToList(MainTable.GetFldValue<string>("PiId", i), ref rmdPis);
            }
            else if (wiState == (int)CESEnum_wiState.wiState_Open)
            {
                if(delCheckOutWi ||(!delCheckOutWi&& this.m_oConnState.loginInfo.sesId == MainTable.GetFldValue<string>("CheckOutBySesId", i)))
                    Pubfunc.f_appItemToList(wiId, ref rmdWis);
            }
        }
        //*****重要***** 不能挪至后面执行否则里面的规则执行步骤会导致相应的工作项被删除
        if (!string.IsNullOrEmpty(rmdPis))
        {
            BOTable tmpBO = SubTable("ES_WfCase");
            tmpBO.ClearValuesAndFilter();
            tmpBO.SetFilterIn("PiId", rmdPis,false);
            if (!tmpBO.Delete())
            {
                ThrowError(tmpBO.ErrInfo);
            }
        }
        // To-do rows are deleted with one IN filter, while the main rows are deleted one id at a
        // time.
        if (!string.IsNullOrEmpty(todoWis))
        {
            BOTable todoBo = this.SubTable("ES_WiTodo");
            todoBo.ClearValuesAndFilter();
            todoBo.SetFilterIn("WiId", todoWis,false); 
            if (!todoBo.Delete())
            {
                ThrowError(todoBo.ErrInfo);
            }
            string[] rwiIds = todoWis.Split(',');
            for (int i = 0; i < rwiIds.Length; i++)
            {
                MainTable.ClearValuesAndFilter();
                MainTable.SetFilter("WiId", rwiIds[i]);
                if (!MainTable.Delete())
                {
                    ThrowError(MainTable.ErrInfo);
                }
            }
        }
        //修改打开的工作项为待办理
        if (!string.IsNullOrEmpty(rmdWis))
        {
            string[] wiIdArr = rmdWis.Split(',');
            for (int i = 0; i < wiIdArr.Length; i++)
            {
                MainTable.ClearFilter();
                MainTable.SetFilter("WiId", wiIdArr[i]);
                MainTable.SetFldValue("State", 0);
                MainTable.SetFldValue("CheckoutBy", 0);
                MainTable.SetFldValue("CheckoutByName", "");
                MainTable.SetFldValue("CheckoutBySesId", "");
                if (!MainTable.UpdateByFilter("State,CheckoutBy,CheckoutByName,CheckoutBySesId"))
                {
                    ThrowError(MainTable.ErrInfo);
                }
            }
        }      
    }

    /// <summary>
    /// Finds an item of the case that has a to-do row for userId. true with an empty wiId means the
    /// query ran but found nothing; false means the query failed.
    /// </summary>
    public bool GetWiId(int userId, string rcId, ref string wiId)
    {
        ClearValuesAndFilter();
        MainTable.SetFilter("RcId",rcId);
        BOTable a = SubTable("ES_WiTodo");
        a.SetFilter("UserId",userId);
        if (GetOne(false,"", "WiId",false))
        {
            if (this.MainTable.RecordNum == 0)
            {
                wiId = "";
            }else{
                wiId = this.MainTable.GetFldText("WiId", 0);
            }
            return true;
        }
        return false;
    }
    /// <summary>
    /// Same true/false convention. Among the items of the case, task and state, the one with the
    /// latest CreDate is returned.
    /// </summary>
    public bool GetWiId(string rcId, int tId, CESEnum_wiState state, ref string wiId)
    {
        ClearValuesAndFilter();
        MainTable.SetFilter("RcId",rcId);
        MainTable.SetFilter("TId", tId);
        MainTable.SetFilter("State", state);
        if (MainTable.GetList(false, "WiId","CreDate desc",false,1))
        {
            if (this.MainTable.RecordNum == 0)
            {
                wiId = "";
            }
            else
            {
                wiId = this.MainTable.GetFldText("WiId", 0);
            }
            return true;
        }
        return false;
    }
    /// <summary>
    /// Returns the comma list of ids of the case's items of type NormalWi, TransWi or JointWi that
    /// are in wiState_Wait or wiState_Open. Each IN filter is started with SetFilter and extended
    /// with AddValue2Filter. A failed query and an empty result both give an empty string.
    /// </summary>
    public string GetTodoWiId(string rcId)
    { 
        string wiId = "";
        ClearValuesAndFilter();
        MainTable.SetFilter("RcId", rcId);
        MainTable.SetFilter("WiType", (int)CESEnum_wiType.NormalWi,"in");
        MainTable.AddValue2Filter("WiType", (int)CESEnum_wiType.TransWi);
        MainTable.AddValue2Filter("WiType", (int)CESEnum_wiType.JointWi);
        MainTable.SetFilter("state", (int)CESEnum_wiState.wiState_Wait, "in");
        MainTable.AddValue2Filter("state", (int)CESEnum_wiState.wiState_Open);
        if (GetList(true, false, "", true, "WiId"))
        {
            for (int i = 0; i < this.MainTable.RecordNum; i++)
            {
                Pubfunc.f_appItemToList(MainTable.GetFldText("WiId", i), ref wiId);
            }
            
        }
        return wiId;
    }
    /// <summary>
    /// Marks one to-do row read inside a transaction. Update2DB is given WiId and UserId as the
    /// matching columns and HaveRead as the only written one. BeginTrans reports through
    /// bStartTransFlag whether it opened the transaction, and EndTrans receives that flag on every
    /// exit, including the exception path that records the error and returns false.
    /// </summary>
    internal bool setWiOpened(string wiId, int userId)
    {
        bool bStartTransFlag = false;
        try
        {
            this.ClearValuesAndFilter();
            this.BeginTrans(ref bStartTransFlag);
            BOTable bt = this.SubTable("ES_WiTodo");
            bt.SetFldValue("WiId", wiId, wiId);
            bt.SetFldValue("UserId", userId, userId);
            bt.SetFldValue("HaveRead", 1);
            if (!bt.Update2DB(-1, "WiId,UserId", "HaveRead"))
            {
                this.ThrowError(bt.ErrDescription);
            }
            return this.CommitTrans(ref bStartTransFlag);
        }
        catch (Exception exp)
        {
            this.SetErr("Error in cWorkItemRepo.SetWiOpened:" + exp.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(bStartTransFlag);
        }
    }
    #region 获取工作项清单
    public IESRecordset GetList(int userId, CESEnum_wiState state, 
        ref int rowCount, ref string sortName, int pageSize = 0, int pageNo = 0,
        string showField = "", CESEnum_OrdType sortType = CESEnum_OrdType.eOrderByNone,
        string doneTimeScope = "", string likeStr = "", int agentId = 0, int bannerId = 0, string rtId = "",
        CESType_UserOption userOption = null,
        bool withProcState = false
    )
    {
        try
        {
            // Adds the list views on each call; the select list below is built from their field
            // definitions.
            this.joinCaseInfoTable();
            string selStr = this.getGetListSelectStr(state, showField, ref sortName);
            // With withProcState, done rows are left-joined to ES_WfCase, and _procState is the
            // case state, or 0 when no case row exists, using the DBMS-specific null function.
            string colsOfProcState = withProcState ?
                string.Format(",{0}(wfc.state,0) AS _procState ", SqlHelper.IsNullFunc(m_oDba.DBMSType)) : "";
            string leftJoinWfc = withProcState ? " left join ES_WfCase wfc on wfc.piId = a._piId " : "";

            cESParams paras = new cESParams();
            string retSql = "";
            // wiState_Any (the web's to-do list, wiStatusAll) is the user's to-do items too.
            if (state == CESEnum_wiState.wiState_Wait || state == CESEnum_wiState.wiState_Any)
            {
                retSql = "select " + selStr + ",CreDate AS _creDate from ES_v_Wi_todo a WITH(NOLOCK) where TodoUserId=<userId>";
            }
            else if (state == CESEnum_wiState.wiState_Com)
            {
                retSql = "select " + selStr + ",_comDate " + colsOfProcState + " from ES_v_Wi_done a WITH(NOLOCK) " + leftJoinWfc + " where ComBy=<userId>";
            }
            else if (state == CESEnum_wiState.wiState_Open)
            {
                retSql = "select " + selStr + ",CreDate AS _creDate from ES_v_Wi_open a where CheckoutBy=<userId>";
            }
            DBHelper.SetCol(ref paras, "<userId>", userId, ESDataTypes.eNumber);
            if (!string.IsNullOrEmpty(rtId))
            {
                retSql += " and rtId=<rtId>";
                DBHelper.SetCol(ref paras, "<rtId>", rtId, ESDataTypes.eString);
            }
            if (bannerId != 0)
            {
                retSql += " and rtId in (select rtId from es_banneritem itm,es_v_bo bo"
                    + "               where bannerId=<bannerId> and itm.objId=bo.objId and bo.objType=1)";
                DBHelper.SetCol(ref paras, "<bannerId>", bannerId, ESDataTypes.eNumber);
            }
            if (agentId != 0)
            {
                retSql += " and exists(select 1 from ES_v_UserAgent"
                    + "           where userId=<userId1> and agentUserId=<agentId>"
                    + "               and rtId=a.rtId)";
                DBHelper.SetCol(ref paras, "<userId1>", userId, ESDataTypes.eNumber);
                DBHelper.SetCol(ref paras, "<agentId>", agentId, ESDataTypes.eNumber);
            }

            if (!string.IsNullOrEmpty(likeStr))
            {
                string tmpStr = SqlHelper.MakeFldLike("a.wiDesc", likeStr, this.m_oConnState.dbmsType);
                if (!string.IsNullOrEmpty(tmpStr))
                {
                    retSql += " and " + tmpStr;
                }
            }
            if (state == CESEnum_wiState.wiState_Com)
            {
                if (!string.IsNullOrEmpty(doneTimeScope))
                {
                    string startDate = "";
                    string endDate = "";
                    // doneTimeScope is expected as "start,end", with both bounds inclusive. If
                    // SplitStr fails, the range is ignored. An unparsable date makes
                    // Convert.ToDateTime throw, and the method then returns null.
                    if (Pubfunc.SplitStr(doneTimeScope, ",", ref startDate, ref endDate))
                    {
                        retSql += " and a.comDate>=<startDate> and a.comDate<=<endDate>";

                        DBHelper.SetCol(ref paras, "<startDate>", Convert.ToDateTime(startDate), ESDataTypes.eDate);
                        DBHelper.SetCol(ref paras, "<endDate>", Convert.ToDateTime(endDate), ESDataTypes.eDate);
                    }
                }
            }

            string ordStr = "";
            if (string.IsNullOrEmpty(sortName))
            {
                if (state == CESEnum_wiState.wiState_Wait)
                {
                    ordStr = "_creDate desc";
                    if (userOption != null && userOption.TodoOrd == 0)
                    {
                        ordStr = "_creDate asc";
                    }
                }
                else if (state == CESEnum_wiState.wiState_Com)
                {
                    ordStr = "_comDate desc";
                }
            }
            else
            {
                ordStr = sortName + (sortType == CESEnum_OrdType.eOrderByDesc ? " desc" : "");
            }
            if (!string.IsNullOrEmpty(ordStr))
            {
                retSql += " order by " + ordStr;
            }

            //ORACLE或达蒙没有WITH (NOLOCK)关键词
            if (this.m_oDba.DBMSType == DBMSTypes.eOracle)
            {
                // Oracle loses the hint and gets WITH UR appended at the very end, after any ORDER
                // BY. Dm and PostgreSQL only lose the hint.
                retSql = retSql.Replace("WITH(NOLOCK)", "") + " WITH UR";
            }
            else if (this.m_oDba.DBMSType == DBMSTypes.eDm || this.m_oDba.DBMSType == DBMSTypes.ePgSql)
            {
                retSql = retSql.Replace("WITH(NOLOCK)", "");
            }
            retSql = SqlHelper.MakeSql(retSql, paras, this.m_oConnState.dbmsType);
            //--获取列表
            IESRecordset rsA = SqlHelper.getPageData(this.m_oDba, retSql, pageSize, pageNo, ref rowCount, st.dbMajorVersion);
            return rsA;
        }
        catch (Exception exp)
        {
            SetErr("Error in cWorkItemRepo.GetList: " + exp.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }

    /// <summary>
    /// Returns the select list for the view matching state; wiState_Any and other states fall back
    /// to the to-do view. Without showField, all view fields are used. With it, showField is XML
    /// whose child elements name the wanted fields: their lowercased names are listed first, then
    /// every underscore field and every declared field named there. sortName survives only if it
    /// matches, ignoring case, the fldName attribute or display name of a chosen field, and in all
    /// cases only if isListSortFld accepts it. Otherwise it is cleared for the caller.
    /// </summary>
    private string getGetListSelectStr(CESEnum_wiState state, string showField, ref string sortName)
    {
        BOTable b = this.SubTable("ES_v_Wi_todo");
        switch (state)
        {
            case CESEnum_wiState.wiState_Wait:
                b = this.SubTable("ES_v_Wi_todo");
                break;
            case CESEnum_wiState.wiState_Com:
                b = this.SubTable("ES_v_Wi_done");
                break;
            case CESEnum_wiState.wiState_Open:
                b = this.SubTable("ES_v_Wi_open");
                break;
        }
        string selStr = b.FldNames(EnumFldPrefix.none);
        if (!string.IsNullOrEmpty(showField))
        {
            XmlDocument dom = new XmlDocument();
            dom.LoadXml(showField);
            XmlElement columns = dom.DocumentElement;
            selStr = "";
            bool foundedField = false;
            bool foundSortNameFld = false;
            string fldName = "";
            foreach (XmlElement columnField in columns.ChildNodes)
            {
                Pubfunc.f_appItemToList(columnField.InnerText.ToLower(), ref selStr);
            }
            foreach (string fld in b.Flds.Keys)
            {
                if (fld.Substring(0, 1) == "_")
                {
                    Pubfunc.f_appItemToList(fld, ref selStr);
                }
                else
                {
                    foundedField = false;
                    foreach (XmlElement columnField in columns.ChildNodes)
                    {
                        if (columnField.InnerText.ToLower() == fld.ToLower())
                        {
                            foundedField = true;
                            if (columnField.HasAttribute("fldName"))
                            {
                                fldName = columnField.GetAttribute("fldName");
                            }
                            else
                            {
                                fldName = b.Flds[fld].FldNameDisp;
                            }
                            // For example, an element <c fldName="Due">DlDate</c> keeps a sortName
                            // of "due".
                            if (!string.IsNullOrEmpty(sortName) && fldName.ToLower() == sortName.ToLower() && !foundSortNameFld)
                            {
                                foundSortNameFld = true;
                            }
                            break;
                        }
                    }
                    if (foundedField)
                    {
                        Pubfunc.f_appItemToList(fld, ref selStr, ",");
                    }
                }
            }
            if (!foundSortNameFld)
                sortName = "";
        }
        if (!string.IsNullOrEmpty(sortName) && !isListSortFld(b, sortName))
        {
            sortName = "";
        }
        selStr = b.FldNames(EnumFldPrefix.none, true, false, false, false, selStr, true);
        // For the to-do list, WiDesc is replaced by an expression that prefixes the description
        // with message 23807 when _state1 is 1 and message 23806 when it is 2. The parts are
        // joined with || or +, depending on the DBMS.
        if (state == CESEnum_wiState.wiState_Wait)
        {
            string descExp = "(case a._state1 when 1 then '{0}' when 2 then '{1}' else '' end){2}a.wiDesc";
            descExp = string.Format(descExp, GetErrMsg(23807), GetErrMsg(23806), (dba.DBMSType != DBMSTypes.eSqlServer ? "||" : "+"));
            selStr = selStr.Replace("WiDesc", descExp);
        }
        return selStr;
    }

    /// <summary>
    /// Accepts _credate, _comdate, or any field name or display name of the view, all compared in
    /// lower case.
    /// </summary>
    private static bool isListSortFld(BOTable b, string sortName)
    {
        string name = sortName.ToLower();
        if (name == "_credate" || name == "_comdate")
        {
            return true;
        }
        foreach (string fld in b.Flds.Keys)
        {
            if (fld.ToLower() == name)
            {
                return true;
            }
            string disp = b.Flds[fld].FldNameDisp;
            if (!string.IsNullOrEmpty(disp) && disp.ToLower() == name)
            {
                return true;
            }
        }
        return false;
    }
    #endregion 获取工作项清单
    #region  获取工作项状态
    /// <summary>
    /// Reads one row of ES_v_WiOpenState for the item, left-joined to the session log in the
    /// ESSystem database, written with two dots on SQL Server and one elsewhere. An item in
    /// wiState_Open whose checkout session has no log row is reported as wiState_Wait with
    /// openState 0 and no name. ThrowError is called for a failed query and, with 34500, for a
    /// missing row. Exceptions raised in the try are recorded with SetErr and turned into false.
    /// </summary>
    private bool getOpenState(string wiId, ref CESEnum_wiState state, ref int openState, ref string checkoutBySesName, 
        ref bool ifReadOnly, ref int checkoutBySesId,ref CESEnum_wiType wiType)
    {
        string sql = "";
        sql = "select a.state,a.openstate,a.openByName,a.openById,a.IfReadOnly,b.sesId,a.WiType"
          + " from ES_v_WiOpenState a left join ESSystem..ES_SesLog b on b.sesId = a.checkoutBySesId"
          + " where wiId = ?";
        if(m_oDba.DBMSType != DBMSTypes.eSqlServer)
        {
          sql = sql.Replace("ESSystem..","ESSystem.");
        }
        cESParams paras = new cESParams();
        DBHelper.SetCol(ref paras, "wiId", wiId, ESDataTypes.eString);
        IESRecordset rs = null;
        try
        {
            rs = m_oDba.ExecQuery(sql, paras);
            if (rs == null)
            {
                ThrowError(m_oDba.errDescription);
            }
            if (rs.eof)
            {
                ThrowError(34500, wiId);
            } 
            wiType = (CESEnum_wiType)(rs.get_fieldsInt("WiType"));
            state = (CESEnum_wiState)(rs.get_fieldsInt("state"));
            openState = rs.get_fieldsInt("openState");
            checkoutBySesName =rs.get_fieldsText("openByName");
            checkoutBySesId = rs.get_fieldsInt("openById");
            string checkoutBySes = rs.get_fieldsText("sesId");
            if (state == CESEnum_wiState.wiState_Open)
            { 
                if (string.IsNullOrEmpty(checkoutBySes))
                {
                    openState = 0;
                    checkoutBySesName = "";
                    state = CESEnum_wiState.wiState_Wait;
                }
            }
            ifReadOnly = rs.get_fieldsInt("IfReadOnly") != 0 ? true : false;
            return true;
        }
        catch (Exception e)
        {
            SetErr("Error in cWorkItemRepo.getOpenState: " + e.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            using (rs)
            {

            }
        }  
    }
    #endregion
    /// <summary>
    /// Decides whether userId may open the item, calling ThrowError otherwise. canOpenCompletedTask
    /// allows anything once the state has been read. Completed items and items in wiState_No are
    /// refused, while a MultiFillWi on a task that is not read-only is always allowed. On other
    /// tasks that are not read-only, a waiting item is refused when openState is above 1, or when
    /// it is 1 and opened by another user. An opened item is refused too. openState 1 opened by
    /// user 7 still lets user 7 in. Read-only tasks, whose flag comes back in taskReadOnly, pass
    /// these last checks.
    /// </summary>
    internal bool validWiOpen(string wiId, int userId, bool canOpenCompletedTask, bool ifReadOnly, ref bool taskReadOnly)
    {
        int openState = 0;
        string checkoutBySesName = "";
        int checkoutBySesId=0;
        CESEnum_wiState state= CESEnum_wiState.wiState_Wait;
        CESEnum_wiType wiType = CESEnum_wiType.NormalWi;
        if (!getOpenState(wiId, ref state, ref openState, ref checkoutBySesName,
            ref taskReadOnly, ref checkoutBySesId,ref wiType))
            return false;
        if (canOpenCompletedTask) return true;
        if (state == CESEnum_wiState.wiState_Com)
        {
            ThrowError(34502, checkoutBySesName);
        }
        if (state == CESEnum_wiState.wiState_No)
        {
            ThrowError(34504, checkoutBySesName);
        }
        if (!taskReadOnly && wiType == CESEnum_wiType.MultiFillWi)
            return true;
        if (state == CESEnum_wiState.wiState_Wait && !taskReadOnly)
        {
            if (openState > 1 || (openState == 1 && !string.IsNullOrEmpty(checkoutBySesName) && checkoutBySesId != userId))
            {
                ThrowError(34503, checkoutBySesName);
            }
        }
        if (state == CESEnum_wiState.wiState_Open && !taskReadOnly)
        {
            ThrowError(34503, checkoutBySesName);
        }
        return true;
    }

    /// <summary>
    /// Returns the id of one waiting, unsaved item of task tId that has a to-do row for userId. Its
    /// type must be at most JointWi, its id must be in the comma list pid when one is given, and it
    /// needs a case row with a non-empty RcId. getFirst 0 picks the oldest by CreDate and any other
    /// value the newest. rcId is set only when an item is found, and a failed query and no match
    /// both return an empty string.
    /// </summary>
    internal string getOneTodoWorkItem(int tId, string pid, int userId, ref string rcId, int getFirst = 1)
    {
        ClearValuesAndFilter();
        MainTable.SetFilter("WiType", (int)CESEnum_wiType.JointWi, "<=");
        MainTable.SetFilter("State", (int)CESEnum_wiState.wiState_Wait);
        MainTable.SetFilter("State1", (int)CESEnum_wiState1.wiState_Save, "<>");
        MainTable.SetFilter("TId", tId);
        if (!string.IsNullOrEmpty(pid))
        {
            MainTable.SetFilterIn("WiId", pid, true, ',');
        }
        BOTable bt = null;
        bt = SubTable("ES_WiTodo");
        bt.SetFilter("UserId", userId);
       
        bt = SubTable("ES_RepCase");//加人立案信息，不过并不检查任务是否立案环节。
        bt.SetFilter("RcId", "", "<>");
        string ordStr = "CreDate "+(getFirst==0?"asc":"desc");
        if (!this.GetList(true, false, ordStr, false, "WiId,RcId"))
        {
            return "";
        }
        if (this.MainTable.RecordNum == 0)
        {
            return "";
        }
        rcId = this.MainTable.GetFldText("RcId",0);
        string wiId = this.MainTable.GetFldText("WiId",0);
        return wiId;
    }

    /// <summary>
    /// Counts the items in State below 2 in the process instance of wiId, the item itself included,
    /// and returns whether there are any. Query errors are recorded with SetErr and give false, the
    /// same answer as for no such items.
    /// </summary>
    public bool HasUnComWi(string wiId)
    {
        string sql = "select count(1) from ES_WorkItem a left join ES_WorkItem b on b.piId = a.piId where a.State<2 and b.wiId=? ";
        cESParams paras = new cESParams();
        DBHelper.SetCol(ref paras, "wiId", wiId, ESDataTypes.eString);
        IESRecordset rs = null;
        try
        {
            rs = this.m_oDba.ExecQuery(sql, paras);
            if (rs == null)
            {
                ThrowError(m_oDba.errDescription);
            }
            int cont = rs.get_fieldsInt(0);
            return cont > 0;
        }
        catch (Exception exp)
        {
            SetErr("Error in cWorkItemRepo.getOpenState: " + exp.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            using (rs) { }
        }
    }


    /// <summary>
    /// Returns the waiting items whose reminder time has passed, on tasks with a NoticeType 2
    /// notice and DelFlag 0, with recipients filled by getWiTodo. The first lookup returns an empty
    /// collection early when no NoticeType 2 notice exists at all. A failed main query returns
    /// null, which differs from the empty collection returned for no match.
    /// </summary>
    internal cWorkItems getNormalWiUnReadOrComLst()
    {
        cWorkItems wis = new cWorkItems();
        ClearValuesAndFilter();
        BOTable bo = SubTable("ES_WftNotices");
        bo.SetFilter("NoticeType", 2);
        // Only RecordNum decides whether to continue.
        bo.GetOne("1");
        if (bo.RecordNum == 0) return wis;

        ClearValuesAndFilter();
        //未办理，到了提醒时间
        MainTable.SetFilter("State", (int)CESEnum_wiState.wiState_Wait);
        MainTable.SetFilter("RmdTime", DateTime.Now, "<=");

        bo = SubTable("ES_WftNotices");
        bo.SetFilter("NoticeType", 2);
        bo = SubTable("ES_WfTask");
        bo.SetFilter("DelFlag", 0); 
        string cols = "WiId,WiDesc,TId,State,State1,ComDate,ComBy,ComByName,CreDate,RtnByName,CheckOutBy,CheckOutByName,WiType";
        cols+= ",RcId,DlDate,CreByName,RmdTime";
        cols += ",CreBy,RcId";
        if (!GetList(true, false, "", false, cols,"ES_v_Witodo,ES_WftNotices"))
        {
            return null;
        }
        if (this.MainTable.RecordNum == 0)
        {
            return wis;
        }
        cWorkItem tmpWi = null;
        for (int i = 0; i < this.MainTable.RecordNum; i++)
        {
            tmpWi = getOneWorkItem(i); 
            wis.Add(tmpWi.WiId, tmpWi);
        }
        getWiTodo(ref wis);
        return wis;
    }

    /// <summary>
    /// Returns true when the query finds no other completed item by userId for the same instance,
    /// case and task, and false when one exists.
    /// </summary>
    internal bool ExistsComedInSameStageWi(cWorkItem wi,int userId)
    { 
        ClearValuesAndFilter();
        MainTable.SetFilter("PiId", wi.PiId);
        MainTable.SetFilter("ComBy", userId);
        MainTable.SetFilter("RcId", wi.RcId);
        MainTable.SetFilter("TId", wi.TId);
        MainTable.SetFilter("State", (int)CESEnum_wiState.wiState_Com);
        MainTable.SetFilter("WiId", wi.WiId,"<>");
        if (!this.MainTable.GetOne("wiId"))
        {
            ThrowError(this.ErrInfo);
        }
        return MainTable.RecordNum == 0;
    }
    /// <summary>
    /// 将当前用户设置为未办理任务已读状态。
    /// </summary>
    public void SetRead(int userId, string likeStr = "", int agentId = 0, int bannerId = 0, string lastWi = "")
    {
        // Marks as read the unread to-do rows of userId whose case has HidState 0, using an UPDATE
        // ... FROM join. The optional filters mirror GetList: description text, agent, banner, and
        // lastWi, which limits the update to items created no later than lastWi. The statement
        // runs in its own transaction on m_oDba.
        cESParams paras = new cESParams();
        string sql = "update ES_WiTodo set HaveRead=1 ";
        sql += " from ES_WorkItem wi inner join ES_RepCase rc on wi.rcId=rc.rcId and rc.HidState=0 ";
        sql += " where ES_WiTodo.wiId = wi.wiId and HaveRead = 0 ";
        sql += " and userId =<userId>";
        DBHelper.SetCol(ref paras, "<userId>", userId, ESDataTypes.eNumber);
        if (!string.IsNullOrEmpty(likeStr))
        {
            string tmpStr = SqlHelper.MakeFldLike("wiDesc", likeStr, this.m_oConnState.dbmsType);
            if (!string.IsNullOrEmpty(tmpStr))
            {
                sql += " and " + tmpStr;
            }
        }

        if (agentId != 0)
        {
            sql += " and exists(select 1 from ES_v_UserAgent"
                + "           where userId=<userId1> and agentUserId=<agentId>"
                + "               and rtId=rc.rtId)";
            DBHelper.SetCol(ref paras, "<userId1>", userId, ESDataTypes.eNumber);
            DBHelper.SetCol(ref paras, "<agentId>", agentId, ESDataTypes.eNumber);
        }

        if (bannerId != 0)
        {
            sql += " and rc.rtId in (select rtId from es_banneritem itm,es_v_bo bo"
                + "               where bannerId=<bannerId> and itm.objId=bo.objId and bo.objType=1)";
            DBHelper.SetCol(ref paras, "<bannerId>", bannerId, ESDataTypes.eNumber);
        }

        if (!string.IsNullOrEmpty(lastWi))
        {
            // For example, when the list shown ended at item W7, passing "W7" leaves items created
            // after W7 unread.
            sql += " and CreDate <= (select CreDate from ES_WorkItem where WiId = <lastWi>)";
            DBHelper.SetCol(ref paras, "<lastWi>", lastWi, ESDataTypes.eString);
        }

        sql = SqlHelper.MakeSql(sql, paras, this.m_oConnState.dbmsType);
        this.m_oDba.BeginTrans();
        this.m_oDba.ExecSql(ref sql);
        this.m_oDba.CommitTrans();
    }

    /// <summary>
    /// Returns the waiting items of instance pi as a comma list of TId:WiId pairs, e.g.
    /// "12:W3,15:W7".
    /// </summary>
    internal string getPiHisWi(string pi)
    {
        ClearValuesAndFilter();
        MainTable.SetFilter("PiId", pi);
        MainTable.SetFilter("State",(int)CESEnum_wiState.wiState_Wait);
        if (!this.MainTable.GetList())
        {
            ThrowError(this.MainTable.ErrInfo); 
        }
        string wis =""; 
        for (int i = 0; i < this.MainTable.RecordNum; ++i)
        {
            Pubfunc.f_appItemToList(string.Format("{0}:{1}",this.MainTable.GetFldValue<int>("TId",i),
                this.MainTable.GetFldValue<string>("WiId",i)),ref wis);

        }
        return wis;
    }

}
