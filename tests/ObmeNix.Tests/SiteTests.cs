using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Http;
using System.Text;
using CLDBCommon;
using ES_Tests;
using Lorsario.Zenvaro.Core;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Xunit;

namespace ObmeNix.Tests
{
    [Collection("site")]
    public class SiteTests
    {
        readonly Site site;
        public SiteTests(Site site) { this.site = site; }

        [Fact]
        public void WeChatCallback_UrlCheckAnswersTheDecryptedEchoOnlyWhenSigned_AndTakesAMessage()
        {
            string ts = "1700000000", nonce = "n0nce", echo = Site.Encrypt("echo-4711");
            string url = "WxLink/Index?agentId=" + Site.WxAgentId + "&timestamp=" + ts + "&nonce=" + nonce + "&echostr=" + WebUtility.UrlEncode(echo);
            using (var c = site.Client())
            {
                Assert.Equal("echo-4711", c.GetStringAsync(url + "&msg_signature=" + Site.Sign(ts, nonce, echo)).Result);
                Assert.Equal("", c.GetStringAsync(url + "&msg_signature=" + Site.Sign(ts, nonce, "other")).Result);
                Assert.Equal("", c.GetStringAsync("WxLink/Index?agentId=1&timestamp=" + ts + "&nonce=" + nonce + "&msg_signature=x&echostr=" + WebUtility.UrlEncode(echo)).Result);

                // A message from WeChat Work is taken (200) and answered with no passive reply.
                string msg = Site.Encrypt("<xml><ToUserName>" + Site.CorpId + "</ToUserName><MsgType>text</MsgType><Content>hi</Content></xml>");
                var post = c.PostAsync("WxLink/Index?agentId=" + Site.WxAgentId + "&timestamp=" + ts + "&nonce=" + nonce + "&msg_signature=" + Site.Sign(ts, nonce, msg),
                    new StringContent("<xml><Encrypt><![CDATA[" + msg + "]]></Encrypt></xml>", Encoding.UTF8, "text/xml")).Result;
                Assert.Equal(HttpStatusCode.OK, post.StatusCode);
                Assert.Equal("", post.Content.ReadAsStringAsync().Result);
            }
        }

        [Fact]
        public void DingTalkEntry_OpensTheAppOfItsAgent_AndRefusesAnUnknownAgent()
        {
            using (var c = site.Client())
            {
                string page = c.GetStringAsync("DingLink/Index?agentId=" + Site.DingAgentId).Result;
                Assert.Contains("<div id=\"corpId\">dingcorp</div>", page);
                Assert.Contains("DingLink/Login?agentId=" + Site.DingAgentId, page);
                Assert.Contains("Agent 999 not exist", c.GetStringAsync("DingLink/Index?agentId=999").Result);
            }
        }

        [Fact]
        public void MobileLogin_IsRefusedByTheLicenceCheck()
        {
            var u = site.NewUser("pw-1");
            using (var c = site.Client())
            {
                var form = new FormUrlEncodedContent(new Dictionary<string, string> { { "Server", "127.0.0.1" }, { "Port", "7777" },
                    { "Db", EsDatabase.AppDb }, { "Uid", u.Login }, { "Pwd", "pw-1" } });
                var r = c.PostAsync("M/Login", form).Result;
                string page = r.Content.ReadAsStringAsync().Result;
                Assert.Equal(HttpStatusCode.OK, r.StatusCode);
                Assert.True(page.Contains("licence"), page);
            }
        }

        [Fact]
        public void OpenInterface_SendReminder_SkipsADatabaseWithoutWeChatOrDingTalkApps()
        {
            using (var c = site.Client())
            {
                var body = new StringContent(JsonConvert.SerializeObject(new { Db = "NoAppsDb", UserLogin = "someone", ImBody = "hi" }), Encoding.UTF8, "application/json");
                string answer = c.PostAsync("api/MbOpenInterface/SendReminder", body).Result.Content.ReadAsStringAsync().Result;
                Assert.Contains("NoAppsDb", answer);
                Assert.Contains("跳过", answer);
            }
        }

