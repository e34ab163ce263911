using System;
using System.Collections.Generic;
using System.Reflection;
using CLDBCommon;
using ES_Tests;
using ESCore.BO.Admin;
using ESCore3;
using ESSvr3;
using Lorsario.Zenvaro.Core;
using Xunit;

namespace ESSvr3_Tests
{
    /// <summary>The scheduler's reminders and re-save, behind the licence as the other TaskRunner tests.</summary>
    public partial class SchedulerTests
    {
        /// <summary>A due query reminder queues, in ESSystem, a message for each user granted the query.</summary>
        [Fact]
        public void BehindTheLicenceAQueryReminderQueuesAMessageForEachGrantedUser()
        {
            ESUser u = m_db.NewUser("Pw-12345");
            ESRtTable table = null;
            cTmp t = m_db.NewTemplate(m_db.As(u), ref table);
            EsDatabase.Exec(m_db.Dba(), string.Format("insert into {1} (ExcelServerRcId, ExcelServerRtId, Item) values ('rq{0}', '{0}', 'Bolts')", t.RtId, table.Name));
            CESTypeConnState st = m_db.App;
            st.loginInfo.userId = 1;
            ESDBTableRepo tables = new ESDBTableRepo();
            tables.Connect(st);
            ESDBTable dt = tables.GetAll(new CESType_FilterTable { dtNames = table.Name }, true).Item(table.Name);
            cESQry q = new cESQry();
            q.Name = m_db.Unique("qry");
            q.No = q.Name;
            q.Ds.DtId = dt.Id;
            q.Ds.DtName = dt.Name;
            foreach (ESDBField f in dt.Fields)
                q.AddFld(new cESQryFld { FldId = f.Id, FldName = f.Name, BaseType = f.BaseType, RealName = f.RealName, DtId = dt.Id });
            q.AutoRmd = true;
            q.RmdByIm = true;
            q.ImSpec = "<{vTmpName}>: <{vQryRowCnt}> <{vQryDataDetail}>";
            EsDatabase.Daily(q.Schedule);
            ESQryRepo repo = new ESQryRepo();
            repo.Connect(st, "", "");
            Assert.True(repo.Save(ref q), repo.ErrDescription);
            q.Acl.Add(new cBOAci { AuthBy = 1, UserId = u.Id, R = true });
            cBO bo = q;
            Assert.True(repo.UpdAcl(ref bo), repo.ErrDescription);
            IDBAccessor sys = m_db.Dba("ESSystem");
            int schNo = Only(q.TaskId);

            RunLicensed();
            IESRecordset rs = sys.ExecQuery("select State, Msg from ES_TaskSche where SchNo = " + schNo);
            Assert.Equal(1, rs.get_fieldsInt("State"));
            Assert.Equal(q.Name + ": succeeded.", rs.get_fieldsText("Msg"));
            rs = sys.ExecQuery("select UserId, ImBody from ES_ImQ where TaskId = " + q.TaskId);
            Assert.Equal(1, rs.rowCount);
            Assert.Equal(u.Id, rs.get_fieldsInt("UserId"));
            Assert.StartsWith(q.Name + ": 1", rs.get_fieldsText("ImBody"));
            Assert.Contains("Bolts", rs.get_fieldsText("ImBody"));
        }

