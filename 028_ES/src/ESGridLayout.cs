/*
 * Keeps one user's grid layout settings as an XML tree, stored as text in the GridLayout column of
 * an ES_UserOption row keyed by UserId. GetInfo loads that text into the shared _root. The Set
 * methods find or create elements under _root, the Get methods read them back, and Save writes the
 * whole tree. Call GetInfo before making edits that should keep the stored settings.
 */
using System.Xml;

public class ESGridLayout : BOSet
{
    XmlDocument _doc=new XmlDocument();
    public ESGridLayout()
    {
        Init_();
        // Gives a user with no stored layout a usable empty root; GetInfo swaps in the loaded
        // document element.
        _root = _doc.CreateElement("root");
    }
    XmlElement _root;

    public int UserId;

    public int treeWidth
    {
        get
        {
            // The setter recreates a null root so the attribute can be written; the getter returns
            // 0 in that case.
            if(_root == null)
                return 0;
            return Pubfunc.getNodeAttr(_root, "treeWidth", 0);
        }
        set
        {
            if (_root == null)
                _root = _doc.CreateElement("root");
            _root.SetAttribute("treeWidth", value.ToString());
        }
    }

    protected override void Init_()
    {
        SetMainTable("ES_UserOption", "", "", "", "", "");
        AddFldInMain("UserId", CLDBCommon.ESDataTypes.eInt,
          GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
            0, true);
        AddFldInMain("GridLayout", CLDBCommon.ESDataTypes.eText,
          GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",
            0);
    }

    protected override void GetBO_()
    {
    }

    protected override void SetBO_()
    {
    }


    /// <summary>
    /// Only a failed query returns false. If there is no row, or GridLayout is empty, the current
    /// _root is kept and the result is true. Otherwise LoadXml replaces the whole document, which
    /// discards any edits made earlier.
    /// </summary>
    public bool GetInfo(int userId)
    {
        ClearValuesAndFilter();
        MainTable.SetFilter("UserId", userId);
        if (!MainTable.GetOne())
        {
            SetErr(MainTable.ErrInfo);
            return false;
        }
        if (MainTable.RecordNum == 0)
            return true;
        string val = MainTable.GetFldText("GridLayout", 0);
        if (string.IsNullOrEmpty(val))
            return true;
        _doc.LoadXml(val);
        _root = _doc.DocumentElement;
        return true;
    }
    public bool Save(int userId)
    {
        ClearErr();
        ClearValues();
        MainTable.SetFldValue("UserId", userId, userId);
        MainTable.SetFldValue("GridLayout", _root.OuterXml);
        return Update();
    }

    /// <summary>
    /// Returns 0 when the rt element is missing or when its mainHeigth value does not parse as a
    /// double.
    /// </summary>
    public double GetMainHeight(string rtId)
    {
        XmlElement nd = Pubfunc.getNode(_root, string.Format("rt[@id='{0}']", rtId));
        if (nd == null)
            return 0;
        string strH = Pubfunc.getNodeAttr(nd, "mainHeigth", "");
        double module = 0;
        if (double.TryParse(strH, out module))
            return module;
        return 0;
    }
    /// <summary>
    /// The id is written only when the rt element is created; name and mainHeigth are overwritten
    /// on every call.
    /// </summary>
    public void SetMainHeight(string rtId, string rtName, string mainHeigth)
    {
        XmlElement nd = Pubfunc.getNode(_root, string.Format("rt[@id='{0}']", rtId));
        if (nd == null)
        {
            nd = _doc.CreateElement("rt");
            _root.AppendChild(nd);
            nd.SetAttribute("id", rtId);
        }
        nd.SetAttribute("name", rtName);
        nd.SetAttribute("mainHeigth", mainHeigth);
    }