        [Fact]
        public void OpenInterface_SubmitWi_TakesTheOwnersWaitingWorkItem_AndReportsAnUnknownOne()
        {
            var u = site.NewUser("pw-8");
            Lorsario.Zenvaro.Core.ESRtTable table = null;
            var t = site.NewTemplate(site.As(u), ref table);
            int tId = 71000 + t.ObjId;
            var dba = site.Dba();
            EsDatabase.Exec(dba, "insert into ES_WfTask (TId, RtId, PId, TType, TName, DelFlag) values (" + tId + ", '" + t.RtId + "', 1, 0, 'Approve', 0)");
            EsDatabase.Exec(dba, "insert into ES_WorkItem (WiId, RcId, TId, State, RemindText) values ('s" + tId + "', 'r1', " + tId + ", 0, 'please approve')");
            EsDatabase.Exec(dba, "insert into ES_WiTodo (WiId, UserId, HaveRead) values ('s" + tId + "', " + u.Id + ", 0)");
            using (var c = site.Client())
            {
                Func<string, string> submit = wiId => c.PostAsync("api/MbOpenInterface/SubmitWi", new StringContent(JsonConvert.SerializeObject(
                    new { Db = EsDatabase.AppDb, UserLogin = u.Login, SourceId = wiId }), Encoding.UTF8, "application/json")).Result.Content.ReadAsStringAsync().Result;
                // The item is found and its notice goes to the app's WeChat Work and DingTalk helpers (their servers can't be had).
                Assert.Equal("", submit("s" + tId));
                string unknown = submit("none" + tId);
                Assert.Contains("none" + tId, unknown);
                Assert.Contains("获取待办任务信息时出错", unknown);
            }
        }
    }
}

namespace ObmeNix.Tests
{
    [Collection("site")]
    public class BehindLoginTests
    {
        readonly Site site;
        public BehindLoginTests(Site site) { this.site = site; }

        /// <summary>A template of user u that is a mobile function ("App " + its id), granted to him (read, create) or not.</summary>
        cTmp App(ESUser u, bool granted)
        {
            Lorsario.Zenvaro.Core.ESRtTable table = null;
            cTmp t = site.NewTemplate(site.As(u), ref table);
            var dba = site.Dba();
            EsDatabase.Exec(dba, "delete from ES_Acl where ObjId = " + t.ObjId);
            if (granted)
                EsDatabase.Exec(dba, "insert into ES_Acl (AuthId, ObjId, UserId, RoleId, R, C, U, D, ReadScope) values (" + (90000 + t.ObjId) + ", " + t.ObjId + ", " + u.Id + ", 0, 1, 1, 1, 1, 0)");
            // Its list, as the designer makes a default one (MbFuncInfoRepository).
            EsDatabase.Exec(dba, "insert into ES_MbInventoryList (ListId, ShowType, TitleFldId, IconFldId, LocFldId, FldTitlePos, ColNumEachRow) values ("
                + (60000 + t.ObjId) + ", 0, 0, 0, 0, 1, 1)");
            EsDatabase.Exec(dba, "insert into ES_MbFunc (FuncId, FuncNo, FuncName, LinkType, LinkId, Enable, ListId) values (" + (80000 + t.ObjId) + ", 'f', 'App "
                + t.RtId + "', 0, '" + t.RtId + "', 1, " + (60000 + t.ObjId) + ")");
            return t;
        }

        [Fact]
        public void HomePage_ShowsTheAppsGrantedToTheUser_HisRecentOnesFirst()
        {
            var u = site.NewUser("pw-2");
            cTmp granted = App(u, true), other = App(u, false);
            EsDatabase.Exec(site.Dba(), "insert into ES_URecent (UserId, RecType, RecNo, Pk1, RecTime) values (" + u.Id + ", '1', 1, '" + granted.RtId + "', localtimestamp)");

            site.Pages.LogIn(EsDatabase.AppDb, u.Id);
            string page = site.Pages.Get("M/Main");
            Assert.True(page.StartsWith("200"), page);
            int recent = page.IndexOf("<ul id=\"recent\">"), funcs = page.IndexOf("<ul id=\"funcs\">");
            Assert.True(recent >= 0 && funcs > recent, page);
            Assert.Contains("App " + granted.RtId, page.Substring(recent, funcs - recent));
            Assert.Contains("App " + granted.RtId, page.Substring(funcs));
            Assert.DoesNotContain("App " + other.RtId, page);

            // The home page's other pages open: the password change, the applications to change to.
            Assert.True(site.Pages.Get("M/ChgPwd").Contains("DoChgPwd"));
            page = site.Pages.Get("M/ShowAppList");
            Assert.True(page.StartsWith("200") && page.Contains("value=\"" + EsDatabase.AppDb + "\" checked"), page);

            // The app's link opens its list of cases, with the link to a new case.
            page = site.Pages.Get("Form/FormList?rtId=" + granted.RtId);
            Assert.True(page.StartsWith("200") && page.Contains("Form/NewForm?rtId=" + granted.RtId), page);
        }

