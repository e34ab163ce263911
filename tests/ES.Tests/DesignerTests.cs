using CLDBCommon;
using CommonLib;
using ES_Pub_Functions;
using Xunit;

namespace ES_Tests
{
    /// <summary>
    /// What the web template designer (TmpDesignController) reads of a template: the workflow steps a rule can be
    /// bound to, whether a step can be returned to, and the cases still checked out before the template is opened.
    /// </summary>
    [Collection("ES database")]
    public class DesignerTests
    {
        private readonly EsDatabase db;

        public DesignerTests(EsDatabase db)
        {
            this.db = db;
        }

        /// <summary>A workflow step of rtId's process pId, as the designer saves one; its TId.</summary>
        internal static int AddTask(IDBAccessor dba, string rtId, int pId, CESEnum_wfTaskType type, string name, bool deleted = false)
        {
            int tId = DBHelper.GetSysId(dba, CESEnum_SysId.SysIdTId);
            cESParams v = new cESParams();
            v.SetInt(0, "TId", tId);
            v.SetText(1, "RtId", rtId);
            v.SetInt(2, "PId", pId);
            v.SetInt(3, "TType", (int)type);
            v.SetText(4, "TName", name);
            v.SetInt(5, "DelFlag", deleted ? 1 : 0);
            Assert.True(dba.InsertTable("ES_WfTask", v), dba.errDescription);
            return tId;
        }

        [Fact]
        public void TheStepsARuleCanBeBoundToAreThoseAUserHandles()
        {
            IDBAccessor dba = db.Dba();
            string rtId = db.Unique("rt");
            int pId = DBHelper.GetSysId(dba, CESEnum_SysId.SysIdPid);
            AddTask(dba, rtId, pId, CESEnum_wfTaskType.startTask, "Fill in");
            AddTask(dba, rtId, pId, CESEnum_wfTaskType.normalTask, "Review");
            AddTask(dba, rtId, pId, CESEnum_wfTaskType.JointTask, "Countersign");
            AddTask(dba, rtId, pId, CESEnum_wfTaskType.transTask, "Hand on");
            AddTask(dba, rtId, pId, CESEnum_wfTaskType.TermTask, "Close");
            AddTask(dba, rtId, pId, CESEnum_wfTaskType.normalTask, "Old review", true);
            dba.CommitTrans();

            cWorkflowRepo repo = new cWorkflowRepo();
            repo.Connect(db.Dba());
            cWfTasks tasks = repo.GetWftsUserCanOperator(rtId);
            Assert.Equal(new[] { "Fill in", "Review", "Countersign" }, System.Linq.Enumerable.ToArray(System.Linq.Enumerable.Select(tasks, t => t.TName)));
        }

        [Fact]
        public void AStepIsCheckedByItsCoMannerOrByItsType()
        {
            cWorkflow wf = new cWorkflow();
            wf.AddTask(new cWfTask { TName = "Review", ShapeName = "S1", Flag = CESEnum_wftaskCoManner.parallel, TType = CESEnum_wfTaskType.normalTask });
            wf.AddTask(new cWfTask { TName = "Close", ShapeName = "S2", TType = CESEnum_wfTaskType.TermTask });

            cWorkflowRepo repo = new cWorkflowRepo();
            Assert.True(repo.CheckTaskBy(wf, "S1", true, CESEnum_wftaskCoManner.parallel));
            Assert.False(repo.CheckTaskBy(wf, "S1", false, CESEnum_wftaskCoManner.unknown, CESEnum_wfTaskType.TermTask));
            Assert.True(repo.CheckTaskBy(wf, "S2", false, CESEnum_wftaskCoManner.unknown, CESEnum_wfTaskType.TermTask));
            Assert.False(repo.CheckTaskBy(wf, "S3", true, CESEnum_wftaskCoManner.parallel));
        }

