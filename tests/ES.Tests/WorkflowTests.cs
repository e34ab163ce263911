using CLDBCommon;
using CommonLib;
using ES_Pub_Functions;
using Xunit;

namespace ES_Tests
{
    /// <summary>
    /// The workflow of a template as cWorkflowRepo reads it when a case starts its process: only an enabled
    /// workflow starts one, and the process starts at the task marked as start task.
    /// </summary>
    [Collection("ES database")]
    public class WorkflowTests
    {
        private readonly EsDatabase db;

        public WorkflowTests(EsDatabase db)
        {
            this.db = db;
        }

        private int AddWorkflow(IDBAccessor dba, string rtId, bool enable)
        {
            int pId = DBHelper.GetSysId(dba, CESEnum_SysId.SysIdPid);
            cESParams v = new cESParams();
            v.SetInt(0, "PId", pId);
            v.SetText(1, "RtId", rtId);
            v.SetText(2, "PName", "Orders");
            v.SetInt(3, "Enable", enable ? 1 : 0);
            Assert.True(dba.InsertTable("ES_WorkFlow", v), dba.errDescription);
            return pId;
        }

        private int AddTask(IDBAccessor dba, string rtId, int pId, CESEnum_wfTaskType type, string name)
        {
            int tId = DBHelper.GetSysId(dba, CESEnum_SysId.SysIdTId);
            cESParams v = new cESParams();
            v.SetInt(0, "TId", tId);
            v.SetText(1, "RtId", rtId);
            v.SetInt(2, "PId", pId);
            v.SetInt(3, "TType", (int)type);
            v.SetText(4, "TName", name);
            Assert.True(dba.InsertTable("ES_WfTask", v), dba.errDescription);
            return tId;
        }

        [Fact]
        public void OnlyAnEnabledWorkflowCountsWhenEnableIsChecked()
        {
            IDBAccessor dba = db.Dba();
            string rtId = db.Unique("rt");
            AddWorkflow(dba, rtId, false);
            dba.CommitTrans();

            cWorkflowRepo repo = new cWorkflowRepo();
            repo.Connect(db.Dba());
            Assert.False(repo.HasWorkflow(rtId, true));
            Assert.True(repo.HasWorkflow(rtId, false));
            Assert.False(repo.HasWorkflow(db.Unique("rt"), false));
        }

        [Fact]
        public void TheProcessStartsAtTheStartTask()
        {
            IDBAccessor dba = db.Dba();
            string rtId = db.Unique("rt");
            int pId = AddWorkflow(dba, rtId, true);
            int review = AddTask(dba, rtId, pId, CESEnum_wfTaskType.normalTask, "Review");
            int fill = AddTask(dba, rtId, pId, CESEnum_wfTaskType.startTask, "Fill in");
            dba.CommitTrans();

            cWorkflowRepo repo = new cWorkflowRepo();
            repo.Connect(db.Dba());
            cWfTask start = repo.GetWfTask(rtId, 0);
            Assert.NotNull(start);
            Assert.Equal(fill, start.TId);
            Assert.Equal(pId, start.PId);
            Assert.Equal("Review", repo.GetWfTask(rtId, review).TName);

            string other = db.Unique("rt");
            AddTask(dba, other, AddWorkflow(dba, other, true), CESEnum_wfTaskType.normalTask, "Review");
            dba.CommitTrans();
            Assert.Null(repo.GetWfTask(other, 0));
            Assert.False(string.IsNullOrEmpty(repo.ErrDescription));
        }
    }
}
