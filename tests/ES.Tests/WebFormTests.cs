using System;
using System.Linq;
using CLDBCommon;
using CommonLib;
using Xunit;

namespace ES_Tests
{
    /// <summary>
    /// What the web's forms read of a template's workflow and a case's prints: the steps of the workflow (the web
    /// API's choice of a completion step, the initial-data page's steps), and the print log of a case.
    /// </summary>
    [Collection("ES database")]
    public class WebFormTests
    {
        private readonly EsDatabase db;

        public WebFormTests(EsDatabase db)
        {
            this.db = db;
        }

        [Fact]
        public void TheWorkflowsStepsAreListedWithoutTheDeletedOnes()
        {
            IDBAccessor dba = db.Dba();
            string rtId = db.Unique("rt");
            int review = DesignerTests.AddTask(dba, rtId, 0, CESEnum_wfTaskType.normalTask, "Review");
            int approve = DesignerTests.AddTask(dba, rtId, 0, CESEnum_wfTaskType.normalTask, "Approve");
            DesignerTests.AddTask(dba, rtId, 0, CESEnum_wfTaskType.normalTask, "Old", true);
            DesignerTests.AddTask(dba, rtId, 0, CESEnum_wfTaskType.TermTask, "Close");
            DesignerTests.AddTask(dba, db.Unique("rt"), 0, CESEnum_wfTaskType.normalTask, "Elsewhere");
            dba.CommitTrans();

            cWorkflowRepo repo = new cWorkflowRepo();
            repo.Connect(db.Dba());
            int dealt = -1;
            string tasks = repo.GetWfTasks(rtId, ref dealt);
            Assert.Equal(new[] { "ACT:" + approve + ":Approve", "ACT:" + review + ":Review", "Approve", "Close", "Review" }.OrderBy(t => t, StringComparer.Ordinal),
                tasks.Split(',').OrderBy(t => t, StringComparer.Ordinal));
            Assert.Equal(0, dealt);
        }

        [Fact]
        public void ACasesPrintsAreLoggedAtTheirStepAndDeletedById()
        {
            IDBAccessor dba = db.Dba();
            int review = DesignerTests.AddTask(dba, db.Unique("rt"), 0, CESEnum_wfTaskType.normalTask, "Review");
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