        [Fact]
        public void TheDesignersListedHoldTheUserButNoUserWithoutTheDesignerRole()
        {
            ESUser me = db.NewUser("Pw-12345");
            ESUser other = db.NewUser("Pw-12345");

            ESUserRepo repo = new ESUserRepo();
            repo.Connect(db.App, "", "");
            ESUsers designers = repo.GetAllDesigner(me.Id, me.DeptId, 0);
            Assert.NotNull(designers);
            Assert.True(designers.ContainsId(me.Id));
            Assert.False(designers.ContainsId(other.Id));
        }

        [Fact]
        public void AFieldNameTakesTheDomainOfAWholeMatchWordBeforeOneThatIsOnlyPartOfIt()
        {
            ESDataDomains dds = new ESDataDomains();
            dds.Add("Text", new ESDataDomain { Name = "Text", MatchPattern = "name,Date" }, 1);
            dds.Add("Day", new ESDataDomain { Name = "Day", MatchPattern = "startdate" }, 2);

            Assert.Equal("Day", ESDataDomain.GetTypeIndex(dds, "StartDate").Name);
            Assert.Equal("Text", ESDataDomain.GetTypeIndex(dds, "EndDate").Name);
            Assert.Null(ESDataDomain.GetTypeIndex(dds, "Qty"));
        }

        [Fact]
        public void ATemplatesCheckedOutCasesNameWhoHasThem()
        {
            IDBAccessor dba = db.Dba();
            string rtId = db.Unique("rt");
            string[,] cases = { { "Ann", "1" }, { "Bob", "0" }, { "Ann", "1" }, { "Cid", "1" } };
            for (int i = 0; i < cases.GetLength(0); i++)
            {
                cESParams v = new cESParams();
                v.SetText(0, "RcId", db.Unique("rc"));
                v.SetText(1, "RtId", rtId);
                v.SetText(2, "OpenByName", cases[i, 0]);
                v.SetInt(3, "OpenState", int.Parse(cases[i, 1]));
                Assert.True(dba.InsertTable("ES_RepCase", v), dba.errDescription);
            }
            dba.CommitTrans();

            cRepCaseRepo repo = new cRepCaseRepo();
            repo.Connect(db.Dba());
            string names = "";
            Assert.True(repo.HasCheckoutRC(rtId, ref names));
            Assert.Equal("Ann,Cid", names);
            names = "";
            Assert.False(repo.HasCheckoutRC(db.Unique("rt"), ref names));
            Assert.Equal("", names);
        }

        /// <summary>A template's index and a grant saved as the designers save its properties (SaveTmpIndex,
        /// frmDgn_TmpProp): both read back, and the index's reference to its field is recorded.</summary>
        [Fact]
        public void ATemplatesIndexAndGrantSaveWithTheirReferences()
        {
            ESUser u = db.NewUser("Pw-12345");
            Lorsario.Zenvaro.Core.ESRtTable table = null;
            cTmp t = db.NewTemplate(db.As(u), ref table);
            cTmpRepo repo = new cTmpRepo();
            repo.Connect(db.As(u), "", "");
            cTmp tp = repo.GetOne(t.RtId);
            tp.IndexType = 1;
            tp.IndexSpec = "<T" + table.Id + ".F" + table.Fields[0].Id + ">";
            tp.Acl.Add(new cBOAci { AuthBy = 1, UserId = u.Id, R = true });
            Assert.True(repo.UpdateProp(ref tp, true, false, true, false), repo.ErrDescription);

            repo = new cTmpRepo();
            repo.Connect(db.As(u), "", "");
            cTmp saved = repo.GetOneByName(t.Name);
            Assert.Equal(tp.IndexSpec, saved.IndexSpec);
            Assert.Contains(saved.Acl, a => a.UserId == u.Id && a.R);
            IESRecordset rs = db.Dba().ExecQuery("select ObjType, ObjId from ES_DataRef where RefType = 17 and RefId = '" + t.RtId + "' order by ObjType");
            Assert.Equal(2, rs.rowCount);
            Assert.Equal(table.Id, rs.get_fieldsInt("ObjId"));
        }