    /// <summary>
    /// Builds the path rt → t → f as needed. Fields match on id and name together, so a new name
    /// under the same id adds another f element. A t element's name is set only when it is created.
    /// Example: ("r1","d1","D","f1","Amount","120") on an empty root yields &lt;rt id="r1"&gt;&lt;t
    /// id="d1" name="D"&gt;&lt;f id="f1" name="Amount" width="120"/&gt;&lt;/t&gt;&lt;/rt&gt;.
    /// </summary>
    public void SetRtFldWidth(string rtId, string dtId,string dtName, string fldId, string fldName, string w)
    {
        XmlElement rt = Pubfunc.getNode(_root, string.Format("rt[@id='{0}']", rtId));
        if (rt == null)
        {
            rt = _doc.CreateElement("rt");
            _root.AppendChild(rt);
            rt.SetAttribute("id", rtId);
        }
        XmlElement dt = Pubfunc.getNode(rt, string.Format("t[@id='{0}']", dtId));
        if (dt == null)
        {
            dt = _doc.CreateElement("t");
            rt.AppendChild(dt);
            dt.SetAttribute("id", dtId);
            dt.SetAttribute("name", dtName);
        }
        XmlElement fld = Pubfunc.getNode(dt, string.Format("f[@id='{0}' and @name='{1}']", fldId, fldName));
        if (fld == null)
        {
            fld = _doc.CreateElement("f");
            dt.AppendChild(fld);
            fld.SetAttribute("id", fldId);
            fld.SetAttribute("name", fldName);
        }
        fld.SetAttribute("width", w);
    }

    /// <summary>
    /// All three outputs are filled in the same document order, so equal positions describe one
    /// field. A missing id or width gives "0". Returns true even when nothing matches.
    /// </summary>
    public bool GetRtFldWidth(string rtId, string dtId, ref string fldIds, ref string fldWs,ref string fldNames)
    {
        fldIds = "";
        fldWs = "";
        fldNames = "";
        XmlNodeList flds = _root.SelectNodes(string.Format("rt[@id ='{0}']/t[@id='{1}']/f", rtId, dtId));
        if (flds.Count == 0)
            return true;
        foreach (XmlElement fld in flds)
        {
            Pubfunc.f_appItemToList(Pubfunc.getNodeAttr(fld, "id", "0"),
              ref fldIds, ",");
            Pubfunc.f_appItemToList(Pubfunc.getNodeAttr(fld, "width", "0"),
              ref fldWs, ",");
            Pubfunc.f_appItemToList(Pubfunc.getNodeAttr(fld, "name", ""),
              ref fldNames, ",");
        }
        return true;
    }

    /// <summary>
    /// Fields match on id alone. The name is written only when the f element is created; later
    /// calls change only the width.
    /// </summary>
    public void SetQryFldName(string qryId, string fldId, string fldName, string w)
    {
        XmlElement qry = Pubfunc.getNode(_root, string.Format("qry[@id='{0}']", qryId));
        if (qry == null)
        {
            qry = _doc.CreateElement("qry");
            _root.AppendChild(qry);
            qry.SetAttribute("id", qryId);
        }
        XmlElement fld = Pubfunc.getNode(qry, string.Format("f[@id='{0}']", fldId));
        if (fld == null)
        {
            fld = _doc.CreateElement("f");
            qry.AppendChild(fld);
            fld.SetAttribute("id", fldId);
            fld.SetAttribute("name", fldName);
        }
        fld.SetAttribute("width", w);
    }

    public bool GetQryFldName(string qryId, ref string fldIds, ref string fldWs)
    {
        fldIds = "";
        fldWs = "";
        XmlNodeList flds = _root.SelectNodes(string.Format("qry[@id ='{0}']/f", qryId));
        if (flds.Count == 0)
            return true;
        foreach (XmlElement fld in flds)
        {
            Pubfunc.f_appItemToList(Pubfunc.getNodeAttr(fld, "id", "0"),
              ref fldIds, ",", false);
            Pubfunc.f_appItemToList(Pubfunc.getNodeAttr(fld, "width", "0"),
              ref fldWs, ",", false);
        }
        return true;
    }
}
