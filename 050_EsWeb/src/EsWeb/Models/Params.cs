using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;

namespace EsWeb.Models
{
    /// <summary>One entry of a menu or subject tree that the client shows.</summary>
    public class MenuItem
    {
        public string Id;
        public string Name;
        public string Type;
        public object Data;
        public string Icon;
        public string Badge;
        public int ClassId;
        public int InsIdx;
        public List<MenuItem> Children = new List<MenuItem>();
    }

    /// <summary>A right granted to a role (AuthBy 0) or a user (AuthBy 1).</summary>
    public class AuthParam
    {
        public int AuthBy { get; set; }
        public int Id { get; set; }
        public string Name { get; set; }
    }

    /// <summary>A designer allowed to change an object (Dgn).</summary>
    public class DgnAuthParam
    {
        public int DesignerId { get; set; }
        public string DesignerName { get; set; }
        public bool Dgn { get; set; }
    }

    /// <summary>A table index as the designer edits it.</summary>
    public class DBIndexModel
    {
        public int Id { get; set; }
        public string Name { get; set; }
        public bool IsClustered { get; set; }
        public bool IsUnique { get; set; }
        public List<DBIndexFldModel> IdxFlds { get; set; } = new List<DBIndexFldModel>();
    }

    /// <summary>A column of a table index as the designer posts it: its field and order (the model binder sets properties,
    /// which CESType_IdxFld lacks).</summary>
    public class DBIndexFldModel
    {
        public int FldId { get; set; }
        public CESEnum_OrdType OrderBy { get; set; }
    }

    /// <summary>A file-server folder to restore (its server, account and path).</summary>
    public class RestoreNfsModel
    {
        public string Name { get; set; }
        public string Ip { get; set; }
        public string Port { get; set; }
        public string WinUser { get; set; }
        public string Pwd { get; set; }
        public string Path { get; set; }
    }

    /// <summary>A whole file-server backup to restore for an application.</summary>
    public class RestoreNfsAllModel : RestoreNfsModel
    {
        public int AppId { get; set; }
        public string BkPath { get; set; }
    }

    /// <summary>A department read from an imported workbook, and the number it gets here.</summary>
    public class ImportExeclESDept
    {
        public string No { get; set; }
        public string FullName { get; set; }
        public string SuperNo { get; set; }
        public string SuperFullName { get; set; }
        public string ExcelDeptNo { get; set; }
        public string NewDeptNo { get; set; }
        public int OrdNum { get; set; }
    }

    /// <summary>The users of an application who are kept from the session time-out (stored as XML in the system settings).</summary>
    public class TimeOutExceptionUsersParam
    {
        public int AppId { get; set; }
        public string UserIds { get; set; }

        public static List<TimeOutExceptionUsersParam> FromXml(string xml)
        {
            var ret = new List<TimeOutExceptionUsersParam>();
            if (string.IsNullOrEmpty(xml)) return ret;
            var doc = new XmlDocument();
            doc.LoadXml(xml);
            foreach (XmlElement x in doc.DocumentElement.ChildNodes.OfType<XmlElement>())
                ret.Add(new TimeOutExceptionUsersParam { AppId = Util.GetAttributeInt(x, "appId"), UserIds = x.GetAttribute("userIds") });
            return ret;
        }

        public static string ToXml(List<TimeOutExceptionUsersParam> list)
        {
            var doc = new XmlDocument();
            var root = doc.AppendChild(doc.CreateElement("apps"));
            foreach (var p in list ?? new List<TimeOutExceptionUsersParam>())
            {
                var x = (XmlElement)root.AppendChild(doc.CreateElement("app"));
                x.SetAttribute("appId", p.AppId.ToString());
                x.SetAttribute("userIds", p.UserIds ?? "");
            }
            return doc.OuterXml;
        }
    }

    /// <summary>A work item of a case.</summary>
    public class WiItemParam
    {
        public string RcId { get; set; }
        public string WiId { get; set; }
    }

    /// <summary>Several work items of one template dealt at once, with the field values to fill.</summary>
    public class BatchDoWiParam
    {
        public string RtId { get; set; }
        public List<WiItemParam> Items { get; set; } = new List<WiItemParam>();
        public Dictionary<string, string> Values { get; set; } = new Dictionary<string, string>();

        /// <summary>The values as the core takes them: &lt;flds&gt;&lt;fld name="…" v="…"/&gt;…&lt;/flds&gt;.</summary>
        public string ToXml()
        {
            var doc = new XmlDocument();
            var root = doc.AppendChild(doc.CreateElement("flds"));
            foreach (var kv in Values ?? new Dictionary<string, string>())
            {
                var x = (XmlElement)root.AppendChild(doc.CreateElement("fld"));
                x.SetAttribute("name", kv.Key);
                x.SetAttribute("v", kv.Value ?? "");
            }
            return doc.OuterXml;
        }
    }

