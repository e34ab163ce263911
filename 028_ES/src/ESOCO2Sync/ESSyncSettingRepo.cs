/*
 * Keeps database synchronization settings in ES_SyncSetting and four child tables (destination
 * server, sub servers, subscribe scopes, schedule rows), mapping them to ESSyncSetting through
 * GetSetting and _SetSetting inside BOSet transactions. Settings also travel as XML over NFSCmd:
 * CreateSyncInfo writes RootPath/SyncInfo/<db>.xml on the destination server, and RefreshSyncInfo_
 * reads and removes a sub server's part of it. Changed rows travel as an XML file plus a blob
 * folder under RootPath/SysData/<db>; ExportSysTab writes them and ImportSysTab replays them, then
 * applies table and column changes. One XmlDocument and one NFS command object are shared by all
 * these steps.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.IO;

namespace ESOCO2Sync
{
    /// <summary>
    /// Most public methods begin by clearing filters or buffered values on the tables they touch,
    /// so that what one call set does not carry into the next query or write on the same table
    /// object.
    /// </summary>
    public class ESSyncSettingRepo : BOSet
    {
        #region common
        /// <summary>
        /// Set only by CreateNFSCmd, which copies the shared NFSCmd.g_oNFSCmd. Every method that
        /// lists, downloads or uploads files calls CreateNFSCmd, directly or through _DownSyncInfo,
        /// before using it. RefreshSyncInfo_ uploads through the object that _DownSyncInfo left
        /// here.
        /// </summary>
        private ClESNfs.NFS_Cmd m_oNFSCmd;
        /// <summary>
        /// Root element of m_sXmlDoc. The constructor creates it without appending it to the
        /// document. _InitSyncInfo appends a fresh one, and the load paths reassign it from the
        /// loaded document's Root node, so it has to be refreshed after every Load before it is
        /// used.
        /// </summary>
        private XmlElement m_oRootElement;
        /// <summary>
        /// A single scratch XML document reused for directory listings, downloaded sync info files,
        /// generated sync info files and export files. Each user replaces its content with LoadXml,
        /// Load or _InitSyncInfo, so nothing built by one method survives into the next.
        /// </summary>
        private XmlDocument m_sXmlDoc = new XmlDocument();
        /// <summary>
        /// Connected alongside this repository in Connect. Save adds a user-operation entry through
        /// it after a successful commit.
        /// </summary>
        private ESSysLogRepo m_oSysLogRepo = new ESSysLogRepo();
        /// <summary>
        /// Declares the table layout through Init_ and creates the root element; _InitSyncInfo
        /// later replaces it when a sync info document is built.
        /// </summary>
        public ESSyncSettingRepo()
        {
            this.Init_();
            m_oRootElement = m_sXmlDoc.CreateElement("Root");
        }
        /// <summary>
        /// Clears the process-wide NFSCmd.g_oNFSCmd when it holds a nonzero error number. It then
        /// calls NFSCmd.GetNFSCmd with this repository's connection state and keeps whatever
        /// g_oNFSCmd holds afterwards. ErrNumber and ErrDesc on m_oNFSCmd are read after failed
        /// remote calls, so a command object still carrying an earlier error is not handed on.
        /// </summary>
        private void CreateNFSCmd()
        {
            if (NFSCmd.g_oNFSCmd != null && NFSCmd.g_oNFSCmd.ErrNumber != 0)
            {
                NFSCmd.g_oNFSCmd = null;
            }
            NFSCmd.GetNFSCmd(this.m_oConnState);
            this.m_oNFSCmd = NFSCmd.g_oNFSCmd;
        }
        #endregion

        #region implement BOSet
        /// <summary>
        /// The column names declared here are the strings that the mapping helpers below pass to
        /// GetFldValue and SetFldValue. The main table and ES_SyncSche name ESSystem as their
        /// database. Each child table is tied to the main row by AddFk: the destination server by
        /// DistServerId, sub servers by DB, and scopes and schedule rows by SyncId.
        /// </summary>
        protected override void Init_()
        {
            this.SetMainTable("ES_SyncSetting", "", "", "", "", "ESSystem");
            // 主表"数据库设置"
            this.AddFldInMain("SyncId", CLDBCommon.ESDataTypes.Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", "");
            this.AddFldInMain("UseSync", CLDBCommon.ESDataTypes.Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "");
            this.AddFldInMain("DB", CLDBCommon.ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", "");
            this.AddFldInMain("SyncRole", CLDBCommon.ESDataTypes.Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "");
            this.AddFldInMain("ListenPort", CLDBCommon.ESDataTypes.Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "");
            this.AddFldInMain("DistServerId", CLDBCommon.ESDataTypes.Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "");
            this.AddFldInMain("MainServerIp", CLDBCommon.ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", "");
            this.AddFldInMain("MainServerPort", CLDBCommon.ESDataTypes.Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "");
            this.AddFldInMain("SubServerName", CLDBCommon.ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", "");
            this.AddFldInMain("SubServerNo", CLDBCommon.ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", "");
            this.AddFldInMain("Cycle", CLDBCommon.ESDataTypes.Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "");
            this.AddFldInMain("CycleNum", CLDBCommon.ESDataTypes.Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "");
            this.AddFldInMain("Wk", CLDBCommon.ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 7, false, CESEnum_SysId.none, false, "", "");
            this.AddFldInMain("Md", CLDBCommon.ESDataTypes.Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "");
            this.AddFldInMain("Tod", CLDBCommon.ESDataTypes.Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "");
            this.AddFldInMain("StartTime", CLDBCommon.ESDataTypes.DateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "");
            this.AddFldInMain("EndTime", CLDBCommon.ESDataTypes.DateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "");
            this.AddFldInMain("InterValUnit", CLDBCommon.ESDataTypes.Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "");
            this.AddFldInMain("Hinterval", CLDBCommon.ESDataTypes.Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "");
            this.AddFldInMain("SchDesc", CLDBCommon.ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500, false, CESEnum_SysId.none, false, "", "");
            this.AddFldInMain("Months", CLDBCommon.ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", "");

            // 1_1子表"目的地服务器设置"
            this.AddSubTable("ES_DistServer", "", "", "", true, Enum_SaveAction.none, Enum_RelaType.One2One);
            this.AddFldInSub("ES_DistServer", "DistServerId", CLDBCommon.ESDataTypes.Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", true, "");
            this.AddFldInSub("ES_DistServer", "DistServerName", CLDBCommon.ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", true, "");
            this.AddFldInSub("ES_DistServer", "DistServerIp", CLDBCommon.ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", true, "");
            this.AddFldInSub("ES_DistServer", "DistServerPort", CLDBCommon.ESDataTypes.Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "");
            this.AddFldInSub("ES_DistServer", "WinLogin", CLDBCommon.ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", true, "");
            this.AddFldInSub("ES_DistServer", "WinPwd", CLDBCommon.ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", true, "");
            this.AddFldInSub("ES_DistServer", "RootPath", CLDBCommon.ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200, false, CESEnum_SysId.none, false, "", true, "");
            // The destination server row is linked by DistServerId, not by SyncId. _GetDistServer
            // picks the matching row by comparing that id, and RefreshSyncInfo_ relinks a setting
            // by rewriting it.
            this.AddFk("ES_DistServer", "DistServerId", "DistServerId", Enum_DelAction.none, Enum_DelAction.none);

            // 1_n子表"副服务器设置"
            this.AddSubTable("ES_SyncSubServer", "", "", "", true, Enum_SaveAction.update, Enum_RelaType.One2Many);
            this.AddFldInSub("ES_SyncSubServer", "SubServerId", CLDBCommon.ESDataTypes.Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", true, "");
            this.AddFldInSub("ES_SyncSubServer", "SubServerName", CLDBCommon.ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", true, "");
            this.AddFldInSub("ES_SyncSubServer", "SubServerNo", CLDBCommon.ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", true, "");
            this.AddFldInSub("ES_SyncSubServer", "DB", CLDBCommon.ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", true, "");
            // Sub servers belong to a setting through the DB column. _GetSubServer matches on DB
            // ignoring case, and RegistSubServer writes DB when it registers a name.
            this.AddFk("ES_SyncSubServer", "DB", "DB", Enum_DelAction.cascade, Enum_DelAction.none);
            // 1_n子表"订阅范围"
            this.AddSubTable("ES_SubscribeScope", "", "", "", true, Enum_SaveAction.add_upd, Enum_RelaType.One2Many);
            this.AddFldInSub("ES_SubscribeScope", "SsId", CLDBCommon.ESDataTypes.Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", true, "");
            this.AddFldInSub("ES_SubscribeScope", "SubServerId", CLDBCommon.ESDataTypes.Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "");
            this.AddFldInSub("ES_SubscribeScope", "SyncId", CLDBCommon.ESDataTypes.Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "");
            this.AddFldInSub("ES_SubscribeScope", "RtId", CLDBCommon.ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", true, "");
            this.AddFldInSub("ES_SubscribeScope", "FilterSpec", CLDBCommon.ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", true, "");
            this.AddFldInSub("ES_SubscribeScope", "FilterDesc", CLDBCommon.ESDataTypes.String, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", true, "");
            this.AddFldInSub("ES_SubscribeScope", "Direction", CLDBCommon.ESDataTypes.Int32, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "");
            // Scope rows hang off SyncId. _GetScopes then groups them in memory by their
            // SubServerId column.
            this.AddFk("ES_SubscribeScope", "SyncId", "SyncId", Enum_DelAction.cascade, Enum_DelAction.none);

            // 1_n子表"同步计划"
            this.AddSubTable("ES_SyncSche", "", "", "", false, Enum_SaveAction.none, Enum_RelaType.One2Many, "ESSystem");
            this.AddFldInSub("ES_SyncSche", "SyncId", CLDBCommon.ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "");
            this.AddFldInSub("ES_SyncSche", "SchNo", CLDBCommon.ESDataTypes.Int32, "", "", 0, true, CESEnum_SysId.none, false, "", true, "");
            this.AddFldInSub("ES_SyncSche", "PTime", CLDBCommon.ESDataTypes.DateTime, "", "", 0, false, CESEnum_SysId.none, false, "", true, "");
            this.AddFldInSub("ES_SyncSche", "ETime", CLDBCommon.ESDataTypes.DateTime, "", "", 0, false, CESEnum_SysId.none, false, "", true, "");
            this.AddFldInSub("ES_SyncSche", "State", CLDBCommon.ESDataTypes.Int32, "", "", 0, false, CESEnum_SysId.none, false, "", true, "");
            this.AddFldInSub("ES_SyncSche", "Msg", CLDBCommon.ESDataTypes.String, "", "", 1000, false, CESEnum_SysId.none, false, "", true, "");
            // Schedule rows are read and written through SubTable("ES_SyncSche") directly by
            // _DelSchedule, _AddSche, _SetSche, GetNeedExecSche and GetLstSuccScheETime.
            this.AddFk("ES_SyncSche", "SyncId", "SyncId", Enum_DelAction.cascade, Enum_DelAction.none);


        }

        /// <summary>
        /// Left empty: rows are mapped to ESSyncSetting by GetSetting and _SetSetting instead.
        /// </summary>
        protected override void GetBO_()
        {
        }

        protected override void SetBO_()
        {
        }
        #endregion

        #region public
        /// <summary>
        /// Connects the log repository with the same arguments, so the entry Save writes uses the
        /// same connection settings as the setting itself.
        /// </summary>
        public void Connect(CESTypeConnState st, string otherDB = "", string localDbKey = "")
        {
            base.Connect(st, otherDB, localDbKey);
            m_oSysLogRepo.Connect(st, otherDB, localDbKey);
        }
        /// <summary>
        /// 获取一个数据库设置
        /// </summary>
        /// <returns></returns>
        private ESSyncSetting GetSetting(int r = 0)
        {
            // Builds a setting from main-table row r (0 for GetOne, each index for GetList), then
            // fills its children from the child tables loaded with it. The three calls below must
            // keep their order, because _GetScopes takes its dictionary keys from s.SubServers and
            // so needs _GetSubServer to run first. UseSync maps 0 to false and any other value to
            // true, so a stored 2 also reads as true.
            ESSyncSetting s = new ESSyncSetting();
            s.ExistsInDB = true;
            s.SyncId = MainTable.GetFldValue<int>("SyncId", r);
            s.UseSync = MainTable.GetFldValue<int>("UseSync", r) == 0 ? false : true;
            s.DB = MainTable.GetFldValue<String>("DB", r);
            s.SyncRole = (CESEnum_SyncRole)MainTable.GetFldValue<int>("SyncRole", r);
            s.ListenPort = MainTable.GetFldValue<int>("ListenPort", r);
            s.DistServerId = MainTable.GetFldValue<int>("DistServerId", r);
            s.MainServerIp = MainTable.GetFldValue<string>("MainServerIp", r);
            s.MainServerPort = MainTable.GetFldValue<int>("MainServerPort", r);
            s.SubServerName = MainTable.GetFldValue<string>("SubServerName", r);
            s.SubServerNo = MainTable.GetFldValue<string>("SubServerNo", r);
            s.Schedule.Cycle = (CESEnum_TimeUnit)MainTable.GetFldValue<int>("Cycle", r);
            s.Schedule.CycleNum = MainTable.GetFldValue<int>("CycleNum", r);
            s.Schedule.Wks = MainTable.GetFldValue<string>("Wk", r);
            s.Schedule.MonthDay = MainTable.GetFldValue<int>("Md", r);
            s.Schedule.TimesOneDay = MainTable.GetFldValue<int>("Tod", r);
            s.Schedule.StartTime = MainTable.GetFldValue<DateTime>("StartTime", r);
            s.Schedule.EndTime = MainTable.GetFldValue<DateTime>("EndTime", r);
            s.Schedule.ValUnit = MainTable.GetFldValue<int>("IntervalUnit", r);
            s.Schedule.Interval = MainTable.GetFldValue<int>("HInterval", r);
            s.Schedule.Months = MainTable.GetFldValue<string>("Months", r);

            // 【子表】获取目的地服务器
            _GetDistServer(ref s);

            // 【子表】获取副服务器
            _GetSubServer(ref s);

            // 【子表】获取订阅范围，并且额外查找RtName
            _GetScopes(ref s);

            return s;
        }
        /// <summary>
        /// Scans every loaded ES_DistServer row and copies the one whose DistServerId equals the
        /// setting's. If several match, the last one wins; if none match, s.DistServer keeps what
        /// it had. m_distServerIdNow records the id as loaded. Example: with DistServerId 5 and
        /// rows for ids 3 and 5, only row 5 is copied.
        /// </summary>
        private void _GetDistServer(ref ESSyncSetting s)
        {
            BOTable t = this.SubTable("ES_DistServer");

            for (int r = 0; r < t.RecordNum; r++)
            {
                if (s.DistServerId == t.GetFldValue<int>("DistServerId", r))
                {
                    s.DistServer.DistServerId = t.GetFldValue<int>("DistServerId", r);
                    s.DistServer.m_distServerIdNow = s.DistServer.DistServerId;
                    s.DistServer.DistServerName = t.GetFldValue<string>("DistServerName", r);
                    s.DistServer.DistServerIp = t.GetFldValue<string>("DistServerIp", r);
                    s.DistServer.DistServerPort = t.GetFldValue<int>("DistServerPort", r);
                    s.DistServer.WinLogin = t.GetFldValue<string>("WinLogin", r);
                    s.DistServer.WinPwd = t.GetFldValue<string>("WinPwd", r);
                    s.DistServer.RootPath = t.GetFldValue<string>("RootPath", r);
                    s.DistServer.ExistsInDB = true;
                }
            }
        }
        /// <summary>
        /// Copies row r of ES_DistServer as it stands after the last query on that table, without
        /// checking ids. DistServerExists calls it right after a GetOne filtered by name, so row 0
        /// is the matching server.
        /// </summary>
        private void _GetDistServer(ref ESDistServer s, int r = 0)
        {
            BOTable t = this.SubTable("ES_DistServer");
            s.DistServerId = t.GetFldValue<int>("DistServerId", r);
            s.m_distServerIdNow = s.DistServerId;
            s.DistServerName = t.GetFldValue<string>("DistServerName", r);
            s.DistServerIp = t.GetFldValue<string>("DistServerIp", r);
            s.DistServerPort = t.GetFldValue<int>("DistServerPort", r);
            s.WinLogin = t.GetFldValue<string>("WinLogin", r);
            s.WinPwd = t.GetFldValue<string>("WinPwd", r);
            s.RootPath = t.GetFldValue<string>("RootPath", r);
            s.ExistsInDB = true;
        }
        /// <summary>
        /// Adds each loaded ES_SyncSubServer row whose DB equals the setting's DB, ignoring case
        /// ("Sales" matches "sales"), to s.SubServers. Entries are keyed by SubServerName together
        /// with SubServerId, and SubServerNo_0 keeps the number as loaded. An empty table returns
        /// at once and leaves SubServers as the new setting created it.
        /// </summary>
        private void _GetSubServer(ref ESSyncSetting s)
        {
            BOTable t = this.SubTable("ES_SyncSubServer");
            if (t.RecordNum == 0)
            {
                return;
            }
            ESSyncSubServer ss;
            for (int r = 0; r < t.RecordNum; r++)
            {
                if (s.DB.ToLower() == t.GetFldValue<string>("DB", r).ToLower())
                {
                    ss = new ESSyncSubServer();
                    ss.SubServerId = t.GetFldValue<int>("SubServerId", r);
                    ss.SubServerName = t.GetFldValue<string>("SubServerName", r);
                    ss.SubServerNo = t.GetFldValue<string>("SubServerNo", r);
                    ss.SubServerNo_0 = ss.SubServerNo;
                    ss.DB = t.GetFldValue<string>("DB", r);
                    s.SubServers.Add(ss.SubServerName, ss, ss.SubServerId);
                }
            }
        }
        /// <summary>
        /// Groups the setting's scope rows by sub server. A Subscriber gets the single key 0, and
        /// any other role gets one key per loaded sub server, each slot null until a row arrives. A
        /// non-subscriber with no sub servers returns before s.Scopes is assigned. A row whose
        /// SubServerId is not among the keys makes the indexer throw KeyNotFoundException. The
        /// collected RtIds are then resolved to RtName in the setting's own database.
        /// </summary>
        private void _GetScopes(ref ESSyncSetting s)
        {
            Dictionary<int, ESSubscribeScopes> scopes = new Dictionary<int, ESSubscribeScopes>();
            // 无副服务器，主服务器
            if (s.SyncRole == CESEnum_SyncRole.Subscriber)
            {
                scopes.Add(0, null);
            }
            else // 有副服务器时
            {
                if (s.SubServers.Count == 0) return;

                for (int i = 0; i < s.SubServers.Count; i++)
                {
                    scopes.Add(s.SubServers.Item(i).SubServerId, null);
                }
            }

            // 所有范围的rtid
            string rtids = "";
            ESSubscribeScope scope;
            BOTable t = this.SubTable("ES_SubscribeScope");
            for (int r = 0; r < t.RecordNum; r++)
            {
                if (t.GetFldValue<int>("SyncId", r) == s.SyncId)
                {
                    scope = new ESSubscribeScope();
                    scope.SsId = t.GetFldValue<int>("SsId", r);
                    scope.SsId_0 = scope.SsId;
                    scope.SubServerId = t.GetFldValue<int>("SubServerId", r);
                    scope.SyncId = t.GetFldValue<int>("SyncId", r);
                    scope.RtId = t.GetFldValue<string>("RtId", r);
                    scope.FilterSpec = t.GetFldValue<string>("FilterSpec", r);
                    scope.FilterDesc = t.GetFldValue<string>("FilterDesc", r);
                    scope.Direction = (CESEnum_SyncDirection)t.GetFldValue<int>("Direction", r);


                    // The slot starts as null, so the first row for a sub server creates its
                    // collection. Later rows for the same sub server are added to it, keyed by
                    // RtId and SsId.
                    if (scopes[scope.SubServerId] == null)
                    {
                        scopes[scope.SubServerId] = new ESSubscribeScopes();
                    }
                    scopes[scope.SubServerId].Add(scope.RtId, scope, scope.SsId);

                    // Every RtId is gathered into one list, so a single GetRtNames call resolves
                    // all of them.
                    Pubfunc.f_appItemToList(scope.RtId, ref rtids);
                }
            }

            // Scopes are assigned before names are looked up, so a null map from GetRtNames still
            // leaves the scopes in place with RtName unset.
            s.Scopes = scopes;
            if (!string.IsNullOrEmpty(rtids)) // 获取rt名称
            {
                // This repository is connected with s.DB rather than this repository's own
                // database, because the names are looked up in the setting's database.
                cTmpRepo s1 = new cTmpRepo();
                s1.Connect(this.st, s.DB, "");
                Dictionary<string, string> rTMap = s1.GetRtNames(rtids);
                if (rTMap == null)
                {
                    return;
                }
                // Null slots are sub servers without scope rows and are skipped. An RtId missing
                // from rTMap keeps its previous RtName.
                foreach (int ssid in s.Scopes.Keys)
                {
                    if (s.Scopes[ssid] != null)
                        foreach (ESSubscribeScope sc in s.Scopes[ssid])
                        {
                            if (rTMap.ContainsKey(sc.RtId))
                            {
                                sc.RtName = rTMap[sc.RtId];
                            }
                        }
                }
            }
        }

        /// <summary>
        /// Copies schedule row r into s. An empty table returns without touching s, so the caller
        /// gets back the object it passed in. GetNeedExecSche calls it once per row index after its
        /// filtered GetList.
        /// </summary>
        private void _GetSche(ref ESSyncSche s, int r = 0)
        {
            BOTable t = this.SubTable("ES_SyncSche");
            if (t.RecordNum == 0)
            {
                return;
            }
            s.SyncId = t.GetFldValue<int>("SyncId", r);
            s.SchNo = t.GetFldValue<int>("SchNo", r);
            s.Ptime = t.GetFldValue<DateTime>("Ptime", r);
            s.ETime = t.GetFldValue<DateTime>("ETime", r);
            s.State = (CESEnum_SyncScheState)t.GetFldValue<int>("State", r);
            s.Msg = t.GetFldValue<string>("Msg", r);
        }

        /// <summary>
        /// Writes the setting into main row r and then into the three child tables it owns in
        /// memory. Nothing reaches the database until the caller's Add or Update, plus the explicit
        /// destination-server write in _Add or _Update. SyncId goes into both value slots of the
        /// three-value SetFldValue overload, the same overload used for SsId and SchNo. SchDesc
        /// stores Schedule.Description(), which GetSetting does not read back.
        /// </summary>
        private void _SetSetting(ESSyncSetting s, int r = 0)
        {
            MainTable.SetFldValue("SyncId", s.SyncId, s.SyncId, r);
            // Stored as 1 or 0. GetSetting reads any nonzero value as true, while UseSync() looks
            // for rows equal to 1.
            MainTable.SetFldValue("UseSync", s.UseSync ? 1 : 0, r);
            MainTable.SetFldValue("DB", s.DB, r);
            MainTable.SetFldValue("SyncRole", (int)s.SyncRole, r);
            MainTable.SetFldValue("ListenPort", s.ListenPort, r);
            MainTable.SetFldValue("DistServerId", s.DistServerId, r);
            MainTable.SetFldValue("MainServerIp", s.MainServerIp, r);
            MainTable.SetFldValue("MainServerPort", s.MainServerPort, r);
            MainTable.SetFldValue("SubServerName", s.SubServerName, r);
            MainTable.SetFldValue("SubServerNo", s.SubServerNo, r);
            MainTable.SetFldValue("Cycle", (int)s.Schedule.Cycle, r);
            MainTable.SetFldValue("CycleNum", s.Schedule.CycleNum, r);
            MainTable.SetFldValue("Wk", s.Schedule.Wks, r);
            MainTable.SetFldValue("Md", s.Schedule.MonthDay, r);
            MainTable.SetFldValue("Tod", s.Schedule.TimesOneDay, r);
            MainTable.SetFldValue("StartTime", s.Schedule.StartTime, r);
            MainTable.SetFldValue("EndTime", s.Schedule.EndTime, r);
            MainTable.SetFldValue("IntervalUnit", s.Schedule.ValUnit, r);
            MainTable.SetFldValue("HInterval", s.Schedule.Interval, r);
            MainTable.SetFldValue("SchDesc", s.Schedule.Description(), r);
            MainTable.SetFldValue("Months", s.Schedule.Months, r);

            // Sub servers are written first, then scopes, then the destination server. Each helper
            // fills rows of its own child table starting at index 0.
            _SetSubSvrs(s.SubServers);
            _SetScopes(s);
            _SetDistSvr(s.DistServer);
        }

        /// <summary>
        /// Copies the destination server into row r (0 by default) of ES_DistServer. _Add and
        /// _Update then persist that row explicitly with Add2DB or Update2DB.
        /// </summary>
        private void _SetDistSvr(ESDistServer s, int r = 0)
        {
            BOTable t = this.SubTable("ES_DistServer");
            t.SetFldValue("DistServerId", s.DistServerId, r);
            t.SetFldValue("DistServerName", s.DistServerName, r);
            t.SetFldValue("DistServerIp", s.DistServerIp, r);
            t.SetFldValue("DistServerPort", s.DistServerPort, r);
            t.SetFldValue("WinLogin", s.WinLogin, r);
            t.SetFldValue("WinPwd", s.WinPwd, r);
            t.SetFldValue("RootPath", s.RootPath, r);
        }
        /// <summary>
        /// Flattens the per-sub-server scope collections into consecutive rows of
        /// ES_SubscribeScope, numbering rows from 0 across all sub servers; null slots add no rows.
        /// Example: two sub servers with 2 and 1 scopes fill rows 0, 1 and 2. A scope with SsId 0
        /// first gets a new id from the SysIdSsId counter. SsId_0, the id as loaded, is passed next
        /// to it.
        /// </summary>
        private void _SetScopes(ESSyncSetting s)
        {
            if (s.Scopes.Count == 0)
            {
                return;
            }
            // New SsIds below are drawn through this state, whose db is first set to the main
            // table's database.
            CESTypeConnState st = this.m_oConnState;
            if (st.db != this.MainTable.Db)
            {
                st.db = this.MainTable.Db;
            }

            BOTable t = this.SubTable("ES_SubscribeScope");
            int r = 0;
            ESSubscribeScopes scs;
            foreach (int subsvr in s.Scopes.Keys)
            {
                scs = s.Scopes[subsvr];
                if (scs != null)
                {
                    foreach (ESSubscribeScope sc in scs)
                    {
                        if (sc.SsId == 0)
                        {
                            sc.SsId = DBHelper.GetSysId(st, CESEnum_SysId.SysIdSsId, 1, "");
                        }
                        t.SetFldValue("SsId", sc.SsId, sc.SsId_0, r);
                        t.SetFldValue("SubServerId", sc.SubServerId, r);
                        t.SetFldValue("SyncId", s.SyncId, r);
                        t.SetFldValue("RtId", sc.RtId, r);
                        t.SetFldValue("FilterSpec", sc.FilterSpec, r);
                        t.SetFldValue("FilterDesc", sc.FilterDesc, r);
                        t.SetFldValue("Direction", (int)sc.Direction, r);
                        r++;
                    }
                }
            }
        }
        /// <summary>
        /// Writes each sub server to consecutive rows from 0, in the collection's enumeration
        /// order. An empty collection writes nothing.
        /// </summary>
        private void _SetSubSvrs(ESSyncSubServers svrs)
        {
            BOTable t = this.SubTable("ES_SyncSubServer");
            int i = 0;
            foreach (ESSyncSubServer s in svrs)
            {
                t.SetFldValue("SubServerId", s.SubServerId, i);
                t.SetFldValue("SubServerName", s.SubServerName, i);
                t.SetFldValue("SubServerNo", s.SubServerNo, i);
                t.SetFldValue("DB", s.DB, i);
                i++;
            }
        }
        /// <summary>
        /// Writes schedule s into row r. SyncId and SchNo use the three-value overload, as SyncId
        /// does in _SetSetting. CompleteSche calls it just before Update2DB on the same table.
        /// </summary>
        private void _SetSche(ESSyncSche s, int r = 0)
        {
            BOTable t = this.SubTable("ES_SyncSche");
            t.SetFldValue("SyncId", s.SyncId, s.SyncId, r);
            t.SetFldValue("SchNo", s.SchNo, s.SchNo, r);
            t.SetFldValue("Ptime", s.Ptime, r);
            t.SetFldValue("ETime", s.ETime, r);
            t.SetFldValue("State", s.State, r);
            t.SetFldValue("Msg", s.Msg, r);
        }

        /// <summary>
        /// 获取一个数据库设置
        /// </summary>
        /// <param name="db">数据库名</param>
        /// <returns>数据库设置</returns>
        public ESSyncSetting GetOne(string db)
        {
            // Loads the setting whose DB equals db. A failed query is turned into an exception and
            // caught, so both a failure and a missing row return null. Callers tell the two apart
            // by the error state, which ClearErr reset at the start. RefreshSpec relies on the
            // null to skip a database that has no setting.
            try
            {
                this.ClearErr();
                this.ClearValuesAndFilter();
                this.MainTable.SetFilter("DB", db);
                if (!this.GetOne())
                {
                    ThrowError(this.MainTable.ErrInfo);
                }
                if (MainTable.RecordNum == 0)
                {
                    return null;
                }
                else
                {
                    return GetSetting(0);
                }
            }
            catch (Exception e)
            {
                this.SetErr("Error in ESSyncSettingRepo.GetOne:" + e.Message, CESEnum_ErrType.Customed);
                return null;
            }
        }
        /// <summary>
        /// 获取一个数据库设置
        /// </summary>
        /// <param name="syncId"></param>
        /// <returns>数据库设置</returns>
        public ESSyncSetting GetOne(int syncId)
        {
            // Same flow as GetOne(string), with SyncId as the filter. Null means either no row or
            // an error recorded through SetErr.
            try
            {
                this.ClearErr();
                this.ClearValuesAndFilter();
                this.MainTable.SetFilter("SyncId", syncId);
                if (!this.GetOne())
                {
                    ThrowError(this.MainTable.ErrInfo);
                }
                if (MainTable.RecordNum == 0)
                {
                    return null;
                }
                else
                {
                    return GetSetting(0);
                }
            }
            catch (Exception e)
            {
                this.SetErr("Error in ESSyncSettingRepo.GetOne:" + e.Message, CESEnum_ErrType.Customed);
                return null;
            }
        }

        /// <summary>
        /// Loads every setting, or only those with the given role when role is not All, and maps
        /// each main row through GetSetting, so every entry carries its child tables too. Entries
        /// are keyed by DB and SyncId. A failed query records the table's error and returns null;
        /// an empty result returns an empty collection. RefreshSyncInfo calls this with Subscriber.
        /// </summary>
        public ESSyncSettings GetList(CESEnum_SyncRole role = CESEnum_SyncRole.All)
        {
            try
            {
                this.ClearValuesAndFilter();
                if (role != CESEnum_SyncRole.All)
                {
                    this.MainTable.SetFilter("SyncRole", (int)role);
                }
                if (!this.GetList(true))
                {
                    this.SetErr(MainTable.ErrInfo);
                    return null;
                }
                else
                {
                    ESSyncSettings res = new ESSyncSettings();
                    ESSyncSetting s;
                    for (int i = 0; i < MainTable.RecordNum; i++)
                    {
                        s = new ESSyncSetting();
                        s = this.GetSetting(i);
                        res.Add(s.DB, s, s.SyncId);
                    }

                    return res;
                }
            }
            catch (Exception e)
            {
                this.SetErr("Error in ESSyncSettingRepo.GetList:" + e.Message, CESEnum_ErrType.Customed);
                return null;
            }
        }

        /// <summary>
        /// Returns every destination server row, keyed by name and id. Unlike _GetDistServer, it
        /// does not set ExistsInDB or m_distServerIdNow. ChangeServerName walks this list to
        /// rewrite each server's sync info files. A failed query records the error and returns
        /// null.
        /// </summary>
        public ESDistServers GetDistServers()
        {
            BOTable t = this.SubTable("ES_DistServer");
            t.ClearValuesAndFilter();
            if (!t.GetList())
            {
                SetErr(t.ErrInfo);
                return null;
            }
            ESDistServers svrs = new ESDistServers();
            ESDistServer s;
            for (int r = 0; r < t.RecordNum; r++)
            {
                s = new ESDistServer();
                s.DistServerId = t.GetFldValue<int>("DistServerId", r);
                s.DistServerName = t.GetFldValue<string>("DistServerName", r);
                s.DistServerIp = t.GetFldValue<string>("DistServerIp", r);
                s.DistServerPort = t.GetFldValue<int>("DistServerPort", r);
                s.WinLogin = t.GetFldValue<string>("WinLogin", r);
                s.WinPwd = t.GetFldValue<string>("WinPwd", r);
                s.RootPath = t.GetFldValue<string>("RootPath", r);
                svrs.Add(s.DistServerName, s, s.DistServerId);
            }

            return svrs;
        }

        /// <summary>
        /// Looks up a destination server by DistServerName and, when one is found, fills dist from
        /// row 0 through _GetDistServer; otherwise dist is left as passed. A failed query throws
        /// through ThrowError instead of returning false, so callers must catch. RefreshSyncInfo_
        /// does catch, and afterwards reads dist.DistServerId 0 as not found.
        /// </summary>
        public bool DistServerExists(string name, ref ESDistServer dist)
        {
            BOTable t = this.SubTable("ES_DistServer");
            t.ClearValuesAndFilter();
            t.SetFilter("DistServerName", name);
            if (!t.GetOne())
            {
                ThrowError(t.ErrInfo);
            }
            if (t.RecordNum > 0)
            {
                _GetDistServer(ref dist);
            }
            return t.RecordNum > 0;
        }
        /// <summary>
        /// 保存同步设置
        /// </summary>
        /// <param name="syncSetting"></param>
        /// <returns></returns>
        public bool Save(ESSyncSetting syncSetting)
        {
            // Saves a setting in one transaction. A setting loaded from the database goes through
            // _Update; any other goes through _Add, which assigns its SyncId. Then its pending
            // schedule row is replaced, and for a Publisher every Publisher row gets its
            // ListenPort. _AddSch must follow _Add because it uses the SyncId that _Add assigns.
            // The in-memory refresh and the log entry happen only after CommitTrans succeeds. Any
            // exception is recorded and returns false, and EndTrans in finally receives bTrans on
            // every path.
            bool bTrans = false;
            try
            {
                this.ClearValuesAndFilter();
                this.BeginTrans(ref bTrans);
                if (syncSetting.ExistsInDB)
                {
                    _Update(syncSetting);
                }
                else
                {
                    _Add(syncSetting);
                }

                // 保存时间计划
                _AddSch(syncSetting.SyncId, syncSetting.Schedule);

                // 设置监听端口
                if (syncSetting.SyncRole == CESEnum_SyncRole.Publisher)
                {
                    // _SetListenPort_Svr filters on role only, so every Publisher row gets this
                    // port, not just this setting's row.
                    _SetListenPort_Svr(syncSetting.ListenPort);
                }

                if (!this.CommitTrans(ref bTrans))
                {
                    return false;
                }
                else
                {
                    // RefreshByDB_ runs only after a successful commit, so a failed save leaves
                    // the objects as the caller built them.
                    syncSetting.RefreshByDB_();
                    syncSetting.DistServer.RefreshByDB_();
                    ESLogItem i = new ESLogItem(ResourceExternal.Name(36620), ResourceExternal.Name(36620), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "");
                    m_oSysLogRepo.Add(i);
                    return true;
                }
            }
            catch (Exception e)
            {
                this.SetErr("Error in ESSyncSettingRepo.Save:" + e.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                this.EndTrans(bTrans);
            }
        }

        /// <summary>
        /// Numbers the new setting from SysIdSyncId. When DistServerId is 0, it also numbers a new
        /// destination server from SysIdDistServerId and copies that id into DistServer. Ids are
        /// assigned before _SetSetting so the main row, the scope rows (which carry SyncId) and the
        /// destination row all hold them. Add() saves the set, and the destination row is then
        /// written separately: Add2DB for a new id, Update2DB for an existing one.
        /// </summary>
        private void _Add(ESSyncSetting setting)
        {
            int id = DBHelper.GetSysId(base.m_oConnState, CESEnum_SysId.SysIdSyncId, 1, "");
            setting.SyncId = id;
            bool isNewDist = false;
            if (setting.DistServerId == 0)
            {
                setting.DistServerId = DBHelper.GetSysId(st, CESEnum_SysId.SysIdDistServerId, 1, "");
                setting.DistServer.DistServerId = setting.DistServerId;
                isNewDist = true;
            }

            _SetSetting(setting);

            if (!this.Add())
            {
                ThrowError(MainTable.ErrInfo);
            }

            // 添加目的地服务器
            BOTable t = this.SubTable("ES_DistServer");
            if (isNewDist)
            {
                if (!t.Add2DB())
                {
                    ThrowError(this.MainTable.ErrInfo);
                    return;
                }
            }
            else
            {
                if (!t.Update2DB())
                {
                    ThrowError(this.MainTable.ErrInfo);
                    return;
                }
            }
        }

        /// <summary>
        /// Same shape as _Add for an existing setting, with two differences. SyncId is kept as it
        /// is. _SetFilterSpec recomputes each scope's FilterSpec before _SetSetting copies the
        /// scopes into rows, so Update() writes the new specs. oldTabNames and oldFldNames come
        /// from RefreshSpec and are passed through to the filter; Save passes none.
        /// </summary>
        private void _Update(ESSyncSetting setting, string oldTabNames = "", string oldFldNames = "")
        {
            bool distIsNew = false;
            if (setting.DistServerId == 0)
            {
                setting.DistServerId = DBHelper.GetSysId(st, CESEnum_SysId.SysIdDistServerId, 1, "");
                setting.DistServer.DistServerId = setting.DistServerId;
                distIsNew = true;
            }
            _SetFilterSpec(ref setting, oldTabNames, oldFldNames);
            _SetSetting(setting);

            if (!this.Update())
            {
                ThrowError(MainTable.ErrInfo);
            }

            // 添加目的地服务器
            BOTable t = this.SubTable("ES_DistServer");
            if (distIsNew)
            {
                if (!t.Add2DB())
                {
                    ThrowError(this.MainTable.ErrInfo);
                    return;
                }
            }
            else
            {
                if (!t.Update2DB())
                {
                    ThrowError(this.MainTable.ErrInfo);
                    return;
                }
            }
        }

        /// <summary>
        /// For every scope in every non-empty slot, builds a cRuleSyncFilter from RtId and
        /// FilterDesc and replaces FilterSpec with the XML it generates against the setting's own
        /// database (st.db = s.DB). A setting with null or no scopes is left alone. An empty result
        /// throws from _GetActuSpec; the public caller's catch records it, and EndTrans runs in
        /// finally.
        /// </summary>
        private void _SetFilterSpec(ref ESSyncSetting s, string oldTableNames = "", string oldFldNames = "")
        {
            if (s.Scopes == null || s.Scopes.Count == 0)
            {
                return;
            }
            CESTypeConnState st;
            cRuleSyncFilter flt;
            string newSpec = "";
            foreach (int svrId in s.Scopes.Keys)
            {
                ESSubscribeScopes scs = s.Scopes[svrId];
                if (scs == null || scs.Count == 0) continue;

                foreach (ESSubscribeScope sc in scs)
                {
                    st = this.m_oConnState;
                    st.db = s.DB;
                    flt = new cRuleSyncFilter();
                    flt.RtId = sc.RtId;
                    flt.FilterCond = sc.FilterDesc;
                    newSpec = _GetActuSpec(st, flt, sc.RtId, oldTableNames, oldFldNames);
                    sc.FilterSpec = newSpec;
                }
            }
        }

        /// <summary>
        /// Returns the filter's spec XML. A null or empty result counts as failure and throws the
        /// filter's ErrInfo.
        /// </summary>
        private string _GetActuSpec(CESTypeConnState st, cRuleSyncFilter f, string spec, string oldTableNames = "", string oldFldNames = "")
        {
            string s = "";

            s = f.GetSpecXml(st, oldTableNames, oldFldNames);
            if (string.IsNullOrEmpty(s))
            {
                ThrowError(f.ErrInfo);
            }
            return s;
        }

        /// <summary>
        /// 修改表或字段名字后，刷新其对应的过滤条件
        /// </summary>
        /// <param name="db"></param>
        /// <param name="tableNamePair"></param>
        /// <param name="fldNamePairs"></param>
        public void RefreshSpec(string db, string tableNamePair, string fldNamePairs)
        {
            // Re-saves the setting for db in one transaction, so every scope's FilterSpec is
            // regenerated with the given old-to-new table and field name pairs. A database without
            // a setting returns quietly. Errors are recorded, not thrown.
            bool bTrans = false;
            try
            {
                this.BeginTrans(ref bTrans);
                ESSyncSetting s = this.GetOne(db);
                if (s == null)
                {
                    return;
                }
                // The setting is written back as it was loaded, so apart from FilterSpec its
                // columns keep their values, and the schedule is not touched because only Save
                // calls _AddSch.
                this._Update(s, tableNamePair, fldNamePairs);

                if (!this.CommitTrans(ref bTrans))
                {
                    return;
                }
            }
            catch (Exception e)
            {
                this.SetErr("Error in ESSyncSettingRepo.RefreshSpec:" + e.Message, CESEnum_ErrType.Customed);
                return;
            }
            finally
            {
                this.EndTrans(bTrans);
            }
        }
        /// <summary>
        /// 停止同步
        /// </summary>
        /// <returns></returns>
        public bool StopUseSync(int syncId)
        {
            // Clears UseSync for the row with this SyncId, updating only that column, and removes
            // the setting's Unexec schedule rows, all in one transaction; rows in other states
            // stay. Failures return false with the error recorded. _DelSchedule throws on failure,
            // and the catch records it.
            bool bTrans = false;
            try
            {
                this.ClearFilter();
                this.MainTable.SetFilter("SyncId", syncId);
                this.MainTable.SetFldValue("UseSync", 0);
                this.BeginTrans(ref bTrans);
                if (!this.MainTable.Update2DB(-1, "", "UseSync"))
                {
                    this.SetErr(this.MainTable.ErrInfo);
                    return false;
                }
                this._DelSchedule(syncId);
                if (!this.CommitTrans(ref bTrans))
                {
                    return false;
                }
                else
                {
                    return true;
                }
            }
            catch (Exception e)
            {
                this.SetErr("Error in ESSyncSettingRepo.StopUseSync:" + e.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                this.EndTrans(bTrans);
            }
        }
        /// <summary>
        /// 删除数据库设置，子表一并清除（不包括服务器设置）
        /// </summary>
        /// <param name="syncId"></param>
        /// <returns></returns>
        public bool Delete(int syncId)
        {
            // Deletes the setting row selected by SyncId through the set's Delete, then deletes
            // the ES_DistServer rows chosen by the DistServerName filter set below. It commits
            // only when both deletes succeed.
            bool bTrans = false;
            try
            {
                this.ClearFilter();
                this.MainTable.SetFilter("SyncId", syncId);
                this.BeginTrans(ref bTrans);
                if (!this.Delete())
                {
                    this.SetErr(this.MainTable.ErrInfo);
                    return false;
                }

                BOTable t = this.SubTable("ES_DistServer");
                t.SetFilter("DistServerName", "");
                if (!t.Delete())
                {
                    this.SetErr(t.ErrInfo);
                    return false;
                }

                if (!this.CommitTrans(ref bTrans))
                {
                    return false;
                }
                else
                {
                    return true;
                }
            }
            catch (Exception e)
            {
                this.SetErr("Error in ESSyncSettingRepo.Delete:" + e.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                this.EndTrans(bTrans);
            }
        }
        /// <summary>
        /// 删除副服务器
        /// </summary>
        /// <param name="subServerIds"></param>
        /// <returns></returns>
        public bool DeleteSubServer(string subServerIds)
        {
            // subServerIds is a comma-separated id list, passed whole to SetFilterIn. The same
            // list removes the sub server rows and then their scope rows, and the transaction
            // commits only if both deletes succeed. Example: "3,7" removes sub servers 3 and 7 and
            // every scope whose SubServerId is 3 or 7.
            bool bTrans = false;
            try
            {
                string[] arr = subServerIds.Split(',');
                this.ClearFilter();
                this.BeginTrans(ref bTrans);

                // 副服务器
                BOTable t = this.SubTable("ES_SyncSubServer");
                t.SetFilterIn("SubServerId", subServerIds);
                if (!t.Delete())
                {
                    this.SetErr(t.ErrInfo);
                    return false;
                }

                // 订阅范围
                t = this.SubTable("ES_SubscribeScope");
                t.SetFilterIn("SubServerId", subServerIds);
                if (!t.Delete())
                {
                    this.SetErr(t.ErrInfo);
                    return false;
                }

                if (!this.CommitTrans(ref bTrans))
                {
                    return false;
                }
                else
                {
                    return true;
                }
            }
            catch (Exception e)
            {
                this.SetErr("Error in ESSyncSettingRepo.DeleteSubServer:" + e.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                this.EndTrans(bTrans);
            }
        }

        /// <summary>
        /// Registers a sub server name against a database that has a Publisher setting. It fails
        /// with message 36621 when db has no Publisher row. It fails with 36622 when the name is
        /// already registered, checked across all databases because the name lookup has no DB
        /// filter. Otherwise it inserts a row holding a fresh id, the name and the DB. SubServerNo
        /// is not written here.
        /// </summary>
        public bool RegistSubServer(string subServerName, string db)
        {
            bool bTrans = false;
            try
            {
                this.BeginTrans(ref bTrans);
                this.MainTable.ClearValuesAndFilter();
                this.MainTable.SetFilter("DB", db);
                this.MainTable.SetFilter("SyncRole", (int)CESEnum_SyncRole.Publisher);
                if (!this.MainTable.GetOne())
                {
                    this.SetErr(this.MainTable.ErrInfo);
                    return false;
                }
                if (MainTable.RecordNum == 0)
                {
                    this.SetErr(ResourceExternal.ErrMsg(36621, new string[] { db }), CESEnum_ErrType.Customed);
                    return false;
                }

                BOTable sv = this.SubTable("ES_SyncSubServer");
                sv.ClearValuesAndFilter();
                sv.SetFilter("SubServerName", subServerName);
                if (!sv.GetOne())
                {
                    this.SetErr(sv.ErrInfo);
                    return false;
                }

                if (sv.RecordNum > 0)
                {
                    this.SetErr(ResourceExternal.ErrMsg(36622, new string[] { subServerName }), CESEnum_ErrType.Customed);
                    return false;
                }

                sv.ClearValuesAndFilter();
                sv.SetFldValue("SubServerId", DBHelper.GetSysId(this.st, CESEnum_SysId.SysIdDistServerId, 1, ""));
                sv.SetFldValue("SubServerName", subServerName);
                sv.SetFldValue("DB", db);
                if (!sv.Add2DB())
                {
                    this.SetErr(sv.ErrInfo);
                    return false;
                }

                if (!this.CommitTrans(ref bTrans))
                {
                    return false;
                }
                else
                {
                    return true;
                }
            }
            catch (Exception e)
            {
                this.SetErr("Error in ESSyncSettingRepo.RegistSubServer:" + e.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                this.EndTrans(bTrans);
            }
        }

        /// <summary>
        /// Renames the sub server whose SubServerNo is subServerNo to subServerName, and refuses
        /// with message 36622 when that name already exists. The current name is read first,
        /// because the sync info files on destination servers identify sub servers by name. After
        /// the rename commits, each destination server's SyncInfo folder is listed, and every
        /// plain-named XML file is downloaded, edited and uploaded back. Failures in that second
        /// part are swallowed, so the result reflects only the database rename.
        /// </summary>
        public bool ChangeServerName(string subServerName, string subServerNo)
        {
            bool bTrans = false;
            try
            {
                this.BeginTrans(ref bTrans);

                BOTable sv = this.SubTable("ES_SyncSubServer");
                sv.ClearValuesAndFilter();
                sv.SetFilter("SubServerName", subServerName);
                if (!sv.GetOne())
                {
                    this.SetErr(sv.ErrInfo);
                    return false;
                }

                if (sv.RecordNum > 0)
                {
                    this.SetErr(ResourceExternal.ErrMsg(36622, new string[] { subServerName }), CESEnum_ErrType.Customed);
                    return false;
                }

                sv.ClearValuesAndFilter();
                sv.SetFilter("SubServerNo", subServerNo);
                // Only SubServerName is fetched. Row 0 gives the current name, which the file edit
                // below searches for.
                if (!sv.GetOne("SubServerName"))
                {
                    this.SetErr(sv.ErrInfo);
                    return false;
                }
                string curSvrName = sv.GetFldValue<string>("SubServerName", 0);

                sv.ClearValuesAndFilter();
                sv.SetFilter("SubServerNo", subServerNo);
                sv.SetFldValue("SubServerName", subServerName);
                if (!sv.UpdateByFilter("SubServerName"))
                {
                    this.SetErr(sv.ErrInfo);
                    return false;
                }
                // The database change is committed before any remote file is touched, so a later
                // file failure cannot undo the rename.
                if (!this.CommitTrans(ref bTrans))
                {
                    return false;
                }

                // 对主服务器修改同步配置文件
                try
                {
                    ESDistServers dists = GetDistServers();
                    int ec = 0;
                    string desDir = "";
                    string curInfoDir = "";

                    CreateNFSCmd();
                    // destDir: 目的地目录，s: 目的地服务器对象
                    foreach (ESDistServer s in dists)
                    {
                        curInfoDir = Pubfunc.FileSpec(s.RootPath, "SyncInfo");
                        // Lists RootPath/SyncInfo on this destination server. The reply is parsed
                        // below as a directory_list element with one file element per entry.
                        string serialized = m_oNFSCmd.ListFile(s.DistServerIp, s.DistServerPort, s.WinLogin, s.WinPwd, curInfoDir);
                        // An empty listing with no error ends the whole method with true, so
                        // destination servers later in the list are not visited. An empty listing
                        // with an error returns false, even though the rename is already
                        // committed.
                        if (string.IsNullOrEmpty(serialized))
                        {
                            if (m_oNFSCmd.ErrNumber != 0)
                            {
                                SetErr("Error in ChangeServerName:" + m_oNFSCmd.ErrDesc, CESEnum_ErrType.Customed);
                                return false;
                            }
                            else
                            {
                                return true;
                            }
                        }
                        m_sXmlDoc.LoadXml(serialized);
                        XmlNode dl = m_sXmlDoc.SelectSingleNode("directory_list");
                        if (dl != null)
                        {
                            XmlNodeList fl = dl.SelectNodes("file");
                            if (fl != null && fl.Count > 0)
                            {
                                string dbName = "";
                                string localFile = "";
                                foreach (XmlNode file in fl)
                                {
                                    try
                                    {
                                        // File names come from the remote listing and are checked
                                        // in both forms before they are used in local and remote
                                        // paths. Example: "sales.xml" gives dbName "sales".
                                        curInfoDir = ((XmlElement)file).GetAttribute("name");
                                        dbName = curInfoDir.Replace(".xml", "");
                                        if (!_IsPlainFileName(curInfoDir) || !_IsPlainFileName(dbName))
                                        {
                                            continue;
                                        }
                                        // _DownSyncInfo rebuilds the remote path
                                        // RootPath/SyncInfo/<dbName>.xml and stores it in desDir,
                                        // which the upload below reuses as its target.
                                        localFile = _DownSyncInfo(dbName, s, ref desDir);
                                        // 加载
                                        if (string.IsNullOrEmpty(localFile))
                                        {
                                            continue;
                                        }
                                        m_sXmlDoc.Load(localFile);
                                        m_oRootElement = (XmlElement)m_sXmlDoc.SelectSingleNode("Root");
                                        // 同步数据子节点
                                        XmlElement scopeEle = (XmlElement)m_oRootElement.SelectSingleNode(string.Format("SubServers/SubServer[@name='{0}']", curSvrName));
                                        if (scopeEle != null)
                                        {
                                            scopeEle.SetAttribute("name", subServerName);
                                            m_sXmlDoc.Save(localFile);
                                            m_oNFSCmd.Upload(s.DistServerIp, s.DistServerPort, s.WinLogin, s.WinPwd, localFile, desDir, false, ref ec);
                                        }
                                    }
                                    finally
                                    {
                                        // The downloaded copy is deleted whether the edit
                                        // succeeded, was skipped or threw.
                                        if (File.Exists(localFile))
                                        {
                                            File.Delete(localFile);
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
                catch // 修改同步配置文件失败不算失败
                {

                }

                return true;
            }
            catch (Exception e)
            {
                this.SetErr("Error in ESSyncSettingRepo.ChangeServerName:" + e.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                this.EndTrans(bTrans);
            }
        }
        /// <summary>
        /// 刷新同步数据文件，加载其中子服务器名称和编号，目的地服务器设置，包括是否存在，子服务器，设置主服务器名称即可
        /// </summary>
        /// <returns></returns>
        public bool RefreshSyncInfo()
        {
            // Runs RefreshSyncInfo_ for each Subscriber setting and stops at the first failure,
            // returning false with that call's error. A null list from a failed query returns
            // false, and having no subscriber settings returns true.
            this.ClearErr();
            try
            {
                // 加载同步设置
                ESSyncSettings ss = this.GetList(CESEnum_SyncRole.Subscriber);
                if (ss == null)
                {
                    return false;
                }
                if (ss.Count == 0)
                {
                    return true;
                }
                foreach (ESSyncSetting s in ss)
                {
                    if (!this.RefreshSyncInfo_(s))
                    {
                        return false;
                    }
                }
                return true;
            }
            catch (Exception e)
            {
                this.SetErr("Error in ESSyncSettingRepo.RefreshSyncInfo:" + e.Message, CESEnum_ErrType.Customed);
                return false;
            }
        }

        /// <summary>
        /// Applies this subscriber's section of RootPath/SyncInfo/&lt;db&gt;.xml from its
        /// destination server: the sub server number, a full replacement of the scope rows, and the
        /// destination server itself. After the commit, the section is removed and the file is
        /// uploaded back, so the section is applied only once. If the server's IP, login or root
        /// path changed, the in-memory server is updated and the method calls itself to read the
        /// file on the new server. A missing file or section returns true with nothing written.
        /// </summary>
        public bool RefreshSyncInfo_(ESSyncSetting s)
        {
            bool bTrans = false;
            bool ret = true;
            string localFile = "";
            try
            {
                this.BeginTrans(ref bTrans);
                bool isDistServerChanged = false;
                int ec = 0;
                string desDir = "";
                localFile = _DownSyncInfo(s.DB, s.DistServer, ref desDir);
                // _DownSyncInfo returns a local path even when the remote file does not exist, so
                // this check on the local file decides whether there is anything to apply.
                if (!File.Exists(localFile))
                {
                    return true;
                }

                // 加载
                m_sXmlDoc.Load(localFile);
                m_oRootElement = (XmlElement)m_sXmlDoc.SelectSingleNode("Root");
                // 同步数据子节点
                XmlNode subEle = m_oRootElement.SelectSingleNode("SubServers");
                if (subEle != null)
                {
                    // The section is found by the name this subscriber stores in its own setting,
                    // the same name under which _UploadSyncInfo wrote it.
                    XmlNode subSvr = subEle.SelectSingleNode(string.Format("SubServer[@name='{0}']", s.SubServerName));
                    if (subSvr != null)
                    {
                        // 服务器编号
                        string no = Pubfunc.getNodeAttr(subSvr, "no", "");
                        if (!string.IsNullOrEmpty(no))
                        {
                            // The number is written to every main row with this SubServerName, not
                            // only to this setting's row.
                            this.MainTable.ClearValuesAndFilter();
                            this.MainTable.SetFilter("SubServerName", s.SubServerName);
                            this.MainTable.SetFldValue("SubServerNo", no);
                            if (!this.MainTable.UpdateByFilter("SubServerNo"))
                            {
                                this.SetErr(this.MainTable.ErrInfo);
                                return false;
                            }
                        }

                        // 订阅范围
                        XmlNode scopeEle = subSvr.SelectSingleNode("Scopes");
                        // When a Scopes node exists, all scope rows of this SyncId are deleted
                        // first, even if the node has no children, so an empty node clears the
                        // scopes. Each child then becomes a new row with a fresh SsId and
                        // SubServerId 0, which matches the single key 0 that _GetScopes uses for a
                        // Subscriber.
                        if (scopeEle != null)
                        {
                            int idx = 0;
                            BOTable svr = this.SubTable("ES_SubscribeScope");
                            svr.ClearValuesAndFilter();
                            svr.SetFilter("SyncId", s.SyncId);
                            if (!svr.Delete())
                            {
                                this.SetErr(svr.ErrInfo);
                                return false;
                            }
                            if (scopeEle.HasChildNodes)
                            {
                                idx = 0;
                                foreach (XmlNode scope in scopeEle.ChildNodes)
                                {
                                    svr.SetFldValue("SsId", DBHelper.GetSysId(this.m_oConnState, CESEnum_SysId.SysIdSsId, 1, ""), idx);
                                    svr.SetFldValue("SubServerId", 0, idx);
                                    svr.SetFldValue("SyncId", s.SyncId, idx);
                                    svr.SetFldValue("RtId", Pubfunc.getNodeAttr(scope, "RtId", ""), idx);
                                    svr.SetFldValue("FilterSpec", Pubfunc.getNodeAttr(scope, "FilterSpec", ""), idx);
                                    svr.SetFldValue("FilterDesc", Pubfunc.getNodeAttr(scope, "FilterDesc", ""), idx);
                                    svr.SetFldValue("Direction", Pubfunc.getNodeAttr(scope, "Direction", 0), idx);
                                    idx++;
                                }
                                // All buffered rows, indexed 0 upward by idx, are inserted by this
                                // one Add2DB call.
                                if (!svr.Add2DB())
                                {
                                    this.SetErr(svr.ErrInfo);
                                    return false;
                                }
                            }
                        }

                        // 目的地服务器
                        XmlNode distEle = subSvr.SelectSingleNode("Dist");
                        // The destination server is matched by name. A known server keeps its id,
                        // the setting is relinked if it pointed elsewhere, and the row is updated
                        // with the file's values. An unknown name gets a new id, a new row and the
                        // relink.
                        if (distEle != null)
                        {
                            ESDistServer dist = new ESDistServer();
                            if (this.DistServerExists(Pubfunc.getNodeAttr(distEle, "DistServerName", ""), ref dist))
                            {
                                // 反应同步设置中的引用
                                if (s.DistServerId != dist.DistServerId)
                                {
                                    this.MainTable.ClearValuesAndFilter();
                                    this.MainTable.SetFilter("SyncId", s.SyncId);
                                    this.MainTable.SetFldValue("DistServerId", dist.DistServerId);
                                    if (!this.MainTable.UpdateByFilter("DistServerId"))
                                    {
                                        this.SetErr(this.MainTable.ErrInfo);
                                        return false;
                                    }
                                }
                            }
                            BOTable svr = this.SubTable("ES_DistServer");
                            svr.ClearValuesAndFilter();
                            svr.SetFldValue("DistServerName", Pubfunc.getNodeAttr(distEle, "DistServerName", ""));
                            svr.SetFldValue("DistServerIp", Pubfunc.getNodeAttr(distEle, "DistServerIp", ""));
                            svr.SetFldValue("DistServerPort", Pubfunc.getNodeAttr(distEle, "DistServerPort", 0));
                            svr.SetFldValue("WinLogin", Pubfunc.getNodeAttr(distEle, "WinLogin", ""));
                            svr.SetFldValue("WinPwd", Pubfunc.getNodeAttr(distEle, "WinPwd", ""));
                            svr.SetFldValue("RootPath", Pubfunc.getNodeAttr(distEle, "RootPath", ""));
                            // dist was created fresh above and DistServerExists fills it only on a
                            // match, so 0 here means the name was not found.
                            if (dist.DistServerId == 0) // 新增
                            {
                                dist.DistServerId = DBHelper.GetSysId(this.m_oConnState, CESEnum_SysId.SysIdDistServerId, 1, "");
                                svr.SetFldValue("DistServerId", dist.DistServerId);
                                if (!svr.Add2DB())
                                {
                                    this.SetErr(svr.ErrInfo);
                                    return false;
                                }

                                // 反应同步设置中的引用
                                this.MainTable.ClearValuesAndFilter();
                                this.MainTable.SetFilter("SyncId", s.SyncId);
                                this.MainTable.SetFldValue("DistServerId", dist.DistServerId);
                                if (!this.MainTable.UpdateByFilter("DistServerId"))
                                {
                                    this.SetErr(this.MainTable.ErrInfo);
                                    return false;
                                }
                            }
                            else
                            {
                                // A known server is updated by its id, with all six connection
                                // columns taken from the file.
                                svr.SetFilter("DistServerId", dist.DistServerId);
                                if (!svr.UpdateByFilter("DistServerName,DistServerIp,DistServerPort,WinLogin,WinPwd,RootPath"))
                                {
                                    this.SetErr(svr.ErrInfo);
                                    return false;
                                }
                            }

                            // 目的地服务器正在使用时，需要重新连接
                            isDistServerChanged = !(s.DistServer.DistServerIp == Pubfunc.getNodeAttr(distEle, "DistServerIp", "") &&
                                s.DistServer.WinLogin == Pubfunc.getNodeAttr(distEle, "WinLogin", "") &&
                                s.DistServer.RootPath == Pubfunc.getNodeAttr(distEle, "RootPath", ""));
                        }

                        // 提交到数据库
                        ret = this.CommitTrans(ref bTrans);
                        // The section node is removed and the file uploaded only after the commit
                        // succeeds, so a failed commit leaves the remote section in place for the
                        // next refresh.
                        if (ret)
                        {
                            // 先移除
                            subEle.RemoveChild(subSvr);

                            // 再更新，顺序很重要
                            m_sXmlDoc.Save(localFile);
                            // Uploads through m_oNFSCmd as prepared by _DownSyncInfo, to desDir,
                            // the same remote path the file came from.
                            if (!m_oNFSCmd.Upload(s.DistServer.DistServerIp, s.DistServer.DistServerPort, s.DistServer.WinLogin, s.DistServer.WinPwd, localFile, desDir, false, ref ec))
                            {
                                this.SetErr(this.GetErrMsg(43700) + ": " + m_oNFSCmd.ErrDesc, CESEnum_ErrType.Customed);
                                return false;
                            }

                            if (isDistServerChanged)
                            {
                                s.DistServer.DistServerName = Pubfunc.getNodeAttr(distEle, "DistServerName", "");
                                s.DistServer.DistServerIp = Pubfunc.getNodeAttr(distEle, "DistServerIp", "");
                                s.DistServer.DistServerPort = Pubfunc.getNodeAttr(distEle, "DistServerPort", 0);
                                s.DistServer.WinLogin = Pubfunc.getNodeAttr(distEle, "WinLogin", "");
                                s.DistServer.WinPwd = Pubfunc.getNodeAttr(distEle, "WinPwd", "");
                                s.DistServer.RootPath = Pubfunc.getNodeAttr(distEle, "RootPath", "");
                                // The recursive call downloads the file from the new server and
                                // applies that server's section. Its result is not checked, so
                                // this call still returns ret.
                                this.RefreshSyncInfo_(s);
                            }
                        }
                    }
                }
                return ret;
            }
            catch (Exception e)
            {
                this.SetErr("Error in ESSyncSettingRepo.RefreshSyncInfo_:" + e.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                // 删除临时文件
                if (File.Exists(localFile))
                {
                    File.Delete(localFile);
                }
                // EndTrans runs after the temporary file is removed, on every path, including
                // returns before CommitTrans when no section matched.
                this.EndTrans(bTrans);
            }
        }

        /// <summary>
        /// Accepts a name only when it is not empty, contains none of the platform's invalid
        /// file-name characters (which include '/' on every platform), and is not "." or "..".
        /// Remote listings pass through it, so "a.xml" is accepted and "../a.xml" is rejected.
        /// </summary>
        private static bool _IsPlainFileName(string name)
        {
            return !string.IsNullOrEmpty(name)
                && name.IndexOfAny(Path.GetInvalidFileNameChars()) < 0
                && name != "." && name != "..";
        }

        /// <summary>
        /// Downloads &lt;RootPath&gt;/SyncInfo/&lt;db&gt;.xml from dest into the application base
        /// directory, under db plus a random number plus ".xml", and returns that local path.
        /// destDir is set to the full remote file path for callers that upload back. A failure
        /// whose message contains "No such file" is tolerated, and the returned path then points at
        /// no file. Any other failure throws ESProgException 43702.
        /// </summary>
        private string _DownSyncInfo(string db, ESDistServer dest, ref string destDir)
        {
            this.CreateNFSCmd();
            // Joined with the platform separator: RootPath "/share" and db "sales" give
            // "/share/SyncInfo/sales.xml" where the separator is '/'.
            destDir = string.Join("" + Path.DirectorySeparatorChar, dest.RootPath, "SyncInfo", db + ".xml");
            int d = 0;
            string localDir = System.AppDomain.CurrentDomain.BaseDirectory;
            string localFile = db + Pubfunc.RandomNo() + ".xml";
            // 下载文件
            if (!this.m_oNFSCmd.Download(dest.DistServerIp, dest.DistServerPort, dest.WinLogin, dest.WinPwd, destDir, localDir, localFile, false, ref d))
            {
                if (m_oNFSCmd.ErrDesc.IndexOf("No such file") == -1)
                {
                    throw new ESProgException(43702, "(" + m_oNFSCmd.ErrNumber + ")" + m_oNFSCmd.ErrDesc);
                }
            }
            return Pubfunc.FileSpec(localDir, localFile);
        }

        /// <summary>
        /// 生成同步信息文件并上传到目的地服务器
        /// </summary>
        /// <param name="s"></param>
        /// <param name="oldDist"></param>
        public void CreateSyncInfo(ESSyncSetting s, ESDistServer oldDist)
        {
            // Publishes the setting's sub servers and scopes; with no sub servers it uploads
            // nothing. With no previous server, or an unnamed one, the file goes to the current
            // server with a Dist element. With a named previous server, that file goes to the
            // previous server, and if CheckSame finds it different, a copy without Dist goes to
            // the current one. Example: moving from A to B sends A a file whose Dist describes B,
            // which subscribers read in RefreshSyncInfo_ to switch over, and sends B a file
            // without Dist.
            if (s.SubServers.Count == 0)
            {
                return;
            }
            ESDistServer dist;
            if (oldDist == null)
            {
                dist = s.DistServer;
            }
            else
            {
                dist = string.IsNullOrEmpty(oldDist.DistServerName) ? s.DistServer : oldDist;
            }
            _UploadSyncInfo(s, dist, true);
            if (oldDist != null && !string.IsNullOrEmpty(oldDist.DistServerName) && !oldDist.CheckSame(s.DistServer))
            {
                _UploadSyncInfo(s, s.DistServer, false);
            }
        }

        /// <summary>
        /// Rebuilds the shared document as Root/SubServers, with one SubServer (name, no) per sub
        /// server holding its Scopes from s.Scopes[SubServerId]. When withDist is set, it also adds
        /// a Dist element with the current destination server's values. The document is saved to a
        /// randomly named local file and uploaded to dist's RootPath/SyncInfo/&lt;db&gt;.xml. The
        /// local file is deleted whether the upload succeeds or fails, and a failed upload throws
        /// message 43700 with the NFS error text.
        /// </summary>
        private void _UploadSyncInfo(ESSyncSetting s, ESDistServer dist, bool withDist)
        {
            XmlNode subEle = this._XE_SubServerS();
            XmlElement svrEle;
            XmlElement scopesEle;
            XmlElement scopeEle;
            XmlElement distEle;
            ESSubscribeScopes scs;
            foreach (ESSyncSubServer sub in s.SubServers)
            {
                svrEle = m_sXmlDoc.CreateElement("SubServer");
                subEle.AppendChild(svrEle);
                svrEle.SetAttribute("name", sub.SubServerName);
                svrEle.SetAttribute("no", sub.SubServerNo);
                scopesEle = m_sXmlDoc.CreateElement("Scopes");
                svrEle.AppendChild(scopesEle);
                scs = s.Scopes[sub.SubServerId];
                if (scs != null)
                {
                    foreach (ESSubscribeScope sc in scs)
                    {
                        scopeEle = m_sXmlDoc.CreateElement("Scope");
                        scopesEle.AppendChild(scopeEle);
                        scopeEle.SetAttribute("RtId", sc.RtId);
                        scopeEle.SetAttribute("FilterSpec", sc.FilterSpec);
                        scopeEle.SetAttribute("FilterDesc", sc.FilterDesc);
                        scopeEle.SetAttribute("Direction", ((int)sc.Direction).ToString());
                    }
                }
                if (withDist)
                {
                    distEle = m_sXmlDoc.CreateElement("Dist");
                    svrEle.AppendChild(distEle);
                    distEle.SetAttribute("DistServerName", s.DistServer.DistServerName);
                    distEle.SetAttribute("DistServerIp", s.DistServer.DistServerIp);
                    distEle.SetAttribute("DistServerPort", s.DistServer.DistServerPort.ToString());
                    distEle.SetAttribute("WinLogin", s.DistServer.WinLogin);
                    distEle.SetAttribute("WinPwd", s.DistServer.WinPwd);
                    distEle.SetAttribute("RootPath", s.DistServer.RootPath);
                }
            }

            string localFile = Pubfunc.FileSpec(AppDomain.CurrentDomain.BaseDirectory, s.DB + Pubfunc.RandomNo() + ".xml");
            m_sXmlDoc.Save(localFile);
            int ec = 0;
            string desFile = string.Join("" + Path.DirectorySeparatorChar, dist.RootPath, "SyncInfo", s.DB + ".xml");
            this.CreateNFSCmd();
            if (!m_oNFSCmd.Upload(dist.DistServerIp, dist.DistServerPort, dist.WinLogin, dist.WinPwd, localFile, desFile, false, ref ec))
            {
                if (File.Exists(localFile))
                {
                    File.Delete(localFile);
                }
                this.ThrowError(GetErrMsg(43700) + ": " + m_oNFSCmd.ErrDesc);
            }
            if (File.Exists(localFile))
            {
                File.Delete(localFile);
            }
        }

        /// <summary>
        /// Empties the shared document and gives it a new Root, repointing m_oRootElement, so
        /// anything built or loaded before is lost. This is why ExportSysTab calls CreateSyncInfo
        /// only after it has saved and uploaded its export document.
        /// </summary>
        private void _InitSyncInfo()
        {
            this.m_sXmlDoc.RemoveAll();
            this.m_oRootElement = m_sXmlDoc.CreateElement("Root");
            this.m_sXmlDoc.AppendChild(this.m_oRootElement);
        }
        /// <summary>
        /// Starts a fresh sync info document and returns its empty SubServers element for
        /// _UploadSyncInfo to fill.
        /// </summary>
        private XmlNode _XE_SubServerS()
        {
            this._InitSyncInfo();
            XmlNode subEle = this.m_sXmlDoc.CreateElement("SubServers");
            m_oRootElement.AppendChild(subEle);
            return subEle;
        }

        /// <summary>
        /// 设置监听端口，端口都是默认0.
        /// </summary>
        /// <param name="port"></param>
        private void _SetListenPort_Svr(int port)
        {
            // Writes port into every Publisher row by filter. The result of UpdateByFilter is not
            // checked, so a failed write does not stop Save.
            this.MainTable.ClearValuesAndFilter();
            this.MainTable.SetFilter("SyncRole", (int)CESEnum_SyncRole.Publisher);
            this.MainTable.SetFldValue("ListenPort", port);
            this.MainTable.UpdateByFilter("ListenPort");
        }
        /// <summary>
        /// Reads ListenPort from the first Publisher row returned, and returns 0 when the query
        /// fails. After Save has run for a Publisher, all Publisher rows carry the same port.
        /// </summary>
        public int GetListenPort()
        {
            this.MainTable.ClearValuesAndFilter();
            this.MainTable.SetFilter("SyncRole", (int)CESEnum_SyncRole.Publisher);
            if (!this.MainTable.GetOne("ListenPort"))
            {
                return 0;
            }
            return MainTable.GetFldValue<int>("ListenPort", 0);
        }
        /// <summary>
        /// True when at least one setting row has UseSync equal to 1. A failed query also gives
        /// false.
        /// </summary>
        public bool UseSync()
        {
            MainTable.ClearValuesAndFilter();
            MainTable.SetFilter("UseSync", 1);
            if (!MainTable.GetOne())
            {
                return false;
            }
            return MainTable.RecordNum > 0;
        }
        /// <summary>
        /// Replaces the setting's pending schedule: it deletes the setting's Unexec rows, then adds
        /// one row due at the schedule's next time after now. It runs inside Save's transaction and
        /// turns a false from _AddSche into an exception carrying the stored error.
        /// </summary>
        private void _AddSch(int syncId, ESSchedule schedule)
        {
            this._DelSchedule(syncId);

            DateTime dt = schedule.GetNextTime(DateTime.Now);
            if (!this._AddSche(syncId, dt))
            {
                this.ThrowError(this.ErrInfo);
            }
        }

        /// <summary>
        /// Deletes only this setting's rows still in state Unexec. Rows in other states stay, which
        /// is what GetLstSuccScheETime reads. A failure throws with the table's error.
        /// </summary>
        private void _DelSchedule(int syncId)
        {
            bool ret = false;
            BOTable t = this.SubTable("ES_SyncSche");
            t.ClearFilter();
            t.SetFilter("SyncId", syncId);
            t.SetFilter("State", (int)CESEnum_SyncScheState.Unexec);
            ret = t.Delete();
            if (!ret)
            {
                this.ThrowError(t.ErrInfo);
            }
        }

        /// <summary>
        /// Inserts one schedule row with a new SchNo from SysIdSchNo, the given SyncId and PTime;
        /// State, ETime and Msg are not set here. It starts by clearing the set's values and
        /// filters, so callers finish their own writes first (Update2DB in CompleteSche, Add or
        /// Update in Save). Errors are caught and stored, and false is returned instead of an
        /// exception.
        /// </summary>
        private bool _AddSche(int syncId, DateTime ptime)
        {
            try
            {
                this.ClearValuesAndFilter();
                int schNo = DBHelper.GetSysId(this.dba, CESEnum_SysId.SysIdSchNo);
                BOTable t = this.SubTable("ES_SyncSche");
                t.SetFldValue("SchNo", schNo, schNo);
                t.SetFldValue("SyncId", syncId);
                t.SetFldValue("PTime", ptime);
                if (!t.Add2DB())
                {
                    this.ThrowError(t.ErrInfo);
                }
                return true;
            }
            catch (Exception e)
            {
                this.SetErr(e);
                return false;
            }
        }

        /// <summary>
        /// 完成一个计划
        /// </summary>
        /// <param name="s">当前正在执行的计划</param>
        /// <param name="pTime">下一个计划执行时间</param>
        /// <returns></returns>
        public bool CompleteSche(ESSyncSche s, DateTime pTime)
        {
            // Closes schedule s and queues the next one in one transaction. _SetSche copies s into
            // row 0 of ES_SyncSche and Update2DB writes it, then _AddSche inserts a row due at
            // pTime. The update has to come before _AddSche, which clears buffered values. Any
            // failure is recorded and returns false, and EndTrans runs in finally.
            bool b = false;
            try
            {
                this.ClearValuesAndFilter();
                this.BeginTrans(ref b);
                BOTable t = this.SubTable("ES_SyncSche");
                //按序号置计划状态
                this._SetSche(s);
                if (!t.Update2DB())
                {
                    this.ThrowError(t.ErrInfo);
                }

                // 重新添加下一个计划
                if (!this._AddSche(s.SyncId, pTime))
                {
                    ThrowError(this.ErrInfo);
                }
                return this.CommitTrans(ref b);
            }
            catch (Exception e)
            {
                this.SetErr(e);
                return false;
            }
            finally
            {
                this.EndTrans(b);
            }
        }

        /// <summary>
        /// Returns every Unexec schedule, across all settings, whose PTime is at or before the
        /// current time, keyed by SchNo as text. Example: rows due at 09:00 and 11:00, checked at
        /// 10:00, return only the first. Returns null on error.
        /// </summary>
        public ESSyncSches GetNeedExecSche()
        {
            try
            {
                BOTable t = this.SubTable("ES_SyncSche");
                t.ClearValuesAndFilter();
                t.SetFilter("State", (int)CESEnum_SyncScheState.Unexec);
                t.SetFilter("PTime", DateTime.Now, "<=");
                if (!t.GetList())
                {
                    SetErr(t.ErrInfo);
                    return null;
                }

                ESSyncSches res = new ESSyncSches();
                ESSyncSche e;
                for (int i = 0; i < t.RecordNum; i++)
                {
                    e = new ESSyncSche();
                    this._GetSche(ref e, i);
                    res.Add(e.SchNo.ToString(), e);
                }
                return res;
            }
            catch (Exception e)
            {
                this.SetErr("Error in ESSyncSettingRepo.GetNeedExecSche: " + e.Message, CESEnum_ErrType.Customed);
                return null;
            }
        }

        /// <summary>
        /// Returns the ETime of the setting's latest Succ schedule, requested as ETime in
        /// descending order with the first record read. DateTime.MinValue means no successful run
        /// or an error. ExportSysTab treats MinValue as a request to export every row that has an
        /// UpdTime.
        /// </summary>
        public DateTime GetLstSuccScheETime(int syncId)
        {
            try
            {
                this.ClearErr();
                BOTable t = this.SubTable("ES_SyncSche");
                t.ClearValuesAndFilter();
                t.SetFilter("SyncId", syncId);
                t.SetFilter("State", (int)CESEnum_SyncScheState.Succ);
                if (!t.GetList(false, "ETime", "ETime desc", false, 1))
                {
                    this.SetErr(t.ErrInfo);
                    return DateTime.MinValue;
                }
                if (t.RecordNum == 0)
                {
                    return DateTime.MinValue;
                }
                return t.GetFldValue<DateTime>("ETime", 0);
            }
            catch (Exception e)
            {
                this.SetErr("Error in ESSyncSettingRepo.GetLstSuccScheETime: " + e.Message, CESEnum_ErrType.Customed);
                return DateTime.MinValue;
            }
        }

        /// <summary>
        /// 导出当前数据库和系统库中所有更改过的表，上传到目的地服务器
        /// </summary>
        /// <param name="setting"></param>
        /// <returns></returns>
        public bool ExportSysTab(ESSyncSetting setting, DateTime eTime)
        {
            // Exports changed rows of the setting's database and of ESSystem into the shared
            // document. It then uploads the document to the destination server once per sub
            // server, together with a folder of blob files. Only tables that GetTabsContainsFlds
            // lists for UpdTime and whose names start with es_ are read; _d_ tables are read
            // whole, the others only past eTime. After the uploads, the local folder is removed,
            // the _d_ tables are emptied and the sync info file is regenerated.
            IDBAccessor f1 = null, f2 = null;
            try
            {
                this._InitSyncInfo();
                string expr = "select * from {0}";
                string sql = "";
                string extraCond = "";
                string fieldNames = "";
                CLDBCommon.cESParams ps = new CLDBCommon.cESParams();

                CESTypeConnState st = this.st;
                // eTime MinValue selects every row with a non-null UpdTime; otherwise the single
                // parameter keeps rows with UpdTime > eTime. The same ps goes to every query,
                // including the _d_ queries that have no placeholder.
                if (eTime == DateTime.MinValue)
                {
                    extraCond = " where UpdTime is not null";
                }
                else
                {
                    extraCond = " where UpdTime > ?";
                    ps.SetDate(0, "UpdTime", eTime);
                }
                // _XE_TableData writes blob files into a folder named after the database under the
                // application base directory; the folder is created here if it is missing.
                string syncDir = Pubfunc.FileSpec(AppDomain.CurrentDomain.BaseDirectory, setting.DB);
                if (!Directory.Exists(syncDir))
                {
                    Directory.CreateDirectory(syncDir);
                }

                // 导出当前数据库
                st.db = setting.DB;
                f1 = DBHelper.CreateDba(st);
                fieldNames = DBHelper.GetTabsContainsFlds(f1, "UpdTime");
                string[] flds = fieldNames.Split(',');
                foreach (string s in flds)
                {
                    if (!s.ToLower().StartsWith("es_"))
                    {
                        continue;
                    }
                    // Example: "ES_Item" becomes "select * from ES_Item where UpdTime > ?", while
                    // "ES_Item_d_" is read whole.
                    sql = string.Format(expr, s);
                    if (!s.EndsWith("_d_"))
                    {
                        sql += extraCond;
                    }
                    CLDBCommon.IESRecordset rec = f1.ExecQuery(sql, ps);
                    this._XE_TableData(setting.DB, s, rec, syncDir);
                }

                // 导出系统库
                st.db = "ESSystem";
                f2 = DBHelper.CreateDba(st);
                fieldNames = DBHelper.GetTabsContainsFlds(f2, "UpdTime");
                flds = fieldNames.Split(',');
                foreach (string s in flds)
                {
                    if (!s.ToLower().StartsWith("es_"))
                    {
                        continue;
                    }
                    sql = string.Format(expr, s);
                    if (!s.EndsWith("_d_"))
                    {
                        sql += extraCond;
                    }
                    CLDBCommon.IESRecordset rec = f2.ExecQuery(sql, ps);
                    this._XE_TableData("ESSystem", s, rec, syncDir);
                }
                // _XE_TableData adds a Database element only for a table with at least one row, so
                // no Database element means nothing changed. The blob folder is then removed and
                // nothing is uploaded.
                if (m_oRootElement.SelectSingleNode("Database") == null) // 没有数据库，说明没有变更数据
                {
                    if (Directory.Exists(syncDir))
                        Directory.Delete(syncDir, true);
                    return true;
                }

                // 上传变更
                string suffix = "";
                string curInfoDir = "";
                string curZipFile = "";
                string desDir = "";
                int ec = 0;
                foreach (ESSyncSubServer subSvr in setting.SubServers)
                {
                    // Each sub server gets the name <SubServerNo>_<timestamp>. The document is
                    // uploaded as <name>.xml to RootPath/SysData/<db>, and the blob folder is
                    // renamed to <name> and uploaded into the same directory. ImportSysTab relies
                    // on this pairing: it downloads the folder whose name is the XML file name
                    // without ".xml". Example: number "S01" gives S01_<timestamp>.xml and a folder
                    // S01_<timestamp>.
                    suffix = subSvr.SubServerNo + "_" + Pubfunc.GetTimestamp();
                    curInfoDir = suffix + ".xml";
                    curZipFile = Pubfunc.FileSpec(AppDomain.CurrentDomain.BaseDirectory, curInfoDir);
                    this.m_sXmlDoc.Save(curZipFile);

                    desDir = string.Join("" + Path.DirectorySeparatorChar, setting.DistServer.RootPath, "SysData", setting.DB, curInfoDir);

                    this.CreateNFSCmd();
                    if (!m_oNFSCmd.Upload(setting.DistServer.DistServerIp, setting.DistServer.DistServerPort, setting.DistServer.WinLogin, setting.DistServer.WinPwd, curZipFile, desDir, false, ref ec))
                    {
                        if (File.Exists(curZipFile))
                        {
                            File.Delete(curZipFile);
                        }
                        this.ThrowError(GetErrMsg(43700) + ": " + m_oNFSCmd.ErrDesc);
                    }
                    if (File.Exists(curZipFile))
                    {
                        File.Delete(curZipFile);
                    }

                    // 上传同步数据文件夹
                    if (Directory.Exists(syncDir))
                    {
                        // The folder is moved rather than copied, and syncDir follows it, so the
                        // next sub server moves the same folder to its own name.
                        Directory.Move(syncDir, Pubfunc.FileSpec(AppDomain.CurrentDomain.BaseDirectory, suffix));
                        syncDir = Pubfunc.FileSpec(AppDomain.CurrentDomain.BaseDirectory, suffix);
                        desDir = string.Join("" + Path.DirectorySeparatorChar, setting.DistServer.RootPath, "SysData", setting.DB);
                        if (!m_oNFSCmd.UploadFolder(setting.DistServer.DistServerIp, setting.DistServer.DistServerPort, setting.DistServer.WinLogin, setting.DistServer.WinPwd, syncDir, desDir, false, 0, ref ec))
                        {
                            if (Directory.Exists(syncDir))
                            {
                                Directory.Delete(syncDir, true);
                            }
                            this.ThrowError(GetErrMsg(43700) + ": " + m_oNFSCmd.ErrDesc);
                        }
                    }
                }

                // 上传成功后删除临时文件夹
                if (Directory.Exists(syncDir))
                {
                    Directory.Delete(syncDir, true);
                }
                // The _d_ tables are emptied only after every upload has succeeded. A failed
                // upload throws first and leaves their rows for the next export.
                this.Delete_d_(setting.DB);
                // 清理系统库中的删除记录
                _CleanUp(setting.DB);

                // 顺序很重要，必须放在删除同步数据数据的后面，不然将同步数据删除了
                CreateSyncInfo(setting, null);
                return true;
            }
            catch (Exception e)
            {
                this.SetErr(e);
                return false;
            }
            finally
            {
                // Both accessors are closed here whether the export succeeded, returned early or
                // threw.
                if (f1 != null)
                {
                    f1.CloseConn();
                }
                if (f2 != null)
                {
                    f2.CloseConn();
                }
            }
        }

        /// <summary>
        /// Empties every es_ table that ends in _d_ and has an UpdTime column in db. It uses a
        /// connection of its own and commits through that accessor. Errors are recorded and return
        /// false.
        /// </summary>
        public bool Delete_d_(string db)
        {
            IDBAccessor f1 = null;
            try
            {
                string delTabs = "";
                string expr = "";
                CESTypeConnState st = this.st;
                st.db = db;
                f1 = DBHelper.CreateDba(st);
                delTabs = DBHelper.GetTabsContainsFlds(f1, "UpdTime");
                string[] flds = delTabs.Split(',');
                foreach (string s in flds)
                {
                    if (!s.ToLower().StartsWith("es_") || !s.ToLower().EndsWith("_d_"))
                    {
                        continue;
                    }
                    expr = string.Format("delete from {0}", s);
                    f1.ExecSql(ref expr);
                }
                f1.CommitTrans();
                return true;
            }
            catch (Exception e)
            {
                this.SetErr(e);
                return false;
            }
            finally
            {
                if (f1 != null)
                {
                    f1.CloseConn();
                }
            }
        }
        /// <summary>
        /// 清理系统库中的删除记录
        /// </summary>
        /// <param name="db"></param>
        /// <returns></returns>
        private bool _CleanUp(string db)
        {
            // Empties the ESSystem _d_ tables after an export, limited for tables whose rows
            // belong to one application. es_imuser_d_ and es_wxapp_d_ are limited by the AppId of
            // the application found for db, and es_wxmp_d_ by EsAppId. es_webstyle_d_ gets "1=1
            // and 1=2", which matches no row, so its rows stay. Every other _d_ table is emptied
            // whole through "1=1". Example: AppId 4 gives "delete from es_wxapp_d_ where 1=1 and
            // AppId=4".
            IDBAccessor f = null;
            try
            {
                string delTabs = "";
                string expr = "";
                CESTypeConnState st = this.st;
                st.db = "ESSystem";
                f = DBHelper.CreateDba(st);
                ESApplicationRepo aRepo = new ESApplicationRepo();
                ((BOSet)aRepo).Connect(f);
                cESApplication app = aRepo.GetOne(db);
                delTabs = DBHelper.GetTabsContainsFlds(f, "UpdTime");
                string[] flds = delTabs.Split(',');
                foreach (string s in flds)
                {
                    if (!s.ToLower().StartsWith("es_") || !s.ToLower().EndsWith("_d_"))
                    {
                        continue;
                    }
                    expr = "1=1";
                    switch (s.ToLower())
                    {
                        case "es_imuser_d_":
                        case "es_wxapp_d_":
                            expr += " and AppId=" + app.AppId;
                            break;
                        case "es_webstyle_d_":
                            expr += " and 1=2";
                            break;
                        case "es_wxmp_d_":
                            expr += " and EsAppId=" + app.AppId;
                            break;
                        default:
                            break;
                    }
                    expr = string.Format("delete from {0} where {1}", s, expr);
                    f.ExecSql(ref expr);
                }
                f.CommitTrans();
                return true;
            }
            catch (Exception e)
            {
                this.SetErr(e);
                return false;
            }
            finally
            {
                if (f != null)
                {
                    f.CloseConn();
                }
            }
        }

        /// <summary>
        /// Appends one Table element under the Database element for db, creating that element on
        /// first use, with a Rec per row and a Fld per column (Name, Type as the numeric
        /// ESDataTypes value, Val). An empty recordset adds nothing. Non-binary values are written
        /// with ToString, and null becomes empty. Binary columns get a Val only outside _d_ tables:
        /// es_tmpadd-css is read as text, while any other blob goes to a randomly named file in
        /// ownDir whose name is stored in Val. BlobIsFile tells ImportSysTab which case applies.
        /// </summary>
        private void _XE_TableData(string db, string tab, IESRecordset rec, string ownDir)
        {
            if (rec.eof)
            {
                return;
            }
            XmlElement dbEle = (XmlElement)m_oRootElement.SelectSingleNode(string.Format("Database[@DB='{0}']", db));
            if (dbEle == null)
            {
                dbEle = m_sXmlDoc.CreateElement("Database");
                m_oRootElement.AppendChild(dbEle);
                dbEle.SetAttribute("DB", db);
            }
            XmlElement tabEle = m_sXmlDoc.CreateElement("Table");
            dbEle.AppendChild(tabEle);
            tabEle.SetAttribute("Name", tab);

            XmlElement rowEle;
            XmlElement valEle;
            int i = 0;
            // 字段名
            string fldName;
            // 表名-字段名
            string fldKey;
            // 字段值
            CLDBCommon.ESDataTypes fldType;
            object val = null;
            bool bIsNull = false;
            string sIVal = "";
            string sfile = "";
            bool isBinary;
            string flName = "";
            while (!rec.eof)
            {
                rowEle = m_sXmlDoc.CreateElement("Rec");
                tabEle.AppendChild(rowEle);
                i = 0;
                for (; i < rec.fieldCount; i++)
                {
                    fldName = rec.get_fieldName(i);
                    // Lower-cased "table-field": table ES_TmpAdd with field Css gives
                    // "es_tmpadd-css", the one blob exported as text.
                    fldKey = (tab + "-" + fldName).ToLower();
                    fldType = rec.get_fieldType(i);
                    // 一行一节点
                    valEle = m_sXmlDoc.CreateElement("Fld");
                    rowEle.AppendChild(valEle);
                    valEle.SetAttribute("Name", fldName);
                    valEle.SetAttribute("Type", ((int)fldType).ToString());
                    if (fldType == CLDBCommon.ESDataTypes.Binary) // 字段是Blob时
                    {
                        if (!tab.ToLower().EndsWith("_d_"))
                        {
                            isBinary = fldKey != "es_tmpadd-css";
                            if (isBinary)
                            {
                                flName = fldKey + Pubfunc.RandomNo();
                                sfile = Pubfunc.FileSpec(ownDir, flName);
                                // 将二进制写到文件
                                rec.ReadBlobToFile(i, sfile, ref bIsNull);
                                valEle.SetAttribute("BlobIsFile", "1");
                                // A null blob gets an empty Val. ImportSysTab then finds no such
                                // file in its folder and leaves the column out of the blob update.
                                valEle.SetAttribute("Val", bIsNull ? "" : flName);
                            }
                            else
                            {
                                rec.ReadBlobToStr(i, ref sIVal, ref bIsNull);
                                valEle.SetAttribute("BlobIsFile", "0");
                                valEle.SetAttribute("Val", bIsNull ? "" : sIVal);
                            }
                        }
                    }
                    else
                    {
                        val = rec.get_fields(i);
                        valEle.SetAttribute("Val", val == null ? "" : val.ToString());
                    }
                }
                rec.MoveNext();
            }
        }

        /// <summary>
        /// 下载并解析同步数据文件，导入子系统库数据文件
        /// </summary>
        /// <returns></returns>
        public bool ImportSysTab(ESSyncSetting s)
        {
            // Replays every export file waiting under RootPath/SysData/<db> on the destination
            // server. For each plain-named <name>.xml, it downloads the file and the <name> blob
            // folder and applies each Database element. Row changes come first (upserts by primary
            // key, deletions from _d_ tables), then structure changes through _SetDatabaseDefs.
            // Both are then deleted from the server, and the local copies are removed. A missing
            // or empty directory returns true.
            IDBAccessor d = null;
            try
            {
                int ec = 0;
                string dbName = "";
                string tabName = "";
                string localFile = "";
                string localDir = "";
                string desDir = "";
                string desFile = "";
                string sql = "";
                // 列出对应数据库的同步数据文件
                this.CreateNFSCmd();
                desDir = string.Join("" + Path.DirectorySeparatorChar, s.DistServer.RootPath, "SysData", s.DB);
                string serialized = m_oNFSCmd.ListFile(s.DistServer.DistServerIp, s.DistServer.DistServerPort, s.DistServer.WinLogin, s.DistServer.WinPwd, desDir);
                // An empty listing counts as success unless the command reports an error other
                // than a missing directory ("No such"). A setting that has never received data
                // therefore imports nothing.
                if (string.IsNullOrEmpty(serialized))
                {
                    if (m_oNFSCmd.ErrNumber != 0 && m_oNFSCmd.ErrDesc.IndexOf("No such") == -1)
                    {
                        this.SetErr("Error in ReadSyncDataFile:" + m_oNFSCmd.ErrDesc, CESEnum_ErrType.Customed);
                        return false;
                    }
                    else
                    {
                        return true;
                    }
                }
                m_sXmlDoc.LoadXml(serialized);

                // 同步文件
                XmlNode dl = m_sXmlDoc.SelectSingleNode("directory_list");
                if (dl == null)
                {
                    return true;
                }
                XmlNodeList fl = dl.SelectNodes("file");
                if (fl == null)
                {
                    return true;
                }
                if (fl.Count == 0)
                {
                    return true;
                }
                // selSql reads the key columns that information_schema lists for a table. crtSql
                // tests whether a row with those key values exists, with the table name inside
                // brackets.
                string selSql = "select column_name from information_schema.KEY_COLUMN_USAGE where TABLE_NAME=?";
                string crtSql = "select 1 from [{0}] where {1}";
                string tmpWhere = "";
                string pKStr = "";
                CLDBCommon.cESParams ps = new CLDBCommon.cESParams();
                CLDBCommon.cESParams ps2 = new CLDBCommon.cESParams();
                CLDBCommon.cESParams ps3 = new CLDBCommon.cESParams();
                CLDBCommon.cESParams pkPs;
                CESTypeConnState st = this.st;
                ESDBTableRepo tabRepo = new ESDBTableRepo();
                tabRepo.JoinTrans(d);
                ESDBFields flds2Sync = new ESDBFields();
                foreach (XmlNode data in fl)
                {
                    localFile = ((XmlElement)data).GetAttribute("name");
                    // Listed names must be plain file names both with and without the .xml suffix,
                    // because they become local file and folder names and parts of remote paths.
                    if (!_IsPlainFileName(localFile) || !_IsPlainFileName(localFile.Replace(".xml", "")))
                    {
                        continue;
                    }
                    localDir = System.AppDomain.CurrentDomain.BaseDirectory;
                    // desFile is the local folder where this file's blobs are expected: the
                    // download directory plus the file name without ".xml". The finally below
                    // removes it.
                    desFile = Pubfunc.FileSpec(localDir, localFile.Replace(".xml", ""));
                    desDir = string.Join("" + Path.DirectorySeparatorChar, s.DistServer.RootPath, "SysData", s.DB, localFile);

                    // A failed download for a missing file ends the whole import with true, which
                    // leaves later files in the listing for the next run. Other failures throw
                    // message 43702.
                    if (!m_oNFSCmd.Download(s.DistServer.DistServerIp, s.DistServer.DistServerPort, s.DistServer.WinLogin, s.DistServer.WinPwd, desDir, localDir, localFile, false, ref ec))
                    {
                        if (m_oNFSCmd.ErrDesc.IndexOf("No such file") > -1)
                        {
                            return true;
                        }
                        else
                        {
                            throw new ESProgException(43702, "(" + m_oNFSCmd.ErrNumber + ")" + m_oNFSCmd.ErrDesc);
                        }
                    }

                    // 下载子文件
                    if (!m_oNFSCmd.DownloadFolder(s.DistServer.DistServerIp, s.DistServer.DistServerPort, s.DistServer.WinLogin, s.DistServer.WinPwd, desDir.Replace(".xml", ""), localDir, false, 0, ref ec))
                    {
                        // A missing blob folder ("No such" in the error) does not stop the import.
                        // The rows are still applied, and file-backed binary values are then
                        // skipped.
                        if (this.m_oNFSCmd.ErrNumber != 0 && m_oNFSCmd.ErrDesc.IndexOf("No such") == -1)
                        {
                            throw new ESProgException(43702, "(" + m_oNFSCmd.ErrNumber + ")" + m_oNFSCmd.ErrDesc);
                        }
                    }

                    // 开始解析文件并更新数据库
                    m_sXmlDoc.Load(Pubfunc.FileSpec(localDir, localFile));
                    m_oRootElement = (XmlElement)m_sXmlDoc.SelectSingleNode("Root");
                    try
                    {
                        XmlNodeList dbs = m_oRootElement.SelectNodes("Database");
                        if (dbs == null)
                        {
                            continue;
                        }
                        if (dbs.Count == 0)
                        {
                            continue;
                        }
                        foreach (XmlNode curDb in dbs)
                        {
                            // 数据库
                            dbName = Pubfunc.getNodeAttr(curDb, "DB", "");
                            if (string.IsNullOrEmpty(dbName))
                            {
                                continue;
                            }

                            XmlNodeList tabs = curDb.SelectNodes("Table");
                            if (tabs == null)
                            {
                                continue;
                            }
                            if (tabs.Count == 0)
                            {
                                continue;
                            }
                            // 处理增删改查
                            st.db = dbName;
                            // A new accessor is opened for each Database element and closed after
                            // its structure changes commit.
                            d = DBHelper.CreateDba(st);
                            // For user databases, the current definitions of the fields named in
                            // the incoming ES_DataField rows are read before any row is written,
                            // so _SetDatabaseDefs can compare old with new afterwards. For
                            // ESSystem this step is skipped, and flds2Sync keeps whatever it
                            // already held.
                            if (dbName.ToLower() != "essystem")
                            {
                                flds2Sync = _SetDataFieldDefs(curDb, d);
                            }
                            foreach (XmlNode tab in tabs)
                            {
                                // 表名
                                tabName = Pubfunc.getNodeAttr(tab, "Name", "");
                                if (string.IsNullOrEmpty(tabName))
                                {
                                    continue;
                                }
                                // Records of es_workflow and es_ruledeldetail first go through
                                // _SetWorkflow or _SetRuleDelDetail, then through the normal row
                                // replay below.
                                if (tabName.ToLower() == "es_workflow")
                                {
                                    _SetWorkflow(tab, d);
                                }
                                if (tabName.ToLower() == "es_ruledeldetail")
                                {
                                    _SetRuleDelDetail(tab, d);
                                }
                                // 主键字段，无主键的表跳过
                                pKStr = "";
                                pkPs = new CLDBCommon.cESParams();
                                // Keys are looked up on the base table name, so rows from
                                // "ES_Item_d_" are matched on the key columns of ES_Item. A table
                                // without key columns is skipped entirely.
                                DBHelper.SetCol(ref pkPs, "TABLE_NAME", tabName.Replace("_d_", ""), CLDBCommon.ESDataTypes.String, false);
                                using (CLDBCommon.IESRecordset r = d.ExecQuery(selSql, pkPs))
                                {
                                    if (r.eof)
                                    {
                                        continue;
                                    }
                                    while (!r.eof)
                                    {
                                        Pubfunc.f_appItemToList(r.get_fields(0).ToString(), ref pKStr, ",", false);
                                        r.MoveNext();
                                    }
                                }

                                // 记录
                                XmlNodeList recs = tab.SelectNodes("Rec");
                                if (recs == null)
                                {
                                    continue;
                                }
                                if (recs.Count == 0)
                                {
                                    continue;
                                }
                                foreach (XmlNode rec in recs)
                                {
                                    XmlNodeList flds = rec.SelectNodes("Fld");
                                    if (flds == null)
                                    {
                                        continue;
                                    }
                                    if (flds.Count == 0)
                                    {
                                        continue;
                                    }
                                    // Three parameter sets are built per record: ps holds the key
                                    // columns and feeds the WHERE clause, ps2 every non-binary
                                    // column for insert or update, and ps3 the blobs. Example:
                                    // with key Id and fields Id=5 and Name="A", tmpWhere is the
                                    // bracketed Id followed by "=?", ps holds Id=5, and ps2 holds
                                    // Id=5 and Name="A".
                                    ps = new CLDBCommon.cESParams();
                                    ps2 = new CLDBCommon.cESParams();
                                    ps3 = new CLDBCommon.cESParams();
                                    tmpWhere = "";
                                    string fldName = "";
                                    string fldVal = "";
                                    CLDBCommon.ESDataTypes fldType;
                                    bool isBinary;
                                    foreach (XmlNode fld in flds)
                                    {
                                        fldName = Pubfunc.getNodeAttr(fld, "Name", "");
                                        fldVal = Pubfunc.getNodeAttr(fld, "Val", "");
                                        // Type falls back to 1 when the attribute is missing, and
                                        // BlobIsFile falls back to 0, which means the blob is
                                        // text.
                                        fldType = (CLDBCommon.ESDataTypes)Pubfunc.getNodeAttr(fld, "Type", 1);
                                        isBinary = Pubfunc.getNodeAttr(fld, "BlobIsFile", 0) == 1;
                                        if (fldType == CLDBCommon.ESDataTypes.Binary)
                                        {
                                            if (isBinary)
                                            {
                                                // A file-backed blob is looked up in desFile by the
                                                // name stored in Val. A missing file leaves that
                                                // column out of ps3.
                                                if (File.Exists(desFile + System.IO.Path.DirectorySeparatorChar + fldVal))
                                                {
                                                    ps3.SetBlob(ps3.count, fldName, desFile + System.IO.Path.DirectorySeparatorChar + fldVal);
                                                }
                                            }
                                            else if (!string.IsNullOrEmpty(fldVal))
                                            {
                                                ps3.SetBlobStr(ps3.count, fldName, fldVal);
                                            }
                                        }
                                        else
                                        {
                                            DBHelper.SetCol(ref ps2, fldName, fldVal, fldType, false);
                                        }
                                        // Key membership is checked in lower case against the
                                        // comma list built from information_schema.
                                        if (Pubfunc.f_itemExists(fldName.ToLower(), pKStr.ToLower(), ","))
                                        {
                                            Pubfunc.f_appItemToList(SqlHelper.AddSquareBrackets(fldName, this.st.dbmsType) + "=?", ref tmpWhere, " and ", false);
                                            DBHelper.SetCol(ref ps, fldName, fldVal, fldType, false);
                                        }
                                    }
                                    // A record from a _d_ table is a deletion: its key values
                                    // delete the row from the base table. Other records are
                                    // upserts: insert when no row has these keys, update
                                    // otherwise.
                                    if (tabName.IndexOf("_d_") > -1)
                                    {
                                        d.DeleteTable(tabName.Replace("_d_", ""), ps);
                                    }
                                    else
                                    {
                                        // Closing brackets in the table name are doubled before
                                        // the name is placed inside [ ] in crtSql.
                                        sql = string.Format(crtSql, tabName.Replace("]", "]]"), tmpWhere);
                                        using (CLDBCommon.IESRecordset r = d.CommitQuery(sql, ps, null, false, null, false, false))
                                        {
                                            if (r.eof)
                                            {
                                                d.InsertTable(tabName, ps2);
                                            }
                                            else
                                            {
                                                d.UpdateTable(tabName, ps2, ps);
                                            }
                                        }
                                        // Blobs are written after the insert or update, so the row
                                        // already exists, and they are committed right away.
                                        if (ps3.count > 0)
                                        {
                                            d.SetBlob(tabName, ps3, ps);
                                            if (!d.CommitTrans())
                                            {
                                                this.SetErr("(" + d.errNumber + ")" + d.errDescription, CESEnum_ErrType.Customed);
                                                return false;
                                            }
                                        }
                                    }
                                }
                            }
                            // Rows of one Database element are committed before its structure
                            // changes run, and the structure changes are committed separately.
                            if (!d.CommitTrans())
                            {
                                this.SetErr("(" + d.errNumber + ")" + d.errDescription, CESEnum_ErrType.Customed);
                                return false;
                            }

                            // 处理数据库结构信息
                            _SetDatabaseDefs(curDb, d, flds2Sync);
                            if (!d.CommitTrans())
                            {
                                this.SetErr("(" + d.errNumber + ")" + d.errDescription, CESEnum_ErrType.Customed);
                                return false;
                            }
                            if (d != null)
                            {
                                d.CloseConn();
                            }
                        }
                        // The server copies are deleted only after every Database element in the
                        // file has been applied and committed. A "No such" error when removing the
                        // folder is tolerated.
                        if (!this.m_oNFSCmd.DelFile(s.DistServer.DistServerIp, s.DistServer.DistServerPort, s.DistServer.WinLogin, s.DistServer.WinPwd, desDir))
                        {
                            throw new Exception("(" + m_oNFSCmd.ErrNumber + ")" + m_oNFSCmd.ErrDesc);
                        }
                        // 删除对应的子文件夹
                        if (!this.m_oNFSCmd.Rm(s.DistServer.DistServerIp, s.DistServer.DistServerPort, s.DistServer.WinLogin, s.DistServer.WinPwd, desDir.Replace(".xml", "")))
                        {
                            if (this.m_oNFSCmd.ErrDesc.IndexOf("No such") == -1)
                            {
                                throw new Exception("(" + m_oNFSCmd.ErrNumber + ")" + m_oNFSCmd.ErrDesc);
                            }
                        }
                    }
                    finally
                    {
                        // 删除下载的文件
                        if (File.Exists(Pubfunc.FileSpec(localDir, localFile)))
                        {
                            // The local XML file and the desFile folder are removed whether the
                            // file was applied, skipped or failed.
                            File.Delete(Pubfunc.FileSpec(localDir, localFile));
                        }
                        // 删除文件夹
                        if (Directory.Exists(desFile))
                        {
                            Directory.Delete(desFile, true);
                        }
                    }
                }
                return true;
            }
            catch (Exception e)
            {
                this.SetErr(e);
                return false;
            }
            finally
            {
                if (d != null)
                {
                    d.CloseConn();
                }
            }
        }

        /// <summary>
        /// Collects the FldId values of all ES_DataField records in the database node and loads
        /// those fields' current definitions through ESDBFieldRepo on dba. ImportSysTab calls it
        /// before replaying rows, so it returns the definitions as they were before the import. It
        /// returns an empty collection when the node has no such records. Example: records with
        /// FldId 10 and 11 load fields 10 and 11.
        /// </summary>
        private ESDBFields _SetDataFieldDefs(XmlNode dbNode, IDBAccessor dba)
        {
            string tabName;
            string fldIds = "";
            ESDBFields flds = new ESDBFields();
            XmlNodeList tabs = dbNode.SelectNodes(string.Format("Table[@Name='{0}']/Rec/Fld[@Name='{1}']", "ES_DataField", "FldId"));
            if (tabs.Count == 0)
            {
                return flds;
            }
            foreach (XmlNode tab in tabs)
            {
                tabName = Pubfunc.getNodeAttr(tab, "Val", "");
                Pubfunc.f_appItemToList(tabName, ref fldIds, ",");
            }
            if (string.IsNullOrEmpty(fldIds))
            {
                return flds;
            }
            else
            {
                ESDBFieldRepo fRepo = new ESDBFieldRepo();
                fRepo.Connect(dba);
                flds = fRepo.GetList(fldIds);
                return flds;
            }
        }
        /// <summary>
        /// 设置流程是否存在
        /// </summary>
        /// <param name="tabNode"></param>
        /// <param name="dba"></param>
        private void _SetWorkflow(XmlNode tabNode, IDBAccessor dba)
        {
            // For each record of the table node, takes the Val of its RtId field, finds the
            // already created tables for that RtId, and calls CreateSpecialTable with 1 for each
            // one.
            CESType_FilterTable fltTab = new CESType_FilterTable();
            fltTab.createdOnly = true;
            ESDBTables tabs;
            ESDBTableRepo dbRepo = new ESDBTableRepo();
            dbRepo.Connect(dba);
            string rtId = "";
            XmlNode fld;
            foreach (XmlNode rec in tabNode.ChildNodes)
            {
                fld = rec.SelectSingleNode(string.Format("Fld[@Name='{0}']", "RtId"));
                rtId = Pubfunc.getNodeAttr(fld, "Val", "");
                fltTab.rtId = rtId;
                tabs = dbRepo.GetAll(fltTab, true);
                if (tabs.Count == 0)
                {
                    continue;
                }
                foreach (ESDBTable tab in tabs)
                {
                    dbRepo.CreateSpecialTable(tab, 1, dba);
                }
            }
        }
        /// <summary>
        /// 设置删除规则隐藏表是否存在
        /// </summary>
        /// <param name="tabNode"></param>
        /// <param name="dba"></param>
        private void _SetRuleDelDetail(XmlNode tabNode, IDBAccessor dba)
        {
            // Same walk as _SetWorkflow, except that it reads the RtIdDest field and calls
            // CreateSpecialTable with 2.
            CESType_FilterTable fltTab = new CESType_FilterTable();
            fltTab.createdOnly = true;
            ESDBTables tabs;
            ESDBTableRepo dbRepo = new ESDBTableRepo();
            dbRepo.Connect(dba);
            string rtId = "";
            XmlNode fld;
            foreach (XmlNode rec in tabNode.ChildNodes)
            {
                fld = rec.SelectSingleNode(string.Format("Fld[@Name='{0}']", "RtIdDest"));
                rtId = Pubfunc.getNodeAttr(fld, "Val", "");
                fltTab.rtId = rtId;
                tabs = dbRepo.GetAll(fltTab, true);
                if (tabs.Count == 0)
                {
                    continue;
                }
                foreach (ESDBTable tab in tabs)
                {
                    dbRepo.CreateSpecialTable(tab, 2, dba);
                }
            }
        }
        /// <summary>
        /// Applies structure changes for one database after its rows have been replayed, in a fixed
        /// order. It drops tables listed in ES_DataTable_d_ and columns listed in ES_DataField_d_.
        /// Next it creates or renames tables from ES_DataTable. Then it adds, drops or alters
        /// columns from ES_DataField by comparing each field with its pre-import definition in
        /// sFlds. Finally it rebuilds primary keys. Each table change is repeated on the _bak and
        /// _wi companions.
        /// </summary>
        private void _SetDatabaseDefs(XmlNode dbNode, IDBAccessor dba, ESDBFields sFlds)
        {
            ESRtTableRepo rtTabRepo = new ESRtTableRepo();
            rtTabRepo.JoinTrans(dba);
            ESDBTableRepo tabRepo = new ESDBTableRepo();
            tabRepo.JoinTrans(dba);
            cWorkflowRepo wfRepo = new cWorkflowRepo();
            wfRepo.JoinTrans(dba);
            int fldId;
            string tabName;
            string fldName;
            string excId = "";
            bool del;
            bool created;
            ESDBTable tab;
            Dictionary<int, ESDBTable> tabDic = new Dictionary<int, ESDBTable>();
            XmlNodeList tabs;
            // 先删要删除的表
            tabs = dbNode.SelectNodes(string.Format("Table[@Name='{0}']/Rec", "ES_DataTable_d_"));
            if (tabs != null && tabs.Count > 0)
            {
                foreach (XmlNode rec in tabs)
                {
                    tabName = Pubfunc.getNodeAttr(rec.SelectSingleNode("Fld[@Name='DtName']"), "Val", "");
                    if (string.IsNullOrEmpty(tabName))
                    {
                        continue;
                    }
                    //根据DsId删除真实的数据表
                    fldId = Pubfunc.getNodeAttr(rec.SelectSingleNode("Fld[@Name='DsId']"), "Val", 0);
                    // Only tables whose DsId is 0 are dropped, together with their _wi and _bak
                    // companions. A nonzero DsId leaves the physical tables alone.
                    if (fldId == 0)
                    {
                        DBHelper.DropTable(dba, tabName);
                        DBHelper.DropTable(dba, tabName + "_wi");
                        DBHelper.DropTable(dba, tabName + "_bak");
                    }
                }
            }
            // 先删除字段
            tabs = dbNode.SelectNodes(string.Format("Table[@Name='{0}']/Rec", "ES_DataField_d_"));
            if (tabs != null && tabs.Count > 0)
            {
                foreach (XmlNode rec in tabs)
                {
                    fldId = Pubfunc.getNodeAttr(rec.SelectSingleNode("Fld[@Name='DtId']"), "Val", 0);
                    fldName = Pubfunc.getNodeAttr(rec.SelectSingleNode("Fld[@Name='RealName']"), "Val", "");
                    if (fldId == 0 || string.IsNullOrEmpty(fldName))
                    {
                        continue;
                    }
                    // tabDic caches table metadata by DtId, so several dropped fields of one table
                    // need only one lookup.
                    if (tabDic.ContainsKey(fldId))
                    {
                        tabName = tabDic[fldId].Name;
                    }
                    else
                    {
                        tab = tabRepo.GetOne(fldId, true);
                        if (tab == null)
                        {
                            continue;
                        }
                        tabName = tab.Name;
                        tabDic.Add(fldId, tab);
                    }
                    // The column is dropped only from the main table, whose name comes from the
                    // cached metadata.
                    DBHelper.DropFlds(dba, tabName, fldName);
                }
            }
            // 后更新表名
            tabs = dbNode.SelectNodes(string.Format("Table[@Name='{0}']/Rec", "ES_DataTable"));
            if (tabs != null && tabs.Count > 0)
            {
                foreach (XmlNode rec in tabs)
                {
                    fldId = Pubfunc.getNodeAttr(rec.SelectSingleNode("Fld[@Name='DtId']"), "Val", 0);
                    tabName = Pubfunc.getNodeAttr(rec.SelectSingleNode("Fld[@Name='DtName']"), "Val", "");
                    del = Pubfunc.getNodeAttr(rec.SelectSingleNode("Fld[@Name='State']"), "Val", 0) == 1;
                    // Only a record with State 1 and a DsId of 0 goes further below.
                    created = Pubfunc.getNodeAttr(rec.SelectSingleNode("Fld[@Name='DsId']"), "Val", 0) != 0;
                    if (fldId == 0 || string.IsNullOrEmpty(tabName))
                    {
                        continue;
                    }
                    if (del && !created)
                    {
                        if (tabDic.ContainsKey(fldId))
                        {
                            tab = tabDic[fldId];
                        }
                        else
                        {
                            tab = tabRepo.GetOne(fldId, true);
                            if (tab == null)
                            {
                                continue;
                            }
                            tabDic.Add(fldId, tab);
                        }
                        // When the physical table is missing, it is created with
                        // CreateSpecialTable 0 and 2, plus 1 if HasWorkflow is true for any of its
                        // rt entries. Its DtId goes into excId, so the field pass below skips it.
                        if (!DBHelper.TableExists(dba, tab.Name))
                        {
                            Pubfunc.f_appItemToList(fldId.ToString(), ref excId);
                            tabRepo.CreateSpecialTable(tab, 0, dba);
                            tabRepo.CreateSpecialTable(tab, 2, dba);
                            ESRtTables ess = rtTabRepo.GetRtts_(tabName);
                            if (ess == null)
                            {
                                this.ThrowError(rtTabRepo.ErrInfo);
                            }
                            foreach (ESRtTable esrt in ess)
                            {
                                if (wfRepo.HasWorkflow(esrt.RtId))
                                {
                                    tabRepo.CreateSpecialTable(tab, 1, dba);
                                    break;
                                }
                            }
                        }
                        // 重命名
                        if (tab.Name != tabName)
                        {
                            // The table and its _bak and _wi companions are renamed from the name
                            // in the loaded metadata to the DtName carried by the record.
                            DBHelper.RenameTable(dba, tab.Name, tabName);
                            DBHelper.RenameTable(dba, tab.Name + "_bak", tabName + "_bak");
                            DBHelper.RenameTable(dba, tab.Name + "_wi", tabName + "_wi");
                        }
                    }
                }
            }
            // The cache is emptied, so the field pass reloads tables with GetOne(id, false). The
            // tables it loads are the set that _SetPk later rebuilds keys for.
            tabDic.Clear();
            // 后更新其他项
            tabs = dbNode.SelectNodes(string.Format("Table[@Name='{0}']/Rec", "ES_DataField"));
            if (tabs != null && tabs.Count > 0)
            {
                int fldId2;
                bool exists;
                ESDBField fld;
                ESDBField oldFld;
                bool different;
                foreach (XmlNode rec in tabs)
                {
                    fldId2 = Pubfunc.getNodeAttr(rec.SelectSingleNode("Fld[@Name='DtId']"), "Val", 0);
                    fldId = Pubfunc.getNodeAttr(rec.SelectSingleNode("Fld[@Name='FldId']"), "Val", 0);
                    // Skips records without DtId or FldId, and fields of tables created in the
                    // table pass (listed in excId).
                    if (fldId2 == 0 || fldId == 0 || Pubfunc.f_itemExists(fldId2.ToString(), excId, ","))
                    {
                        continue;
                    }
                    exists = sFlds.ContainsId(fldId);

                    if (tabDic.ContainsKey(fldId2))
                    {
                        tab = tabDic[fldId2];
                    }
                    else
                    {
                        tab = tabRepo.GetOne(fldId2, false);
                        if (tab == null)
                        {
                            continue;
                        }
                        tabDic.Add(fldId2, tab);
                    }

                    // Only created tables with DsId 0 get physical column changes.
                    if (!tab.Created || tab.DsId != 0)
                    {
                        continue;
                    }

                    fld = tab.Fields.ItemById(fldId);
                    oldFld = sFlds.ItemById(fld.Id);
                    // Cases come from comparing with the pre-import snapshot. A field not in sFlds
                    // is new, so a non-virtual one is added to the table and both companions. Real
                    // to virtual drops the old column from all three tables, and virtual to real
                    // adds it. Any change of name, type or key flag on a real field alters the
                    // column. In _bak and _wi an identity column is added as int.
                    if (!exists) // 新增
                    {
                        if (!fld.IsVirtual)
                        {
                            DBHelper.AddFld(dba, tab.Name, fld.Name, fld.InnerType);
                            DBHelper.AddFld(dba, tab.Name + "_bak", fld.Name, fld.IsIdentity ? "int" : fld.InnerType);
                            DBHelper.AddFld(dba, tab.Name + "_wi", fld.Name, fld.IsIdentity ? "int" : fld.InnerType);
                        }
                    }
                    else if (!oldFld.IsVirtual && fld.IsVirtual) // 由实转虚
                    {
                        DBHelper.DropFlds(dba, tab.Name, oldFld.Name);
                        DBHelper.DropFlds(dba, tab.Name + "_bak", oldFld.Name);
                        DBHelper.DropFlds(dba, tab.Name + "_wi", oldFld.Name);
                    }
                    else
                    {
                        if (oldFld.IsVirtual && !fld.IsVirtual) // 由虚转实
                        {
                            DBHelper.AddFld(dba, tab.Name, fld.Name, fld.InnerType);
                            DBHelper.AddFld(dba, tab.Name + "_bak", fld.Name, fld.IsIdentity ? "int" : fld.InnerType);
                            DBHelper.AddFld(dba, tab.Name + "_wi", fld.Name, fld.IsIdentity ? "int" : fld.InnerType);
                        }

                        different = fld.Name != oldFld.Name ||
                            fld.InnerType != oldFld.InnerType ||
                            fld.IsPk != oldFld.IsPk;
                        // Identity columns are only renamed, and only when the type is unchanged.
                        // Other columns go through ModifyFldType, which on the main table passes
                        // NotNull or IsPk as the not-null flag. Example: a non-identity field
                        // renamed from Qty to Amount is changed by one ModifyFldType call per
                        // table.
                        if (different && !fld.IsVirtual)
                        {
                            if (!fld.IsIdentity)
                            {
                                DBHelper.ModifyFldType(dba, fld.DtName, oldFld.Name, fld.Name, fld.InnerType, fld.NotNull || fld.IsPk);
                                DBHelper.ModifyFldType(dba, fld.DtName + "_wi", oldFld.Name, fld.Name, fld.InnerType, fld.NotNull);
                                DBHelper.ModifyFldType(dba, fld.DtName + "_bak", oldFld.Name, fld.Name, fld.InnerType, fld.NotNull);
                            }

                            //自增列的字段修改,只能是字段名称不一样
                            if (fld.IsIdentity && fld.InnerType == oldFld.InnerType)
                            {
                                DBHelper.ModifyFldName(dba, fld.DtName, oldFld.Name, fld.Name);
                                DBHelper.ModifyFldName(dba, fld.DtName + "_wi", oldFld.Name, fld.Name);
                                DBHelper.ModifyFldName(dba, fld.DtName + "_bak", oldFld.Name, fld.Name);
                            }
                        }
                    }
                }
                // _SetPk sees every table the field pass loaded into tabDic.
                _SetPk(dba, tabDic, sFlds);
            }
        }
        /// <summary>
        /// For each created table in tabDic, gathers the names of its non-virtual key fields and
        /// decides whether the key changed. A field present in sFlds that was or is a key changes
        /// it, unless it was a key, still is, and kept its type; a field absent from sFlds changes
        /// it only when it is a key. On change, the old key is dropped and, if key fields remain,
        /// recreated as pk_&lt;table id&gt;. Example: field Code newly marked as key on table 12
        /// drops the key and creates pk_12.
        /// </summary>
        private void _SetPk(IDBAccessor dba, Dictionary<int, ESDBTable> tabDic, ESDBFields sFlds)
        {
            string pkFldStr = "";
            // 删除主键
            bool delete;
            ESDBTable tab;
            foreach (int tabid in tabDic.Keys)
            {
                tab = tabDic[tabid];
                if (!tab.Created)
                {
                    continue;
                }
                delete = false;
                pkFldStr = "";
                foreach (ESDBField fld in tab.Fields)
                {
                    if (fld.IsVirtual)
                    {
                        continue;
                    }
                    if (fld.IsPk)
                    {
                        Pubfunc.f_appItemToList(fld.Name, ref pkFldStr);
                    }
                    // 如果该字段不存在或该字段的pk属性变化了
                    if (sFlds.ContainsId(fld.Id))
                    {
                        //字段结构有修改并且原来是主键
                        if (sFlds.ItemById(fld.Id).IsPk || fld.IsPk)
                        {
                            if (!(sFlds.ItemById(fld.Id).IsPk && fld.IsPk && sFlds.ItemById(fld.Id).InnerType == fld.InnerType))
                            {
                                delete = true;
                            }
                        }
                        continue;
                    }
                    if (!fld.IsPk)
                    {
                        continue;
                    }
                    delete = true;
                }
                if (delete)
                {
                    //删除主键
                    DBHelper.DropPk(dba, tab.Name);
                }
                // 主键有变化时重新创建
                if (delete && !string.IsNullOrEmpty(pkFldStr))
                {
                    DBHelper.CreatePk(dba, tab.Name, "pk_" + tab.Id.ToString(), pkFldStr);
                }
            }
        }
        #endregion
    }
}
