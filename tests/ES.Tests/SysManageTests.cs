using System.Collections.Generic;
using System.Linq;
using CLDBCommon;
using CommonLib;
using ES_Pub_Functions;
using Xunit;

namespace ES_Tests
{
    /// <summary>
    /// What the web's user and department management (SysManageController, SysAdminController, MDMDeptController)
    /// does through the core: departments with their added properties, the global departments given to an
    /// application, registrations audited, the user list, and failed messages sent again.
    /// </summary>
    [Collection("ES database")]
    public class SysManageTests
    {
        private readonly EsDatabase db;

        public SysManageTests(EsDatabase db)
        {
            this.db = db;
        }

        private ESDept NewDept(ESDeptRepo repo, int superId, bool withOwnId)
        {
            ESDept d = new ESDept();
            // The master-data import gives a new department its id before saving it.
            if (withOwnId) d.Id = DBHelper.GetSysId(db.Dba(), CESEnum_SysId.SysIdDeptId);
            d.No = db.Unique("d");
            d.Name = "Dept " + d.No;
            d.SuperId = superId;
            Assert.True(repo.Save(d), repo.ErrDescription);
            return d;
        }

        [Fact]
        public void DepartmentIsSavedUnderItsParentWithItsAddedPropertiesAndListedByNumber()
        {
            EsDatabase.Exec(db.Dba(), "alter table ES_DeptAddProp add column if not exists APF01 varchar(50)");
            ESAddPropSettings settings = new ESAddPropSettings();
            settings.Add("Tel", new ESAddPropSetting { Name = "Tel", RealName = "\"APF01\"" });
            ESDeptRepo repo = new ESDeptRepo();
            repo.Connect(db.App, "", "");
            ESDept parent = NewDept(repo, 1, false);
            ESDept child = NewDept(repo, parent.Id, true);
            child.AddProp.List["APF01"] = "555-01";
            Assert.True(repo.Save(child, null, settings), repo.ErrDescription);

            ESDepts all = repo.GetList(-1);
            Assert.Equal(child.Id, all[child.No].Id);
            Assert.True(all[parent.No].HasSon);
            Assert.False(all[child.No].HasSon);
            Assert.Equal(all[parent.No].Path + child.Id + ".", all[child.No].Path);

            Assert.Equal("555-01", repo.GetOne(child.Id, true).AddProp.List["APF01"]);
            Dictionary<int, CESType_DeptAddProp> byDept = repo.GetDeptsAddProp(parent.Id + "," + child.Id, settings);
            Assert.Equal("555-01", byDept[child.Id].List["Tel"]);
            Assert.False(byDept.ContainsKey(parent.Id));

            // The pages delete a department by its number; one with sub-departments stays.
            Assert.False(repo.Delete(parent.No));
            Assert.True(repo.Delete(child.No), repo.ErrDescription);
            Assert.True(repo.Delete(parent.No), repo.ErrDescription);
            Assert.Null(repo.GetOne(parent.Id));
        }

        [Fact]
        public void GlobalDepartmentGivenToAnApplicationIsCopiedThereWithItsUsersAndTakenBack()
        {
            ESDeptRepo global = new ESDeptRepo();
            global.Connect(db.Sys, "", "");
            ESDept d = NewDept(global, 1, false);
            ESUserRepo users = new ESUserRepo();
            users.Connect(db.Sys, "", "");
            ESUser u = new ESUser { Login = db.Unique("g"), Pwd = "Pw-12345", DeptId = d.Id };
            u.Name = "Global " + u.Login;
            Assert.True(users.SaveGlobalUser(ref u), users.ErrDescription);

            Assert.True(global.SaveDeptApp(d.Id, EsDatabase.AppId), global.ErrDescription);
            Assert.Equal(new List<int> { d.Id }, global.GetDeptAppList(EsDatabase.AppId));
            Assert.True(global.SyncGlobalDeptAndUser(d.Id.ToString(), EsDatabase.AppDb), global.ErrDescription);

            IDBAccessor app = db.Dba();
            Assert.Equal(d.No, app.ExecQuery("select DeptNo from ES_Dept where DeptId = " + d.Id).get_fieldsText(0, ""));
            Assert.Equal(1, app.ExecQuery("select count(*) from ES_User where LinkId = " + u.Id + " and DeptId = " + d.Id).get_fieldsInt(0, 0));

            Assert.True(users.DeleteGlobalUser(u.Id), users.ErrDescription);
            Assert.True(users.SyncGlobalUserDel(u), users.ErrDescription);
            Assert.Equal(0, db.Dba().ExecQuery("select count(*) from ES_User where LinkId = " + u.Id).get_fieldsInt(0, 0));

            Assert.True(global.SyncGlobalDeptDel(d), global.ErrDescription);
            Assert.Equal(0, db.Dba().ExecQuery("select count(*) from ES_Dept where DeptId = " + d.Id).get_fieldsInt(0, 0));
            Assert.Empty(global.GetDeptAppList(EsDatabase.AppId));
        }