    /// <summary>A table or view of a foreign data source to map.</summary>
    public class DsTableParam
    {
        public int TblId { get; set; }
        public string TblName { get; set; }
        public string Scheme { get; set; }
        public string Disp { get; set; }
        public string Type { get; set; }
    }

    /// <summary>A user's output options for one template: column order, hidden columns and sort.</summary>
    public class DataOptionParam
    {
        public string Id { get; set; }
        public string FldsOrd { get; set; }
        public string HiddenFlds { get; set; }
        public string Ords { get; set; }
    }

    /// <summary>The cell a recalculation starts from.</summary>
    public class CalParamModel
    {
        public int t { get; set; }
        public int r { get; set; }
        public int c { get; set; }
        public int auto { get; set; }
    }

    /// <summary>An attached (computed) field of a table as the designer saves it.</summary>
    public class AttchFldParam
    {
        public string Name { get; set; }
        public string Expr { get; set; }
        public int BindRtfId { get; set; }
    }

    /// <summary>The search settings of an attached field.</summary>
    public class AttchFldInfo
    {
        public int Id { get; set; }
        public int No { get; set; }
        public bool IsFindFld { get; set; }
    }

    /// <summary>A property of a file field bound to another field.</summary>
    public class PropBindModel
    {
        public FldPropType Type { get; set; }
        public int BindRtfId { get; set; }
    }

    /// <summary>Who is told, and how, when a scheduled task of a kind fails.</summary>
    public class ESTaskErrRemind
    {
        public CESEnum_AutoTaskType TaskType { get; set; }
        public string TaskTypeName { get; set; }
        public bool Sms { get; set; }
        public bool Email { get; set; }
        public bool News { get; set; }
        public bool SendToAdmin { get; set; }
        public bool SendToCreator { get; set; }
        public bool SendToOtherAdmin { get; set; }
    }

    /// <summary>A mobile form control's data (a list field split by splitChar, maxOfRow rows, ct its kind).</summary>
    public class FormControlInfo
    {
        public int ct { get; set; }
        public string data { get; set; }
        public string splitChar { get; set; }
        public int maxOfRow { get; set; }
    }

    /// <summary>The site's settings kept as JSON in ESHome.WebSetting: the login page, the home page, the frame's
    /// layout and the ads.</summary>
    public class WebSetting
    {
        public LoginSetting Login { get; set; } = new LoginSetting();
        public HomeLayout Home { get; set; } = new HomeLayout();
        public WebSettingLayout Layout { get; set; } = new WebSettingLayout();
        public List<Ad> Ads { get; set; }
    }

    public class WebSettingLayout
    {
        public string Title { get; set; }
        public string Icon { get; set; }
        public string Theme { get; set; }
        public string MenuPosition { get; set; }
        public string TodoPosition { get; set; }
        public string Styles { get; set; }
        public DateTime LastUpdTime { get; set; }
    }

    /// <summary>The login page's texts and pictures.</summary>
    public class LoginSetting
    {
        public string Title { get; set; }
        public string Logo { get; set; }
        public string Background { get; set; }
        public string Style { get; set; }
    }

    /// <summary>The parts of the home page and where they stand.</summary>
    public class HomeLayout
    {
        public string Layout { get; set; }
        public List<string> Parts { get; set; } = new List<string>();
    }

    /// <summary>One BI site of ESHome.BIUrl (a JSON list): the address users reach the site by, and the BI's URL.</summary>
    public class BIUrlModel
    {
        public string LoginServer { get; set; }
        public string BIUrl { get; set; }
    }

    /// <summary>The mobile login's request (MbLogin IESWebLogin's "login"), with the server it goes to and the answer's error.</summary>
    public class LoginInfoParam
    {
        public string Host { get; set; }
        public int Port { get; set; }
        public string Db { get; set; }
        public string Uid { get; set; }
        public string Pwd { get; set; }
        public bool RememberPwd { get; set; }
        public string VerCode { get; set; }
        public string AppServer { get; set; }
        public int WxAgentId { get; set; }
        public long DingAgentId { get; set; }
        public bool BindWxUid { get; set; }
        public string WxUid { get; set; }
        public bool BindWxOpenId { get; set; }
        public string MiniOpenId { get; set; }
        public string FromMenuId { get; set; }
        public CESEnum_LoginErrResult LoginErr { get; set; }
    }
}
