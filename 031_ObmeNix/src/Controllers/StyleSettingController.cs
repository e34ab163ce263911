/*
 * Serves the admin screens for display themes and their per-page CSS rules, and also produces the
 * CSS that pages load. Theme and style records go through MbThemeRepository and MbStyleRepository
 * on the caller's connection state; StyleSetting.Current is a cached set of styles grouped by
 * database. Whenever a change can affect that cached set, the action reloads it and writes a new
 * tick-based value to Application["STYLE"]. Opening a style for editing sets a set_style_id cookie
 * holding its theme id. While that cookie and Session["STYLE"] are both present, Style builds its
 * CSS straight from that theme's rows instead of the cache, and List expires the cookie again.
 */
using ObmeNix.Models;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Configuration;
using System.Data;
using System.Linq;
using System.Text;
using System.Web;
using System.Web.Mvc;

namespace ObmeNix.Controllers
{
    public class StyleSettingController : _BaseController
    {
        public StyleSettingController() : base(true) { }

        #region 主题
        public ActionResult Theme()
        {
            MbThemeRepository repository = new MbThemeRepository(CurrentConnState());
            List<MbTheme> themes = repository.GetAll();

            return View(themes);
        }

        /// <summary>
        /// Creates a new theme from the one with the given id, using the given name; the copy is
        /// never read-only or selected. On failure it returns the repository's error number and
        /// text; on success error is 0.
        /// </summary>
        public JsonResult CopyTheme(int id, string name)
        {
            MbThemeRepository repository = new MbThemeRepository(CurrentConnState());

            MbTheme theme = new MbTheme { Readonly = false, Name = name, Selected = false };

            if (!repository.CopyTheme(id, theme))
            {
                return Json(new { error = repository.ErrNumber, msg = repository.ErrDescription });
            }

            return Json(new { error = 0 });
        }

        public JsonResult UpdateTheme(int id, string name, bool selected)
        {
            MbThemeRepository repository = new MbThemeRepository(CurrentConnState());
            MbTheme theme = repository.GetOne(id);
            // Records whether the Selected flag is actually changing, so the cached styles are
            // reloaded only when the selection moves and not on a plain rename.
            bool select = theme.Selected != selected;

            theme.Name = name;
            theme.Selected = selected;

            if (!repository.Save(theme))
            {
                return Json(new { error = repository.ErrNumber, msg = repository.ErrDescription });
            }

            // The reload runs only after a successful save, so a failed save leaves the cache as
            // it was.
            if (select)
            {
                //重新设置Style
                StyleSetting.Current.ReLoad();
                HttpContext.Application["STYLE"] = "STYLE" + DateTime.Now.Ticks;
            }

            return Json(new { error = 0 });
        }

        public JsonResult DeleteTheme(int id)
        {
            MbThemeRepository repository = new MbThemeRepository(CurrentConnState());
            MbTheme theme = repository.GetOne(id);
            // Selected is read before the delete because the record can no longer be loaded once
            // it is gone.
            bool selected = theme.Selected;
            if (!repository.Delete(id))
            {
                return Json(new { error = repository.ErrNumber, msg = repository.ErrDescription });
            }

            if (selected)
            {
                //重新设置Style
                StyleSetting.Current.ReLoad();
                HttpContext.Application["STYLE"] = "STYLE" + DateTime.Now.Ticks;
            }

            return Json(new { error = 0 });
        }
        #endregion

        #region 具体样式列表
        /// <summary>
        /// Shows the styles of theme id, each paired with a display form of its Content built by
        /// ToStyleDisplay. Dictionary.Add throws if two styles share a StyleId.
        /// </summary>
        public ActionResult List(int id)
        {
            var connState = CurrentConnState();
            MbThemeRepository repository = new MbThemeRepository(connState);
            MbTheme theme = repository.GetOne(id);
            ViewBag.Name = theme.Name;
            
            MbStyleRepository styleRepository = new MbStyleRepository(connState);
            List<MbStyle> styles = styleRepository.GetAll(id);
            Dictionary<int, string> styleData = new Dictionary<int, string>();
            foreach (MbStyle style in styles)
            {
                styleData.Add(style.StyleId, ToStyleDisplay(style.Content));
            }

            ViewBag.StyleData = styleData;

            // Expires the set_style_id cookie by resending it dated one year back, which ends the
            // preview that Setting began, and bumps the STYLE value.
            if (Response.Cookies["set_style_id"] != null)
            {
                HttpCookie cookie = new HttpCookie("set_style_id");
                cookie.Path = "/";
                cookie.Expires = System.DateTime.Now.AddYears(-1);
                Response.AppendCookie(cookie);
                HttpContext.Application["STYLE"] = "STYLE" + DateTime.Now.Ticks;
            }

            return View(styles);
        }


