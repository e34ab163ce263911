using System;
using System.Linq;
using CLDBCommon;
using CommonLib;
using ES_Pub_Functions;
using Xunit;

namespace ES_Tests
{
    /// <summary>
    /// What the web's forms read of a template's workflow and a case's prints: the steps of the workflow with the
    /// number of work items dealt in it (the initial-data page warns with them), and the print log of a case.
    /// </summary>
    [Collection("ES database")]
    public class WebFormTests
    {
        private readonly EsDatabase db;

        public WebFormTests(EsDatabase db)
        {
            this.db = db;
        }

        private int AddTask(IDBAccessor dba, string rtId, string name, bool deleted = false)
        {
            int tId = DBHelper.GetSysId(dba, CESEnum_SysId.SysIdTId);
            cESParams v = new cESParams();
            v.SetInt(0, "TId", tId);
            v.SetText(1, "RtId", rtId);
            v.SetInt(2, "TType", (int)CESEnum_wfTaskType.normalTask);
            v.SetText(3, "TName", name);
            v.SetInt(4, "DelFlag", deleted ? 1 : 0);
            Assert.True(dba.InsertTable("ES_WfTask", v), dba.errDescription);
            return tId;
        }

        [Fact]
        public void TheWorkflowsStepsAreListedWithTheWorkItemsDealtInIt()
        {
            IDBAccessor dba = db.Dba();
            string rtId = db.Unique("rt");
            int review = AddTask(dba, rtId, "Review");
            AddTask(dba, rtId, "Approve");
            AddTask(dba, rtId, "Old", true);
            int otherTask = AddTask(dba, db.Unique("rt"), "Elsewhere");
            foreach (int tId in new[] { review, review, otherTask })
            {
                cESParams wi = new cESParams();
                wi.SetText(0, "WiId", db.Unique("wi"));
                wi.SetInt(1, "TId", tId);
                Assert.True(dba.InsertTable("ES_WorkItem", wi), dba.errDescription);
            }
            dba.CommitTrans();

            cWorkflowRepo repo = new cWorkflowRepo();
            repo.Connect(db.Dba());
            int total = -1;
            string tasks = repo.GetWfTasks(rtId, ref total);
            Assert.Equal(new[] { "ACT:Approve", "ACT:Review" }, tasks.Split(',').OrderBy(t => t));
            Assert.Equal(2, total);
        }

        [Fact]
        public void ACasesPrintsAreLoggedAtTheirStepAndDeletedById()
        {
            IDBAccessor dba = db.Dba();
            int review = AddTask(dba, db.Unique("rt"), "Review");
            dba.CommitTrans();
            string rcId = db.Unique("rc");

            cRepCaseRepo repo = new cRepCaseRepo();
            repo.Connect(db.Dba());
            Assert.True(repo.setPrintTime(rcId, review, ""), repo.ErrDescription);
            Assert.True(repo.setPrintTime(rcId, 0, ""), repo.ErrDescription);
            var logs = repo.GetPrintLog(rcId);
            Assert.NotNull(logs);
            Assert.Equal(new[] { "", "Review" }, logs.Select(l => l.PrtName).OrderBy(n => n));
            Assert.Empty(repo.GetPrintLog(db.Unique("rc")));

            Assert.True(repo.DelPrintLog(logs.Single(l => l.PrtName == "Review").PrtId.ToString()), repo.ErrDescription);
            Assert.Equal("", repo.GetPrintLog(rcId).Single().PrtName);
        }
    }
}
