using CLDBCommon;
using CommonLib;
using ES_Pub_Functions;
using Lorsario.Zenvaro.Core;
using Xunit;

namespace ES_Tests
{
    /// <summary>
    /// Templates and their data tables (cTmpRepo, ESRtTableRepo), and cases of a template through cESM: new, save,
    /// reopen; with a workflow on the template the new case starts a process whose first work item is on the
    /// starter's to-do list (cProcInstRepo, cWorkItemRepo).
    /// </summary>
    [Collection("ES database")]
    public class CaseTests
    {
        private readonly EsDatabase db;

        public CaseTests(EsDatabase db)
        {
            this.db = db;
        }

        private bool CaseNew(cESM m, string rtId, ref string rcId, ref string wiId, ref string piId, ref string kk)
        {
            string fileName = "", wftName = "", lockFlds = "", hiddenFlds = "", changedFlds = "";
            int wftId = 0;
            bool logoutAfterCommit = false;
            return m.CaseNew(rtId, ref fileName, ref rcId, ref wiId, ref piId, ref wftId, ref wftName, ref kk, ref lockFlds,
                ref hiddenFlds, ref changedFlds, ref logoutAfterCommit);
        }

        private cESM Esm(ESUser u)
        {
            cESM m = new cESM();
            m.Connect(db.As(u), "", db.Unique("local"));
            return m;
        }

        [Fact]
        public void TemplateTableIsCreatedInTheApplicationDatabase()
        {
            ESUser u = db.NewUser("Pw-12345");
            ESRtTable table = null;
            cTmp t = db.NewTemplate(db.As(u), ref table);
            Assert.False(string.IsNullOrEmpty(t.RtId));
            Assert.True(DBHelper.CheckTableExists(db.Dba(), table.Name));

            ESRtTableRepo rr = new ESRtTableRepo();
            rr.Connect(db.App, "", "");
            ESRtTable read = rr.GetOne(table.Id);
            Assert.NotNull(read);
            Assert.True(read.Created);
            Assert.Equal(t.RtId, read.RtId);
            Assert.Equal("Item", read.Fields[0].Name);
        }

        [Fact]
        public void CaseIsCreatedSavedAndReopened()
        {
            ESUser u = db.NewUser("Pw-12345");
            ESRtTable table = null;
            cTmp t = db.NewTemplate(db.As(u), ref table);
            cESM m = Esm(u);
            string rcId = "", wiId = "", piId = "", kk = "";
            Assert.True(CaseNew(m, t.RtId, ref rcId, ref wiId, ref piId, ref kk), m.ErrDescription);
            Assert.False(string.IsNullOrEmpty(rcId));
            Assert.Equal("", wiId);

            string fldsHasAutoId = "", prompt = "", openIds = "", wiIds = "", reSaveRcIds = "";
            Assert.True(m.CaseSave(kk, t.RtId, rcId, ref fldsHasAutoId, ref prompt, ref openIds, ref wiIds, ref reSaveRcIds, true), m.ErrDescription);
            cESParams where = new cESParams();
            where.SetText(0, "RcId", rcId);
            Assert.Equal(1, db.Dba().SelectTable("ES_RepCase", "RcId", where).rowCount);

            cOpenResult opened = new cOpenResult();
            cESM m2 = Esm(u);
            Assert.True(m2.CaseOpen(ref opened, rcId, false), m2.ErrDescription);
            Assert.Equal(t.RtId, opened.rtId);
        }

        [Fact]
        public void CaseOfAWorkflowTemplateStartsAProcessOnTheStartersTodoList()
        {
            ESUser u = db.NewUser("Pw-12345");
            ESUser other = db.NewUser("Pw-12345");
            ESRtTable table = null;
            cTmp t = db.NewTemplate(db.As(u), ref table);
            // The workflow as the designer stores it: the process of the template and its start task.
            int pId = DBHelper.GetSysId(db.Dba(), CESEnum_SysId.SysIdPid);
            int tId = DBHelper.GetSysId(db.Dba(), CESEnum_SysId.SysIdTId);
            EsDatabase.Exec(db.Dba(), string.Format("insert into ES_WorkFlow (PId, RtId, PName, Enable) values ({0}, '{1}', 'Orders', 1)", pId, t.RtId));
            EsDatabase.Exec(db.Dba(), string.Format("insert into ES_WfTask (TId, RtId, PId, TType, TName) values ({0}, '{1}', {2}, {3}, 'Fill in')",
                tId, t.RtId, pId, (int)CESEnum_wfTaskType.startTask));

            string rcId = "", wiId = "", piId = "", kk = "";
            Assert.True(CaseNew(Esm(u), t.RtId, ref rcId, ref wiId, ref piId, ref kk));
            Assert.False(string.IsNullOrEmpty(wiId));
            Assert.False(string.IsNullOrEmpty(piId));

            cWorkItemRepo wr = new cWorkItemRepo();
            wr.Connect(db.As(u), "", "");
            int rowCount = 0;
            string sortName = "";
            IESRecordset todo = wr.GetList(u.Id, CESEnum_wiState.wiState_Wait, ref rowCount, ref sortName);
            Assert.NotNull(todo);
            Assert.Equal(1, todo.rowCount);
            Assert.Equal(wiId, todo.get_fieldsText("_wiId", ""));
            Assert.Equal(rcId, todo.get_fieldsText("_rcId", ""));
            Assert.Equal("Fill in", todo.get_fieldsText("TName", ""));

            Assert.Equal(0, wr.GetList(other.Id, CESEnum_wiState.wiState_Wait, ref rowCount, ref sortName).rowCount);
        }
    }
}