        [Fact]
        public void MobileForm_NewCaseStopsAtEsFuncBooksHiddenStrings()
        {
            var u = site.NewUser("pw-4");
            cTmp t = App(u, true);
            site.Pages.LogIn(EsDatabase.AppDb, u.Id);
            string page = site.Pages.Get("Form/NewForm?rtId=" + t.RtId);
            // The form opens through ESWeb10's EsFuncBook, whose strings stand behind the absent decoder.
            Assert.True(page.StartsWith("200") && page.Contains("UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5"), page);
            // A template that is no mobile function is refused with the message table's default text.
            Lorsario.Zenvaro.Core.ESRtTable table = null;
            cTmp plain = site.NewTemplate(site.As(u), ref table);
            page = site.Pages.Get("Form/NewForm?rtId=" + plain.RtId);
            Assert.True(page.StartsWith("200") && page.Contains("e420"), page);
        }

        [Fact]
        public void FormList_PagesTheCasesOfAnApp()
        {
            var u = site.NewUser("pw-5");
            cTmp t = App(u, true);
            var dba = site.Dba();
            for (int i = 1; i <= 23; i++)
                EsDatabase.Exec(dba, "insert into ES_RepCase (RcId, RtId, State, HidState, WiId, LockState, LockDeleteState, LstFiller, FillDate, RcDesc) values ('"
                    + t.ObjId + "c" + i + "', '" + t.RtId + "', 1, 0, '', 0, 0, " + u.Id + ", localtimestamp, 'case " + i + "')");
            site.Pages.LogIn(EsDatabase.AppDb, u.Id);
            var first = JObject.Parse(site.Pages.Get("Form/GetPageOfFormList?rtId=" + t.RtId + "&pageNo=1").Split(new[] { '\n' }, 2)[1]);
            var second = JObject.Parse(site.Pages.Get("Form/GetPageOfFormList?rtId=" + t.RtId + "&pageNo=2").Split(new[] { '\n' }, 2)[1]);
            Assert.True((int)first["ret"] == 0, first.ToString());
            Assert.Equal(20, (int)first["itemCount"]);
            Assert.Equal(3, (int)second["itemCount"]);
            // Each case opens in the form by its id.
            Assert.Equal(3, System.Text.RegularExpressions.Regex.Matches((string)second["data"], "rcId=" + t.ObjId + "c[0-9]+").Count);
        }

