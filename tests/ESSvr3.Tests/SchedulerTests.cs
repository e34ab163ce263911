using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using CASDBWrapperLib;
using CE3Rule;
using CLDBCommon;
using CommonLib;
using ES_Tests;
using ESSvr3;
using Lorsario.Zenvaro.Core;
using Xunit;
using static ES_Tests.Slapd;

namespace ESSvr3_Tests
{
    /// <summary>
    /// The scheduler as the native ES server calls it, on this machine's ESSystem and application database. The host
    /// creates it after ESSvrInterface.Start, whose licence check refuses here: the tests begin behind that check. The
    /// scheduler's own licence check (SchedulerService: no licensed features) stays in force; a TaskRunner test
    /// begins behind it with the licensed connection state that check would give.
    /// </summary>
    [Collection("ES database")]
    public partial class SchedulerTests
    {
        private readonly EsDatabase m_db;

        public SchedulerTests(EsDatabase db)
        {
            m_db = db;
        }

        [Fact]
        public void PeriodicTasksEndTheSessionsIdleLongerThanTheTimeout()
        {
            ESSysSettingRepo repo = new ESSysSettingRepo();
            repo.Connect(m_db.Sys);
            Dictionary<int, int> op = new Dictionary<int, int>();
            for (int i = 1; i <= 6; i++) op.Add(i, 1);
            Assert.True(repo.SaveSysOpInteval(op), repo.ErrDescription);
            IDBAccessor sys = m_db.Dba("ESSystem");
            EsDatabase.Exec(sys, "update ES_SysInfo set TimeOut = 30, TimeOutExceptionUsers = null where Id = 1");
            ESUser u = m_db.NewUser("Pw-12345");
            int idle = 7000000 + u.Id, active = 7100000 + u.Id;
            EsDatabase.Exec(sys, string.Format("insert into ES_SesLog (SesId, AppId, UserId, UserLogin, UserName, BeginTime, LastActTime) values "
                + "({0}, {2}, {3}, '{4}', '{4}', localtimestamp - interval '2 hours', localtimestamp - interval '1 hour'), "
                + "({1}, {2}, {3}, '{4}', '{4}', localtimestamp, localtimestamp)", idle, active, EsDatabase.AppId, u.Id, u.Login));

            SchedulerService s = new SchedulerService();
            Assert.Equal(1, s.RunPeriodicTasks());
            Assert.Equal(idle.ToString(), s.DelSessions);
            Assert.Equal(0, s.ErrNumber);
            Assert.Equal(0, sys.ExecQuery("select 1 from ES_SesLog where SesId = " + idle).rowCount);
            Assert.Equal(1, sys.ExecQuery("select 1 from ES_SesLog where SesId = " + active).rowCount);
        }

        [Fact]
        public void ADueAutoFillTaskStopsAtTheSchedulersLicenceCheck()
        {
            int schNo = NewFillPlan(out cTmp t, out ESRtTable table, out ESAFPlan plan);
            DateTime planned = PlanTime(schNo);

            SchedulerService s = new SchedulerService();
            double pTime = 0;
            Assert.Equal(1, s.GetFstSch(ref pTime));
            Assert.Equal(planned, DateTime.FromOADate(pTime), TimeSpan.FromSeconds(1));
            int hasAutoRmd = 0;
            s.ExecSche(ref pTime, ref hasAutoRmd);
            Assert.Equal(0, pTime);
            IESRecordset rs = m_db.Dba("ESSystem").ExecQuery("select State, Msg from ES_TaskSche where SchNo = " + schNo);
            Assert.Equal(2, rs.get_fieldsInt("State"));
            Assert.Equal("功能未激活，无法执行.", rs.get_fieldsText("Msg"));
            Assert.Equal(0, m_db.Dba().ExecQuery("select 1 from " + table.Name).rowCount);
        }

