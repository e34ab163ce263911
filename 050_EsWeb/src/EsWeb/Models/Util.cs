using System;
using System.Collections;
using System.Collections.Generic;
using System.Configuration;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using System.Web;
using System.Web.Configuration;
using System.Web.Hosting;
using System.Xml;
using CLDBCommon;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace EsWeb.Models
{
    /// <summary>
    /// The site's shared helpers: XML attributes, settings (the appSettings of Web.config), paths under the site,
    /// record sets to tables and pages, and the small conversions the controllers share.
    /// </summary>
    public static class Util
    {
        public static readonly JsonSerializerSettings _jsonSerializerSettings = new JsonSerializerSettings
        {
            ReferenceLoopHandling = ReferenceLoopHandling.Ignore,
            DateFormatString = "yyyy-MM-dd HH:mm:ss"
        };

        #region texts and settings

        /// <summary>The text of key in rm, or dft when the table has none.</summary>
        public static string GetString(System.Resources.ResourceManager rm, string key, string dft)
        {
            string s = null;
            try { s = rm?.GetString(key); } catch (System.Resources.MissingManifestResourceException) { }
            return string.IsNullOrEmpty(s) ? dft : s;
        }

        /// <summary>Puts the arguments in place of the '@' marks of fmt, in order.</summary>
        public static string FmtRes(string fmt, params string[] args)
        {
            if (fmt == null) return "";
            var sb = new StringBuilder();
            int n = 0;
            foreach (char ch in fmt)
            {
                if (ch == '@' && n < args.Length) sb.Append(args[n++]);
                else sb.Append(ch);
            }
            return sb.ToString();
        }

        public static string GetSetting(string key, string dft = "")
        {
            var v = WebConfigurationManager.AppSettings[key];
            return v ?? dft;
        }

        public static int GetSetting(string key, int dft)
        {
            int v;
            return int.TryParse(WebConfigurationManager.AppSettings[key], out v) ? v : dft;
        }

        public static void WriteSetting(string key, string value)
        {
            WriteSetting(new Dictionary<string, string> { { key, value } });
        }

        public static void WriteSetting(IDictionary<string, string> values)
        {
            var cfg = WebConfigurationManager.OpenWebConfiguration(HostingEnvironment.ApplicationVirtualPath ?? "~");
            var settings = cfg.AppSettings.Settings;
            foreach (var kv in values)
            {
                if (settings[kv.Key] == null) settings.Add(kv.Key, kv.Value ?? "");
                else settings[kv.Key].Value = kv.Value ?? "";
            }
            cfg.Save(ConfigurationSaveMode.Modified);
            ConfigurationManager.RefreshSection("appSettings");
        }

        /// <summary>server.ini in the site's bin folder, the file the ES core reads its database from.</summary>
        public static string GetServerIniPath()
        {
            return Path.Combine(HttpRuntime.BinDirectory ?? AppDomain.CurrentDomain.BaseDirectory, "server.ini");
        }

        #endregion

        #region paths

        public static string MapPath(string virtualPath)
        {
            var p = HostingEnvironment.MapPath(virtualPath);
            if (p != null) return p;
            return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, virtualPath.TrimStart('~', '/').Replace('/', Path.DirectorySeparatorChar));
        }

        /// <summary>A physical path under the site made relative to the site's root, with '/' separators.</summary>
        public static string MakeRelative(this string path)
        {
            if (string.IsNullOrEmpty(path)) return "";
            var root = MapPath("~/").TrimEnd('\\', '/');
            var full = Path.GetFullPath(path);
            if (full.StartsWith(root, StringComparison.OrdinalIgnoreCase))
                full = full.Substring(root.Length);
            return full.Replace('\\', '/').TrimStart('/');
        }

        /// <summary>The work folder of the session (chart/&lt;sesId&gt;), created on demand.</summary>
        public static string SesWorkDir(this CESTypeConnState st)
        {
            var dir = !string.IsNullOrEmpty(st.loginInfo.workDir) ? st.loginInfo.workDir : GetChartPath(st.loginInfo.sesId);
            Directory.CreateDirectory(dir);
            return dir;
        }

        public static string SesWorkVirtualDir(CESTypeConnState st)
        {
            return MakeRelative(SesWorkDir(st));
        }

        public static string GetChartPath(string name)
        {
            return Path.Combine(MapPath("~/chart"), name ?? "");
        }

        /// <summary>
        /// What a new password must be, by the login rule of database db (the connection's own when empty): its
        /// least length, mixed case, digits and letters, special characters; null when the rule can't be read.
        /// </summary>
        public static object GetPwdTip(CESTypeConnState st, string db)
        {
            if (!string.IsNullOrEmpty(db)) st.db = db;
            var repo = new ESGlobalSafeRepo();
            repo.Connect(st);
            var rule = repo.GetLoginRule();
            if (rule == null) return null;
            return new { minLen = rule.PwdMinLen, caseMixed = rule.PwdCaseMixed, numCharMixed = rule.PwdNumCharMixed,
                specialChars = rule.PwdHasSpecialChar ? rule.SpecialChars : "" };
        }

        /// <summary>
        /// The database's favicon: the layout's icon (a data URL or Base64 image) written to path when the file is
        /// missing or older than the layout; the file's URL, or "" when the layout has no icon.
        /// </summary>
        public static string GetFavIco(WebSettingLayout layout, string path)
        {
            if (layout == null || string.IsNullOrEmpty(layout.Icon)) return "";
            if (!File.Exists(path) || File.GetLastWriteTime(path) < layout.LastUpdTime)
            {
                Directory.CreateDirectory(Path.GetDirectoryName(path));
                File.WriteAllBytes(path, Convert.FromBase64String(layout.Icon.Substring(layout.Icon.IndexOf(',') + 1)));
            }
            return MakeRelative(path);
        }

        /// <summary>A file outside the site served by FileController.Img: imgs/dynamic/&lt;path in Base64url&gt;.</summary>
        public static string DynamicImgPath(string physicalPath)
        {
            if (string.IsNullOrEmpty(physicalPath)) return "";
            var b64 = Convert.ToBase64String(Encoding.UTF8.GetBytes(physicalPath)).TrimEnd('=').Replace('+', '-').Replace('/', '_');
            return "imgs/dynamic/" + b64;
        }

        public static string DeDynamicImgPath(string dynamicPath)
        {
            if (string.IsNullOrEmpty(dynamicPath)) return "";
            var s = dynamicPath.Substring(dynamicPath.LastIndexOf('/') + 1).Replace('-', '+').Replace('_', '/');
            s = s.PadRight(s.Length + (4 - s.Length % 4) % 4, '=');
            try { return Encoding.UTF8.GetString(Convert.FromBase64String(s)); }
            catch (FormatException) { return ""; }
        }

        /// <summary>Uploads of these kinds can run on the server or in the browser and are refused.</summary>
        public static bool IsForbiddonUploadFile(string fileName)
        {
            var ext = Path.GetExtension(fileName ?? "").TrimStart('.').ToLowerInvariant();
            var forbidden = GetSetting("ForbiddenUploadExt", "asp,aspx,ashx,asmx,asa,cer,cdx,cshtml,vbhtml,config,exe,dll,bat,cmd,com,ps1,vbs,js,jsp,php,htm,html,shtml,svg");
            return ext.Length > 0 && forbidden.Split(',').Any(e => e.Trim().Equals(ext, StringComparison.OrdinalIgnoreCase));
        }

        public static void Save(byte[] data, string path)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(path)));
            File.WriteAllBytes(path, data);
        }

        public static void DeleteOldFileInDir(string dir, int days = 1)
        {
            if (!Directory.Exists(dir)) return;
            foreach (var f in Directory.GetFiles(dir))
                if (File.GetLastWriteTime(f) < DateTime.Now.AddDays(-days))
                    try { File.Delete(f); } catch (IOException) { }
        }

        public static string ReadImageExt(string fileName)
        {
            if (!File.Exists(fileName)) return "";
            var head = new byte[8];
            using (var fs = File.OpenRead(fileName)) fs.Read(head, 0, head.Length);
            if (head[0] == 0xFF && head[1] == 0xD8) return "jpg";
            if (head[0] == 0x89 && head[1] == 'P' && head[2] == 'N' && head[3] == 'G') return "png";
            if (head[0] == 'G' && head[1] == 'I' && head[2] == 'F') return "gif";
            if (head[0] == 'B' && head[1] == 'M') return "bmp";
            return "";
        }

        #endregion

        #region session

        /// <summary>The key of the session's local (SQLite) database: the session id and the database name.</summary>
        public static string localDbKey(CESTypeConnState st)
        {
            return st.loginInfo.sesId + " " + st.db;
        }

        public static string GetIp(HttpRequestBase request, ref string hostName)
        {
            var ip = request.Headers["X-Forwarded-For"];
            if (!string.IsNullOrEmpty(ip)) ip = ip.Split(',')[0].Trim();
            else ip = request.UserHostAddress;
            hostName = request.UserHostName;
            return ip;
        }

        /// <summary>Tells the ES server (the IM channel of the core) about an operation of this session.</summary>
        public static void SendESMsg(CESTypeConnState st, CESEnum_IMesop op, string subject = "", string body = "")
        {
            cSendMessage.SendESMsg(op, subject, body, "", "", "", "", st.loginInfo.userId, st.loginInfo.sesId);
        }

        public static void AddLog(CESTypeConnState st, string funcName, string desc)
        {
            AddLog(st, new ESLogItem(funcName, desc, CESEnum_AppNo.Web));
        }

        public static void AddLog(CESTypeConnState st, ESLogItem item)
        {
            var repo = new ESLogRepo();
            repo.Connect(st);
            repo.Add(item);
        }

        /// <summary>
        /// The columns a list of kind (report, work, works, working, workings, export) shows, as the core's GetData reads
        /// them: the user's field element of that kind (of rtId when one is saved for it) from the option ShowField
        /// (&lt;fields&gt;&lt;field name="…"&gt;&lt;c&gt;col&lt;/c&gt;…&lt;/field&gt;&lt;/fields&gt;), else the default columns (none for a kind
        /// without defaults, such as export).
        /// </summary>
        public static string GetShowField(CESType_UserOption opt, string kind, string rtId)
        {
            var doc = new XmlDocument();
            XmlElement fields = doc.CreateElement("fields");
            if (opt != null && !string.IsNullOrEmpty(opt.ShowField))
            {
                doc.LoadXml(opt.ShowField);
                fields = doc.DocumentElement;
            }
            var field = (XmlElement)(fields.SelectSingleNode("field[@name='" + kind + "' and @rtId='" + rtId + "']") ?? fields.SelectSingleNode("field[@name='" + kind + "']"));
            if (field == null)
                return Controllers.DMController.GetDefaultCol(kind) == "" ? "<field name=\"" + kind + "\" />" : Controllers.DMController.SetDefaultCol(kind, true);
            Controllers.DMController.ReplaceCol(ref field);
            field.SetAttribute("name", kind);
            return field.OuterXml;
        }

        #endregion

        #region XML

        /// <summary>Sets the attribute (true/false as 1/0, enum members as their numbers); the node, for chaining.</summary>
        public static XmlNode SetAttribute(XmlNode node, string name, object value)
        {
            ((XmlElement)node).SetAttribute(name, value == null ? "" : (value is bool b ? (b ? "1" : "0") : value is Enum ? ((int)value).ToString() : Convert.ToString(value, CultureInfo.InvariantCulture)));
            return node;
        }

        public static string GetAttribute(XmlNode node, string name, string dft = "")
        {
            var a = node?.Attributes?[name];
            return a == null ? dft : a.Value;
        }

        public static int GetAttributeInt(XmlNode node, string name, int dft = 0)
        {
            var a = node?.Attributes?[name];
            return a != null && int.TryParse(a.Value, out var v) ? v : dft;
        }

        public static int Attr(XmlNode node, string name, int dft = 0)
        {
            return GetAttributeInt(node, name, dft);
        }

        public static int GetXmlAttrInt(XmlNode node, string name, int dft = 0)
        {
            var a = node?.Attributes?[name];
            return a != null && double.TryParse(a.Value, NumberStyles.Any, CultureInfo.InvariantCulture, out var v) ? (int)v : dft;
        }

        public static bool GetXmlAttrBool(XmlNode node, string name, bool dft = false)
        {
            var a = node?.Attributes?[name];
            if (a == null) return dft;
            var s = a.Value.Trim();
            return s == "1" || s.Equals("true", StringComparison.OrdinalIgnoreCase) || (s != "0" && !s.Equals("false", StringComparison.OrdinalIgnoreCase) && dft);
        }

        public static string GetXmlAttrStr(XmlNode node, string name, string dft = "")
        {
            return GetAttribute(node, name, dft);
        }

        public static string getNodeAttr(this XmlElement node, string name, string dft = "")
        {
            return GetAttribute(node, name, dft);
        }

        public static int getNodeAttr(this XmlElement node, string name, int dft)
        {
            return GetAttributeInt(node, name, dft);
        }

        public static string GetAttribute(this XmlNode node, string name)
        {
            return GetAttribute(node, name, "");
        }

        /// <summary>An XML text as a JSON object (attributes and child elements), for the client.</summary>
        public static object ToXmlNode(string xml)
        {
            if (string.IsNullOrEmpty(xml)) return null;
            var doc = new XmlDocument();
            doc.LoadXml(xml);
            return JObject.Parse(JsonConvert.SerializeXmlNode(doc.DocumentElement));
        }

        /// <summary>An XML text as JSON text (the object ToXmlNode makes of it); empty for an empty text.</summary>
        public static string ToJsonNode(string xml)
        {
            var node = ToXmlNode(xml);
            return node == null ? "" : JsonConvert.SerializeObject(node);
        }

        #endregion

        #region JSON and objects

        /// <summary>The properties of a and b in one object; b's win.</summary>
        public static object Mixin(this object a, object b)
        {
            var o = a == null ? new JObject() : JObject.FromObject(a, JsonSerializer.Create(_jsonSerializerSettings));
            if (b != null) o.Merge(JObject.FromObject(b, JsonSerializer.Create(_jsonSerializerSettings)), new JsonMergeSettings { MergeArrayHandling = MergeArrayHandling.Replace });
            return o;
        }

        public static T Clone<T>(this T obj)
        {
            return JsonConvert.DeserializeObject<T>(JsonConvert.SerializeObject(obj, _jsonSerializerSettings));
        }

        public static List<T> Clone<T>(this List<T> list, bool deep = true)
        {
            return deep ? Clone<List<T>>(list) : new List<T>(list);
        }

        public static object ToJsonObj(string json)
        {
            return string.IsNullOrEmpty(json) ? null : JToken.Parse(json);
        }

        /// <summary>An object (a schedule …) as JSON.</summary>
        public static object ToJsonObj(object obj)
        {
            return obj == null ? null : JToken.FromObject(obj);
        }

        /// <summary>json with the named sections (dotted paths) taken from other.</summary>
        public static string MergeJson(string json, string other, params string[] sections)
        {
            var a = string.IsNullOrEmpty(json) ? new JObject() : JObject.Parse(json);
            var b = string.IsNullOrEmpty(other) ? new JObject() : JObject.Parse(other);
            foreach (var path in sections)
            {
                var v = b.SelectToken(path);
                var parts = path.Split('.');
                JObject parent = a;
                for (int i = 0; i < parts.Length - 1; i++)
                {
                    if (!(parent[parts[i]] is JObject next)) parent[parts[i]] = next = new JObject();
                    parent = next;
                }
                if (v == null) parent.Remove(parts[parts.Length - 1]);
                else parent[parts[parts.Length - 1]] = v.DeepClone();
            }
            return a.ToString(Newtonsoft.Json.Formatting.None);
        }

        public static object GetPropertyValue(object obj, string name)
        {
            var p = obj?.GetType().GetProperty(name, BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase);
            if (p != null) return p.GetValue(obj);
            var f = obj?.GetType().GetField(name, BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase);
            if (f == null && obj is ImportDept d && d.Props.TryGetValue(name, out var t)) return t.ToString();
            return f?.GetValue(obj);
        }

        public static string Val(Enum e)
        {
            return Convert.ToInt32(e).ToString();
        }

        #endregion

        #region strings and numbers

        public static string ClearCrLf(string s)
        {
            return s == null ? "" : s.Replace("\r", "").Replace("\n", "");
        }

        public static string Md5(this string s)
        {
            using (var md5 = MD5.Create())
                return string.Concat(md5.ComputeHash(Encoding.UTF8.GetBytes(s ?? "")).Select(b => b.ToString("x2")));
        }

        /// <summary>The MD5 of a file's bytes (of its name when nameOnly).</summary>
        public static string ComputeMd5(string path, bool nameOnly = false)
        {
            if (nameOnly || !File.Exists(path)) return Md5(Path.GetFileName(path ?? ""));
            using (var md5 = MD5.Create())
            using (var fs = File.OpenRead(path))
                return string.Concat(md5.ComputeHash(fs).Select(b => b.ToString("x2")));
        }

        public static int IntVal(object o, int dft = 0)
        {
            if (o == null || o is DBNull) return dft;
            if (o is int i) return i;
            return double.TryParse(o.ToString(), NumberStyles.Any, CultureInfo.InvariantCulture, out var d) ? (int)d : dft;
        }

        /// <summary>The items of a list written as text, sep between them (empty items dropped).</summary>
        public static List<string> ToList(this string s, char sep)
        {
            return (s ?? "").Split(new[] { sep }, StringSplitOptions.RemoveEmptyEntries).ToList();
        }

        public static List<T> ToList<T>(string s, char sep)
        {
            return ToList(s, sep).Select(x => (T)Convert.ChangeType(x, typeof(T), CultureInfo.InvariantCulture)).ToList();
        }

        /// <summary>The items of a list separated by sep (empty items dropped).</summary>
        public static string[] ToArray(string s, string sep)
        {
            return string.IsNullOrEmpty(s) ? new string[0] : s.Split(new[] { sep }, StringSplitOptions.RemoveEmptyEntries);
        }

        public static int ToInt(this string s, int dft = 0)
        {
            return int.TryParse(s, out var v) ? v : dft;
        }

        public static double ParseDftDouble(object o, double dft = 0)
        {
            if (o == null) return dft;
            var s = o is JValue jv ? Convert.ToString(jv.Value, CultureInfo.InvariantCulture) : o.ToString();
            return double.TryParse(s, NumberStyles.Any, CultureInfo.InvariantCulture, out var v) ? v : dft;
        }

        public static string DftDoubleString(double d)
        {
            return d.ToString(CultureInfo.InvariantCulture);
        }

        public static bool IsNumeric(object o)
        {
            return o != null && double.TryParse(o.ToString(), NumberStyles.Any, CultureInfo.InvariantCulture, out _);
        }

        public static bool IsDate(object o)
        {
            return o != null && DateTime.TryParse(o.ToString(), out _);
        }

        /// <summary>A date as the serial number spreadsheets use (days since 1899-12-30); other text stays.</summary>
        public static string dateToNumStr(string v)
        {
            return DateTime.TryParse(v, out var d) ? d.ToOADate().ToString(CultureInfo.InvariantCulture) : v;
        }

        public static int Pt2Px(float pt)
        {
            return (int)Math.Round(pt * 96 / 72);
        }

        public static double Px2Pt(double px)
        {
            return px * 72 / 96;
        }

        public static bool ItemExists(string list, string item, string sep = ",")
        {
            return !string.IsNullOrEmpty(list) && list.Split(new[] { sep }, StringSplitOptions.None).Contains(item);
        }

        public static bool HasIntersection(string a, string b, string sep = ",")
        {
            if (string.IsNullOrEmpty(a) || string.IsNullOrEmpty(b)) return false;
            var s = new HashSet<string>(a.Split(new[] { sep }, StringSplitOptions.RemoveEmptyEntries));
            return b.Split(new[] { sep }, StringSplitOptions.RemoveEmptyEntries).Any(s.Contains);
        }

        public static List<KeyValuePair<string, string>> ToKeyValuePair(string s, string itemSep, string kvSep)
        {
            var list = new List<KeyValuePair<string, string>>();
            if (string.IsNullOrEmpty(s)) return list;
            foreach (var item in s.Split(new[] { itemSep }, StringSplitOptions.RemoveEmptyEntries))
            {
                int i = item.IndexOf(kvSep, StringComparison.Ordinal);
                list.Add(i < 0 ? new KeyValuePair<string, string>(item, "") : new KeyValuePair<string, string>(item.Substring(0, i), item.Substring(i + kvSep.Length)));
            }
            return list;
        }

        public static string SafeUrl(string s)
        {
            return HttpUtility.UrlEncode(s ?? "");
        }

        /// <summary>Drops the characters of ignore (a field's formatting characters, such as thousands separators) from value.</summary>
        public static void IgnoreChar(string ignore, ref object value)
        {
            if (string.IsNullOrEmpty(ignore) || value == null) return;
            var s = value.ToString();
            foreach (var ch in ignore) s = s.Replace(ch.ToString(), "");
            value = s;
        }

        public static string ToRgbString(string oleColor)
        {
            if (!int.TryParse(oleColor, out var c)) return oleColor;
            return string.Format("rgb({0},{1},{2})", c & 0xFF, (c >> 8) & 0xFF, (c >> 16) & 0xFF);
        }

        /// <summary>A size limit such as "500", "500K" or "2M" in bytes (0 for none).</summary>
        public static int GetFileSizeLimit(string s)
        {
            if (string.IsNullOrWhiteSpace(s)) return 0;
            s = s.Trim().ToUpperInvariant().TrimEnd('B');
            long mul = s.EndsWith("M") ? 1024 * 1024 : s.EndsWith("K") ? 1024 : 1;
            return double.TryParse(s.TrimEnd('M', 'K', 'B'), NumberStyles.Any, CultureInfo.InvariantCulture, out var v) ? (int)(v * mul) : 0;
        }

        /// <summary>The comparison operator of a condition written as text (=, &gt;, like …) or as its number.</summary>
        public static CESEnum_CompOp GetOp(string op)
        {
            if (int.TryParse(op, out var n)) return (CESEnum_CompOp)n;
            return Enum.TryParse(op, true, out CESEnum_CompOp v) ? v : default(CESEnum_CompOp);
        }

        /// <summary>The key words of a search box as the core's like string (words joined by spaces, quotes dropped).</summary>
        public static string ToKeywordFilter(this string kw)
        {
            if (string.IsNullOrWhiteSpace(kw)) return "";
            return string.Join(" ", kw.Replace("'", "").Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries));
        }

        /// <summary>The group filter the client posts (XML, or empty) as the core takes it.</summary>
        public static string ToGroupFilter(this string grp)
        {
            return string.IsNullOrWhiteSpace(grp) ? "" : grp.Trim();
        }

        #endregion

        #region tables

        /// <summary>The rows of a record set as a DataTable; the fields named in linkFlds are kept as text.</summary>
        public static DataTable ToDataTable(this IESRecordset rs, IEnumerable<string> linkFlds = null)
        {
            var dt = new DataTable();
            if (rs == null) return dt;
            int n = rs.fieldCount;
            for (int i = 0; i < n; i++)
            {
                var name = rs.get_fieldName(i);
                if (!dt.Columns.Contains(name)) dt.Columns.Add(name, typeof(object));
            }
            while (!rs.eof)
            {
                var row = dt.NewRow();
                for (int i = 0; i < n && i < dt.Columns.Count; i++)
                {
                    var v = rs.fields(i);
                    row[i] = v ?? DBNull.Value;
                }
                dt.Rows.Add(row);
                rs.MoveNext();
            }
            return dt;
        }

        /// <summary>The rows of a cross table's statistics as a DataTable, each field's column captioned with its alias or name.</summary>
        public static DataTable ToDataTable_Cross(IESRecordset rs, ESRtTable tab)
        {
            var dt = rs.ToDataTable();
            foreach (DataColumn col in dt.Columns)
            {
                var f = FieldOfColumn(tab, col.ColumnName);
                if (f != null) col.Caption = string.IsNullOrEmpty(f.Alias) ? f.Name : f.Alias;
            }
            return dt;
        }

        /// <summary>The values of the table's fields shown in each field's data format (as a word form shows them, XmlWord.SetText).</summary>
        public static DataTable AppendFmt(this DataTable dt, ESRtTable tab, CESTypeConnState st)
        {
            foreach (DataColumn col in dt.Columns)
            {
                var f = FieldOfColumn(tab, col.ColumnName);
                if (f == null || (string.IsNullOrEmpty(f.DataFormat) && f.BaseType != CESEnum_BaseType.esBaseTypeDate)) continue;
                foreach (DataRow row in dt.Rows)
                {
                    if (row[col] != DBNull.Value)
                        row[col] = XmlWord.SetText(new WordData(f.BaseType, f.TimeFmt, row[col]) { DataFormat = f.DataFormat });
                }
            }
            return dt;
        }

        /// <summary>
        /// The table's picture and signature fields (when getPic or getOri) and file fields with a column "&lt;column&gt;_link"
        /// beside each: the site path of the picture, written to the session's folder, or the names of the files.
        /// </summary>
        public static DataTable AppendLinks(this DataTable dt, CESTypeConnState st, ESRtTable tab, bool getPic, bool getOri)
        {
            var picTypes = new[] { CESEnum_SpecialBaseType.pic, CESEnum_SpecialBaseType.signature };
            var linkTypes = new[] { CESEnum_SpecialBaseType.file, CESEnum_SpecialBaseType.files };
            var cols = dt.Columns.Cast<DataColumn>().Select(c => new { c.ColumnName, f = FieldOfColumn(tab, c.ColumnName) }).Where(c => c.f != null).ToList();
            return AppendLinks(dt, st, (getPic || getOri) ? cols.Where(c => picTypes.Contains(c.f.SpecialBaseType)).Select(c => c.ColumnName).ToList() : new List<string>(),
                cols.Where(c => linkTypes.Contains(c.f.SpecialBaseType)).Select(c => c.ColumnName).ToList());
        }

        /// <summary>A query's picture, signature and file fields with their "&lt;column&gt;_link" column (see the table's AppendLinks).</summary>
        public static DataTable AppendLinks(this DataTable dt, CESTypeConnState st, IEnumerable<cESQryFld> flds)
        {
            Func<cESQryFld, string> col = f => string.IsNullOrEmpty(f.Alias) ? f.FldName : f.Alias;
            return AppendLinks(dt, st, flds.Where(f => f.IsPicFld || f.IsSignFld).Select(col).Where(dt.Columns.Contains).ToList(),
                flds.Where(f => f.IsLinkFld).Select(col).Where(dt.Columns.Contains).ToList());
        }

        static DataTable AppendLinks(DataTable dt, CESTypeConnState st, List<string> picCols, List<string> linkCols)
        {
            Func<List<string>, List<string>> nos = cs => dt.Rows.Cast<DataRow>().SelectMany(r => cs.SelectMany(c => Convert.ToString(r[c]).Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries))).Distinct().ToList();
            var picNos = nos(picCols);
            var linkNos = nos(linkCols);
            if (picNos.Count == 0 && linkNos.Count == 0) return dt;
            var casePic = new ESCasePic();
            casePic.Connect(st);
            var pics = picNos.Count == 0 ? new Dictionary<string, string>() : casePic.GetPicsToLocal(string.Join(",", picNos), st.SesWorkDir());
            var links = linkNos.Count == 0 ? new Dictionary<string, string>() : casePic.GetPicLinkFileName(CESEnum_PicOrLink.eLink, string.Join(",", linkNos));
            foreach (var c in picCols.Concat(linkCols))
            {
                var found = picCols.Contains(c) ? pics.ToDictionary(p => p.Key, p => p.Value.MakeRelative()) : links;
                var link = dt.Columns.Contains(c + "_link") ? dt.Columns[c + "_link"] : dt.Columns.Add(c + "_link", typeof(string));
                foreach (DataRow row in dt.Rows)
                    row[link] = string.Join(",", Convert.ToString(row[c]).Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries).Where(found.ContainsKey).Select(n => found[n]));
            }
            return dt;
        }

        /// <summary>The field of the table whose values a data column holds (named F&lt;id&gt;, &lt;id&gt; or the field's name).</summary>
        static ESRtField FieldOfColumn(ESRtTable tab, string col)
        {
            return tab.Fields.FirstOrDefault(f => col == f.LocalName || col == f.Id.ToString() || string.Equals(col, f.Name, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>
        /// As ToDataTable; with treeFlds (the group columns in their order, "F1,F2") only those columns, as MakeTree() reads them.
        /// </summary>
        public static DataTable ToDataTable(this IESRecordset rs, IEnumerable<string> linkFlds, string treeFlds)
        {
            var dt = rs.ToDataTable(linkFlds);
            if (string.IsNullOrEmpty(treeFlds)) return dt;
            return dt.DefaultView.ToTable(false, treeFlds.Split(',').Where(dt.Columns.Contains).ToArray());
        }

        /// <summary>As AppendLinks of a form's table, for the list fields fldIds of a standard list (columns "F12", or by the field's name).</summary>
        public static DataTable AppendLinks(DataTable dt, CESTypeConnState st, ListFlds flds, List<int> fldIds, bool thumbShowInGrid, bool mouseEnterShowPic)
        {
            var pics = new List<string>();
            var links = new List<string>();
            foreach (var f in flds.Where(x => fldIds.Contains(x.FldId)))
            {
                var col = new[] { "F" + f.FldId, f.DispName, f.FldName }.FirstOrDefault(n => !string.IsNullOrEmpty(n) && dt.Columns.Contains(n));
                if (col == null) continue;
                if (f.BaseType == (int)CESEnum_BaseType.esBaseTypePic) pics.Add(col);
                else links.Add(col);
            }
            return AppendLinks(dt, st, pics, links);
        }

        /// <summary>As AppendLinks of a form's table, for the picture columns named in picFlds (comma list).</summary>
        public static DataTable AppendLinks(DataTable dt, CESTypeConnState st, string picFlds)
        {
            return AppendLinks(dt, st, picFlds.Split(',').Where(dt.Columns.Contains).ToList(), new List<string>());
        }

        /// <summary>The standard list's date fields (base type 3) as dates, without a time of day when they hold none.</summary>
        public static void AppendFmt(DataTable dt, CESTypeConnState st, ESStdList std)
        {
            foreach (var f in std.GetStdFlds().Where(x => x.BaseType == (int)CESEnum_BaseType.esBaseTypeDate))
            {
                var col = new[] { "F" + f.FldId, f.DispName, f.FldName }.FirstOrDefault(n => !string.IsNullOrEmpty(n) && dt.Columns.Contains(n));
                if (col == null) continue;
                foreach (DataRow r in dt.Rows)
                {
                    if (r[col] is DateTime d) r[col] = d.ToString(d.TimeOfDay == TimeSpan.Zero ? "yyyy-MM-dd" : "yyyy-MM-dd HH:mm:ss");
                }
            }
        }

        /// <summary>The group (tree path) and the filters (JSON list of MbListFilter) of a standard list as its conditions.</summary>
        public static CESType_DataFilterCond ToGrpCond(string grp, ESStdList std)
        {
            return EsFuncBook.ToGrpCond(grp, std);
        }

        public static CESType_DataFilterCond ToFilterCond(string filter, ESStdList std)
        {
            return EsFuncBook.ToFilterCond(string.IsNullOrEmpty(filter) ? null : JsonConvert.DeserializeObject<List<MbListFilter>>(filter), std);
        }

        /// <summary>
        /// The cells of a book with the client's changes joined in (data: a JSON list of { t sheet, r row, c column,
        /// v value, txt shown text, src source, s state }, URL-encoded when paramsIsEncoded); getTxt formats a
        /// changed value that comes without its text.
        /// </summary>
        public static List<List<List<cell>>> JoinClnArrvToSession(string data, EsWeb.Utility.ESWebCore.WebBookRepo book, bool paramsIsEncoded, bool getTxt)
        {
            var cells = book.m_oXlBookData.cells;
            if (string.IsNullOrEmpty(data)) return cells;
            if (paramsIsEncoded) data = HttpUtility.UrlDecode(data);
            foreach (JObject ht in JArray.Parse(data))
            {
                var cs = cells[(int)ht["t"]][(int)ht["r"]][(int)ht["c"]];
                cs.v = (string)ht["v"];
                if (ht["txt"] != null) cs.txt = (string)ht["txt"];
                else if (getTxt)
                {
                    string v = cs.v, txt = "", style = "";
                    book.moFormat.getValByStyle(cs.fid ?? "", ref v, ref txt, ref style);
                    cs.txt = txt;
                }
                if (!string.IsNullOrEmpty(cs.v) && !string.IsNullOrEmpty((string)ht["src"])) cs.src = (string)ht["src"];
                int s, sOld;
                if (ht["s"] != null && int.TryParse((string)ht["s"], out s) && (!int.TryParse(cs.s, out sOld) || s < sOld)) cs.s = s.ToString();
            }
            return cells;
        }

        /// <summary>Sets the thread's number format (the invariant one, as the database writes numbers, when fmt is null) and returns the one it replaces.</summary>
        public static NumberFormatInfo ChgDftNumberFormats(NumberFormatInfo fmt)
        {
            var culture = (CultureInfo)System.Threading.Thread.CurrentThread.CurrentCulture.Clone();
            var old = culture.NumberFormat;
            culture.NumberFormat = fmt ?? CultureInfo.InvariantCulture.NumberFormat;
            System.Threading.Thread.CurrentThread.CurrentCulture = culture;
            return old;
        }

        /// <summary>
        /// A query's data filter (as cESQry._DataFilterStr2Object reads it) that the fields flds equal the values cond
        /// holds under their alias or name ("|*1+|-0|" between several values); a field that cond does not name is left out.
        /// </summary>
        public static string ToQryCond(this Dictionary<string, string> cond, List<cESQryFld> flds)
        {
            if (cond == null || flds == null) return "";
            var doc = new XmlDocument();
            var root = doc.AppendChild(doc.CreateElement("c"));
            foreach (var f in flds)
            {
                string v;
                if (!cond.TryGetValue(string.IsNullOrEmpty(f.Alias) ? f.FldName : f.Alias, out v) && !cond.TryGetValue(f.FldName, out v)) continue;
                var item = (XmlElement)root.AppendChild(doc.CreateElement("i"));
                item.SetAttribute("rtfId", f.FldId.ToString());
                item.SetAttribute("op1", "=");
                item.SetAttribute("v1", v);
            }
            return root.HasChildNodes ? doc.OuterXml : "";
        }

        /// <summary>The names of the picture, signature and file fields of a query, whose values are attachment codes.</summary>
        public static List<string> GetLinkFldNames(IEnumerable<cESQryFld> flds)
        {
            return flds.Where(f => f.IsPicFld || f.IsSignFld || f.IsLinkFld).Select(f => string.IsNullOrEmpty(f.Alias) ? f.FldName : f.Alias).ToList();
        }

        /// <summary>The names of the picture, signature and file fields of a table, whose values are attachment codes.</summary>
        public static List<string> GetLinkFldNames(IEnumerable<ESRtField> flds)
        {
            var types = new[] { CESEnum_SpecialBaseType.pic, CESEnum_SpecialBaseType.signature, CESEnum_SpecialBaseType.file, CESEnum_SpecialBaseType.files };
            return flds.Where(f => types.Contains(f.SpecialBaseType)).Select(f => f.Name).ToList();
        }

        /// <summary>
        /// One page of a table with its total, as the lists of the client read it; hidden, when given: the columns the
        /// list hides (the core's hiddenCols as a comma list, or the names).
        /// </summary>
        public static object MakeDataPage(this DataTable dt, int page, int size, int total, object hidden = null)
        {
            var result = new Dictionary<string, object>
            {
                { "rows", dt },
                { "page", page },
                { "size", size },
                { "total", total }
            };
            if (hidden != null) result["hidden"] = hidden;
            return result;
        }

        /// <summary>
        /// The rows of a group table (a column per group field, as a form's or list's group tree reads them) as a tree by
        /// its columns: the distinct values of the first column, under each the distinct values of the next in its rows,
        /// and so on; each node { id: the values from the root joined by tabs, text: its value, fld: its column, children }.
        /// </summary>
        public static List<object> MakeTree(this DataTable dt)
        {
            return GroupNodes(dt.Rows.Cast<DataRow>(), dt.Columns.Cast<DataColumn>().ToList(), 0, "");
        }

        static List<object> GroupNodes(IEnumerable<DataRow> rows, List<DataColumn> cols, int level, string path)
        {
            if (level >= cols.Count) return new List<object>();
            return rows.GroupBy(r => Convert.ToString(r[cols[level]])).Select(g => (object)new
            {
                id = path + g.Key,
                text = g.Key,
                fld = cols[level].ColumnName,
                children = GroupNodes(g, cols, level + 1, path + g.Key + "\t")
            }).ToList();
        }

        /// <summary>The rows of table (k, v, fk) as a tree of StdTreeItemParam (Id, Name, Parent, Children).</summary>
        public static List<StdTreeItemParam> MakeTree(this DataTable dt, string key = "k", string text = "v", string parent = "fk")
        {
            var nodes = dt.Rows.Cast<DataRow>().Select(r => new StdTreeItemParam
            {
                Id = Convert.ToString(r[key]),
                Name = Convert.ToString(r[text]),
                Parent = dt.Columns.Contains(parent) ? Convert.ToString(r[parent]) : "",
                Children = new List<StdTreeItemParam>()
            }).ToList();
            return Link(nodes);
        }

        /// <summary>A tree standard's value set as its tree of items (Id = Key, Name = Val, Parent = Fkey).</summary>
        public static List<StdTreeItemParam> MakeTree(ES.ESStdValSet valSet)
        {
            return Link(valSet.Select(v => new StdTreeItemParam { Id = v.Key, Name = v.Val, Parent = v.Fkey, Children = new List<StdTreeItemParam>() }).ToList());
        }

        /// <summary>Each node under its parent; a node whose parent is absent (or itself) is a root.</summary>
        static List<StdTreeItemParam> Link(List<StdTreeItemParam> nodes)
        {
            var byId = nodes.GroupBy(x => x.Id).ToDictionary(g => g.Key, g => g.First());
            var roots = new List<StdTreeItemParam>();
            foreach (var n in nodes)
            {
                if (!string.IsNullOrEmpty(n.Parent) && n.Parent != n.Id && byId.TryGetValue(n.Parent, out var p)) p.Children.Add(n);
                else roots.Add(n);
            }
            return roots;
        }

        /// <summary>The tree standard treeId as CreateLocalData wrote it to the local table Tree_&lt;id&gt; (k, v, fk), as a tree.</summary>
        public static List<StdTreeItemParam> CreateTreeFromLocal(IDBAccessor localDba, int treeId)
        {
            return localDba.SelectTable("Tree_" + treeId, "k,v,fk").ToDataTable().MakeTree("k", "v", "fk");
        }

        /// <summary>The first sheet (or the named one) of a workbook as a table; the first row names the columns when header.</summary>
        public static DataTable ExcelToDataTable(string path, string sheetName = null, bool header = true)
        {
            var dt = new DataTable();
            NPOI.SS.UserModel.IWorkbook wb;
            using (var fs = File.OpenRead(path)) wb = NPOI.SS.UserModel.WorkbookFactory.Create(fs);
            var sh = string.IsNullOrEmpty(sheetName) ? wb.GetSheetAt(0) : wb.GetSheet(sheetName);
            if (sh == null) return dt;
            var fmt = new NPOI.SS.UserModel.DataFormatter();
            int first = sh.FirstRowNum;
            var head = sh.GetRow(first);
            if (head == null) return dt;
            for (int c = 0; c < head.LastCellNum; c++)
            {
                var name = header ? fmt.FormatCellValue(head.GetCell(c)) : "";
                if (string.IsNullOrEmpty(name) || dt.Columns.Contains(name)) name = "Column" + (c + 1);
                dt.Columns.Add(name);
            }
            for (int r = header ? first + 1 : first; r <= sh.LastRowNum; r++)
            {
                var row = sh.GetRow(r);
                if (row == null) continue;
                var dr = dt.NewRow();
                for (int c = 0; c < dt.Columns.Count; c++) dr[c] = fmt.FormatCellValue(row.GetCell(c));
                dt.Rows.Add(dr);
            }
            return dt;
        }

        #endregion

        #region images

        public static Image Resize(Image image, int w, int h)
        {
            var bm = new Bitmap(w, h);
            using (var g = Graphics.FromImage(bm)) g.DrawImage(image, 0, 0, w, h);
            image.Dispose();
            return bm;
        }

        public static string ToBase64ImgData(byte[] b)
        {
            return "data:image/png;base64," + Convert.ToBase64String(b ?? new byte[0]);
        }

        public static string ToBase64ImgData(Image img)
        {
            using (var ms = new MemoryStream())
            {
                img.Save(ms, System.Drawing.Imaging.ImageFormat.Png);
                return ToBase64ImgData(ms.ToArray());
            }
        }

        /// <summary>Shrinks a picture file (at lower JPEG quality, then smaller) until it is at most maxBytes.</summary>
        public static bool CompressImage(string path, long maxBytes)
        {
            if (maxBytes <= 0 || !File.Exists(path)) return false;
            if (new FileInfo(path).Length <= maxBytes) return true;
            var codec = System.Drawing.Imaging.ImageCodecInfo.GetImageEncoders().First(c => c.FormatID == System.Drawing.Imaging.ImageFormat.Jpeg.Guid);
            Image img;
            using (var fs = File.OpenRead(path)) img = Image.FromStream(new MemoryStream(new BinaryReader(fs).ReadBytes((int)fs.Length)));
            for (long q = 80; q >= 10; q -= 10)
            {
                var ps = new System.Drawing.Imaging.EncoderParameters(1);
                ps.Param[0] = new System.Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Quality, q);
                var ms = new MemoryStream();
                img.Save(ms, codec, ps);
                if (ms.Length <= maxBytes || q == 10)
                {
                    img.Dispose();
                    File.WriteAllBytes(path, ms.ToArray());
                    return ms.Length <= maxBytes;
                }
            }
            return false;
        }

        #endregion

        #region cache files and pushes

        /// <summary>Sets (or adds) one property of a cell's pushed information.</summary>
        public static void AppendProp(Dictionary<string, object> info, string key, object value)
        {
            info[key] = value;
        }

        /// <summary>
        /// Keeps a file for a later download under token (a new key when token is empty) and returns the key. The bytes
        /// come from ms, or the file stays at path; progress runs 0–100 while a file is made, -1 when that failed (err); by
        /// default 100 for a file given (bytes or path), 0 (pending) for the empty entry an export leaves until it is done.
        /// </summary>
        public static string SaveFile(UserCache cache, Stream ms, string name, string contentType, string token,
            int? progress = null, string msg = "", string err = "", string path = "")
        {
            if (string.IsNullOrEmpty(token)) token = Guid.NewGuid().ToString("N");
            var file = cache.Get<CacheFile>(token) ?? new CacheFile();
            if (!string.IsNullOrEmpty(name)) file.Name = name;
            if (!string.IsNullOrEmpty(contentType)) file.ContentType = contentType;
            if (ms != null)
            {
                ms.Position = 0;
                var buf = new MemoryStream();
                ms.CopyTo(buf);
                file.Content = buf.ToArray();
            }
            if (!string.IsNullOrEmpty(path)) file.Path = path;
            file.Progress = progress ?? (ms != null || !string.IsNullOrEmpty(path) ? 100 : 0);
            file.Message = msg;
            file.Error = err;
            cache.Set(token, file);
            return token;
        }

        /// <summary>The state of a cached file for the client: its key, name, progress and error.</summary>
        public static object FileResult(UserCache cache, string token)
        {
            var file = cache.Get<CacheFile>(token);
            if (file == null) return new { tk = token, progress = -1, err = "" };
            return new { tk = token, name = file.Name, progress = file.Progress, msg = file.Message, err = file.Error };
        }

        /// <summary>The entries of a zip as name → bytes.</summary>
        public static Dictionary<string, byte[]> UnZipFile(Stream ms)
        {
            var files = new Dictionary<string, byte[]>();
            ms.Position = 0;
            using (var zip = new ICSharpCode.SharpZipLib.Zip.ZipFile(ms) { IsStreamOwner = false })
            {
                foreach (ICSharpCode.SharpZipLib.Zip.ZipEntry e in zip)
                {
                    if (!e.IsFile) continue;
                    using (var s = zip.GetInputStream(e))
                    {
                        var buf = new MemoryStream();
                        s.CopyTo(buf);
                        files[e.Name] = buf.ToArray();
                    }
                }
            }
            return files;
        }

        #endregion

        #region fields

        /// <summary>The ADO.NET type of a core base type.</summary>
        public static Type AdoType(CESEnum_BaseType bt)
        {
            switch (bt)
            {
                case CESEnum_BaseType.esBaseTypeNum: return typeof(double);
                case CESEnum_BaseType.esBaseTypeDate: return typeof(DateTime);
                default: return typeof(string);
            }
        }

        /// <summary>A column name as the system field is spelled (sysRcId …), whatever case the database gave it.</summary>
        public static string GetSysFldNameIgnoreCase(string name)
        {
            foreach (var n in Enum.GetNames(typeof(CESEnum_SysFld)).Concat(Enum.GetNames(typeof(CESEnum_SysFld_WebApi))))
                if (n.Equals(name, StringComparison.OrdinalIgnoreCase)) return n;
            return name;
        }

        /// <summary>The name of the list, tree or other data source a mobile form field takes its input from.</summary>
        public static string GetInputDsName(RtFld fld)
        {
            return fld?.UiProp?.InputDsName ?? "";
        }

        /// <summary>The text fmt with its '@' marks filled in order (as FmtRes).</summary>
        public static string RmFunc(string fmt, params string[] args)
        {
            return FmtRes(fmt, args);
        }

        #endregion

        #region web book cells (sheets, rows and columns counted from 1, as in the template)

        public static cell GetCell(List<List<List<cell>>> cells, int sh, int r, int c)
        {
            return sh >= 1 && sh <= cells.Count ? GetCell(cells[sh - 1], r, c) : null;
        }

        public static cell GetCell(List<List<cell>> rows, int r, int c)
        {
            return r >= 1 && r <= rows.Count ? GetCell(rows[r - 1], c) : null;
        }

        public static cell GetCell(this List<cell> row, int c)
        {
            return row != null && c >= 1 && c <= row.Count ? row[c - 1] : null;
        }

        public static List<cell> GetRow(this List<List<cell>> rows, int r)
        {
            return r >= 1 && r <= rows.Count ? rows[r - 1] : null;
        }

        /// <summary>Puts a cell at row r, column c, adding empty rows and cells up to it.</summary>
        public static void SetCell(List<List<cell>> rows, int r, int c, cell value)
        {
            while (rows.Count < r) rows.Add(new List<cell>());
            var row = rows[r - 1];
            while (row.Count < c) row.Add(new cell());
            row[c - 1] = value;
        }

        /// <summary>Inserts a row so that it becomes row r.</summary>
        public static void InsertRow(this List<List<cell>> rows, int r, List<cell> row)
        {
            rows.Insert(Math.Max(0, Math.Min(r - 1, rows.Count)), row);
        }

        /// <summary>Inserts a cell so that it becomes column c.</summary>
        public static void InsertCell(this List<cell> row, int c, cell value)
        {
            row.Insert(Math.Max(0, Math.Min(c - 1, row.Count)), value);
        }

        #endregion

        #region request and string forms the controllers call

        /// <summary>The request's body as text (the stream is read from its start).</summary>
        public static string GetBody(this HttpRequestBase request)
        {
            var s = request.InputStream;
            s.Position = 0;
            using (var r = new StreamReader(s, request.ContentEncoding ?? Encoding.UTF8, true, 4096, true))
                return r.ReadToEnd();
        }

        public static string UrlDecode(this string s)
        {
            return HttpUtility.UrlDecode(s ?? "");
        }

        public static T ConvertTo<T>(this string s)
        {
            return s == null ? default(T) : (T)Convert.ChangeType(s, typeof(T), CultureInfo.InvariantCulture);
        }

        public static string MD5_Str(this string s)
        {
            return Pubfunc.MD5_Str(s);
        }

        public static bool f_itemExists(this string item, string itemList, string splitChar = ",")
        {
            return Pubfunc.f_itemExists(item, itemList, splitChar);
        }


        /// <summary>Makes the archive store its entry names as UTF-8, so that names in any script survive.</summary>
        public static ICSharpCode.SharpZipLib.Zip.ZipFile UseUnicodeText(this ICSharpCode.SharpZipLib.Zip.ZipFile zip)
        {
            zip.EntryFactory = new ICSharpCode.SharpZipLib.Zip.ZipEntryFactory { IsUnicodeText = true };
            return zip;
        }
        #endregion

        #region the web book's and the mobile forms' helpers

        /// <summary>Writes dt into the sheet from (row, col), its column names first when withHeader; numbers stay numbers.</summary>
        public static void Fill(this NPOI.SS.UserModel.ISheet sheet, int row, int col, bool withHeader, DataTable dt)
        {
            if (withHeader)
            {
                var r = sheet.GetRow(row) ?? sheet.CreateRow(row); row++;
                for (int j = 0; j < dt.Columns.Count; j++) r.CreateCell(col + j).SetCellValue(dt.Columns[j].ColumnName);
            }
            foreach (DataRow dr in dt.Rows)
            {
                var r = sheet.GetRow(row) ?? sheet.CreateRow(row); row++;
                for (int j = 0; j < dt.Columns.Count; j++)
                {
                    var c = r.CreateCell(col + j);
                    object v = dr[j];
                    if (v is IConvertible && !(v is DBNull) && !(v is string) && !(v is DateTime) && !(v is bool) && !(v is char)) c.SetCellValue(Convert.ToDouble(v));
                    else c.SetCellValue(v == DBNull.Value || v == null ? "" : v is DateTime ? ((DateTime)v).ToString("yyyy-MM-dd HH:mm:ss") : v.ToString());
                }
            }
        }

        /// <summary>The value in column col of row row of rs as a date; null when it holds none.</summary>
        public static object getVal(IESRecordset rs, int row, int col)
        {
            object v = ((Array)rs.GetRows(1, row)).GetValue(col, 0);
            DateTime d;
            if (v is DateTime) return v;
            return v != null && v != DBNull.Value && DateTime.TryParse(v.ToString(), out d) ? (object)d : null;
        }

        /// <summary>The numbers of a comma list stored in XML (as JoinNum4Xml writes them); null for an empty text.</summary>
        public static float[] SplitNum4Xml(string s, IFormatProvider fmt)
        {
            if (string.IsNullOrEmpty(s)) return null;
            return s.Split(',').Select(x => float.Parse(x, fmt)).ToArray();
        }

        /// <summary>The numbers as a comma list for XML.</summary>
        public static string JoinNum4Xml(float[] nums, IFormatProvider fmt)
        {
            return nums == null ? "" : string.Join(",", nums.Select(x => x.ToString(fmt)));
        }

        /// <summary>
        /// A mobile form item's input style from its field's kind: a picker over its standard (drop-down, tree,
        /// list; autoComplete where several values or typing are allowed), or the style of its special base type
        /// (sign, qrEncode, addr, url, img, file, ymd) and text otherwise.
        /// </summary>
        public static string GetItemSty(CESEnum_SpecialBaseType sbt, int baseType, CESEnum_StdType stdType, int stdId, bool mia = false)
        {
            if (stdType == CESEnum_StdType.stdSignature || sbt == CESEnum_SpecialBaseType.signature) return "sign";
            if (stdId > 0 && (stdType == CESEnum_StdType.stdDropdown || stdType == CESEnum_StdType.stdTree
                || stdType == CESEnum_StdType.stdList || stdType == CESEnum_StdType.stdDynamic)) return mia ? "autoComplete" : "picker";
            switch (sbt)
            {
                case CESEnum_SpecialBaseType.qrcode: return "qrEncode";
                case CESEnum_SpecialBaseType.location:
                case CESEnum_SpecialBaseType.addr: return "addr";
                case CESEnum_SpecialBaseType.url: return "url";
                case CESEnum_SpecialBaseType.pic: return "img";
                case CESEnum_SpecialBaseType.file:
                case CESEnum_SpecialBaseType.files: return "file";
                case CESEnum_SpecialBaseType.date:
                case CESEnum_SpecialBaseType.dateortime:
                case CESEnum_SpecialBaseType.dateandtime: return "ymd";
            }
            if (baseType == (int)CESEnum_BaseType.esBaseTypeDate) return "ymd";
            if (baseType == (int)CESEnum_BaseType.esBaseTypePic) return "img";
            if (baseType == (int)CESEnum_BaseType.esBaseTypeLink) return "file";
            return "text";
        }

        /// <summary>The display formats of a standard list's fields on the mobile site (ES_DataField.DataFormat by field id).</summary>
        public static Dictionary<int, string> GetStdListFmtMb(CESTypeConnState st, ESStdList list)
        {
            var fmts = new Dictionary<int, string>();
            var ids = (from f in list.GetStdFlds() where f.FldId != 0 select f.FldId).Distinct().ToList();
            if (ids.Count == 0) return fmts;
            cESParams ps = new cESParams();
            for (int i = 0; i < ids.Count; i++) ps.SetInt(i, "FldId" + i, ids[i]);
            string sql = "select FldId, DataFormat from ES_DataField where FldId in (" + string.Join(",", ids.Select(x => "?")) + ")";
            IDBAccessor dba = DBHelper.CreateDba(st);
            using (IESRecordset rs = dba.ExecQuery(sql, ps))
            {
                if (rs == null) throw new Exception(dba.errDescription);
                for (; !rs.eof; rs.MoveNext())
                    if (!string.IsNullOrEmpty(rs.get_fieldsText(1))) fmts[rs.get_fieldsInt(0)] = rs.get_fieldsText(1);
            }
            return fmts;
        }
        #endregion
    }
}
