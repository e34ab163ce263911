/*
 * Describes the fields and sub-tables of a query and the links a query field can open. cESQryFld
 * holds one column's settings; FormatClass is read from its DataFormat XML and LinkType is stored
 * on its cQryFldLinks. cQryFldLinks turns optional-link conditions into a condition string and,
 * through GetLinkRtSpec, into a rule query spec over the field's table. Field lookups by name fall
 * back to a case-insensitive Alias match, and cESQrySubTabs searches every sub-table for a field
 * id.
 */
using System;


public class cQryFldLink
{
	public string LinkRtId = "";
	public string LinkRtName = "";
	public string LinkToUrl = "";
	public CESEnum_linkOpenType LinkEditMode;
	public bool LinkIgnoreFill;
	public bool CheckAuth;
	public string LinkPara = "";
	public string OpCond = "";
	internal string LinkTag = "";
}

public class cQryFldLinks : BOList<cQryFldLink>
{
    public Enum_LinkType LinkType;
    /// <summary>
    /// Returns empty unless LinkType is eLinkOptionalRt and there is at least one link. Each link
    /// with an OpCond adds "OpCond,'RtId'"; of the links without one, only the last RtId is kept
    /// and it is appended at the end. For example, links (x&gt;1, R1) and (none, R2) give
    /// x&gt;1,'R1','R2', placed in parentheses after message text 6450.
    /// </summary>
    public string OpCond()
    {
        if (LinkType != Enum_LinkType.eLinkOptionalRt || Count==0) { return ""; }
        string s = "";
        string anyRTCond = "";
        foreach (cQryFldLink link in this)
        {
            if (string.IsNullOrEmpty(link.OpCond))
            {
                anyRTCond = link.LinkRtId;
            }
            else
            {
                Pubfunc.f_appItemToList(string.Format("{0},'{1}'", link.OpCond, link.LinkRtId), ref s, ",");
            }
        }
        if (!string.IsNullOrEmpty(anyRTCond))
        {
            Pubfunc.f_appItemToList(string.Format("'{0}'", anyRTCond), ref s, ",");
        }
        s = GetErrMsg(6450)+ string.Format("({0})",s);
        return s;
    }

    /// <summary>
    /// Builds a distinct simple rule query over the table of fld.DtId, with one fill item that sets
    /// fld to the OpCond result. It returns "" when there is no condition and throws with the
    /// rule's error description when GetSpec_ returns nothing; otherwise it passes the rule's
    /// relation back through rela. The table is loaded before the condition is checked.
    /// </summary>
    internal string GetLinkRtSpec(CESTypeConnState connState, cESQryFld fld, ref ESType_RuleRelation rela, string spec1 = "", string spec2 = "")
    {
        ESDBTableRepo tableRepo = new ESDBTableRepo();
        tableRepo.Connect(connState, "");
        ESDBTable dbTable = tableRepo.GetOne(fld.DtId);
        string opCond = OpCond();
        if (string.IsNullOrEmpty(opCond))
        {
            return "";
        }

        cRuleQry ruleQry = new cRuleQry();
        ruleQry.IsDistinct = true;          
        ruleQry.RuleType = Enum_RuleType.eRuleQrySimple;
        ruleQry.Dts = dbTable.Name;
        ruleQry.FillManner.Clear();
        new ESRuleQry_FillItem();
        ruleQry.FillManner.Add(fld.FldId, fld.FldName, opCond, Enum_RuleFillOp.esFillOpSetVal);
        string qryLinkRt = "";
        qryLinkRt = ruleQry.GetSpec_(connState, spec1, spec2);
        if (string.IsNullOrEmpty(qryLinkRt))
        {
            throw new Exception(ruleQry.ErrDescription);
        }

        rela = ruleQry.Rela;
        return qryLinkRt;
    }
}