        /// <summary>
        /// Turns a CSS declaration string into a comma-separated list for display. Entries are
        /// split on ';' and empty ones are dropped. An entry is kept only if it has a ':' after at
        /// least one character, and the name and value are trimmed. Example: "border-left-width:
        /// 2px; color:red" gives "'border-left-width':'2px',color:red," and ":x" is skipped.
        /// </summary>
        private string ToStyleDisplay(string styles)
        {
            StringBuilder builder = new StringBuilder();
            string[] styleArr = styles.Split(new char[] { ';' }, StringSplitOptions.RemoveEmptyEntries);
            foreach (String item in styleArr)
            {
                if (item.IndexOf(':') > 0)
                {
                    builder.Append("");

                    string name, value;
                    name = item.Substring(0, item.IndexOf(':')).Trim();
                    value = item.Substring(item.IndexOf(':') + 1).Trim();

                    // The table maps ten border property names to a case number for the switch
                    // below. Names not in it go to the unquoted branch further down.
                    Dictionary<string, int> dict = new Dictionary<string, int>
                    {
                        {"border-left-width", 0},
                        {"border-right-width", 1},
                        {"border-top-width", 2},
                        {"border-bottom-width", 3},
                        {"border-left-style", 4},
                        {"border-right-style", 5},
                        {"border-top-style", 6},
                        {"border-bottom-style", 7},
                        {"border-left-color", 8},
                        {"border-right-color", 9},                        
                    };

                    int ind;
                    if (dict.TryGetValue(name, out ind))
                    {
                        switch (ind)
                        {
                            case 0:
                                builder.Append("'border-left-width':").AppendFormat("'{0}'", value);
                                break;
                            case 1:
                                builder.Append("'border-right-width':").AppendFormat("'{0}'", value);
                                break;
                            case 2:
                                builder.Append("'border-top-width':").AppendFormat("'{0}'", value);
                                break;
                            case 3:
                                builder.Append("'border-bottom-width':").AppendFormat("'{0}'", value);
                                break;
                            case 4:
                                builder.Append("'border-left-style':").AppendFormat("'{0}'", value);
                                break;
                            case 5:
                                // Output for "none" is the same as the general branch except for a
                                // space after the colon.
                                if (value == "none")
                                {
                                    builder.Append("'border-right-style': 'none'");
                                }
                                else
                                {
                                    builder.Append("'border-right-style':").AppendFormat("'{0}'", value);
                                }
                                break;
                            case 6:
                                if (value == "none")
                                {
                                    builder.Append("'border-top-style': 'none'");
                                }
                                else
                                {
                                    builder.Append("'border-top-style':").AppendFormat("'{0}'", value);
                                }
                                break;
                            case 7:
                                builder.Append("'border-bottom-style':").AppendFormat("'{0}'", value);
                                break;
                            // For the left colour, the named values red, blue and orangered are
                            // replaced by fixed hex strings. Any other value is quoted unchanged.
                            case 8:
                                builder.Append("'border-left-color':");
                                switch (value)
                                {
                                    case "red":
                                        builder.Append("'#FA0A1F'");
                                        break;
                                    case "blue":
                                        builder.Append("'#1926AA'");
                                        break;
                                    case "orangered":
                                        builder.Append("'#7F0909'");
                                        break;
                                    default:
                                        builder.AppendFormat("'{0}'", value);
                                        break;

                                }
                                break;
                            // For the right colour, only "red" is replaced; other values are
                            // quoted unchanged.
                            case 9:
                                if (value == "red")
                                {
                                    builder.Append("'border-right-color': '#FA0A1F'");
                                }
                                else
                                {
                                    builder.Append("'border-right-color':").AppendFormat("'{0}'", value);
                                }
                                break;
                        }
                    }

                    else
                    {
                        // Properties outside the table are written as name:value without quotes.
                        builder.Append(name).Append(":").Append(value);
                    }

                    // Every kept entry ends with a comma, including the last one.
                    builder.Append(",");
                }
            }

            return builder.ToString();

        }
        #endregion

