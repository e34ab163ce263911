using System;
using CLDBCommon;

namespace ESSync
{
    /// <summary>
    /// The sync engine the sync server's agents call: the sync settings (ESSyncSettingRepo: its
    /// main table and schedules in ESSystem, its distribution and sub-servers in the database it
    /// is connected to) and the data queues of the databases (ESSyncQueueRepo), on the database
    /// server that server.ini beside the program names. Each call leaves its error in ErrDesc.
    /// </summary>
    public class ESSync
    {
        private CESTypeConnState m_st;
        private ESSyncSettingRepo m_oRepo;

        public string ErrDesc { get; private set; }

        public ESSync()
        {
            ErrDesc = "";
            try
            {
                m_st = DBHelper.GetConnBeforeLogin("127.0.0.1", 7777, "ESSystem", System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "server.ini"));
                m_oRepo = Repo("ESSystem");
            }
            catch (Exception ex)
            {
                ErrDesc = ex.Message;
            }
        }

        /// <summary>The settings repository connected to the database db.</summary>
        private ESSyncSettingRepo Repo(string db)
        {
            CESTypeConnState st = m_st;
            st.db = db;
            ESSyncSettingRepo repo = new ESSyncSettingRepo();
            repo.Connect(st);
            return repo;
        }

        private bool Done(bool ok, ESBaseObj o)
        {
            ErrDesc = ok ? "" : o.ErrInfo.ErrDescription;
            return ok;
        }

        public bool UseSync()
        {
            return m_oRepo.UseSync();
        }

        public int GetListenPort()
        {
            return m_oRepo.GetListenPort();
        }

        public bool RegistSubServer(string subServerName, string db)
        {
            ESSyncSettingRepo repo = Repo(db);
            return Done(repo.RegistSubServer(subServerName, db), repo);
        }

        public bool ChangeServerName(string subServerName, string subServerNo)
        {
            return Done(m_oRepo.ChangeServerName(subServerName, subServerNo), m_oRepo);
        }

        public bool RefreshSyncInfo()
        {
            return Done(m_oRepo.RefreshSyncInfo(), m_oRepo);
        }

        /// <summary>The distribution server of the database db's sync setting.</summary>
        public void GetDistServerMsg(string db, out string name, out string ip, out int port, out string winLogin, out string winPwd, out string rootPath)
        {
            ESSyncSettingRepo repo = Repo(db);
            ESSyncSetting s = repo.GetOne(db);
            if (s == null)
            {
                throw new Exception(repo.ErrInfo.ErrDescription);
            }
            name = s.DistServer.DistServerName;
            ip = s.DistServer.DistServerIp;
            port = s.DistServer.DistServerPort;
            winLogin = s.DistServer.WinLogin;
            winPwd = s.DistServer.WinPwd;
            rootPath = s.DistServer.RootPath;
        }

        /// <summary>
        /// Runs each due sync schedule: a publisher exports its changes since its last success, a
        /// subscriber imports what was published; each schedule is closed with its result and the
        /// next one planned.
        /// </summary>
        public bool ExecSche()
        {
            ESSyncSches due = m_oRepo.GetNeedExecSche();
            if (due == null)
            {
                return Done(false, m_oRepo);
            }
            string errs = "";
            cESParams ps = new cESParams();
            foreach (ESSyncSche sche in due)
            {
                ps.SetInt(0, "SyncId", sche.SyncId);
                string db;
                using (IDBAccessor dba = DBHelper.CreateDba(m_st))
                using (IESRecordset rs = dba.ExecQuery("select DB from ES_SyncSetting where SyncId = ?", ps))
                {
                    db = rs.get_fieldsText("DB", "");
                }
                ESSyncSettingRepo repo = Repo(db);
                ESSyncSetting s = repo.GetOne(sche.SyncId);
                if (s == null)
                {
                    errs += repo.ErrInfo.ErrDescription;
                    continue;
                }
                CESTypeConnState st = m_st;
                st.db = s.DB;
                ESSyncQueueRepo queue = new ESSyncQueueRepo();
                queue.Connect(st);
                bool ok = s.SyncRole == CESEnum_SyncRole.Publisher
                    ? Done(repo.ExportSysTab(s, repo.GetLstSuccScheETime(s.SyncId)), repo) && Done(queue.ExportDataTab(s), queue)
                    : Done(repo.ImportSysTab(s), repo) && Done(queue.ReadSyncDataFile(s), queue) && Done(queue.ImportDataTab(s), queue);
                sche.ETime = DateTime.Now;
                sche.State = ok ? CESEnum_SyncScheState.Succ : CESEnum_SyncScheState.Fail;
                sche.Msg = ErrDesc;
                errs += ErrDesc;
                if (!repo.CompleteSche(sche, s.Schedule.GetNextTime(DateTime.Now)))
                {
                    errs += repo.ErrInfo.ErrDescription;
                }
            }
            ErrDesc = errs;
            return errs == "";
        }
    }
}
