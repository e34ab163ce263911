using CLDBCommon;
using CommonLib;
using ES_Pub_Functions;
using Lorsario.Zenvaro.Core;
using Xunit;

namespace ES_Tests
{
    /// <summary>
    /// Templates and their data tables (cTmpRepo, ESRtTableRepo), and cases of a template through cESM: new, save,
    /// reopen.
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

        private static ESRtField Field(string name, CESEnum_BaseType type, int l, int d)
        {
            ESRtField f = new ESRtField();
            f.Name = name;
            f.BaseType = type;
            f.L = l;
            f.D = d;
            return f;
        }

        /// <summary>The column types of the data table follow the fields' base types (DBHelper.InnerType).</summary>
        [Fact]
        public void NumberAndDateFieldsGetTheirColumnTypes()
        {
            ESUser u = db.NewUser("Pw-12345");
            ESRtTable table = null;
            db.NewTemplate(db.As(u), ref table, Field("Qty", CESEnum_BaseType.esBaseTypeNum, 10, 0),
                Field("Price", CESEnum_BaseType.esBaseTypeNum, 12, 2), Field("Due", CESEnum_BaseType.esBaseTypeDate, 0, 0));
            cESParams where = new cESParams();
            where.SetText(0, "table_schema", EsDatabase.AppDb.ToLower());
            where.SetText(1, "table_name", table.Name.ToLower());
            IESRecordset cols = db.Dba().SelectTable("information_schema.columns", "column_name, data_type, numeric_scale", where);
            string types = "";
            for (; !cols.eof; cols.MoveNext())
                types += cols.get_fieldsText("column_name", "") + ":" + cols.get_fieldsText("data_type", "") + ":" + cols.get_fieldsText("numeric_scale", "") + " ";
            Assert.Contains("item:character varying: ", types);
            Assert.Contains("qty:integer:0 ", types);
            Assert.Contains("price:numeric:2 ", types);
            Assert.Contains("due:timestamp without time zone: ", types);
        }

        // Blocked: cESM.CaseNew and CaseOpen keep the template's lock and hidden fields in local tables
        // (InitLockAndHiddenInf, SaveLockAndHiddenInf: localDB.GetLocalTable) whose names the code hides (empty strings).
        [Fact(Skip = "cESM's local table names are hidden (localDB.GetLocalTable(\"\", ...)): see the README")]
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
    }
}