        /// <summary>Deleting an application (SysAdminController.DelApp) deletes the log backup plans left without an
        /// application; a plan that also backs up another application keeps it.</summary>
        [Fact]
        public void DeletedApplicationTakesOnlyTheBackupPlansLeftWithoutAnApplication()
        {
            IDBAccessor sys = db.Dba("ESSystem");
            string name = db.Unique("gone");
            EsDatabase.Exec(sys, "insert into ES_Application (AppId, Db, AppName) select max(AppId) + 1, '" + name + "', '" + name + "' from ES_Application");
            int gone = sys.ExecQuery("select AppId from ES_Application where Db = '" + name + "'").get_fieldsInt("AppId");
            ESLogBKPlanRepo plans = new ESLogBKPlanRepo();
            plans.Connect(db.Sys);
            int shared = NewLogBackup(plans, EsDatabase.AppId + "," + gone), own = NewLogBackup(plans, gone.ToString());

            Fenritia.Common.Tools.ESApplicationRepo apps = new Fenritia.Common.Tools.ESApplicationRepo();
            apps.Connect(db.Sys);
            Assert.True(apps.Delete(gone, true), apps.ErrDescription);
            Assert.Equal(EsDatabase.AppId.ToString(), plans.GetOne(shared).AppIds);
            Assert.Equal(0, sys.ExecQuery("select 1 from ES_LogBkPlan where TaskId = " + own).rowCount);
        }

        private int NewLogBackup(ESLogBKPlanRepo repo, string appIds)
        {
            CE3Rule.ESLogBKPlan plan = new CE3Rule.ESLogBKPlan { TaskName = db.Unique("logbk"), Path = System.IO.Path.GetTempPath(), LogScope = 1, AppIds = appIds };
            EsDatabase.Daily(plan.Schedule);
            Assert.True(repo.Save(ref plan), repo.ErrDescription);
            return plan.TaskId;
        }

        [Fact]
        public void RejectedRegistrationGoesToTheRecycleBinAndComesBackWaiting()
        {
            ESUserRepo repo = new ESUserRepo();
            repo.Connect(db.App, "", "");
            int id = DBHelper.GetSysId(db.Dba(), CESEnum_SysId.SysIdUserId);
            string login = db.Unique("r");
            // A registration as the registration page leaves it: the account and its request, waiting.
            EsDatabase.Exec(db.Dba(), "insert into ES_User (UserId, UserName, UserLogin, DeptId, RegState, AccState) values ("
                + id + ", '" + login + "', '" + login + "', 1, 1, 0)");
            EsDatabase.Exec(db.Dba(), "insert into ES_UserRegInfo (UserId, UserName, UserLogin, RegTime, RegState) values ("
                + id + ", '" + login + "', '" + login + "', localtimestamp, 1)");
            Assert.Contains(id, Ids(repo.GetRs_reg(CESEnum_UserRegState.waiting, "")));

            Assert.True(repo.RegAudit(id.ToString(), false, 0, "", "no such staff", 0), repo.ErrDescription);
            IESRecordset rejected = repo.GetRs_reg(CESEnum_UserRegState.rejected, "");
            Assert.Contains(id, Ids(rejected));
            Assert.Equal(CESEnum_UserRegState.rejected, repo.GetOne(id).RegState);

            Assert.True(repo.DelAuditNoPass(id.ToString()), repo.ErrDescription);
            Assert.DoesNotContain(id, Ids(repo.GetRs_reg(CESEnum_UserRegState.rejected, "")));
            Assert.Null(repo.GetOne(id));

            Assert.True(repo.RollbackRegUser(id.ToString(), 0), repo.ErrDescription);
            Assert.Contains(id, Ids(repo.GetRs_reg(CESEnum_UserRegState.waiting, "")));
            Assert.Equal(login, repo.GetOne(id).Login);
        }