        /// <summary>At the server's start the enabled tasks of every database get their next run again.</summary>
        [Fact]
        public void AtTheStartEachEnabledTaskIsScheduledAgain()
        {
            int schNo = NewFillPlan(out cTmp t, out ESRtTable table, out ESAFPlan plan);
            IDBAccessor sys = m_db.Dba("ESSystem");
            EsDatabase.Exec(sys, "delete from ES_TaskSche where SchNo = " + schNo);
            SchedulerService s = new SchedulerService();
            Assert.True(s.RefreshScheTimeOnStartSvr(), s.ErrDescription);
            Assert.Equal(1, sys.ExecQuery(string.Format("select 1 from ES_TaskSche where TaskId = {0} and Db = '{1}' and State = 0 and PTime > localtimestamp",
                plan.Id, EsDatabase.AppDb)).rowCount);
        }

        /// <summary>A delete task (not behind the licensed features) run by the scheduler deletes its template's cases.</summary>
        [Fact]
        public void ADueDeleteTaskDeletesTheTemplatesCases()
        {
            ESUser u = m_db.NewUser("Pw-12345");
            ESRtTable table = null;
            cTmp t = m_db.NewTemplate(m_db.As(u), ref table);
            IDBAccessor app = m_db.Dba();
            EsDatabase.Exec(app, string.Format("insert into ES_RepCase (RcId, RtId, FillDate) values ('rc{0}_1', '{0}', localtimestamp), ('rc{0}_2', '{0}', localtimestamp)", t.RtId));
            ESDelTaskRepo repo = new ESDelTaskRepo();
            repo.Connect(m_db.App, "", "");
            ESDelTask task = new ESDelTask();
            task.Name = m_db.Unique("del");
            task.Enable = true;
            EsDatabase.Daily(task.Schedule);
            task.Steps.Add(new CESType_DelStep { RtId = t.RtId, StepNo = 1 });
            Assert.True(repo.Save(ref task), repo.ErrDescription);
            IDBAccessor sys = m_db.Dba("ESSystem");
            int schNo = Only(task.Id);
            DateTime planned = PlanTime(schNo);

            SchedulerService s = new SchedulerService();
            double pTime = 0;
            Assert.Equal(1, s.GetFstSch(ref pTime));
            int hasAutoRmd = 0;
            s.ExecSche(ref pTime, ref hasAutoRmd);
            Assert.Equal(0, s.ErrNumber);
            IESRecordset rs = sys.ExecQuery("select State, Msg from ES_TaskSche where SchNo = " + schNo);
            Assert.Equal(1, rs.get_fieldsInt("State"));
            Assert.Equal(task.Name + ": succeeded.", rs.get_fieldsText("Msg"));
            Assert.Equal(0, app.ExecQuery("select 1 from ES_RepCase where RtId = '" + t.RtId + "'").rowCount);
            Assert.Equal(planned.AddDays(1), DateTime.FromOADate(pTime), TimeSpan.FromSeconds(1));
        }

        /// <summary>A due log backup (ESSystem's task) writes the application's operation log into a dated folder.</summary>
        [Fact]
        public void ADueLogBackupWritesTheOperationLogToAFile()
        {
            string note = m_db.Unique("logged");
            ESLogRepo log = new ESLogRepo();
            log.Connect(m_db.App);
            Assert.True(log.Add(new ESLogItem("Tests", note, CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation)), log.ErrDescription);
            string dir = Path.Combine(Path.GetTempPath(), m_db.Unique("logbk"));
            ESLogBKPlanRepo repo = new ESLogBKPlanRepo();
            repo.Connect(m_db.Sys);
            ESLogBKPlan plan = new ESLogBKPlan();
            plan.TaskName = m_db.Unique("logbk");
            plan.Path = dir;
            plan.LogScope = 1;
            plan.AppIds = EsDatabase.AppId.ToString();
            EsDatabase.Daily(plan.Schedule);
            Assert.True(repo.Save(ref plan), repo.ErrDescription);
            IDBAccessor sys = m_db.Dba("ESSystem");
            int schNo = Only(plan.TaskId, "ESSystem");

            SchedulerService s = new SchedulerService();
            double pTime = 0;
            Assert.Equal(1, s.GetFstSch(ref pTime));
            int hasAutoRmd = 0;
            s.ExecSche(ref pTime, ref hasAutoRmd);
            IESRecordset rs = sys.ExecQuery("select State, Msg from ES_TaskSche where SchNo = " + schNo);
            Assert.Equal(1, rs.get_fieldsInt("State"));
            Assert.Equal(plan.TaskName + ": succeeded.", rs.get_fieldsText("Msg"));
            string[] files = Directory.GetFiles(dir, "ESOptLogBackup_" + EsDatabase.AppDb + "_*.txt", SearchOption.AllDirectories);
            Assert.Single(files);
            Assert.Contains(note, File.ReadAllText(files[0]));
        }

