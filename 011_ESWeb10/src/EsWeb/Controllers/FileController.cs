/*
 * Serves, receives and stages files for the web client: dynamic images, chart exports under
 * ~/chart, uploads kept in the cache or in the session's work directory, multi-file bundles that
 * are unpacked from or packed into zip archives, and the localized resource strings. Sub-files of
 * a bundle are stored on disk with a trailing "_" added to their names. SaveMultiFiles,
 * DownloadMultiFile, UploadMultiFile and GetMultiFiles all add that same suffix, so they must keep
 * the convention in step. Paths built from request input are resolved to full paths and checked
 * against a base folder before any read or write. Temporary downloads read a CacheFile entry and
 * send either its in-memory content or the file at its path.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.Mvc;
using System.Drawing;
using System.Text.RegularExpressions;
using System.IO;
using EsWeb.Utility;
using EsWeb.Models;
using ICSharpCode.SharpZipLib.Zip;
using ICSharpCode.SharpZipLib.Core;
using System.Drawing.Drawing2D;
using Spire.Xls;
using System.Collections;

namespace EsWeb.Controllers
{
    /// <summary>
    /// 文件，图片相关
    /// </summary>
    [Auth()]
    public class FileController : BaseApiController
    {
        /// <summary>
        /// The file content type
        /// </summary>
        private const string FileContentType = "application/octet-stream";

        /// <summary>
        /// The ReportServer home page
        /// </summary>
        public ActionResult Index()
        {
            return View();
        }


        /// <summary>
        /// 获取图片
        /// </summary>
        /// <param name="dir">The dir.</param>
        /// <param name="name">The name.</param>
        /// <returns>FileResult.</returns>
        [System.Web.Mvc.AllowAnonymous]
        [HttpGet]
        public System.Web.Mvc.FileResult Img(string dir, string name)
        {
            // Only the "dynamic" folder is served. Any other dir value returns the 404 placeholder
            // image instead of throwing.
            if (dir == "dynamic")
            {
                var fn = Util.DeDynamicImgPath(name);

                // Only resolved names containing "MapNode_" get the format check. Other dynamic
                // images are sent exactly as stored.
                if (fn.IndexOf("MapNode_") > -1)
                {
                    //pic
                    var e = Util.ReadImageExt(fn);
                    // When the detected extension is empty or not found in the "jpg|gif|png|bmp"
                    // list, the image is loaded as a Bitmap and saved back over the same path
                    // before it is returned.
                    if (string.IsNullOrEmpty(e) || "jpg|gif|png|bmp".IndexOf(e) == -1)
                    {
                        //convert 
                        var ms = ExportUtil.GetMemoryStream(fn);
                        try
                        {
                            var bm = new Bitmap(ms);
                            var gr = Graphics.FromImage(bm);
                            gr.DrawImage(bm, 0, 0, bm.Width, bm.Height);
                            bm.Save(fn);
                            bm.Dispose();
                        }
                        catch (Exception) { }
                        // The stream is disposed after the try block, so it is released whether
                        // the conversion succeeded or threw.
                        ms.Dispose();
                    }
                }
                // The file is returned with a wildcard image content type, and its own file name
                // is used as the download name.
                return PhysicalFile(fn, "image/*", Path.GetFileName(fn));
            }
            else
            {
                return File(Util.MapPath("~/Images/404.png"), "image/*");
            }
        }

        /// <summary>
        /// 下载图表模块导出的文件
        /// </summary>
        /// <param name="path"></param>
        /// <param name="name"></param>
        /// <param name="contentType"></param>
        /// <returns></returns>
        public ActionResult Download(string path, string name = "", string contentType = "")
        {
            // Leading slashes are stripped, so "/chart/a.xlsx" and "chart/a.xlsx" are treated
            // alike, and "~/" + path forms a single virtual path.
            path = path.TrimStart('/');
            // chartDir always ends with exactly one separator, so the prefix test below cannot
            // match a sibling folder such as "chart2".
            var chartDir = Path.GetFullPath(Util.MapPath("~/chart")).TrimEnd('\\', '/') + Path.DirectorySeparatorChar;
            // Both conditions must hold. The raw text must begin with "chart/", and the fully
            // resolved path must still lie under chartDir, compared case-insensitively. A path
            // such as "chart/../web.config" passes the first test but resolves outside the folder
            // and is rejected.
            if (path.StartsWith("chart/") && Path.GetFullPath(Util.MapPath("~/" + path).Replace('\\', '/')).StartsWith(chartDir, StringComparison.OrdinalIgnoreCase))//只开放图表导出的文件（chart目录内的）下载
            {
                var fileName = Util.MapPath("~/" + path);
                if (!System.IO.File.Exists(fileName))
                {
                    throw new FileNotFoundException();
                }
                // With no name given, the download takes the stored file's own name. With no
                // content type given, the generic octet-stream type is used.
                if (string.IsNullOrEmpty(name))
                {
                    name = Path.GetFileName(fileName);
                }
                if (string.IsNullOrEmpty(contentType))
                {
                    contentType = FileContentType;
                }
                return _File(fileName, contentType, name);
            }
            else
            {
                throw new FileNotFoundException();
            }

        }
        /// <summary>
        /// Uploads the specified file.
        /// </summary>
        /// <param name="file">The file.</param>
        /// <param name="unzip">if set to <c>true</c> [unzip].</param>
        /// <param name="cache">if set to <c>true</c> [cache].</param>
        /// <param name="rename">if set to <c>true</c> [rename].</param>
        /// <returns>ActionResult.</returns>
        public ApiResult Upload(HttpPostedFileBase file, bool unzip = false, bool cache = true, bool rename = true)
        {

            if (file == null)
            {
                return Api(-1, mRm.GetString("R84273"));
            }
            // A forbidden file name returns code -1 together with HTTP status 403, not only the
            // plain error code used for an empty post.
            if (Util.IsForbiddonUploadFile(file.FileName))
            {
                return Api(-1, @"forbidden 403", null, 403);
            }
            // The storage name is "t" followed by the current tick count. The non-cached form also
            // carries the client's extension and a trailing "_", matching the on-disk suffix
            // convention.
            string fileName = cache ? "t" + DateTime.Now.Ticks : "t" + DateTime.Now.Ticks + "." + Path.GetExtension(file.FileName) + "_";
            // With rename off, the client's own file name plus "_" replaces either generated form.
            // Two uploads with the same name then share one cache key or one disk file, and the
            // later one replaces the earlier.
            if (!rename)
            {
                fileName = Path.GetFileName(file.FileName) + "_";
            }
            // Cached uploads are never written to disk. They are stored under the generated key
            // either as raw bytes or as the result of Util.UnZipFile. The unzip flag is only read
            // on this branch, so it has no effect when cache is false.
            if (cache)
            {
                var ms = new MemoryStream();
                file.CopyTo(ms);

                if (!unzip)
                {
                    Cache.Set(fileName, ms.ToArray());
                }
                else
                {

                    Cache.Set(fileName, Util.UnZipFile(ms));

                }
                ms.Close();
            }
            else
            {
                // Non-cached uploads are saved directly in the session's work directory under the
                // generated name.
                file.SaveAs(st.loginInfo.workDir + Path.DirectorySeparatorChar + fileName);
            }


            // Both the generated key and the client's original file name are returned, so the
            // client can later refer to the stored copy by key.
            return Api(new zs<string, string>(fileName, file.FileName));
        }
        /// <summary>
        /// 获取文件的图标
        /// </summary>
        /// <param name="type">file|page</param>
        /// <returns></returns>
        public ApiResult GetIcon(string type = "")
        {
            // The type must consist only of word characters (letters, digits, underscore), so it
            // cannot add separators or ".." to the folder path. Any other value, including the
            // empty default, becomes "default".
            if (!Regex.IsMatch(type, @"^\w+$"))
            {
                type = "default";
            }
            string fpath = "Images/Icon/" + type + "/";
            // A missing icon folder is created, so an unknown type yields an empty list rather
            // than a DirectoryNotFoundException.
            if (!Directory.Exists(Util.MapPath("~/" + fpath)))
            {
                Directory.CreateDirectory(Util.MapPath("~/" + fpath));
            }
            // Site-relative paths such as "Images/Icon/file/a.png" are returned, not physical
            // paths.
            var ft = Directory.GetFiles(Util.MapPath("~/" + fpath)).Select(t => fpath + Path.GetFileName(t));
            return Api(ft);
        }
        /// <summary>
        /// 获取附件限制
        /// </summary>
        /// <param name="rtId">表ID</param>
        /// <param name="rtfId">字段ID</param>
        /// <returns>ApiResult.</returns>
        private Tuple<int, string, bool> GetFileLimit(string rtId, int rtfId)
        {
            // Returns the byte limit, the raw extension string and the auto-compress flag for one
            // field of a table. The field's own size limit wins. When it is empty and the field is
            // not a link type, the global attachment limit from the home settings is used instead,
            // so link fields with no limit stay at 0.
            var rtt = GetRtTablesFromLocalDB(rtId);
            var rtf = rtt.FindFld(rtfId);

            string strLimit = rtf.FileSizeLimit;
            string ext = rtf.FileExt;
            bool autoCompress = rtf.AutoCompress;//自动压缩
            if (string.IsNullOrEmpty(strLimit) && rtf.BaseType != CESEnum_BaseType.esBaseTypeLink)
            {
                var eh = CacheHelper.GetESHome(st, false);
                strLimit = eh.AttLimit;
            }
            int iLimit = 0;
            if (!string.IsNullOrEmpty(strLimit))
            {
                // The first run of digits is the number and the rest of the text is the unit. For
                // example, "10M" gives 10 and "M", which is 10485760 bytes. "512" has an empty
                // unit and stays 512 bytes. An unlisted unit such as "KB" matches no case, so
                // "10KB" yields 10. Text without digits leaves the limit at 0.
                Match m = Regex.Match(strLimit, @"(?<v>\d+)(?<u>.*?)$");
                if (m.Success)
                {
                    iLimit = int.Parse(m.Result("${v}"));
                    switch (m.Result("${u}").ToUpper())
                    {
                        case "K": iLimit = iLimit * 1024; break;
                        case "M": iLimit = iLimit * 1024 * 1024; break;
                        case "G": iLimit = iLimit * 1024 * 1024 * 1024; break;
                        case "T": iLimit = iLimit * 1024 * 1024 * 1024 * 1024; break;
                    }
                }
            }
            return new Tuple<int, string, bool>(iLimit, ext, autoCompress);
        }


        /// <summary>
        /// OpenOrCreate does not truncate an existing file. The only caller here calls this only
        /// when the target file does not yet exist. Entry data is copied in 12040-byte chunks until
        /// Read returns 0.
        /// </summary>
        private void SaveEntry(ZipFile zip, ZipEntry ze, string path)
        {
            if (!Directory.Exists(Path.GetDirectoryName(path)))
            {
                Directory.CreateDirectory(Path.GetDirectoryName(path));
            }
            using (var fs = new FileStream(path, FileMode.OpenOrCreate))
            {
                byte[] bytes = new byte[12040];
                var s = zip.GetInputStream(ze);
                int z;
                while ((z = s.Read(bytes, 0, bytes.Length)) > 0)
                {
                    fs.Write(bytes, 0, z);
                }
                s.Close();
                fs.Close();
            }
        }

        /// <summary>
        /// 保存为多个子文件
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="list">The list.</param>
        /// <returns>ApiResult.</returns>
        /// <exception cref="FileNotFoundException"></exception>
        public ApiResult SaveMultiFiles(string key, List<string> list)
        {
            // The key must be non-empty, must pass IsInsideFolder against the work directory, and
            // must name an existing folder there. Otherwise a FileNotFoundException is thrown.
            if (string.IsNullOrEmpty(key) || !TmpDesignController.IsInsideFolder(st.loginInfo.workDir, Path.Combine(st.loginInfo.workDir, key)) || !Directory.Exists(st.loginInfo.workDir + Path.DirectorySeparatorChar + key))
            {
                throw new FileNotFoundException();
            }
            // The archive is created next to the key folder as "<key>.zip".
            string tmpZip = st.loginInfo.workDir + Path.DirectorySeparatorChar + key + ".zip";
            var zip = ZipFile.Create(tmpZip);
            // All Add calls between BeginUpdate and CommitUpdate are collected, and the entries
            // are written to the archive only at commit.
            zip.BeginUpdate();
            foreach (var item in list)
            {
                // Each listed name maps to its stored "<name>_" file but is added under the plain
                // name, uncompressed (Stored). Names that fail the folder check or do not exist
                // are skipped silently, yet they still count toward the display name and the count
                // below.
                var source = Path.Combine(st.loginInfo.workDir, key, item + "_");
                if (TmpDesignController.IsInsideFolder(st.loginInfo.workDir, source) && System.IO.File.Exists(source))
                {
                    zip.Add(new MSDataSource(new FileStream(source, FileMode.Open)), item, CompressionMethod.Stored, true);
                }
            }
            zip.CommitUpdate();
            zip.Close();
            string zipfn = "";
            foreach (var item in list)
            {

                // The display name is built from the listed names without their extensions,
                // appended through Pubfunc.f_appItemToList with a comma separator.
                Pubfunc.f_appItemToList(Path.GetFileNameWithoutExtension(item), ref zipfn, ",");
            }
            // The suffix counts every listed item. For example, 3 items give " (3).zip", which
            // GetMultiFiles later recognizes through its "(digits).zip" pattern.
            string fix = string.Format(" ({0}).zip", list.Count);
            // A name longer than 100 characters is cut so that the name, the "..." and the suffix
            // total 100. With " (3).zip" (8 characters), 89 characters are kept, then "..." and
            // then the suffix.
            if (zipfn.Length > 100)
            {
                zipfn = zipfn.Substring(0, 100 - fix.Length - 3) + "...";
            }
            return Api(new
            {
                key = Util.MakeRelative(tmpZip),
                fileName = Path.GetFileName(zipfn + fix)
            });

        }

        /// <summary>
        /// 下载多文件中的一个
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="name">The name.</param>
        /// <returns>ActionResult.</returns>
        public ActionResult DownloadMultiFile(string key, string name)
        {
            // The stored file is "<name>_" inside the key folder. It is sent under the plain name
            // only if IsInsideFolder accepts the path and the file exists.
            var fileName = Path.Combine(st.loginInfo.workDir, key, name + "_");
            if (!TmpDesignController.IsInsideFolder(st.loginInfo.workDir, fileName) || !System.IO.File.Exists(fileName))
            {
                throw new FileNotFoundException();
            }
            return _File(fileName, FileContentType, name);
        }
        /// <summary>
        /// 上传多子文件
        /// </summary>
        /// <param name="file">The file.</param>
        /// <param name="key">The key.</param>
        /// <returns>ActionResult.</returns>
        public ApiResult UploadMultiFile(HttpPostedFileBase file, string key)
        {
            // An empty key starts a new group named "t" plus ticks. The client sends the returned
            // key with each following file so that all files of the group land in one folder.
            if (string.IsNullOrEmpty(key))
            {
                key = "t" + DateTime.Now.Ticks;
            }
            if (!TmpDesignController.IsInsideFolder(st.loginInfo.workDir, Path.Combine(st.loginInfo.workDir, key)))
            {
                return Api(-1, @"forbidden 403", null, 403);
            }
            // The group folder is created before the empty-file check, so a post without a file
            // still leaves an empty folder behind.
            if (!Directory.Exists(st.loginInfo.workDir + Path.DirectorySeparatorChar + key))
            {
                Directory.CreateDirectory(st.loginInfo.workDir + Path.DirectorySeparatorChar + key);
            }

            if (file == null)
            {
                return Api(-1, mRm.GetString("R84273"));//"post 空文件";
            }
            if (Util.IsForbiddonUploadFile(file.FileName))
            {
                return Api(-1, @"forbidden 403", null, 403);
            }
            // Path.GetFileName drops any client-side directories. A second file with the same name
            // in the same group replaces the first.
            var fileName = Path.GetFileName(file.FileName);
            file.SaveAs(Path.Combine(st.loginInfo.workDir, key, fileName + "_"));


            return Api(new { key = key, size = file.Length(), name = fileName });
        }

        /// <summary>
        /// 获取文件大小限制
        /// </summary>
        /// <param name="rtId">The rt identifier.</param>
        /// <param name="rtfId">The rtf identifier.</param>
        /// <returns>ApiResult.</returns>
        public ApiResult GetLimit(string rtId, int rtfId)
        {
            var rtflimit = GetFileLimit(rtId, rtfId);
            var iLimit = rtflimit.Item1;
            var ext = rtflimit.Item2;
            // The extension string is split on commas with empty entries dropped, and each part is
            // trimmed, stripped of leading dots, lowercased and given a single dot. For example, "
            // .PDF, jpg,," becomes [".pdf", ".jpg"].
            var exts = ext.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries).Select(t => "." + t.Trim().TrimStart('.').ToLower());
            return Api(new { limit = iLimit, exts = exts, isCompress = rtflimit.Item3 });

        }

        /// <summary>
        /// 获取单个上传文件
        /// </summary>
        /// <param name="src">图表导出文件的相对路径</param>
        /// <param name="no">文件名或者文件路径</param>
        /// <param name="tk">校验码</param>
        /// <returns>文件路径</returns>
        private string GetFile(string src, string no, string tk)
        {
            // The no parameter takes precedence over src. When neither is given, file stays empty,
            // the existence check at the end fails and a FileNotFoundException is thrown.
            string file = "";
            if (!string.IsNullOrEmpty(no))
            {
                //大字段、cache文件
                if (tk != Util.Md5(no + st.loginInfo.sesId))
                {
                    throw new FileNotFoundException();
                }
                // The token must equal the MD5 of no plus the session id, so it only works within
                // the session it was issued for. The first work-directory file whose name begins
                // with no is reused. Otherwise cESM.picToLocal is asked for a local copy.
                var fname = Directory.GetFiles(st.loginInfo.workDir).Where(t => Path.GetFileName(t).StartsWith(no)).FirstOrDefault();
                if (string.IsNullOrEmpty(fname))
                {
                    //取到大字段，保存到cache中
                    var esm = new cESM();
                    esm.Connect(st, "", "");
                    fname = esm.picToLocal(no, 2);
                    if (string.IsNullOrEmpty(fname))
                    {
                        EchoError(esm);
                    }
                }
                file = fname;
            }
            else if (!string.IsNullOrEmpty(src))
            {
                //图表移动端显示
                src = HttpUtility.UrlDecode(src.TrimStart('/'));
                var chartDir = Path.GetFullPath(Util.MapPath("~/chart")).TrimEnd('\\', '/') + Path.DirectorySeparatorChar;
                if (src.StartsWith("chart/") && Path.GetFullPath(Util.MapPath("~/" + src).Replace('\\', '/')).StartsWith(chartDir, StringComparison.OrdinalIgnoreCase))
                {
                    file = Util.MapPath("~/" + src.TrimStart('/'));
                }
                else
                {
                    throw new FileNotFoundException();
                }
            }
            if (!System.IO.File.Exists(file))
            {
                throw new FileNotFoundException();
            }
            return file;
        }


        /// <summary>
        /// 获取附子文件，如无，则返回为空
        /// </summary>
        /// <param name="src">The source.</param>
        /// <param name="no">The no.</param>
        /// <param name="tk">The tk.</param>
        /// <returns>ActionResult.</returns>
        /// <exception cref="FileNotFoundException"></exception>
        public ApiResult GetMultiFiles(string src, string no, string tk)
        {
            // Using no as the folder key lets repeated calls for the same attachment reuse one
            // folder and skip extraction. Calls that pass only src get a fresh ticks-named folder
            // every time.
            var key = !string.IsNullOrEmpty(no) ? no : "t" + DateTime.Now.Ticks;
            var orgFile = GetFile(src, no, tk);
            // The file is treated as an archive when its full path ends in "(digits)", optionally
            // followed by ".zip" (the form SaveMultiFiles produces), or when its name is digits
            // plus ".zip" with an optional L or t prefix. Examples are "L12_a,b (2).zip" and
            // "t638.zip".
            if (Regex.IsMatch(orgFile, @"\(\d+\)(\.zip)?$") || Regex.IsMatch(Path.GetFileName(orgFile), @"^(L|t)?\d+\.zip$"))
            {
                //zip 压缩包
                ZipFile zip = new ZipFile(orgFile);
                // FixZipEncode may replace zip with a new instance reopened under another code
                // page, so zip is only read after this call.
                FixZipEncode(ref zip, orgFile);

                var list = new List<object>();
                // baseDir ends with one separator. Every entry's resolved path must start with it,
                // and entries whose names climb out with ".." are skipped and left out of the
                // returned list.
                var baseDir = Path.GetFullPath(Path.Combine(st.loginInfo.workDir, key)).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;

                foreach (ZipEntry item in zip)
                {
                    if (item.IsFile)
                    {
                        var path = Path.GetFullPath(Path.Combine(st.loginInfo.workDir, key, item.Name + "_"));//同名覆盖
                        if (!path.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase))
                        {
                            continue;
                        }
                        list.Add(new
                        {
                            Name = item.Name,
                            size = item.Size
                        });
                        // An entry whose target already exists is still listed but not extracted
                        // again, so the first stored content is kept.
                        if (!System.IO.File.Exists(path))//文件存在时,不再解压
                        {
                            SaveEntry(zip, item, path);
                        }
                    }
                }

                zip.Close();
                return Api(new
                {
                    key = key,
                    files = list
                });

            }
            else
            {
                //一般文件
                var name = Path.GetFileName(orgFile);
                // A leading "L<digits>_" is removed from plain files. For example,
                // "L12_report.pdf" becomes "report.pdf" before the "_" suffix is added.
                if (Regex.IsMatch(name, @"^L\d+_"))
                {
                    name = Regex.Replace(name, @"^L\d+_", "");
                }
                var path = Path.Combine(st.loginInfo.workDir, key, name + "_");
                if (!Directory.Exists(Path.GetDirectoryName(path)))
                {
                    Directory.CreateDirectory(Path.GetDirectoryName(path));
                }
                // The copy overwrites any earlier one, and the reported size is read from the
                // copy.
                System.IO.File.Copy(orgFile, path, true);
                return Api(new
                {
                    key = key,
                    files = new List<object>() { new { Name = name, size = (new FileInfo(path)).Length } }
                });
            }
        }


        /// <summary>
        /// 修复zip文件乱码问题
        /// </summary>
        /// <param name="zip">The zip.</param>
        private void FixZipEncode(ref ZipFile zip, string path, int codePage = 65001)
        {
            // The method returns at once, with the archive unchanged, as soon as any file entry is
            // flagged as Unicode text. Otherwise a file entry whose name contains an invalid
            // file-name character marks the archive for reopening.
            bool fix = false;
            foreach (ZipEntry item in zip)
            {
                if (item.IsFile)
                {
                    if (item.IsUnicodeText)
                    {
                        return;
                    }
                    else
                    {
                        foreach (var invalidFileNameChar in Path.GetInvalidFileNameChars())
                        {
                            if (item.Name.Contains(invalidFileNameChar.ToString()))
                            {
                                fix = true;
                                break;
                            }
                        }
                    }
                }
            }
            // For archives named "L<digits>_<title>.zip", the title is rebuilt from the entry
            // names the same way SaveMultiFiles builds it. If the rebuilt title differs from the
            // title in the archive name, the entry names are taken as wrongly decoded. For
            // example, "L12_a,b (2).zip" holding a.png and b.png rebuilds "a,b (2)", so nothing
            // changes.
            if (!fix && Regex.IsMatch(Path.GetFileName(path), @"L\d+_(.*?)\.zip$"))
            {
                string fn = Regex.Replace(Path.GetFileNameWithoutExtension(path), @"L\d+_", "");
                //只包含图片时，标题编码错乱
                string fnNew = "";
                foreach (ZipEntry item in zip)
                {
                    if (item.IsFile)
                    {
                        Pubfunc.f_appItemToList(Path.GetFileNameWithoutExtension(item.Name), ref fnNew, ",");
                    }
                }
                // The count comes from zip.Count, while the joined names include file entries
                // only.
                string fix2 = string.Format(" ({0})", zip.Count);

                if (fnNew.Length > 100)
                {
                    // The cut keeps 100 - fix2.Length - 3 characters. With " (2)" that is 93
                    // characters, then "..." and then the suffix.
                    fnNew = fnNew.Substring(0, 100 - fix2.Length - 3) + "...";
                }
                fnNew = fnNew + fix2;
                if (fn != fnNew)
                {
                    fix = true;
                }
            }

            if (fix)
            {
                try
                {
                    // ZipStrings.CodePage is a static, process-wide setting. It is changed only
                    // while the archive is reopened and is restored to the system default in
                    // finally. If reopening throws, the original zip instance is kept.
                    ZipStrings.CodePage = codePage;
                    zip = new ZipFile(path);
                }
                catch
                {

                }
                finally
                {
                    ZipStrings.CodePage = System.Text.Encoding.Default.CodePage;
                }
            }
        }
        /// <summary>
        /// Gets the 图片.
        /// </summary>
        /// <param name="no">The no.</param>
        /// <returns>ImgResult.</returns>
        [Auth(Roles = "Admin,DeptAdmin")]
        public ApiResult GetPic(string no, string tk)
        {
            // The same session-bound MD5 token as in GetFile is required. The name built from the
            // database, the session id and "_pic1_" is passed to CacheHelper.GetPic together with
            // no.
            if (tk != Util.Md5(no + st.loginInfo.sesId))
            {
                throw new FileNotFoundException();
            }
            var sesRt = st.db + "_" + st.loginInfo.sesId + "_pic1_";
            var fileName = Util.MakeRelative(CacheHelper.GetPic(st, no, sesRt));

            return Api(new
            {
                code = no,
                image = fileName
            });

        }



        #region cache




        /// <summary>
        /// Uploads the image.
        /// </summary>
        /// <param name="file">The file.</param>
        /// <returns>ActionResult.</returns>
        public ApiResult UploadImg(HttpPostedFileBase file, int w = 0, int h = 0)
        {

            if (file == null)
            {
                return Api(-1, mRm.GetString("R84273"));//"post 空文件";
            }
            if (Util.IsForbiddonUploadFile(file.FileName))
            {
                return Api(-1, @"forbidden 403", null, 403);
            }

            // Images are stored under the public Images/Upload folder, named by ticks plus the
            // client's lowercased extension.
            var path = "Images/Upload/";
            if (!Directory.Exists(Util.MapPath("~/" + path)))
            {
                Directory.CreateDirectory(Util.MapPath("~/" + path));
            }
            path = path + DateTime.Now.Ticks + Path.GetExtension(file.FileName).ToLower();
            // If either dimension is 0, the original bytes are saved unchanged. Otherwise the
            // image is decoded and resized through Util.Resize to w by h before saving.
            if (w == 0 || h == 0)
            {
                file.SaveAs(Util.MapPath("~/" + path));
                return Api(new
                {
                    path = path
                });
            }
            else
            {
                var ms = new MemoryStream();
                file.CopyTo(ms);
                // CopyTo leaves the stream positioned at its end, so it is rewound before
                // Image.FromStream reads it.
                ms.Position = 0;
                var image = System.Drawing.Image.FromStream(ms);
                image = Util.Resize(image, w, h);
                image.Save(Util.MapPath("~/" + path));
                image.Dispose();
                ms.Close();
                ms.Dispose();
                return Api(new
                {
                    path = path
                });
            }
        }
        /// <summary>
        /// Uploads the icon.
        /// </summary>
        /// <param name="file">The file.</param>
        /// <param name="size">The size.</param>
        /// <param name="type">file|page</param>
        /// <returns>ApiResult.</returns>
        public ApiResult UploadIcon(HttpPostedFileBase file, int size = 0, string type = "")
        {
            // The same word-character rule as in GetIcon keeps the icon subfolder name free of
            // separators. Any other value becomes "default".
            if (!Regex.IsMatch(type, @"^\w+$"))
            {
                type = "default";
            }
            if (file == null)
            {
                return Api(-1, mRm.GetString("R84273"));//"post 空文件";
            }
            if (Util.IsForbiddonUploadFile(file.FileName))
            {
                return Api(-1, @"forbidden 403", null, 403);
            }
            var path = "Images/Icon/" + type + "/";
            if (!Directory.Exists(Util.MapPath("~/" + path)))
            {
                Directory.CreateDirectory(Util.MapPath("~/" + path));
            }
            path = path + DateTime.Now.Ticks + Path.GetExtension(file.FileName).ToLower();
            // A size of 0 keeps the upload as sent. Any other size is resized through Util.Resize
            // to a size by size square.
            if (size == 0)
            {
                file.SaveAs(Util.MapPath("~/" + path));
                return Api(new
                {
                    path = path
                });
            }
            else
            {
                var ms = new MemoryStream();
                file.CopyTo(ms);
                ms.Position = 0;
                var image = System.Drawing.Image.FromStream(ms);
                image = Util.Resize(image, size, size);
                image.Save(Util.MapPath("~/" + path));
                image.Dispose();
                ms.Close();
                ms.Dispose();
                return Api(new
                {
                    path = path
                });
            }
        }
        /// <summary>
        /// 获取导出的文件
        /// </summary>
        /// <param name="tk">The tk.</param>
        /// <returns>ActionResult.</returns>
        public ApiResult ExportResult(string tk)
        {
            return Api(Util.FileResult(Cache, tk));
        }
        #endregion

        #region 移动端  key 无需验证

        /// <summary>
        /// 临时文件下载
        /// </summary>
        /// <param name="key">The key.</param>
        /// <returns>ActionResult.</returns>
        [HttpGet]
        [System.Web.Mvc.AllowAnonymous]
        public ActionResult MbDownloadFile(string key)
        {
            // This lookup uses the key exactly as given. CasePicLinkDownload instead adds
            // Cache.Pre to its key. A missing entry returns NotFound.
            var file = WebCache.Get<CacheFile>(key);
            if (file == null)
            {
                return NotFound();
            }
            if (string.IsNullOrEmpty(file.ContentType))
            {
                file.ContentType = FileContentType;
            }
            // A file path is used only when no in-memory content is stored. Otherwise the content
            // bytes are sent.
            if (file.Content == null && !string.IsNullOrEmpty(file.Path))
            {
                return PhysicalFile(file.Path, file.ContentType, file.Name);
            }
            return File(file.Content, file.ContentType, file.Name);
        }



        /// <summary>
        /// 实体图片或者Link下载
        /// </summary>
        /// <param name="key">加密的 userId、idNo、rcIdMd5 参数串</param>
        /// <returns>ActionResult.</returns>
        [HttpGet]
        [System.Web.Mvc.AllowAnonymous]
        public ActionResult CasePicLinkDownload(string key)
        {

            try
            {
                if (string.IsNullOrEmpty(key))
                {
                    return NotFound();
                }

                // A file already staged under Cache.Pre + key is sent directly, so repeated
                // downloads skip decryption and the database calls.
                var file = WebCache.Get<CacheFile>(Cache.Pre + key);
                if (file == null)
                {
                    // The decrypted text must hold three "name=value" parts joined by "&", in the
                    // order userId, idNo, rcIdMd5. Only the values are taken, and the names are
                    // not checked. Missing parts throw, and the catch below turns that into an
                    // error result.
                    var j = DBHelper.DecryptSM4_2(key, DBHelper.cstEncryptKey);
                    if (string.IsNullOrEmpty(j))
                    {
                        return NotFound();
                    }
                    var arr = j.Split('&');
                    var userId = arr[0].Split('=')[1];
                    var idNo = arr[1].Split('=')[1];
                    var rcIdMd5 = arr[2].Split('=')[1];
                    // An idNo starting with "p" or "P" means a picture, and one starting with "l"
                    // or "L" means a link. Anything else returns NotFound.
                    CESEnum_PicOrLink t =
                        idNo.ToLower().StartsWith("p") ? CESEnum_PicOrLink.ePic : (idNo.ToLower().StartsWith("l") ? CESEnum_PicOrLink.eLink : CESEnum_PicOrLink.none);
                    if (t == CESEnum_PicOrLink.none)
                    {
                        return NotFound();
                    }
                    var fileFix = Util.MapPath("~/chart/");
                    Dictionary<string, string> files = new Dictionary<string, string>();
                    var connLogin = GetConnBeforeLogin("", 0, userId);
                    ESCasePic cp = new ESCasePic();
                    cp.Connect(connLogin, "", "");
                    var picNo = cp.GetRcIdsByNo(t, idNo);

                    if (picNo.Count == 0)
                    {
                        return NotFound();
                    }
                    // The key is accepted only if rcIdMd5 equals the MD5 of one of the record ids
                    // found for idNo.
                    var pt = picNo.Find(o => Pubfunc.MD5_Str(o) == rcIdMd5);
                    if (pt == null)
                    {
                        return NotFound();
                    }
                    if (t == CESEnum_PicOrLink.ePic)
                    {
                        files = cp.GetPicsToLocal(idNo, fileFix, false);
                    }
                    else
                    {
                        files = cp.GetLinksToLocal(idNo, fileFix);
                    }

                    if (!files.ContainsKey(idNo))
                    {
                        return NotFound();
                    }
                    var picFile = files[idNo];
                    // The local file is handed to Util.SaveFile under the key, and the cache is
                    // then read again under Cache.Pre + key. If that second read finds nothing,
                    // the result is NotFound.
                    Util.SaveFile(Cache, null, Path.GetFileName(picFile), "", key, -1, "", "", picFile);
                    //连接后，生成临时下载文件
                    file = WebCache.Get<CacheFile>(Cache.Pre + key);
                    if (file == null)
                    {
                        return NotFound();
                    }

                }
                if (string.IsNullOrEmpty(file.ContentType))
                {
                    file.ContentType = FileContentType;
                }
                if (file.Content == null && !string.IsNullOrEmpty(file.Path))
                {
                    return PhysicalFile(file.Path, file.ContentType, file.Name);
                }
                return File(file.Content, file.ContentType, file.Name);
            }
            catch (Exception e)
            {
                // Any exception in the lookup, decryption or database steps is returned as an
                // error result with the exception message instead of a file.
                return Api(-1, e.Message);
            }

        }

        /// <summary>
        /// 临时文件下载
        /// </summary>
        /// <param name="tk">The tk.</param>
        /// <returns>FileResult.</returns>
        public FileResult DownloadFile(string tk)
        {
            var file = Cache.Get<CacheFile>(tk);
            // The entry is removed right after it is read, so each token serves only one download.
            Cache.Remove<CacheFile>(tk);
            if (string.IsNullOrEmpty(file.ContentType))
            {
                file.ContentType = FileContentType;
            }
            if (file.Content == null && !string.IsNullOrEmpty(file.Path))
            {
                return PhysicalFile(file.Path, file.ContentType, file.Name);
            }
            return File(file.Content, file.ContentType, file.Name);
        }
        #endregion






        #region Resource

        /// <summary>
        /// Resources this instance.
        /// </summary>
        /// <returns>Dictionary&lt;System.String, IDictionary&gt;.</returns>
        [Compress]
        [HttpGet]
        [System.Web.Mvc.AllowAnonymous]
        [OutputCache(VaryByHeader = "Accept-Language;lang", Duration = 3600)]
        public ApiResult Res()
        {
            //先从此环境中取，如无，则取其父亲
            System.Resources.ResourceManager mRm = Resources.res.ResourceManager;
            Dictionary<string, object> dic = new Dictionary<string, object>();
            // When the lowercased culture is not supported but has a region part, the bare
            // language is used if that is supported. For example, "en-gb" falls back to "en".
            var culture = System.Globalization.CultureInfo.CurrentCulture.Name.ToLower();
            //同时支持 en、en-us两种格式时，主资源文件采用 res.resx 和 res.en-US.resx 的文件名;新创建的本地化比如 res.en.resx，将不会作为"primary"资源来考虑。  https://docs.microsoft.com/zh-cn/dotnet/framework/resources/creating-default-and-satellite-assemblies
            if (!supports_langs.ContainsKey(culture) && culture.Contains("-"))
            {
                if (supports_langs.ContainsKey(culture.Split('-')[0]))
                {
                    culture = culture.Split('-')[0];
                }
            }
            System.Globalization.CultureInfo ci = new System.Globalization.CultureInfo(culture);
            // Both flags are true: the resource set is loaded if it is not cached yet, and parent
            // cultures are tried when this culture has no set.
            System.Resources.ResourceSet rs = mRm.GetResourceSet(ci, true, true);
            Dictionary<string, string> dic2 = new Dictionary<string, string>();
            foreach (DictionaryEntry item in rs)
            {
                dic2.Add(item.Key.ToString(), item.Value.ToString());
            }
            //处理日期格式
            dic2.Add("datefmt", System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern);
            dic2.Add("timefmt", "HH:mm:ss");
            // The response holds the strings under the chosen culture name, plus "lang" and
            // "supports". The attributes cache it for an hour, varied by the Accept-Language and
            // lang headers.
            dic.Add(culture, dic2);
            dic.Add("lang", culture);
            dic.Add("supports", supports_langs);
            return Api(dic);
        }
        #endregion
    }
}
