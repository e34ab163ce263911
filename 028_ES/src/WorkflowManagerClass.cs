/*
 * Holds a workflow link's data and its XML form, a collection of those links that keeps a separate
 * set of deleted links, and plain holders for a task's deadline and role settings. A cWfLink
 * writes its task names, shape name, expression description and joint settings as attributes of
 * one "Link" element, and reads them back. cWfLinks writes every link into a "Links" element. When
 * it reads one back, it reuses any link it already holds with the same shape name and drops links
 * whose shape name is absent from the XML. Deleted links live only in their own dictionary, keyed
 * "TId,TTId", and ToXml never writes them.
 */
using System;
using System.Web;
using System.Web.Services;
using System.Xml;
using System.Collections.Generic;
using System.Xml.Serialization;


using ESBasic;
using ESBasic.ObjectManagement;
using CLDBCommon;

#region cWfLink

[Serializable()]
public class cWfLink
{
    public int PId;
    public int TId;
    public int TTId;
    /// <summary>
    /// Anyone can read the route id, but only code in the same assembly can change it.
    /// </summary>
    public int RouteId {
        get {
            return this.routeId;
        }
        internal set {
            this.routeId = value;
        }
    }


    public string ShapeName = "";
    public string FromTaskName = "";
    public string ToTaskName = "";

    public bool HasExp;
    public string ExpDesc = "";
    public string ExpSpec = "";
    internal string ExpSpecInternal = "";

    public bool Exist;

    public string LinkDesc = "";
    internal string LinkDescInternal = "";
    public CESEnum_wfJointType JointType;
    public int JointNum;
    public CESEnum_wfJointNumType JointNumType;
    private int routeId;
    private int routeId0;
    public int RouteId_0
    {
        get
        {
            return this.routeId0;
        }
        internal set
        {
            this.routeId0 = value;
        }
    }

    /// <summary>
    /// Booleans are written as "1" or "0" and enums as their integer values. PId, TId, TTId, both
    /// route ids, ExpSpec, Exist and the internal fields are not written, so a round trip through
    /// XML does not carry them.
    /// </summary>
    internal XmlElement ToXml(XmlDocument doc)
    {
        XmlElement result;
        try
        {
            XmlElement xmlElement = doc.CreateElement("Link");
            xmlElement.SetAttribute("hasExp", this.HasExp ? "1" : "0");
            xmlElement.SetAttribute("expDesc", this.ExpDesc);
            xmlElement.SetAttribute("JointType", ((int)this.JointType).ToString());
            xmlElement.SetAttribute("JointNum", this.JointNum.ToString());
            xmlElement.SetAttribute("JointNumType", ((int)this.JointNumType).ToString());
            xmlElement.SetAttribute("FromTaskName", this.FromTaskName);
            xmlElement.SetAttribute("ToTaskName", this.ToTaskName);
            xmlElement.SetAttribute("shapeName", this.ShapeName);
            xmlElement.SetAttribute("LinkDesc", this.LinkDesc);
            result = xmlElement;
        }
        catch (System.Exception ex)
        {
            throw ex;
        }
        return result;
    }
    /// <summary>
    /// A missing attribute falls back to 0 or "", so HasExp becomes false and each enum takes its
    /// zero value. Fields that the XML does not carry keep their current values, and
    /// cWfLinks.FromXml relies on this when it reloads a link it already holds.
    /// </summary>
    internal void FromXml(XmlElement node)
    {
        this.HasExp = (Pubfunc.getNodeAttr(node, "hasExp", 0) != 0);
        this.ExpDesc = Pubfunc.getNodeAttr(node, "expDesc", "");
        this.JointType = (CESEnum_wfJointType)Pubfunc.getNodeAttr(node, "JointType", 0);
        this.JointNum = Pubfunc.getNodeAttr(node, "JointNum", 0);
        this.JointNumType = (CESEnum_wfJointNumType)Pubfunc.getNodeAttr(node, "JointNumType", 0);
        this.FromTaskName = Pubfunc.getNodeAttr(node, "FromTaskName", "");
        this.ToTaskName = Pubfunc.getNodeAttr(node, "ToTaskName", "");
        this.ShapeName = Pubfunc.getNodeAttr(node, "shapeName", "");
        this.LinkDesc = Pubfunc.getNodeAttr(node, "LinkDesc", "");
    }
}

#endregion

#region cWfLinks

/// <summary>
/// 迁移表
/// </summary>
public class cWfLinks : BOList<cWfLink>
{
    /// <summary>
    /// AddDelRoute fills this dictionary. It is separate from the list itself, so deleted links
    /// never reach ToXml.
    /// </summary>
    private Dictionary<string, cWfLink> deletedLinks = new Dictionary<string, cWfLink>();