        /// <summary>Behind the licence, a repair task deletes the data rows whose case is missing.</summary>
        [Fact]
        public void BehindTheLicenceTheRepairTaskDeletesRowsWithoutACase()
        {
            ESUser u = m_db.NewUser("Pw-12345");
            ESRtTable table = null;
            cTmp t = m_db.NewTemplate(m_db.As(u), ref table);
            IDBAccessor app = m_db.Dba();
            EsDatabase.Exec(app, string.Format("insert into ES_RepCase (RcId, RtId) values ('rk{0}', '{0}')", t.RtId));
            EsDatabase.Exec(app, string.Format("insert into {1} (ExcelServerRcId, ExcelServerRtId, Item) values ('rk{0}', '{0}', 'kept'), ('ro{0}', '{0}', 'orphan')", t.RtId, table.Name));
            ESRepairDataTaskRepo repo = new ESRepairDataTaskRepo();
            repo.Connect(m_db.App, "", "");
            ESRepairDataTask task = new ESRepairDataTask();
            task.Name = m_db.Unique("repair");
            task.Enable = true;
            EsDatabase.Daily(task.Schedule);
            task.Steps.Add(new CESType_RepairDataStep { RtId = t.RtId, StepNo = 1, Op = CesEnum_RepairDataOp.Del });
            Assert.True(repo.Save(ref task), repo.ErrDescription);
            int schNo = Only(task.Id);

            RunLicensed();
            IESRecordset rs = app.ExecQuery("select Item from " + table.Name);
            Assert.Equal(1, rs.rowCount);
            Assert.Equal("kept", rs.get_fieldsText("Item"));
            Assert.Equal(1, m_db.Dba("ESSystem").ExecQuery("select State from ES_TaskSche where SchNo = " + schNo).get_fieldsInt("State"));
        }

        /// <summary>The case creation of cESM keeps the lock and hidden fields in local tables whose names the code hides.</summary>
        [Fact]
        public void BehindTheLicenceTheAutoFillRecordsTheCaseCreationError()
        {
            int schNo = NewFillPlan(out cTmp t, out ESRtTable table, out ESAFPlan plan);
            TaskRunner runner = Licensed();
            Assert.Equal(1, runner.LoadTask(true));
            Assert.Equal(EsDatabase.AppDb, runner.DbName);
            int affected = 0;
            string caseIds = "";
            Assert.False(runner.ExecuteTask(ref affected, ref caseIds));
            IDBAccessor sys = m_db.Dba("ESSystem");
            IESRecordset rs = sys.ExecQuery("select State, Msg from ES_TaskSche where SchNo = " + schNo);
            Assert.Equal(2, rs.get_fieldsInt("State"));
            Assert.Contains(plan.Name + ": new case " + t.RtId + " error:(-1)Error in ESWebBook.NewCase:CaseNew-" + EsDatabase.AppDb, rs.get_fieldsText("Msg"));
            Assert.Contains("Error in cESM.CaseNew: Field 'rtid' not defined in table ''", runner.ErrDescription);
            Assert.Equal(0, m_db.Dba().ExecQuery("select 1 from " + table.Name).rowCount);
        }