        [Fact]
        public void Query_ShowsItsFirstPage_AndGivesTheNextPagesRows()
        {
            var u = site.NewUser("pw-10");
            Lorsario.Zenvaro.Core.ESRtTable table = null;
            var st = site.As(u);
            site.NewTemplate(st, ref table);
            var dba = site.Dba();
            for (int i = 1; i <= 23; i++)
                EsDatabase.Exec(dba, "insert into " + table.Name + " (Item) values ('item " + i + "')");
            // A query over the template's table and its fields, saved as the designer saves one, granted to the user, and its mobile function.
            var tables = new ESDBTableRepo();
            tables.Connect(st);
            ESDBTable dt = tables.GetAll(new CESType_FilterTable { dtNames = table.Name }, true).Item(table.Name);
            var q = new ESCore3.cESQry { Name = table.Name, No = table.Name };
            q.Ds.DtId = dt.Id;
            q.Ds.DtName = dt.Name;
            foreach (ESDBField f in dt.Fields)
                q.AddFld(new cESQryFld { FldId = f.Id, FldName = f.Name, BaseType = f.BaseType, RealName = f.RealName, DtId = dt.Id, IsFilter = true });
            var qr = new ESQryRepo();
            qr.Connect(st, "", "");
            Assert.True(qr.Save(ref q), qr.ErrDescription);
            EsDatabase.Exec(dba, "insert into ES_Acl (AuthId, ObjId, UserId, RoleId, R, C, U, D, ReadScope) values (" + (91000 + q.ObjId) + ", " + q.ObjId + ", " + u.Id + ", 0, 1, 0, 0, 0, 0)");
            EsDatabase.Exec(dba, "insert into ES_MbInventoryList (ListId, ShowType, TitleFldId, IconFldId, LocFldId, FldTitlePos, ColNumEachRow) values ("
                + (61000 + q.Id) + ", 0, 0, 0, 0, 1, 1)");
            EsDatabase.Exec(dba, "insert into ES_MbFunc (FuncId, FuncNo, FuncName, LinkType, LinkId, Enable, ListId) values (" + (81000 + q.Id) + ", 'q', 'Query', 1, '"
                + q.Id + "', 1, " + (61000 + q.Id) + ")");

            site.Pages.LogIn(EsDatabase.AppDb, u.Id);
            string page = site.Pages.Get("Qry/Index?id=" + q.Id);
            Assert.True(page.StartsWith("200") && page.Contains("<span id=\"pages\">1 / 2</span>"), page);
            Assert.Equal(20, System.Text.RegularExpressions.Regex.Matches(page, "<td>item [0-9]+</td>").Count);
            var next = JObject.Parse(site.Pages.Get("Qry/GetPageOfQry?qryId=" + q.Id + "&pageNo=2").Split(new[] { '\n' }, 2)[1]);
            Assert.True((int)next["ErrNo"] == 0, next.ToString());
            Assert.Equal(3, (int)next["itemCount"]);
            Assert.Equal(3, System.Text.RegularExpressions.Regex.Matches((string)next["dv"], "<td>item [0-9]+</td>").Count);
            // A search text finds the rows holding it, and no others.
            EsDatabase.Exec(dba, "insert into " + table.Name + " (Item) values ('Where next')");
            page = site.Pages.Get("Qry/Index?id=" + q.Id + "&filter=23");
            Assert.True(page.StartsWith("200") && page.Contains("<td>item 23</td>") && !page.Contains("Where next"), page);
        }

        [Fact]
        public void TodoSummary_CountsTheUsersWaitingWorkItemsByTask_AndDealingThemStopsAtTheHiddenTaskTables()
        {
            var u = site.NewUser("pw-3");
            var other = site.NewUser("pw-3b");
            Lorsario.Zenvaro.Core.ESRtTable table = null;
            var t = site.NewTemplate(site.As(u), ref table);
            int tId = 70000 + t.ObjId;
            var dba = site.Dba();
            EsDatabase.Exec(dba, "insert into ES_WfTask (TId, RtId, PId, TType, TName, DelFlag) values (" + tId + ", '" + t.RtId + "', 1, 0, 'Approve', 0)");
            EsDatabase.Exec(dba, "insert into ES_WorkItem (WiId, RcId, TId, State, WiDesc) values ('w" + tId + "a', 'r1', " + tId + ", 0, 'order 1'), ('w" + tId + "b', 'r2', "
                + tId + ", 0, 'order 2'), ('w" + tId + "c', 'r3', " + tId + ", 1, 'order 3'), ('w" + tId + "d', 'r4', " + tId + ", 0, 'order 4')");
            EsDatabase.Exec(dba, "insert into ES_WiTodo (WiId, UserId, HaveRead) values ('w" + tId + "a', " + u.Id + ", 0), ('w" + tId + "b', " + u.Id + ", 1), ('w" + tId + "c', "
                + u.Id + ", 0), ('w" + tId + "d', " + other.Id + ", 0)");

            site.Pages.LogIn(EsDatabase.AppDb, u.Id);
            string page = site.Pages.Get("M/TodoSummary");
            Assert.True(page.StartsWith("200"), page);
            Assert.Contains("Todolist?taskId=" + tId, page);
            Assert.Contains("Approve</a> <span class=\"num\">2</span>", page);
            // The task's to-do list holds the user's two waiting items (xVBaseWiTasks), not the open one nor the other user's.
            page = site.Pages.Get("M/Todolist?taskId=" + tId + "&rtId=" + t.RtId);
            Assert.True(page.StartsWith("200") && page.Contains("-Approve</h1>"), page);
            Assert.True(page.Contains("DoWi?wiId=w" + tId + "a\">order 1</a>") && page.Contains("DoWi?wiId=w" + tId + "b\">order 2</a>"), page);
            Assert.DoesNotContain("w" + tId + "c", page);
            Assert.DoesNotContain("w" + tId + "d", page);
            // A search text reads the list through the task's to-do users (xVToUser): answered without an error.
            var found = JObject.Parse(site.Pages.Get("M/GetPageOfTodoList?taskId=" + tId + "&pageNo=1&filter=order&rtId=" + t.RtId).Split(new[] { '\n' }, 2)[1]);
            Assert.True((int)found["errCode"] == 0 && found["result"] == null, found.ToString());
            page = site.Pages.Get("M/WiProc?wiId=w" + tId + "a&rtId=" + t.RtId);
            Assert.True(page.StartsWith("200") && page.Contains("<table id=\"steps\">"), page);

            // Dealing the items (M/DoWis) reads the task's tables through the hidden look-up, which is not in the repo.
            page = site.Pages.Get("M/DoWis?rtId=" + t.RtId + "&tId=" + tId + "&wiIds=w" + tId + "a&rcIds=r1");
            Assert.True(page.StartsWith("500") && page.Contains("e4C95TCrIaf4yGe7oL.e6ehhpDAp"), page);
        }