        /// <summary>A due template reminder (triggered by its condition) queues a message for each user granted the template.</summary>
        [Fact]
        public void BehindTheLicenceATemplateReminderQueuesAMessageForEachGrantedUser()
        {
            ESUser u = m_db.NewUser("Pw-12345");
            ESRtTable table = null;
            cTmp t = m_db.NewTemplate(m_db.As(u), ref table);
            EsDatabase.Exec(m_db.Dba(), string.Format("insert into {1} (ExcelServerRcId, ExcelServerRtId, Item) values ('rr{0}', '{0}', 'Nuts')", t.RtId, table.Name));
            CESTypeConnState st = m_db.App;
            st.loginInfo.userId = 1;
            cTmpRepo tr = new cTmpRepo();
            tr.Connect(st, "", "");
            t.Acl.Add(new cBOAci { AuthBy = 1, UserId = u.Id, R = true });
            cBO bo = t;
            Assert.True(tr.UpdAcl(ref bo), tr.ErrDescription);
            // As the template designer saves a reminder (SaveTmpRmd): its task first, then the reminder.
            cTmpRmd rmd = new cTmpRmd();
            rmd.RmdName = m_db.Unique("rmd");
            rmd.RtId = t.RtId;
            rmd.TriggerType = 1;
            rmd.Title = "<{vTmpName}>";
            rmd.Body = "<{vTmpName}>: <{vQryRowCnt}> <{vQryDataDetail}>";
            rmd.Task.TaskType = CESEnum_AutoTaskType.TmpRmd;
            rmd.Task.Name = rmd.RmdName;
            rmd.Task.Enable = true;
            EsDatabase.Daily(rmd.Task.Schedule);
            ESAutoTaskRepo tasks = new ESAutoTaskRepo();
            tasks.Connect(st);
            Assert.True(tasks.Save(ref rmd.Task, true), tasks.ErrDescription);
            rmd.TaskId = rmd.Task.Id;
            cTmpRmdRepo repo = new cTmpRmdRepo();
            repo.Connect(st);
            Assert.True(repo.Save(ref rmd), repo.ErrDescription);
            IDBAccessor sys = m_db.Dba("ESSystem");
            int schNo = Only(rmd.TaskId);

            RunLicensed();
            IESRecordset rs = sys.ExecQuery("select State, Msg from ES_TaskSche where SchNo = " + schNo);
            Assert.Equal(1, rs.get_fieldsInt("State"));
            Assert.Equal(rmd.RmdName + ": succeeded.", rs.get_fieldsText("Msg"));
            rs = sys.ExecQuery("select UserId, ImBody from ES_ImQ where TaskId = " + rmd.TaskId);
            Assert.Equal(1, rs.rowCount);
            Assert.Equal(u.Id, rs.get_fieldsInt("UserId"));
            Assert.StartsWith(t.Name + ": 1", rs.get_fieldsText("ImBody"));
            Assert.Contains("Nuts", rs.get_fieldsText("ImBody"));
        }

        /// <summary>A re-save task gets past the rights check (ES_v_TmpAclUser_rf) of its user (1) to cESM's case opening, which keeps
        /// its working tables under names the code hides; that error is what the task records.</summary>
        [Fact]
        public void BehindTheLicenceTheResaveRecordsTheCaseOpeningError()
        {
            ESUser u = m_db.NewUser("Pw-12345");
            ESRtTable table = null;
            cTmp t = m_db.NewTemplate(m_db.As(u), ref table);
            string rcId = "rs" + t.RtId;
            EsDatabase.Exec(m_db.Dba(), "update ES_TmpAdd set TmpFile = decode('d0cf11e0a1b11ae1', 'hex') where RtId = '" + t.RtId + "'");
            EsDatabase.Exec(m_db.Dba(), string.Format("insert into ES_RepCase (RcId, RtId, State, FillDate) values ('{0}', '{1}', 1, localtimestamp)", rcId, t.RtId));
            EsDatabase.Exec(m_db.Dba(), string.Format("insert into {2} (ExcelServerRcId, ExcelServerRtId, Item) values ('{0}', '{1}', 'Bolts')", rcId, t.RtId, table.Name));
            CESTypeConnState st = m_db.App;
            st.loginInfo.userId = 1;
            cTmpRepo tr = new cTmpRepo();
            tr.Connect(st, "", "");
            t.Acl.Add(new cBOAci { AuthBy = 1, UserId = 1, R = true, U = true });
            cBO bo = t;
            Assert.True(tr.UpdAcl(ref bo), tr.ErrDescription);
            ESResaveTaskRepo repo = new ESResaveTaskRepo();
            repo.Connect(st, "", "");
            ESResaveTask task = new ESResaveTask();
            task.Name = m_db.Unique("resave");
            task.Enable = true;
            EsDatabase.Daily(task.Schedule);
            task.Steps.Add(new CESType_ResaveStep { RtId = t.RtId, StepNo = 1 });
            Assert.True(repo.Save(ref task), repo.ErrDescription);
            IDBAccessor sys = m_db.Dba("ESSystem");
            int schNo = Only(task.Id);

            TaskRunner runner = Licensed();
            Assert.Equal(1, runner.LoadTask(true));
            int affected = 0;
            string caseIds = "";
            Assert.False(runner.ExecuteTask(ref affected, ref caseIds));
            IESRecordset rs = sys.ExecQuery("select State, Msg from ES_TaskSche where SchNo = " + schNo);
            Assert.Equal(2, rs.get_fieldsInt("State"));
            Assert.Contains(task.Name + ": error:(-1)Error in ESWebBook.ReSave:ReSave-" + EsDatabase.AppDb + "-" + rcId + "-,"
                + "Error in cESM.CaseOpen: Field 'rtid' not defined in table ''", rs.get_fieldsText("Msg"));
        }