    public Dictionary<string, cWfLink> Deleted {
        get {
            return this.deletedLinks;
        }
    }

    /// <summary>
    /// Links are keyed by ShapeName, so lookups, removal and FromXml matching all use the shape
    /// name.
    /// </summary>
    public void Add(cWfLink item)
    {
        base.Add(item.ShapeName, item, item.RouteId);
    }

    public int DelCount()
    {
        return this.deletedLinks.Count;
    }


    public void RemoveDel(string key)
    {
        this.deletedLinks.Remove(key);
    }

    public cWfLink DelItem(string key)
    {
        cWfLink result = null;
        if (this.deletedLinks.ContainsKey(key))
        {
            result = this.deletedLinks[key];
        }
        return result;
    }


    /// <summary>
    /// The key joins the two task ids, so TId 5 and TTId 8 give "5,8". Adding the same pair twice
    /// makes Dictionary.Add throw an exception. On every other path the method returns true.
    /// </summary>
    public bool AddDelRoute(cWfLink r)
    {
        string key = r.TId.ToString() + "," + r.TTId.ToString();
        this.deletedLinks.Add(key, r);
        return true;
    }

    internal XmlElement ToXml(XmlDocument doc)
    {
        XmlElement result;
        try
        {
            XmlElement xmlElement = doc.CreateElement("Links");
            foreach (cWfLink current in this)
            {
                xmlElement.AppendChild(current.ToXml(doc));
            }
            result = xmlElement;
        }
        catch (System.Exception ex)
        {
            throw ex;
        }
        return result;
    }
    /// <summary>
    /// The first pass loads every Link child. The second pass removes held links whose shape name
    /// has no matching Link element.
    /// </summary>
    internal void FromXml(XmlElement node)
    {
        string text = "";
        cWfLink cWfLink = null;
        foreach (XmlElement xmlElement in node.ChildNodes)
        {
            text = Pubfunc.getNodeAttr(xmlElement, "shapeName", "");
            if (this.ContainsKey(text))
            {
                cWfLink = this.Item(text);
                // The existing object is taken out and added back after its fields are reloaded.
                // This keeps the ids and flags that are held only in memory under the same shape
                // name.
                this.Remove(text);
            }
            else
            {
                cWfLink = new cWfLink();
            }
            cWfLink.FromXml(xmlElement);
            this.Add(cWfLink);
        }
        List<string> list = new List<string>();
        XmlNode xmlNode = null;
        foreach (cWfLink current in this)
        {
            // The query looks for a direct Link child whose shapeName attribute equals this link's
            // shape name.
            xmlNode = node.SelectSingleNode(string.Format("Link[@shapeName='{0}']", current.ShapeName));
            if (xmlNode == null)
            {
                list.Add(current.ShapeName);//xml中没有节点对应则删除此链接
            }
        }
        // Shape names are gathered first and removed afterwards, so the collection is not changed
        // while the loop above walks through it.
        foreach (string current in list)
        {
            this.Remove(current);
        }
    }

}

#endregion

#region CESType_wftDeadLine

/// <summary>
/// CalcDeadline and UpdateRemindTime read these settings. IfDeadLine picks the mode, TdUnit and
/// TdNum give the offset, and DlTime gives the fixed time of day. RmdUnit and RmdNum say how long
/// before the deadline the reminder falls, and ReUnit and ReNum set the repeat step. RmdStartTime
/// and RmdEndTime give the daily window used when IfRmdTime is set. DlRtfId names the field that a
/// field-based deadline reads.
/// </summary>
public class CESType_wftDeadLine
{
    public CESEnum_wfdlType IfDeadLine;//限期模式
    public CESEnum_wftimeUnit TdUnit;
    public int TdNum;
    public int DlDay;//每月几日
    public int DlWk;//每周几
    public DateTime DlTime;
    public CESEnum_wfrmdManner IfRemind;
    public CESEnum_wftimeUnit RmdUnit;
    public int RmdNum;
    public CESEnum_wftimeUnit ReUnit;
    public int ReNum;
    public string DlFldName = "";
    public string DlDtName = "";
    public bool RemindWithMail;

    public bool AutoCommit;
    public bool AutoCommitExecRuleQry = false; //自动提交前是否执行查询


    public int DlRtfId = 0;


    public bool IfRmdTime = false;
    public DateTime RmdStartTime;
    public DateTime RmdEndTime;
}

#endregion


#region CESType_wftRole

public class CESType_wftRole
{
    public int RoleId;
    public CESEnum_wfDeptScope DeptScope;
    public string DeptIds = "";
    public string DeptNames = "";
    public string RoleName = "";
}

#endregion
