/*
 * Defines a dashboard business object and its list type, and serialises one dashboard to an XML
 * string. ToXml writes the board's own flags and name as attributes of a TmpProp element. It then
 * asks the theme, the component list and the depend-table list for their XML, parses each with one
 * shared XmlDocument and attaches the resulting elements. The theme's ToXml also copies its
 * picture files under savePath. BITheme, ComponentList and DependTables must all be set before
 * ToXml runs, because each is dereferenced without a null check.
 */
using System;
using System.Xml;

/// <summary>
/// List type for dashboards with only a default constructor; all list behaviour comes from the
/// BOList base.
/// </summary>
public class ESBIDashBoards : BOList<ESBIDashBoard>
{
    public ESBIDashBoards()
        : base()
    {
    }
}

public class ESBIDashBoard : cBO
{
    #region 私有变量
    string boardName;
    /// <summary>
    /// createTime starts at DateTime.MinValue rather than the current time. ToXml does not write
    /// the creation fields.
    /// </summary>
    System.DateTime createTime = System.DateTime.MinValue;
    string createUser;
    int createUserId = 0;
    bool onlinePublish = false;
    int onlineRefreshSpan = 0;
    bool reportPublish = false;
    bool sharePublish = false;
    string sharePublishUrl;
    bool status = false;
    int themeId = 0;
    ESBITheme biTheme = null;
    ESBIComponents componentList = null;
    ESBITables dependTables = null;
    #endregion

    #region 公共属性
    /// <summary>
    /// 看板名称
    /// </summary>
    public string BoardName
    {
        get
        {
            return this.boardName;
        }
        set
        {
            this.boardName = value;
        }
    }

    /// <summary>
    /// 创建时间
    /// </summary>
    public DateTime CreateTime
    {
        get
        {
            return this.createTime;
        }
        set
        {
            this.createTime = value;
        }
    }

    /// <summary>
    /// 创建用户名
    /// </summary>
    public string CreateUser
    {
        get
        {
            return this.createUser;
        }
        set
        {
            this.createUser = value;
        }
    }

    /// <summary>
    /// 创建用户ID
    /// </summary>
    public int CreateUserId
    {
        get
        {
            return this.createUserId;
        }
        set
        {
            this.createUserId = value;
        }
    }

    /// <summary>
    /// 是否在线发布
    /// </summary>
    public bool OnlinePublish
    {
        get
        {
            return this.onlinePublish;
        }
        set
        {
            this.onlinePublish = value;
        }
    }

    /// <summary>
    /// 在线刷新间隔
    /// </summary>
    public int OnlineRefreshSpan
    {
        get
        {
            return this.onlineRefreshSpan;
        }
        set
        {
            this.onlineRefreshSpan = value;
        }
    }

    /// <summary>
    /// 是否报表发布
    /// </summary>
    public bool ReportPublish
    {
        get
        {
            return this.reportPublish;
        }
        set
        {
            this.reportPublish = value;
        }
    }

    /// <summary>
    /// 是否分享发布
    /// </summary>
    public bool SharePublish
    {
        get
        {
            return this.sharePublish;
        }
        set
        {
            this.sharePublish = value;
        }
    }

    /// <summary>
    /// 分享链接
    /// </summary>
    public string SharePublishUrl
    {
        get
        {
            return this.sharePublishUrl;
        }
        set
        {
            this.sharePublishUrl = value;
        }
    }

    /// <summary>
    /// 状态：true 激活 false 禁止
    /// </summary>
    public bool Status
    {
        get
        {
            return this.status;
        }
        set
        {
            this.status = value;
        }
    }

    /// <summary>
    /// 主题ID
    /// </summary>
    public int ThemeId
    {
        get
        {
            return this.themeId;
        }
        set
        {
            this.themeId = value;
        }
    }

    /// <summary>
    /// 看板主题对象
    /// </summary>
    public ESBITheme BITheme
    {
        get
        {
            return this.biTheme;
        }
        set
        {
            this.biTheme = value;
        }
    }

    /// <summary>
    /// 看板组件对象列表
    /// </summary>
    public ESBIComponents ComponentList
    {
        get
        {
            return this.componentList;
        }
        set
        {
            this.componentList = value;
        }
    }

    /// <summary>
    /// 组件使用到的系统表清单
    /// </summary>
    public ESBITables DependTables
    {
        get
        {
            return this.dependTables;
        }
        set
        {
            this.dependTables = value;
        }
    }
    #endregion

    public string ToXml(string savePath)
    {
        // One XmlDocument is reused throughout. rootXml is created by it but never added to it, so
        // each later LoadXml replaces the document's content without touching rootXml.
        XmlDocument doc = new XmlDocument();
        XmlElement rootXml = doc.CreateElement("TmpProp");

        rootXml.SetAttribute("BoardName", BoardName);
        // ClassFullName and ObjId come from the cBO base class.
        rootXml.SetAttribute("ClassFullName", ClassFullName);
        // Flags are written as "1" or "0" rather than true or false, so a reader must parse those
        // digits.
        rootXml.SetAttribute("OnlinePublish", OnlinePublish ? "1" : "0");
        rootXml.SetAttribute("OnlineRefreshSpan", OnlineRefreshSpan.ToString());
        rootXml.SetAttribute("ReportPublish", ReportPublish ? "1" : "0");
        rootXml.SetAttribute("SharePublish", SharePublish ? "1" : "0");
        rootXml.SetAttribute("SharePublishUrl", SharePublishUrl);
        rootXml.SetAttribute("Status", Status ? "1" : "0");
        rootXml.SetAttribute("ObjId", ObjId.ToString());
        rootXml.SetAttribute("ObjId_0", ObjId.ToString());

        // The theme markup is parsed into doc, and its root is appended to rootXml. AppendChild
        // moves that element out of the document, so the next LoadXml cannot discard it.
        doc.LoadXml(this.BITheme.ToXml(savePath));
        XmlElement rootXml1 = doc.DocumentElement;
        rootXml.AppendChild(rootXml1);

        // The component-list element becomes the second child of TmpProp, beside the theme
        // element.
        doc.LoadXml(this.ComponentList.ToXml(savePath));
        rootXml1 = doc.DocumentElement;
        rootXml.AppendChild(rootXml1);

        doc.LoadXml(this.DependTables.ToXml());
        // rootXml1 still points at the component-list root here. The table element therefore nests
        // inside the component list rather than sitting directly under TmpProp.
        rootXml1.AppendChild(doc.DocumentElement);
        return rootXml.OuterXml;
    }
}