        [Fact]
        public void OfficialAccount_SavedIsListedForTheApplication_AndAMenuItemSavedIsListedOnItsMenuPage()
        {
            var u = site.NewUserInRole("pw-6", "Administrators");
            site.Pages.LogIn(EsDatabase.AppDb, u.Id);
            string name = site.Unique("mp");
            // The fields of the account's form (Main/EditWxMp), posted to SaveWxMp.
            string page = site.Pages.Post("Main/SaveWxMp", "Id=0&EsAppId=" + EsDatabase.AppId + "&Url=u&Name=" + name
                + "&MpType=1&WxAccount=acc&WxAppId=" + name + "&WxAppSecret=s&Token=t&EncodingAESKey=k&DefaultReply=");
            Assert.True(page.StartsWith("200") && page.Contains("<div id=\"name\">" + name + "</div>"), page);
            page = site.Pages.Get("Main/ShowMpList");
            var link = System.Text.RegularExpressions.Regex.Match(page, "Main\\?mpId=([0-9]+)\">" + name + "</a>");
            Assert.True(link.Success, page);
            string mpId = link.Groups[1].Value;
            page = site.Pages.Get("Main/Index?mpId=" + mpId);
            Assert.True(page.StartsWith("200") && page.Contains("<h1 id=\"name\">" + name + "</h1>"), page);

            // A menu item of the menu page's form, saved (SaveMenu answers the account's menu tree), is listed there;
            // sending the menu to WeChat (CreateMenu) would go to WeChat's server, which can't be had.
            var saved = JObject.Parse(site.Pages.Post("Main/SaveMenu?mpId=" + mpId, "WxMpId=" + mpId + "&Name=Orders&SuperId=0&MenuType=0&LinkUrl=")
                .Split(new[] { '\n' }, 2)[1]);
            Assert.True((int)saved["ErrNumber"] == 0, saved.ToString());
            Assert.Equal("Orders", (string)saved["data"][0]["text"]);
            page = site.Pages.Get("Main/ManageMenu?mpId=" + mpId);
            Assert.True(page.StartsWith("200") && page.Contains(" Orders "), page);
        }

        /// <summary>A layout of one page with one range of one field, as the designer posts it.</summary>
        static string Layout(string pageTitle, string rangeTitle)
        {
            return JsonConvert.SerializeObject(new { p1 = new { pageTitle = pageTitle, pageOrder = 1, charts = new { },
                ranges = new { r1 = new { showTitle = 1, title = rangeTitle, tabId = 0, showType = 1, order = 1, autoExpend = 0,
                    items = new { i1 = new { fldId = "fld_57", title = "Amount", fldOrder = 1, expand = 0, phone = 0 } } } } } });
        }