        /// <summary>SyncSystemId: a clock set back more than two hours since the last call is recorded as an offset in ESSystem's ES_SysId 3
        /// (MaxId 1 for behind, MaxDate 1900-01-01 plus the hours); one set back by two hours or less changes nothing.</summary>
        [Fact]
        public void AClockSetBackMoreThanTwoHoursIsRecordedAsTheSystemIdOffset()
        {
            IDBAccessor sys = m_db.Dba("ESSystem");
            EsDatabase.Exec(sys, "insert into ES_SysId (IdName, MaxId) select 3, 0 where not exists (select 1 from ES_SysId where IdName = 3)");
            EsDatabase.Exec(sys, "update ES_SysId set MaxId = 0, MaxDate = '1900-01-01' where IdName = 3");
            SchedulerService s = new SchedulerService();
            FieldInfo lastCall = typeof(SchedulerService).GetField("dh", BindingFlags.NonPublic | BindingFlags.Instance);
            lastCall.SetValue(s, DateTime.Now.AddHours(1));
            s.SyncSystemId();
            IESRecordset rs = sys.ExecQuery("select MaxId, MaxDate from ES_SysId where IdName = 3");
            Assert.Equal(0, rs.get_fieldsInt("MaxId"));
            Assert.Equal(new DateTime(1900, 1, 1), rs.get_fieldsDate("MaxDate", DateTime.MinValue));

            lastCall.SetValue(s, DateTime.Now.AddHours(5));
            s.SyncSystemId();
            rs = sys.ExecQuery("select MaxId, MaxDate from ES_SysId where IdName = 3");
            Assert.Equal(1, rs.get_fieldsInt("MaxId"));
            Assert.Equal(new DateTime(1900, 1, 1, 5, 0, 0), rs.get_fieldsDate("MaxDate", DateTime.MinValue));
        }

        /// <summary>The periodic tasks keep the session time-out they first read; GetTimeOut reads it afresh.</summary>
        [Fact]
        public void AChangedSessionTimeOutCountsOnceGetTimeOutReadsIt()
        {
            ESSysSettingRepo repo = new ESSysSettingRepo();
            repo.Connect(m_db.Sys);
            Dictionary<int, int> op = new Dictionary<int, int>();
            for (int i = 1; i <= 6; i++) op.Add(i, 1);
            Assert.True(repo.SaveSysOpInteval(op), repo.ErrDescription);
            IDBAccessor sys = m_db.Dba("ESSystem");
            EsDatabase.Exec(sys, "update ES_SysInfo set TimeOut = 0, TimeOutExceptionUsers = null where Id = 1");
            ESUser u = m_db.NewUser("Pw-12345");
            int idle = 7200000 + u.Id;
            EsDatabase.Exec(sys, string.Format("insert into ES_SesLog (SesId, AppId, UserId, UserLogin, UserName, BeginTime, LastActTime) values "
                + "({0}, {1}, {2}, '{3}', '{3}', localtimestamp - interval '2 hours', localtimestamp - interval '1 hour')", idle, EsDatabase.AppId, u.Id, u.Login));

            SchedulerService s = new SchedulerService();
            Assert.Equal(0, s.RunPeriodicTasks());
            EsDatabase.Exec(sys, "update ES_SysInfo set TimeOut = 30 where Id = 1");
            Assert.Equal(0, s.RunPeriodicTasks());
            Assert.Equal(1, sys.ExecQuery("select 1 from ES_SesLog where SesId = " + idle).rowCount);
            s.GetTimeOut();
            Assert.Equal(1, s.RunPeriodicTasks());
            Assert.Equal(idle.ToString(), s.DelSessions);
            Assert.Equal(0, sys.ExecQuery("select 1 from ES_SesLog where SesId = " + idle).rowCount);
        }
    }
}