        /// <summary>GetFstSch takes the earliest pending row of all databases; ExecSche runs it and hands back the next one.
        /// A disabled task, or one of a custom cycle (9) without an interval, is not scheduled again.</summary>
        [Fact]
        public void TheEarliestTaskRunsFirstAndNoNextRunIsPlannedForADisabledOrIntervalLessTask()
        {
            int later = NewFillPlan(out cTmp t1, out ESRtTable table1, out ESAFPlan plan1);
            int first = NewFillPlan(out cTmp t2, out ESRtTable table2, out ESAFPlan plan2);
            IDBAccessor sys = m_db.Dba("ESSystem");
            EsDatabase.Exec(sys, "update ES_TaskSche set State = 0 where SchNo = " + later);
            EsDatabase.Exec(sys, "update ES_TaskSche set PTime = PTime - interval '1 minute' where SchNo = " + first);
            DateTime laterTime = PlanTime(later), firstTime = PlanTime(first);

            SchedulerService s = new SchedulerService();
            double pTime = 0;
            Assert.Equal(2, s.GetFstSch(ref pTime));
            Assert.Equal(firstTime, DateTime.FromOADate(pTime), TimeSpan.FromSeconds(1));
            int hasAutoRmd = 0;
            Assert.Equal(1, s.ExecSche(ref pTime, ref hasAutoRmd));
            Assert.Equal(laterTime, DateTime.FromOADate(pTime), TimeSpan.FromSeconds(1));
            Assert.Equal(2, sys.ExecQuery("select State from ES_TaskSche where SchNo = " + first).get_fieldsInt("State"));

            EsDatabase.Exec(m_db.Dba(), "update ES_AutoTask set Enable = 0 where TaskId = " + plan1.Id);
            TaskRunner runner = Licensed();
            Assert.Equal(1, runner.LoadTask(true));
            int affected = 0;
            string caseIds = "";
            runner.ExecuteTask(ref affected, ref caseIds);
            Assert.Equal(0, runner.LoadTask(true));

            NewFillPlan(out cTmp t3, out ESRtTable table3, out ESAFPlan plan3);
            EsDatabase.Exec(m_db.Dba(), "update ES_AutoTask set Cycle = 9, CustomInterval = 0 where TaskId = " + plan3.Id);
            Assert.Equal(1, runner.LoadTask(true));
            runner.ExecuteTask(ref affected, ref caseIds);
            Assert.Equal(0, runner.LoadTask(true));
        }

        /// <summary>A monthly task on day 31 runs next on the 31st of a long month, and on the last day of a short one.</summary>
        [Fact]
        public void AMonthlyTaskOnThe31stRunsOnItsDayOrTheMonthsEnd()
        {
            ESSchedule sche = new ESSchedule { Cycle = CESEnum_TimeUnit.tuMonth, CycleNum = 1, MonthDay = 31, TimesOneDay = 1, Interval = 1 };
            sche.StartTime = new DateTime(2025, 1, 1, 8, 30, 0);
            Assert.Equal(new DateTime(2025, 5, 31, 8, 30, 0), sche.GetNextTime(new DateTime(2025, 4, 30, 9, 0, 0)));
            Assert.Equal(new DateTime(2025, 2, 28, 8, 30, 0), sche.GetNextTime(new DateTime(2025, 1, 31, 9, 0, 0)));
        }