        [Fact]
        public void FormLayout_SavedThroughTheDesignerReadsBack_AndASecondSaveReplacesItsPages()
        {
            var u = site.NewUserInRole("pw-7", "Administrators");
            cTmp t = App(u, true);
            string func = "funcId=" + (80000 + t.ObjId) + "&linkId=" + t.RtId + "&linkType=0&scenarioType=1&tId=0";
            site.Pages.LogIn(EsDatabase.AppDb, u.Id);
            foreach (string title in new[] { "First page", "Second page" })
            {
                string saved = site.Pages.Post("FormLayout/SaveFormDesigner", func + "&scenarioShowType=0&sJson=" + Uri.EscapeDataString(Layout(title, title + " range")));
                Assert.True(saved.Contains("\"errCode\":0"), saved);
            }
            // A layout that can't be read (a page without its ranges) is refused and leaves the saved pages.
            string refused = site.Pages.Post("FormLayout/SaveFormDesigner", func + "&scenarioShowType=0&sJson=" + Uri.EscapeDataString("{\"p1\":{\"pageTitle\":\"Broken\",\"pageOrder\":1}}"));
            Assert.False(refused.Contains("\"errCode\":0"), refused);
            string page = site.Pages.Get("FormLayout/FormDesign?mpId=0&" + func);
            Assert.True(page.StartsWith("200") && page.Contains("Second page range") && page.Contains("Amount"), page);
            Assert.DoesNotContain("First page", page);
        }

        [Fact]
        public void StyleList_ShowsEachBorderUnderItsOwnName()
        {
            var u = site.NewUserInRole("pw-11", "Administrators");
            var dba = site.Dba();
            EsDatabase.Exec(dba, "insert into ES_MbTheme (ThemeId, Name, Selected, Readonly) values (7301, 'Plain', 0, 0)");
            EsDatabase.Exec(dba, "insert into ES_MbStyle (StyleId, Name, Enable, Readonly, ThemeId, Content) values (7302, 'Cell', 1, 0, 7301, "
                + "'border-right-style: dashed;border-top-style: dotted;border-right-color: blue')");
            site.Pages.LogIn(EsDatabase.AppDb, u.Id);
            string page = site.Pages.Get("StyleSetting/List?id=7301");
            Assert.True(page.Contains("&#39;border-right-style&#39;:&#39;dashed&#39;,&#39;border-top-style&#39;:&#39;dotted&#39;,"
                + "&#39;border-right-color&#39;:&#39;blue&#39;,"), page);
        }

        [Fact]
        public void QueryDetail_OpenedWithoutItsQueryInTheSession_ShowsAnErrorPage()
        {
            var u = site.NewUser("pw-12");
            site.Pages.LogIn(EsDatabase.AppDb, u.Id);
            string page = site.Pages.Get("Qry/ShowQry?qryId=0&allFlds=");
            Assert.True(page.StartsWith("200") && page.Contains("errNumber"), page);
        }

        [Fact]
        public void EachPageWithoutPostedData_RendersBehindTheLogin()
        {
            var u = site.NewUserInRole("pw-9", "Administrators");
            site.Pages.LogIn(EsDatabase.AppDb, u.Id);
            string dir = AppDomain.CurrentDomain.BaseDirectory;
            while (!System.IO.File.Exists(System.IO.Path.Combine(dir, "Backend.sln"))) dir = System.IO.Path.GetDirectoryName(dir);
            var failed = new List<string>();
            foreach (string url in System.IO.File.ReadAllLines(System.IO.Path.Combine(dir, "tests", "ObmeNix.Tests", "pages.txt")))
            {
                if (url.Trim() == "") continue;
                string page = site.Pages.Get(url);
                if (!page.StartsWith("200") || !page.Contains("</") || page.Contains("does not exist"))
                    failed.Add(url + ": " + page.Substring(0, Math.Min(page.Length, 1500)));
            }
            Assert.True(failed.Count == 0, string.Join("\n", failed));
        }
    }
}