        #region 样式设置
        /// <summary>
        /// Opens the editor for style id and starts a preview of its theme. The cookie stores the
        /// style's ThemeId, not the style id, because Style reads it as a theme id. When no style
        /// is found, the cookie value is empty and the action redirects to List.
        /// </summary>
        public ActionResult Setting(int id)
        {
            var connState = CurrentConnState();
            MbStyleRepository repository = new MbStyleRepository(connState);
            MbStyle style = repository.GetOne(id);

            MbThemeRepository themeRepository = new MbThemeRepository(connState);

            MbTheme theme = style == null ? null : themeRepository.GetOne(style.ThemeId);
            ViewBag.Name = style == null ? null : theme.Name;
            
            // Path "/" lets every page's Style request see the cookie.
            Response.AppendCookie(new HttpCookie("set_style_id", style==null ? "":style.ThemeId.ToString()) { Path = "/" });
            // Changing STYLE here, and in the other actions, gives anything keyed on
            // Application["STYLE"] a new value after the cookie change.
            HttpContext.Application["STYLE"] = "STYLE" + DateTime.Now.Ticks;

            if (style != null)
            {
                return View(style);
            }

            return RedirectToAction("List");
        }


        /// <summary>
        /// Accepts the first posted file, if it is a real image whose extension matches its decoded
        /// format. The file is saved under /img/upload/ and its URL is returned in msg.
        /// </summary>
        [HttpPost]
        public JsonResult Upload()
        {
            if (Request.Files.Count == 0)
            {
                return Json(new { success = false, msg = "" });
            }

            var httpPostedFileBase = Request.Files[0];
            if (!IsImageFile(httpPostedFileBase.InputStream, System.IO.Path.GetExtension(httpPostedFileBase.FileName)))
            {
                return Json(new { success = false, msg = "" });
            }

            string saveFolder = Server.MapPath("/img/upload/");
            if (!System.IO.Directory.Exists(saveFolder))
            {
                System.IO.Directory.CreateDirectory(saveFolder);
            }

            // The file name is the current tick count plus the original extension. If that name
            // exists, the count is raised by one until it is free, e.g. 638000000000000000.png,
            // then 638000000000000001.png.
            long fileId = DateTime.Now.Ticks;
            while (System.IO.File.Exists(saveFolder + fileId + System.IO.Path.GetExtension(httpPostedFileBase.FileName)))
            {
                fileId++;
            }

            httpPostedFileBase.SaveAs(saveFolder + fileId + System.IO.Path.GetExtension(httpPostedFileBase.FileName));
            
            return Json(new { success = true, msg = Url.Content("/img/upload/" + fileId + System.IO.Path.GetExtension(httpPostedFileBase.FileName)) }); 
        }

        /// <summary>
        /// Returns true only if the stream decodes as an image and the extension matches one listed
        /// by its decoder. Codec lists look like "*.JPG;*.JPEG"; each entry is trimmed of spaces
        /// and a leading '*' and compared to the extension, which includes its dot, ignoring case.
        /// So ".jpg" matches ".JPG".
        /// </summary>
        private static bool IsImageFile(System.IO.Stream stream, string extension)
        {
            if (string.IsNullOrEmpty(extension))
            {
                return false;
            }

            try
            {
                using (var image = System.Drawing.Image.FromStream(stream, false, false))
                {
                    var codec = System.Drawing.Imaging.ImageCodecInfo.GetImageDecoders().FirstOrDefault(c => c.FormatID == image.RawFormat.Guid);
                    return codec != null && codec.FilenameExtension.Split(';')
                        .Any(e => string.Equals(e.Trim().TrimStart('*'), extension, StringComparison.OrdinalIgnoreCase));
                }
            }
            catch (ArgumentException)
            {
                return false;
            }
            finally
            {
                // Rewinds the stream even after a failed decode, so the later SaveAs writes the
                // whole file from the start.
                stream.Position = 0;
            }
        }

