/*
 * Serves notice data in two ways: anonymous actions that open their own pre-login connection for a
 * named database, and logged-in actions that use the shared `st` connection. The anonymous `List`
 * action builds an HTML page whose list items are rendered server-side into a `<ul>` and then
 * driven by an embedded script that scrolls them continuously. The logged-in actions read, save,
 * delete and expire notices through `ESNoticeRepo`, and list templates through `ESTmpNoticeRepo`.
 * Each action makes a new repository, connects it, and calls `EchoError(repo)` when the repository
 * signals failure.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Web;
using System.Web.Mvc;

namespace EsWeb.Controllers
{
    /// <summary>
    /// `[Auth]` covers every action here; only `Index` and `List` opt out with `[AllowAnonymous]`,
    /// which is why just those two build their own connection.
    /// </summary>
    [Auth]
    public class NoticeController : BaseApiController
    {
        [AllowAnonymous]
        public ApiResult Index(string id, string db)
        {
            var conn = GetConnBeforeLogin("", 0, db);
            try
            {
                // The database name is also assigned onto the connection before the repository
                // connects, so lookups run against `db`.
                conn.db = db;
                var repo = new ESNoticeRepo();
                repo.Connect(conn);
                var bean = repo.GetOne(id);
                if (bean == null) EchoError(repo);
                return Api(new
                {
                    bean.Title,
                    bean.Content,
                    bean.CreTime,
                });
            }
            finally
            {
                // Runs even when the lookup or `EchoError` fails, so the pre-login connection is
                // released on every path.
                CloseConnBeforeLogin(conn);
            }
        }


        [AllowAnonymous]
        [HttpGet]
        public ContentResult List(string db)
        {
            // Page template; `#LIST#` is replaced with the rendered `<ul id="scroll-list-ul">`. On
            // load, the script moves every `li` into `items`, then shows them in pages of 20 while
            // keeping at most 40 in the DOM. With 45 items and `pos` 40, a page takes items 40–44
            // plus items 0–14 and leaves `pos` at 15, so the list wraps around. With fewer than 20
            // items, they are appended once and never cycle. Hovering the list pauses the 100 ms
            // scroll.
            var html = @"<html>
<head>
    <meta charset=""utf-8"">
    <style type=""text/css"">
        body { height: 100%; margin: 0 20px; padding: 0px; }
        ul { list-style: none; padding: 0; margin: 0; }
        .msg { height: 100%; line-height: 1.5em; }
        #scroll-list { height: 100%; overflow-y: hidden; }
        .msg .link { cursor: pointer; }
        .msg .link .time { color: peru; }
    </style>
</head>
<body scroll=""no"">
    <div class=""msg"">
        <div id=""scroll-list"">
#LIST#
        </div>
    </div>
    <script lang=""javascript"">
        var stop = false;
        var list = [];
        var size = 20;
        var pos = 0;
        var li = null;
        var items = [];
        function nextpage() {
            if (items.length < size) {
                list = items;
                for (var i = 0; i < list.length; i++)
                    li.appendChild(list[i].cloneNode(true));
                return;
            }
            if (pos + size > items.length) {
                var next = items.slice(pos, items.length);
                var tmp = items.slice(0, size - next.length);
                pos = -next.length;
                for (var i = 0; i < tmp.length; i++)
                    next.push(tmp[i]);
                for (var i = 0; i < next.length; i++)
                    li.appendChild(next[i].cloneNode(true));
                if (li.childNodes.length > size * 2) {
                    for (var i = 0; i < size; i++)
                        li.removeChild(li.childNodes[0]);
                }
                pos += size;
                setHalfScroll();
            } else {
                var next = items.slice(pos, pos + size);
                for (var i = 0; i < next.length; i++)
                    li.appendChild(next[i].cloneNode(true));
                if (li.childNodes.length > size * 2) {
                    for (var i = 0; i < size; i++)
                        li.removeChild(li.childNodes[0]);
                }
                pos += size;
                setHalfScroll();
            }
        }
        function setHalfScroll() {
            setTimeout(function () {
                if (li.childNodes.length == size * 2) {
                    var el = document.getElementById(""scroll-list"");
                    el.scrollTop = el.scrollHeight / 2 - el.offsetHeight;
                }
            }, 0);
        }
        function popwin(type, id, app) {
            if (type == 0) {
                window.open(""./#/notices?app="" + app + ""&id="" + id);
            } else {
                window.open(""rep-case#/notice/"" + id);
            }
        }
        function start() {
            li = document.getElementById(""scroll-list-ul"");
            li.onmouseover = function () {
                stop = true;
            }
            li.onmouseleave = function () {
                stop = false;
            }
            for (var i = 0; i < li.childNodes.length; i++) {
                items.push(li.childNodes[i]);
            }
            while (li.childNodes.length > 0) {
                li.removeChild(li.childNodes[li.childNodes.length - 1]);
            }
            nextpage();
            var scroll = function () {
                if (!stop) {
                    var el = document.getElementById(""scroll-list"");
                    if (!el) return;
                    if (el.scrollHeight > el.offsetHeight) {
                        if (el.scrollHeight - el.offsetHeight <= el.scrollTop) {
                            setTimeout(nextpage, 0);
                        } else el.scrollTop = el.scrollTop + 1;
                    }
                }
            };
            setInterval(scroll, 100);
        }
        start();
    </script>
</body>
</html>";
            var conn = GetConnBeforeLogin("", 0, db);
            try
            {
                conn.db = db;
                var repo = new ESNoticeRepo();
                repo.Connect(conn);
                // Uses the same state, type and template-id parameters as `GetNotices`, fixed here
                // to 1, -1 and an empty string.
                var lst = repo.GetAll(1, -1, "");
                if (lst == null) EchoError(repo);
                var words = from t in lst
                            select new
                            {
                                t.Id,
                                t.Title,
                                type = t.NoticeType,
                                t.CreTime,
                                t.DB
                            };
                var builder = new StringBuilder();
                builder.Append("<ul id=\"scroll-list-ul\">");
                foreach (var el in words)
                {
                    // The `type` cast to int picks the `popwin` branch: 0 opens the notices route
                    // with app and id, and anything else opens the rep-case route. Id and DB go
                    // through `JsArg` because they land inside a quoted JS call, and the title is
                    // HTML-encoded text.
                    builder.AppendFormat("<li><div class=\"inline\"><span class=\"link\" onclick=\"popwin({0},'{1}','{2}')\"><span class=\"time\">({3})·</span>{4}</span></div></li>",
                        (int)el.type, JsArg(el.Id), JsArg(el.DB), el.CreTime.ToString("yyyy/MM/dd"), HttpUtility.HtmlEncode(el.Title));
                }
                builder.Append("</ul>");
                // Single placeholder substitution; the template's script expects exactly this `ul`
                // id, so renaming it breaks the scroller.
                return Content(html.Replace("#LIST#", builder.ToString()), "text/html;charset=utf-8");
            }
            finally
            {
                CloseConnBeforeLogin(conn);
            }
        }


        /// <summary>
        /// Makes a value safe to embed as a single-quoted JS string literal inside a double-quoted
        /// HTML attribute.
        /// </summary>
        private static string JsArg(object value)
        {
            // JS-escaping comes first and HTML-attribute encoding second, because the browser
            // decodes the attribute before the JS engine parses it. A null value becomes an empty
            // string through `Convert.ToString`.
            return HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(Convert.ToString(value)));
        }


        /// <summary>
        /// Lists notice templates for the logged-in session, projected to just their `RtId` and
        /// `RtName`.
        /// </summary>
        public ApiResult GetAllNoticeTmps()
        {
            var repo = new ESTmpNoticeRepo();
            repo.Connect(st);
            var lst = repo.GetAllForDesigner(0);
            var lst2 = from t in lst
                      select new
                      {
                          RtId = t.RtId,
                          RtName = t.RtName,
                      };
            return Api(lst2);
        }


        /// <summary>
        /// Filters notices by state, type and template id, with defaults of 0, -1 and empty, and
        /// wraps the projection in a `list` property.
        /// </summary>
        public ApiResult GetNotices(int state = 0, int type = -1, string rtId = "")
        {
            var repo = new ESNoticeRepo();
            repo.Connect(st);
            var lst = repo.GetAll(state, type, rtId);
            if (lst == null) EchoError(repo);
            var lst2 = from t in lst
                       select new
                       {
                           t.Id,
                           t.CreTime,
                           t.ValidDates,
                           t.Title,
                           t.Content
                       };
            return Api(new
            {
                list = lst2
            });
        }


        /// <summary>
        /// Loads one notice for editing, including its validity days, which the anonymous `Index`
        /// does not expose.
        /// </summary>
        public ApiResult GetNotice(string id)
        {
            var repo = new ESNoticeRepo();
            repo.Connect(st);
            var obj = repo.GetOne(id);
            if (obj == null) EchoError(repo);
            return Api(new
            {
                obj.Title,
                obj.Content,
                obj.ValidDates,
                obj.Id,
            });
        }


        /// <summary>
        /// An empty `id` creates a new notice of type `esNtAuto` tied to the logged-in app;
        /// otherwise the existing notice is loaded and overwritten.
        /// </summary>
        public ApiResult SaveNotice(string id, string title, string content, int days = 0)
        {
            var repo = new ESNoticeRepo();
            repo.Connect(st);
            var obj = string.IsNullOrEmpty(id)
                    ? new ESNotice { NoticeType = CESEnum_NoticeType.esNtAuto, AppId = st.loginInfo.appId }
                    : repo.GetOne(id);
            if (obj == null) EchoError(repo);
            obj.Title = title;
            obj.Content = content;
            obj.ValidDates = days;
            // The same `id` test picks `Update` or `Add`; both take `obj` by `ref`, so the
            // repository may replace the instance.
            var isOk = !string.IsNullOrEmpty(id) ? repo.Update(ref obj) : repo.Add(ref obj);
            if (!isOk) EchoError(repo);
            return Api();
        }


        /// <summary>
        /// The ids are passed to the repository as one comma-joined string, e.g. `["a","b"]`
        /// becomes `"a,b"`, together with the caller's `type`.
        /// </summary>
        public ApiResult Delete(string[] ids, int type)
        {
            var repo = new ESNoticeRepo();
            repo.Connect(st);
            if (!repo.Delete(string.Join(",", ids), type)) EchoError(repo);
            return Api();
        }


        /// <summary>
        /// Marks the given notices expired rather than deleting them, using the same comma-joined
        /// id format as `Delete`.
        /// </summary>
        public ApiResult Expired(string[] ids)
        {
            var repo = new ESNoticeRepo();
            repo.Connect(st);
            if (!repo.MarkExpire(string.Join(",", ids))) EchoError(repo);
            return Api();
        }
    }
}