        [Fact]
        public void UserListIsSearchedAndPagedAndPassedRegistrationGetsItsDepartmentAndRoles()
        {
            ESDeptRepo depts = new ESDeptRepo();
            depts.Connect(db.App, "", "");
            ESDept d = NewDept(depts, 1, false);
            ESUserRepo repo = new ESUserRepo();
            repo.Connect(db.App, "", "");
            ESUser a = db.NewUser("Pw-12345"), b = db.NewUser("Pw-12345");
            Assert.True(repo.RegAudit(a.Id + "," + b.Id, true, d.Id, "1", "", 0), repo.ErrDescription);

            int count;
            string ordFlds, styFlds;
            IESRecordset page = repo.GetRs(d.Id.ToString(), "", out count, out ordFlds, out styFlds, 1, 1, "UserId", 1, false, true);
            Assert.Equal(2, count);
            Assert.Equal(new List<int> { b.Id }, Ids(page));
            repo.GetRs(d.Id.ToString(), "%" + b.Login + "%", out count, out ordFlds, out styFlds, 0, 0, "", 1, false, true);
            Assert.Equal(1, count);

            Assert.Equal(CESEnum_UserRegState.passed, repo.GetOne(a.Id).RegState);
            Assert.Contains(b.Id, Ids(repo.GetUserLists(a.Id, d.Id.ToString(), "")));
            Assert.Equal(new List<int> { a.Id, b.Id }, Ids(repo.GetRsInDepts(d.Id.ToString(), ref ordFlds, ref styFlds)).OrderBy(x => x).ToList());
        }

        /// <summary>A failed message sent again from the message list (SysManageController's SendAgain) is queued
        /// anew for its recipient's login.</summary>
        [Fact]
        public void AFailedMessageSentAgainIsQueuedForItsRecipient()
        {
            string login = db.Unique("u");
            EsDatabase.Exec(db.Dba("ESSystem"), "insert into ES_ImQ_bak (CreTime, UserId, TaskId, AppId, ImBody, UserName, UserLogin, SendTime, SourceType, SourceId, State, ErrDesc, Target, FromDisp)"
                + " values (localtimestamp, 1, 0, " + EsDatabase.AppId + ", 'Hello', 'Ann', '" + login + "', localtimestamp, 0, '', 2, 'Refused', 0, 'Admin')");
            int imId = db.Dba("ESSystem").ExecQuery("select ImId from ES_ImQ_bak where UserLogin = '" + login + "'").get_fieldsInt(0, 0);
            ESImQ repo = new ESImQ();
            repo.Connect(db.App);
            Assert.True(repo.SendAgain(imId.ToString()), repo.ErrDescription);
            Assert.Equal(1, db.Dba("ESSystem").ExecQuery("select ImBody from ES_ImQ where UserLogin = '" + login + "'").rowCount);
        }

        private static List<int> Ids(IESRecordset rs)
        {
            List<int> ids = new List<int>();
            for (; !rs.eof; rs.MoveNext()) ids.Add(rs.get_fieldsInt("UserId", 0));
            return ids;
        }

        /// <summary>A database script (IDBM20.ExecScriptFile, as the database tools run one) runs each batch and reports
        /// the one that fails.</summary>
        [Fact]
        public void ScriptBatchThatFailsIsReportedAndTheOthersRun()
        {
            string t = db.Unique("scr"), file = System.IO.Path.GetTempFileName();
            System.IO.File.WriteAllText(file, "insert into NoSuchTable values (1)\n;\ncreate table " + t + " (a int)\n;\n");
            IDBM20 idbm = IDBMFactory.CreateIDBM(DBMSTypes.dmOpenGauss, db.Sys);
            System.Exception e = Assert.ThrowsAny<System.Exception>(() => idbm.ExecScriptFile(EsDatabase.AppDb, file, db.Sys.uid, db.Sys.pwd));
            Assert.Contains("NoSuchTable", e.Message);
            Assert.True(DBHelper.CheckTableExists(db.Dba(), t));
        }

        /// <summary>The SMTP settings that the web's settings pages save (ESSysSettingRepo.SetSmtp) are read back.</summary>
        [Fact]
        public void SmtpSettingsSavedAreReadBack()
        {
            EsDatabase.Exec(db.Dba("ESSystem"), "insert into ES_SysInfo (Id) select 1 where not exists (select 1 from ES_SysInfo where Id = 1)");
            ESSysSettingRepo repo = new ESSysSettingRepo();
            repo.Connect(db.Sys);
            ESSmtpSetting smtp = repo.GetSmtp();
            smtp.SmtpServer = "mail.example";
            smtp.SmtpPort = 2525;
            Assert.True(repo.SetSmtp(smtp), repo.ErrDescription);

            smtp = repo.GetSmtp();
            Assert.Equal("mail.example:2525", smtp.SmtpServer + ":" + smtp.SmtpPort);
        }
    }
}
