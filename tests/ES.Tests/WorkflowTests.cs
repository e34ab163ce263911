using CLDBCommon;
using CommonLib;
using ES_Pub_Functions;
using Lorsario.Zenvaro.Core;
using Xunit;

namespace ES_Tests
{
    /// <summary>
    /// The workflow of a template as cWorkflowRepo reads it when a case starts its process: only an enabled
    /// workflow starts one, and the process starts at the task marked as start task; the process started
    /// (cProcInstRepo.Start, as cESM.StartCase runs it) puts its first work item on the starter's list.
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

        [Fact]
        public void StartedProcessPutsItsFirstWorkItemOnTheStartersOpenList()
        {
            ESUser u = db.NewUser("Pw-12345");
            ESUser other = db.NewUser("Pw-12345");
            ESRtTable table = null;
            cTmp t = db.NewTemplate(db.As(u), ref table);
            IDBAccessor dba = db.Dba();
            AddTask(dba, t.RtId, AddWorkflow(dba, t.RtId, true), CESEnum_wfTaskType.startTask, "Fill in");
            dba.CommitTrans();

            // The template copied into the session's local database, where the process reads its workflow.
            string key = db.Unique("local");
            LocalDB local = new LocalDB();
            local.AttachLocalDB(db.As(u), key);
            bool loaded = false;
            Assert.True(local.PrepareTemplates(t.RtId, ref loaded), local.ErrDescription);

            cProcInstRepo procs = new cProcInstRepo();
            procs.Connect(db.As(u), "", key);
            CESType_RcOperator starter = new CESType_RcOperator();
            starter.RcId = DBHelper.GetSysId_s(db.Dba(), CESEnum_SysId.SysIdRcId, 1);
            starter.opUser = new CESType_Operator { UserId = u.Id, UserLogin = u.Login, UserName = u.Name };
            cRcOperators starters = new cRcOperators();
            starters.Add(starter);
            string wiId = "", piId = "", wftName = "";
            int wftId = 0;
            Assert.True(procs.Start(t.RtId, starter.RcId, ref wiId, ref piId, ref wftId, ref wftName, starters), procs.ErrDescription);
            Assert.Equal("Fill in", wftName);

            // The first work item is open, checked out by its starter (State 1).
            cWorkItemRepo items = new cWorkItemRepo();
            items.Connect(db.As(u), "", "");
            int rowCount = 0;
            string sortName = "";
            IESRecordset open = items.GetList(u.Id, CESEnum_wiState.wiState_Open, ref rowCount, ref sortName);
            Assert.NotNull(open);
            Assert.Equal(1, open.rowCount);
            Assert.Equal(wiId, open.get_fieldsText("_wiId", ""));
            Assert.Equal(starter.RcId, open.get_fieldsText("_rcId", ""));
            Assert.Equal(0, items.GetList(other.Id, CESEnum_wiState.wiState_Open, ref rowCount, ref sortName).rowCount);
        }

        [Fact]
        public void SavedRouteIsReadBackAndKeptThroughItsWorkflowsXml()
        {
            ESUser u = db.NewUser("Pw-12345");
            ESRtTable table = null;
            cTmp t = db.NewTemplate(db.As(u), ref table);
            cWorkflowRepo repo = new cWorkflowRepo();
            repo.Connect(db.As(u), "", "");
            cWorkflow wf = new cWorkflow { RtId = t.RtId, PName = "Orders" };
            wf.AddTask(new cWfTask { TType = CESEnum_wfTaskType.startTask, TName = "Fill in", ShapeName = "S_1" });
            wf.AddTask(new cWfTask { TType = CESEnum_wfTaskType.normalTask, TName = "Review", ShapeName = "S_2" });
            wf.AddRoute(new cWfLink { ShapeName = "L_1", FromTaskName = "Fill in", ToTaskName = "Review" });
            Assert.True(repo.Save(ref wf), repo.ErrDescription);

            cWorkflow back = repo.GetOne(t.RtId);
            cWfLink route = back.FindRoute("L_1");
            Assert.Equal(back.FindTask("S_1").TId, route.TId);
            Assert.Equal(back.FindTask("S_2").TId, route.TTId);

            // Another template's workflow made from its XML, as save-as and import make one.
            string xml = "";
            Assert.True(back.ToXml(ref xml), back.ErrDescription);
            cTmp copy = db.NewTemplate(db.As(u), ref table);
            Assert.True(repo.FromSXml(xml, copy.RtId, false), repo.ErrDescription);
            cWorkflow copied = repo.GetOne(copy.RtId);
            route = copied.FindRoute("L_1");
            Assert.Equal(copied.FindTask("S_1").TId, route.TId);
            Assert.Equal(copied.FindTask("S_2").TId, route.TTId);
        }

        [Fact]
        public void ATransfersSourceIsWrittenToTheWorkflowsXmlAsTheTableAndFieldItIsReadBackBy()
        {
            // The source as the designer's transfer grid sets it, "table.field".
            cWfTask pass = new cWfTask { TType = CESEnum_wfTaskType.transTask, TName = "Pass on", ShapeName = "S_1" };
            pass.DataTrans.Add(new CESType_wftDataTran { RtfNameFrom = "Orders.Amount", DtName = "Invoices", RtfNameTo = "Total", RtfIdTo = 7 });
            cWorkflow wf = new cWorkflow { PName = "Orders" };
            wf.AddTask(pass);
            string xml = "";
            Assert.True(wf.ToXml(ref xml), wf.ErrDescription);
            Assert.Contains("rtfIdFromName=\"Orders.Amount\"", xml);
        }
    }
}