        [Fact]
        public void BehindTheLicenceTheLdapSyncTaskImportsTheDirectoryUsers()
        {
            string dir = Path.Combine(Path.GetTempPath(), m_db.Unique("slapd"));
            Process slapd = Slapd.Start(dir, out int port);
            try
            {
                string wang = m_db.Unique("wang");
                Slapd.Add(port, Entry(Base, "dcObject,organization", "dc=es", "o=es"),
                    Entry("uid=" + wang + "," + Base, "inetOrgPerson", "uid=" + wang, "cn=Wang " + wang, "sn=Wang"));
                EsDatabase.Exec(m_db.Dba(), string.Format("update ES_HomeInfo set LdEnable = 1, LdHost = '127.0.0.1', LdPort = {0}, LdBaseDn = '{1}', "
                    + "LdBindDn = '{2}', LdPasswd = '{3}', LDUidFirst = 1, LDFilter = null", port, Base, Admin, AdminPwd));
                // The user manager's settings page saves the sync task with its schedule.
                ESSyncLdapRepo sync = new ESSyncLdapRepo();
                sync.Connect(m_db.App, "", "");
                ESSyncLdap task = sync.GetOne();
                task.HasSche = true;
                EsDatabase.Daily(task.Schedule);
                Assert.True(sync.Save(ref task), sync.ErrDescription);
                IDBAccessor sys = m_db.Dba("ESSystem");
                int schNo = Only(task.Id);

                RunLicensed();
                IESRecordset rs = sys.ExecQuery("select State, Msg from ES_TaskSche where SchNo = " + schNo);
                Assert.Equal(1, rs.get_fieldsInt("State"));
                Assert.Equal("定时同步用户: succeeded.", rs.get_fieldsText("Msg"));
                ESUserRepo users = new ESUserRepo();
                users.Connect(m_db.App, "", "");
                ESUser u = users.GetOne(wang, CESEnum_KeyName.esByNo);
                Assert.NotNull(u);
                Assert.Equal("uid=" + wang + "," + Base, u.LdDn);
            }
            finally
            {
                slapd.Kill();
                slapd.WaitForExit(5000);
                EsDatabase.Exec(m_db.Dba(), "update ES_HomeInfo set LdEnable = 0, LdHost = null");
            }
        }

        /// <summary>The pending schedule row (SchNo) of task taskId of database db, the only one, as the scheduler sees it: rows of
        /// the other tests are set aside.</summary>
        private int Only(int taskId, string db = EsDatabase.AppDb)
        {
            IDBAccessor sys = m_db.Dba("ESSystem");
            int schNo = sys.ExecQuery(string.Format("select SchNo from ES_TaskSche where TaskId = {0} and Db = '{1}' and State = 0",
                taskId, db)).get_fieldsInt("SchNo", 0);
            Assert.NotEqual(0, schNo);
            EsDatabase.Exec(sys, "update ES_TaskSche set State = 3 where State = 0 and SchNo <> " + schNo);
            return schNo;
        }

        private DateTime PlanTime(int schNo)
        {
            return m_db.Dba("ESSystem").ExecQuery("select PTime from ES_TaskSche where SchNo = " + schNo).get_fieldsDate("PTime", DateTime.MinValue);
        }

        private TaskRunner Licensed()
        {
            CESTypeConnState st = m_db.Sys;
            st.loginInfo.feature = 1;
            TaskRunner runner = new TaskRunner();
            runner.Connect(st);
            return runner;
        }

        /// <summary>Behind the licence, the one pending task loaded and run; it succeeds.</summary>
        private void RunLicensed()
        {
            TaskRunner runner = Licensed();
            Assert.Equal(1, runner.LoadTask(true));
            int affected = 0;
            string caseIds = "";
            Assert.True(runner.ExecuteTask(ref affected, ref caseIds), runner.ErrDescription);
        }

        /// <summary>A daily auto-fill plan of a new template, saved as the plan page saves it; its pending schedule row alone.</summary>
        private int NewFillPlan(out cTmp t, out ESRtTable table, out ESAFPlan plan)
        {
            ESUser u = m_db.NewUser("Pw-12345");
            table = null;
            t = m_db.NewTemplate(m_db.As(u), ref table);
            // The template's workbook, as the designer uploads it (the case is made from it).
            EsDatabase.Exec(m_db.Dba(), "update ES_TmpAdd set TmpFile = decode('d0cf11e0a1b11ae1', 'hex') where RtId = '" + t.RtId + "'");
            ESAFPlanRepo plans = new ESAFPlanRepo();
            plans.Connect(m_db.App, "", "");
            plan = new ESAFPlan();
            plan.Name = m_db.Unique("fill");
            plan.RtIds = t.RtId;
            plan.UserId = u.Id;
            plan.CreatorId = u.Id;
            plan.Type = 1;
            EsDatabase.Daily(plan.Schedule);
            Assert.True(plans.Save(plan), plans.ErrDescription);
            return Only(plan.Id);
        }
    }
}