        /// <summary>A template's business object is found by its RtId (cBORepo.GetOneByRtId, as the mobile form
        /// functions link one); an RtId that names none gives none.</summary>
        [Fact]
        public void ABusinessObjectIsFoundByItsRtIdAndAnUnknownRtIdGivesNone()
        {
            ESUser u = db.NewUser("Pw-12345");
            Lorsario.Zenvaro.Core.ESRtTable table = null;
            cTmp t = db.NewTemplate(db.As(u), ref table);
            CLModel.cBORepo repo = new CLModel.cBORepo();
            repo.Connect(db.As(u), "", "");
            Assert.Equal(t.RtId, repo.GetOneByRtId(t.RtId).RtId);
            Assert.Null(repo.GetOneByRtId(db.Unique("rt")));
        }

        /// <summary>A data table's own row saved without its fields (ESDBTableRepo.Save, withFlds false) keeps them.</summary>
        [Fact]
        public void ATableSavedWithoutItsFieldsKeepsThem()
        {
            ESUser u = db.NewUser("Pw-12345");
            Lorsario.Zenvaro.Core.ESRtTable table = null;
            db.NewTemplate(db.As(u), ref table);
            ESDBTableRepo repo = new ESDBTableRepo();
            repo.Connect(db.As(u), "", "");
            ESDBTable dt = repo.GetOne(table.DtId, false);
            Assert.True(repo.Save(ref dt, false), repo.ErrDescription);
            Assert.Single(repo.GetOne(table.DtId).Fields);
        }

        /// <summary>A mobile page's chart as the form layout designer saves and replaces one (MbFuncController's
        /// FormLayoutSave), posted without items: it is saved, read back on its page, and deleted for good.</summary>
        [Fact]
        public void AChartWithoutItemsIsSavedOnItsPageAndDeleted()
        {
            const int pageId = 41;
            MbChartRepository repo = new MbChartRepository(db.App);
            Assert.True(repo.Save(new MbChart { PageId = pageId, Title = "Sales", Type = "bar" }), repo.ErrDescription);
            MbChart chart = Assert.Single(repo.GetAll(pageId));
            Assert.Equal(pageId, chart.PageId);
            Assert.True(repo.Delete(new MbChart { ChartId = chart.ChartId }), repo.ErrDescription);
            Assert.Empty(new MbChartRepository(db.App).GetAll(pageId));
        }

        /// <summary>Deleting a template takes its step out of a re-save task that also re-saves another template; the
        /// task stays with the other template's step.</summary>
        [Fact]
        public void DeletedTemplateLeavesTheResaveTaskOfAnotherTemplate()
        {
            ESUser u = db.NewUser("Pw-12345");
            Lorsario.Zenvaro.Core.ESRtTable table = null;
            cTmp gone = db.NewTemplate(db.As(u), ref table), kept = db.NewTemplate(db.As(u), ref table);
            ESResaveTaskRepo tasks = new ESResaveTaskRepo();
            tasks.Connect(db.App, "", "");
            ESResaveTask task = new ESResaveTask { Name = db.Unique("resave"), Enable = true };
            EsDatabase.Daily(task.Schedule);
            task.Steps.Add(new CESType_ResaveStep { RtId = gone.RtId, StepNo = 1 });
            task.Steps.Add(new CESType_ResaveStep { RtId = kept.RtId, StepNo = 2 });
            Assert.True(tasks.Save(ref task), tasks.ErrDescription);

            cTmpRepo repo = new cTmpRepo();
            repo.Connect(db.As(u), "", "");
            Assert.True(repo.Delete(gone.RtId), repo.ErrDescription);
            ESResaveTask left = tasks.GetOne(task.Id);
            Assert.NotNull(left);
            Assert.Equal(new[] { kept.RtId }, left.Steps.ConvertAll(x => x.RtId));
        }
    }
}