public class cESQryFld
{
	public int FldId;
	public string FldName = "";
	public CESEnum_OrdType OrdType;
	public bool IsFilter;
	public bool IsGrp;
	public CESEnum_BaseType BaseType = CESEnum_BaseType.esBaseTypeString;
	public CESEnum_SpecialBaseType SpecialBaseType;
	public string RealName = "";
	public bool Hidden;
	/// <summary>
	/// Returns the class attribute of the numeral child of the DataFormat root, or 0 when
	/// DataFormat is empty. Setting XmlResolver to null stops external resources from being
	/// resolved. A missing numeral node or a non-numeric class makes the getter throw.
	/// </summary>
	public int FormatClass
	{
		get
		{
               if (!string.IsNullOrEmpty(DataFormat))
                {
                    System.Xml.XmlDocument oxDoc = new System.Xml.XmlDocument();
                    oxDoc.XmlResolver = null;
                    oxDoc.LoadXml(DataFormat);
                    System.Xml.XmlElement xRoot = oxDoc.DocumentElement;
                    xRoot = (System.Xml.XmlElement)xRoot.SelectSingleNode("numeral");
                    return int.Parse(xRoot.GetAttribute("class"));
                }

               return 0;
				
				
			
		}
	}
	public string DataFormat = "";
	public string Alias = "";
	public int Num;
	public int DtId;
	public bool DispTotal;
	public int StdId;
	public cQryFldLinks FldLinks
	{
		get
		{
			return _FldLinks;
		}
		set
		{
			_FldLinks = value;
		}
	}
	private cQryFldLinks _FldLinks = new cQryFldLinks();
    /// <summary>
    /// LinkType is stored on the links collection, so assigning a new FldLinks also changes
    /// LinkType.
    /// </summary>
    public Enum_LinkType LinkType
	{
		get
		{
			return _FldLinks.LinkType;
		}
		set
		{
			_FldLinks.LinkType = value;
		}
	}
	public String OpCondSpecLinkRt = "";
	/// <summary>A picture, a signature, or a file field (its values are attachment codes).</summary>
	public bool IsPicFld { get { return SpecialBaseType == CESEnum_SpecialBaseType.pic; } }
	public bool IsSignFld { get { return SpecialBaseType == CESEnum_SpecialBaseType.signature; } }
	/// <summary>
	/// True for both the file and the files types.
	/// </summary>
	public bool IsLinkFld { get { return SpecialBaseType == CESEnum_SpecialBaseType.file || SpecialBaseType == CESEnum_SpecialBaseType.files; } }
	/// <summary>
	/// For eLinkToURL, returns the first link's URL, which needs at least one link; otherwise joins
	/// every link's LinkRtName with commas.
	/// </summary>
	public string GetLinkRtName()
    {
        string s = "";
        if (LinkType  == Enum_LinkType.eLinkToURL)
        {
            s = FldLinks[0].LinkToUrl;
        }
        else
        {
            for (int i = 0; i < FldLinks.Count; i++)
            {
                Pubfunc.f_appItemToList(FldLinks[i].LinkRtName, ref s, ",", false);
            }
        }
        return s;
    }
}

public class cESQryFlds : BOList<cESQryFld>
{
    /// <summary>
    /// Tries the base collection's name lookup first, then Alias ignoring case, and returns the
    /// first match or null.
    /// </summary>
    public cESQryFld Item(string name)
    {
        cESQryFld s = base.Item(name);
        if (s == null)
        {
            foreach (cESQryFld cqryFld in this)
            {
                if (cqryFld.Alias.Equals(name, StringComparison.OrdinalIgnoreCase))
                {
                    return cqryFld;
                }
            }

            return null;
        }
        else
        {
            return s;
        }
    }
}

public class cESQrySubTab
{
    public int StdId;
    public int DtId;
    public int Num;
    public cESQryFlds Flds = new cESQryFlds();
    /// <summary>The sub-table's data set (its table id, name and alias), as the query's main one is its Ds.</summary>
    public cESQrySubTab Ds { get { return this; } }
    public bool IsDistinct;
    public string Alias = "";
  public int LabelColor=-1;
    public string LabelColorHtml="";
            public string DtName = "";
    public string Expr = "";
    public string JoinCond = "";
    public cESQryFld Fld(int i)
    {
        return Flds.Item(i);
    }
    /// <summary>
    /// Uses the same order as cESQryFlds.Item: the name first, then Alias ignoring case.
    /// </summary>
    public cESQryFld Fld(string fldName)
    {
        cESQryFld s = Flds.Item(fldName);
        if (s == null)
        {
            foreach (cESQryFld cqryFld in Flds)
            {
                if (cqryFld.Alias.Equals(fldName, StringComparison.OrdinalIgnoreCase))
                {
                    return cqryFld;
                }
            }

            return null;
        }
        else
        {
            return s;
        }
    }

    /// <summary>
    /// nameMap has the form old:new, and when DtName equals old it becomes new; for example,
    /// "T1:T2" renames T1 to T2. A non-empty nameMap must contain a colon, or names[1] is out of
    /// range. Passing only other returns without any change.
    /// </summary>
    internal void ReplaceDtName(string nameMap="", string other="")
    {
        if (string.IsNullOrEmpty(nameMap)  && string.IsNullOrEmpty(other))
        {
            return;
        }

        if (!string.IsNullOrEmpty(nameMap))
        {
            string[] names = nameMap.Split(':');
            if (DtName == names[0])
            {
                DtName = names[1];
            }
        }

    }
}

public class cESQrySubTabs : BOList<cESQrySubTab>
{
    /// <summary>
    /// Searches the sub-tables in order and returns the first field with fldId, or null.
    /// </summary>
    public cESQryFld FldById(int fldId)
    {
        if (Count <= 0)
        {
            return null;
        }

        foreach (cESQrySubTab curSubTab in this)
        {
            foreach (cESQryFld fldField in curSubTab.Flds)
            {
                if (fldField.FldId == fldId)
                {
                    return fldField;
                }
            }
        }
        return null;
    }
}
public class cESQrys : BOList<cESQry>
{
}
