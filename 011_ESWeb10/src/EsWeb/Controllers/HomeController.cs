/*
 * Serves static .html pages from the site root by id, and the mobile app download, without login.
 * Html maps an id to a file and refuses any path that resolves outside the root; App picks a
 * download page, a redirect or the APK by platform and client.
 */
using System;
using System.IO;
using System.Web.Mvc;
using EsWeb.Utility;

namespace EsWeb.Controllers
{
    [AllowAnonymous]
    public class HomeController : Controller
    {
        protected FileResult PhysicalFile(string path, string contentType)
        {
            return File(path, contentType);
        }

        protected FileResult NotFound()
        {
            throw new FileNotFoundException();
        }

        public ActionResult Html(string id)
        {
            const string index = "index";

            // A bare app root such as "/es" is redirected to "/es/", so relative links in
            // index.html resolve under it.
            if (Request.GetPath().ToLower() == Request.ApplicationPath().ToLower() && !Request.GetPath().EndsWith("/"))
                return Redirect(Request.Path + "/");

            if (string.IsNullOrEmpty(id)) id = index;

            if (id == "page")
            {
                id = "wps-ribbon/page";
            }


            //首页
            var basePath = Path.GetFullPath(Util.MapPath("~/"));
            // With the trailing separator, a sibling folder like "site2" fails the prefix test for
            // "site", and ids such as "../x" get NotFound.
            if (!basePath.EndsWith(Path.DirectorySeparatorChar.ToString()))
                basePath += Path.DirectorySeparatorChar;
            var path = Path.GetFullPath(Util.MapPath("~/" + id + ".html"));
            if (!path.StartsWith(basePath, StringComparison.OrdinalIgnoreCase))
                return NotFound();
            if (System.IO.File.Exists(path))
                return PhysicalFile(path, "text/html");

            //不存在
            return NotFound();
        }

        [HttpGet]
        public ActionResult App(string id)
        {
            var exp = Models.StateManager.CheckLoginType(Request.UserAgent());
            if (exp.bFromWX && id == "android")
            {
                return File("~/iesweb/m/download.html", "text/html");
            }
            else if (id == "ios")
            {
                Response.Redirect("https://apps.apple.com/cn/app/id1078842023");
            }
            return File("~/ESApp2.apk", "application/vnd.android.package-archive", "ESApp2.apk");
        }
    }
}