        /// <summary>
        /// Returns the CSS for page path p from the cached styles of database db. Output is cached
        /// for an hour for each combination of query values.
        /// </summary>
        [HttpGet]
        [OutputCache(Duration = 3600, VaryByParam = "*")]
        public ContentResult Style(string p, string db)
        {
            string baseUrl = "";
            string postfix = "/Style";
            // When the request path ends in "/Style", the part before it is taken as a base and
            // removed from p. Example: path "/site/Style" gives base "/site", so p
            // "/site/Home/Index" becomes "/Home/Index".
            if (Request.Path.EndsWith(postfix, StringComparison.CurrentCultureIgnoreCase))
            {
                baseUrl = Request.Path.Substring(0, Request.Path.Length - postfix.Length);
            }

            if (baseUrl != "" && p.StartsWith(baseUrl, StringComparison.CurrentCultureIgnoreCase))
            {
                p = p.Substring(baseUrl.Length);
            }

            // Preview branch, used only when the cookie and Session["STYLE"] are both set. It
            // reads the theme's styles from the database, so unsaved cache state does not matter.
            // A cookie value that is not an integer falls through to the cached path.
            if (Request.Cookies["set_style_id"] != null && HttpContext.Session["STYLE"] != null)
            {
                string idstr = Request.Cookies["set_style_id"].Value;
                int id = 0;
                if (int.TryParse(idstr, out id))
                {
                    var connstate = CurrentConnState();
                    MbStyleRepository repository = new MbStyleRepository(connstate);
                    var styles = repository.GetAll(id);
                    // A style applies if it is enabled and either p is one of the trimmed
                    // comma-separated entries in Scope, or Scope is exactly "$ALL$". Here Attached
                    // is always written after a line break, even when empty.
                    return Content(string.Join("", styles.Where(item => item.Enable && 
                        (item.Scope.Split(',').Select(m => m.Trim()).Contains(p) || item.Scope == "$ALL$")).Select(t => t.Selecter + "{" + t.Content + "}\r\n" + t.Attached + "\r\n").ToArray()), "text/css");

                }
            }

            var style = StyleSetting.Current;
            // Same filtering as the preview branch, applied to StyleSetting.Current[db]; Selecter,
            // Content and Attached are carried as a tuple.
            var styledata = style[db].Where(t => t.Enable && (t.Scope.Split(',').Select(m => m.Trim()).Contains(p) || t.Scope == "$ALL$")).Select(t => new Tuple<string,string,string>(t.Selecter, t.Content, t.Attached));
            StringBuilder builder = new StringBuilder();
            foreach (var item in styledata)
            {
                builder.Append(item.Item1).Append("{").Append(item.Item2).AppendLine("}");
                // Unlike the preview branch, Attached is appended only when it is non-empty, and
                // with no trailing line break.
                if (!string.IsNullOrEmpty(item.Item3))
                {
                    builder.Append(item.Item3);
                }
            } 
            return Content(builder.ToString(), "text/css");
        }

        /// <summary>
        /// Replaces the Content of style id with the posted text. The cache is reloaded only if
        /// this style is in the cached set for the connection's database, since other styles do not
        /// reach the cached output.
        /// </summary>
        [HttpPost]
        public JsonResult Save(int id, string styles)
        {
            CESTypeConnState connState = CurrentConnState();
            MbStyleRepository repository = new MbStyleRepository(connState);
            MbStyle style = repository.GetOne(id);

            if (style == null)
            {
                return Json(new { success = false, msg = "" });
            }

            style.Content = styles;
            repository.Save(style);

            MbStyle stylehead = StyleSetting.Current[connState.db].FirstOrDefault(m => m.StyleId == id);
            if (stylehead != null)
            {
                StyleSetting.Current.ReLoad();
                HttpContext.Application["STYLE"] = "STYLE" + DateTime.Now.Ticks;
            }

            return Json(new { success = true });
        }

        /// <summary>
        /// Sets the Enable flag of style id. The cache is refreshed under the same rule as in Save,
        /// so disabling an active style removes it from the generated CSS.
        /// </summary>
        [HttpPost]
        public JsonResult State(int id, bool state)
        {
            CESTypeConnState connState = CurrentConnState();
            MbStyleRepository repository = new MbStyleRepository(connState);
            MbStyle style = repository.GetOne(id);

            if (style == null)
            {
                return Json(new { success = false, msg = "" });
            }

            style.Enable = state;
            repository.Save(style);

            MbStyle stylehead = StyleSetting.Current[connState.db].FirstOrDefault(m => m.StyleId == id);
            if (stylehead != null)
            {
                StyleSetting.Current.ReLoad();
                HttpContext.Application["STYLE"] = "STYLE" + DateTime.Now.Ticks;
            }

            return Json(new { success = true });
        }
        #endregion

        #region 预览
        /// <summary>
        /// Renders the view whose name is given by page.
        /// </summary>
        public ViewResult PreView(string page)
        {
            return View(page);
        }
        #endregion



    }
}
