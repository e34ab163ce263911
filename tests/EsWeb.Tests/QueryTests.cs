using System;
using System.Net.Http;
using System.Text;
using ESCore3;
using CLDBCommon;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Xunit;

namespace EsWeb.Tests
{
    /// <summary>A custom query's data through the web API (GetQryData), and the templates a user may open through the MCP (GetTmpList).</summary>
    [Collection("site")]
    public class QueryTests
    {
        readonly Site m_site;

        public QueryTests(Site site)
        {
            m_site = site;
        }

        /// <summary>A query over a data table and all its fields, saved as the designer saves one and allowed to the web API key.</summary>
        cESQry NewQuery(string name, string dtName)
        {
            CESTypeConnState st = m_site.AdminSt();
            ESDBTableRepo tables = new ESDBTableRepo();
            tables.Connect(st);
            ESDBTable dt = tables.GetAll(new CESType_FilterTable { dtNames = dtName }, true).Item(dtName);
            cESQry q = new cESQry();
            q.Name = name;
            q.No = name;
            q.Ds.DtId = dt.Id;
            q.Ds.DtName = dt.Name;
            foreach (ESDBField f in dt.Fields)
                q.AddFld(new cESQryFld { FldId = f.Id, FldName = f.Name, BaseType = f.BaseType, RealName = f.RealName, DtId = dt.Id });
            ESQryRepo repo = new ESQryRepo();
            repo.Connect(st, "", "");
            Assert.True(repo.Save(ref q), repo.ErrDescription);
            Site.Exec(m_site.Dba(), "update ES_WebApiSetting set AllowObjIds = AllowObjIds || '," + q.ObjId + "'");
            return q;
        }

        /// <summary>The query gives its table's rows; a condition on one of its fields narrows them, one on a field it hasn't is refused.</summary>
        [Fact]
        public void GetQryDataGivesTheRowsTheConditionSelects()
        {
            string name = m_site.Unique("qry");
            m_site.NewTemplate(name);
            Site.Exec(m_site.Dba(), "insert into " + name + "_t (Item) values ('Bolts'), ('Nuts')");
            cESQry q = NewQuery(name, name + "_t");

            JObject all = m_site.Call("GetQryData", new { qryName = name, pageNo = 1 });
            Assert.True((int?)all["errcode"] == 0, all.ToString());
            Assert.Equal(2, (int)all["total"]);
            Assert.Contains("Bolts", all["records"].ToString());

            JObject some = m_site.Call("GetQryData", new { qryName = name, pageNo = 1, cond = new[] { new { field = name + "_t.Item", op = "=", value = "Nuts" } } });
            Assert.True((int?)some["errcode"] == 0, some.ToString());
            Assert.Equal(1, (int)some["total"]);
            Assert.Contains("Nuts", some["records"].ToString());
            Assert.DoesNotContain("Bolts", some["records"].ToString());

            JObject wrong = m_site.Call("GetQryData", new { qryName = name, pageNo = 1, cond = new[] { new { field = name + "_t.Nothing", op = "=", value = "x" } } });
            Assert.NotEqual(0, (int)wrong["errcode"]);
        }

        /// <summary>The MCP template list of a token's user holds the template he is granted reading and not one he isn't.</summary>
        [Fact]
        public void McpGetTmpListListsTheTemplatesTheUserMayOpen()
        {
            ESUser u = m_site.NewUser("Pw-12345");
            cTmp granted = m_site.NewTemplate(m_site.Unique("open"));
            cTmp other = m_site.NewTemplate(m_site.Unique("shut"));
            cTmpRepo tr = new cTmpRepo();
            tr.Connect(m_site.AdminSt(), "", "");
            granted.Acl.Add(new cBOAci { AuthBy = 1, UserId = u.Id, R = true });
            cBO bo = granted;
            Assert.True(tr.UpdAcl(ref bo), tr.ErrDescription);

            JObject r = Mcp(u, "GetTmpList", new { mode = "queryable" });
            Assert.True((int?)r["errcode"] == 0, r.ToString());
            Assert.Contains(granted.Name, r["data"].ToString());
            Assert.DoesNotContain(other.Name, r["data"].ToString());
        }

        /// <summary>MCP GetQryData gives a query's rows to a user granted reading it, and refuses one who isn't; the saved
        /// statement carries the main table's record id (_rcId).</summary>
        [Fact]
        public void McpGetQryDataGivesTheRowsOnlyToAGrantedUser()
        {
            string name = m_site.Unique("mq");
            m_site.NewTemplate(name);
            Site.Exec(m_site.Dba(), "insert into " + name + "_t (Item) values ('Bolts')");
            cESQry q = NewQuery(name, name + "_t");
            Assert.Contains("_rcId", q.Spec);
            ESUser granted = m_site.NewUser("Pw-12345");
            ESUser other = m_site.NewUser("Pw-12345");
            ESQryRepo repo = new ESQryRepo();
            repo.Connect(m_site.AdminSt(), "", "");
            q.Acl.Add(new cBOAci { AuthBy = 1, UserId = granted.Id, R = true });
            Assert.True(repo.UpdateAcl(ref q), repo.ErrDescription);

            JObject r = Mcp(granted, "GetQryData", new { qryName = name, pageNo = 1 });
            Assert.True((int?)r["errcode"] == 0, r.ToString());
            Assert.Contains("Bolts", r.ToString());
            Assert.Equal(202, (int)Mcp(other, "GetQryData", new { qryName = name, pageNo = 1 })["errcode"]);
        }

        /// <summary>An MCP call with a token made for the user.</summary>
        JObject Mcp(ESUser u, string action, object body)
        {
            string token = JwtHelper.CreateToken(new Models.McpJwtUser { sub = u.Login, es_uid = u.Id, es_db = Site.AppDb, es_name = u.Name });
            using (var c = m_site.Client())
            {
                var req = new HttpRequestMessage(HttpMethod.Post, "api/mcp/" + action);
                req.Headers.Add("Authorization", "Bearer " + token);
                req.Content = new StringContent(JsonConvert.SerializeObject(body), Encoding.UTF8, "application/json");
                return JObject.Parse(c.SendAsync(req).Result.Content.ReadAsStringAsync().Result);
            }
        }
    }
}
