/*
 * Describes one field placed in a rectangular cell range (Rf..Rt rows, Cf..Ct columns) of a sheet,
 * and serializes it to and from XML. Most storage-level properties pass straight through to an
 * internal ESDBField. Input standards, field links and property bindings are kept in their own
 * collections. Everything about standards is derived from the standard list, most of it from its
 * first entry. m_Info writes a "Field" element with child nodes for links, the data type, property
 * bindings, standards and id parts. m_Read fills the same properties back from the element's
 * attributes and its "Field" child, and RefreshByDB_ records the stored values once the field is
 * known to exist in the database.
 */
using System;
using System.Linq;
using System.Xml;

public class ESRtField : BOItem
{
    /// <summary>
    /// Standards attached to the field; StdType, HasBindFld, FldIdBinds and the Std* shortcut
    /// properties are all computed from this list on each read.
    /// </summary>
    ESRtFldStds _FldStdList = new ESRtFldStds();
    ESRtFldLinks _FldLinks = new ESRtFldLinks();
    /// <summary>
    /// Backing store for the database-facing properties (name, types, length, key, virtual and
    /// encryption flags); the properties below only forward to it, so replacing this object changes
    /// all of them at once.
    /// </summary>
    internal ESDBField _DBField = new ESDBField();
    ESRtFldPropBinds _PropBinds = new ESRtFldPropBinds();

    public int DtId
    {
        get { return _DBField.DtId; }
        internal set { _DBField.DtId = value;}
    }

    public string DtName
    {
        get { return _DBField.DtName; }
        set { _DBField.DtName = value; }
    }

    public string DtRefName
    {
        get { return _DBField.DtRefName; }
        set { _DBField.DtRefName = value; }
    }

    /// <summary>
    /// BaseFldId is the id of the underlying database field (ESDBField.Id), separate from this
    /// field's own Id.
    /// </summary>
    public int BaseFldId
    {
        get { return _DBField.Id; }
        set { _DBField.Id = value; }
    }

    public CESEnum_BaseType BaseType
    {
        get { return _DBField.BaseType; }
        set { _DBField.BaseType = value; }
    }

    /// <summary>The base type as a number, as the web's forms compare it.</summary>
    public int Type { get { return (int)BaseType; } }

    public string DataType
    {
        get { return _DBField.DataType; }
        set { _DBField.DataType = value; }
    }

    public string InnerType
    {
        get { return _DBField.InnerType; }
        set { _DBField.InnerType = value; }
    }

    public bool IsIdentity
    {
        get { return _DBField.IsIdentity; }
        set { _DBField.IsIdentity = value; }
    }

    public string Name
    {
        get { return _DBField.Name; }
        set { _DBField.Name = value; }
    }
    /// <summary>
    /// Value of Name as it was when RefreshByDB_ last ran; it has no setter here and is only filled
    /// by that method.
    /// </summary>
    public string Name_0
    {
        get { return _DBField.Name_0; }
    }

    public string RealName
    {
        get { return _DBField.RealName; }
        set { _DBField.RealName = value; }
    }

    public bool IsPk
    {
        get { return _DBField.IsPk; }
        set { _DBField.IsPk = value; }
    }

    public string PicType
    {
        get { return _DBField.PicType; }
        set { _DBField.PicType = value; }
    }

    public string RtId = "";
    public int D;

    public int SheetId;

    public int RttId;

    public int L
    {
        get { return _DBField.L; }
        set { _DBField.L = value; }
    }

    /// <summary>
    /// Id is given only internally; LocalName and the XML "Id" attribute derive from it.
    /// </summary>
    public int Id
    {
        get { return _Id; }
        internal set { _Id = value;}
    } 
    int _Id;

    /// <summary>
    /// Id_0 holds the Id as it was when RefreshByDB_ last copied it.
    /// </summary>
    public int Id_0
    {
        get { return _Id_0; }
        internal set { _Id_0 = value; }
    }
    int _Id_0;

    public int No
    {
        get { return _DBField.No; }
        set { _DBField.No = value; }
    }

    public string FullName
    {
        get { return _FullName; }
        internal set { _FullName = value; }
    }
    string _FullName;

    public int HeadMark;
    public bool NotNull;
    public ESRtFldNotNullCond NotNullCond = new ESRtFldNotNullCond();

    public bool IsVirtual
    {
        get { return _DBField.IsVirtual; }
        set { _DBField.IsVirtual = value;}
    }

    public bool IsVirtual_0
    {
        get { return _DBField.IsVirtual_0; }
    }

    public bool IsBindAttch
    {
        get { return _IsBindAttch; }
        set { _IsBindAttch = value; }
    }
    bool _IsBindAttch;

    /// <summary>
    /// DataRng, Rf/Rt and Cf/Ct give the field's cell range on sheet SheetId; OverlapWith compares
    /// the inclusive row and column bounds.
    /// </summary>
    public string DataRng = "";
    public int Rf;
    public int Rt;
    public int Cf;
    public int Ct;
    public bool IsIndex;
    /// <summary>
    /// IsFindFld starts true, but m_Read sets it false whenever the "IsFindFld" attribute is
    /// absent, because it passes 0 as the default.
    /// </summary>
    public bool IsFindFld = true;
    public bool Hidden;
    public bool NoClear;
    public bool Locked;
    public int OrdNo;
    public CESEnum_OrdType OrdType;
    public int GrpNo;  //分组排序：0-无分组；大于0：所属分组号，第一个排序字段的编号为1，以此类推
    public CESEnum_OrdType GrpOrdType;
    public string GrpSortFlds = "";
    public string Alias = "";
    public string Prompt = "";
    public string FillPrompt = "";
    public bool OverPrint;
    public bool NoPrint;
    public bool FldSpecial;
    public bool IsMerge;
    public int MergeDependFld;  //内部使用：排除自合并时合并依赖字段为其他间接依赖字段的情况
    public string MergeDependFldName = "";
    public bool DFApplyToStdList;

    /// <summary>
    /// Local name is "F" followed by the Id, so Id 12 gives "F12".
    /// </summary>
    public string LocalName
    {
        get { return "F" + Id; }
    }

    public string DataFormat = "";
    public string IgnoreChar = "";
    public bool DataEncrypt  //数据加密：保存至数据库前对字段值进行加密
    {
        get { return _DBField.DataEncrypt; }
        set { _DBField.DataEncrypt = value; }
    }

    public bool DataEncrypt_0
    {
        get { return _DBField.DataEncrypt_0; }
        set { _DBField.DataEncrypt_0 = value; }
    }

    public bool DataDecrypt  //数据加密：显示数据库字段值时进行解密
    {
        get { return _DBField.DataDecrypt; }
        set { _DBField.DataDecrypt = value; }
    }

    public bool DataDecrypt_0
    {
        get { return _DBField.DataDecrypt_0; }
        set { _DBField.DataDecrypt_0 = value; }
    }

    public bool IsUrl  //通用超链标记
    {
        get { return _IsUrl; }
        set { _IsUrl = value; }
    }
    bool _IsUrl;
    
    public bool DateAutoPopup = true;
    
    public ESRtFldLinks FldLinks
    {
        get { return _FldLinks; }
    }

    /// <summary>
    /// Link type lives on the links collection, not on the field, and m_Info writes it as an
    /// integer.
    /// </summary>
    public Enum_LinkType LinkType
    {
        get { return _FldLinks.LinkType; }
        set { _FldLinks.LinkType = value; }
    }

    public ESRtFldPropBinds PropBinds
    {
        get { return _PropBinds; }
    }

    internal ESDBField DBField
    {
        get { return _DBField; }
    }

    public string FileSizeLimit
    {
        get { return _FileSizeLimit; }
        internal set { _FileSizeLimit = value; }
    }

    string _FileSizeLimit;

    public string FileExt
    {
        get { return _FileExt; }
        internal set { _FileExt = value; }
    }
    string _FileExt;

    public CESEnum_TimeFmt TimeFmt
    {
        get { return _TimeFmt; }
        internal set { _TimeFmt = value; }
    }
    CESEnum_TimeFmt _TimeFmt;

    public int LocType
    {
        get { return _LocType; }
        internal set { _LocType = value; }
    }
    int _LocType;
   
    public bool Is2dBarcode
    {
        get { return _Is2dBarcode; }
        set { _Is2dBarcode = value; }
    }
    bool _Is2dBarcode;

    public bool IsSignature
    {
        get { return _IsSignature; }
        set { _IsSignature = value; }
    }
    bool _IsSignature;

    public bool IsOCR
    {
        get { return _IsOCR; }
        set { _IsOCR = value; }
    }
    bool _IsOCR;

    public bool DispTotal = true;

    public CESEnum_SpecialBaseType SpecialBaseType
    {
        get { return _SpecialBaseType; }
        internal set { _SpecialBaseType = value; }
    }
    CESEnum_SpecialBaseType _SpecialBaseType;

    public bool AutoCompress
    {
        get { return _AutoCompress; }
        internal set { _AutoCompress = value; }
    }

    bool _AutoCompress;

    /// <summary>
    /// Reduces the list to a single type. Empty gives unknown, and two or more entries give
    /// stdDynamic. A single entry with a non-empty OpCond also gives stdDynamic, and otherwise the
    /// entry's own type is returned. Example: one stdAutoId entry with empty OpCond yields
    /// stdAutoId, so SysType reports BillNo.
    /// </summary>
    public CESEnum_StdType StdType
    {
        get
        {
            if (_FldStdList.Count == 0)
                return CESEnum_StdType.unknown;

            if (_FldStdList.Count > 1) //==2:stdFldId和stdDict合用
                return CESEnum_StdType.stdDynamic;

            if (!string.IsNullOrEmpty(_FldStdList.Item(0).OpCond)) //特殊情况：单一标准须配合字段联动标准约定
                return CESEnum_StdType.stdDynamic;

            return _FldStdList.Item(0).StdType;
        }
    }

    /// <summary>
    /// The field's system role: a field numbered by an auto-id standard is the bill number.
    /// </summary>
    public CESEnum_SysField SysType
    {
        get { return StdType == CESEnum_StdType.stdAutoId ? CESEnum_SysField.BillNo : CESEnum_SysField.none; }
    }

    public ESRtFldStds FldStdList
    {
        get { return _FldStdList; }
        set { _FldStdList = value; }
    }

    /// <summary>
    /// True only for exactly one standard. A 2D barcode, information-collection or OCR standard is
    /// always true. An auto-id standard is true only when at least one bind part is thisCaseVar.
    /// m_Info uses this as the gate for writing idParts.
    /// </summary>
    public bool HasBindFld
    {
        get
        {
            if (_FldStdList.Count == 0)
                return false;

            // Several standards never report bound fields, even if one of them would on its own.
            if (_FldStdList.Count > 1)
                return false;

            ESRtFldStd fldStd = _FldStdList.Item(0);

            if (fldStd.StdType == CESEnum_StdType.std2dBarcode
                || fldStd.StdType == CESEnum_StdType.stdInfoCollection
                || fldStd.StdType == CESEnum_StdType.stdOCR)
            {
                return true;
            }

            if (fldStd.StdType == CESEnum_StdType.stdAutoId)
            {
                foreach (ESRtFldStd_BindTo bindTo in fldStd.BindList)
                {
                    if (bindTo.Type == CESEnum_IdPartType.thisCaseVar)
                        return true;
                }
            }

            return false;
        }
    }

    /// <summary>
    /// Returns a new empty list when there are no standards, so callers can enumerate without a
    /// null check; otherwise it returns the first standard's binds, not a copy.
    /// </summary>
    public ESRtFldStdBindList FldIdBinds
    {
        get
        {
            if (_FldStdList.Count == 0)
                return new ESRtFldStdBindList();

            return _FldStdList[0].BindList;
        }
    }

    /// <summary>
    /// Joins the name of every standard, not only the first, through Pubfunc.f_appItemToList with a
    /// comma separator; an empty list gives "".
    /// </summary>
    public string StdName
    {
        get
        {
            string stdNames = "";
            foreach (ESRtFldStd std in _FldStdList)
            {
                Pubfunc.f_appItemToList(std.StdName, ref stdNames, ",", false);
            }
            return stdNames;
        }
    }

    /// <summary>
    /// This and the shortcut properties below read only the first standard and fall back to a fixed
    /// value when the list is empty.
    /// </summary>
    public int StdId
    {
        get
        {
            if (_FldStdList.Count == 0)
                return 0;

            return _FldStdList[0].StdId;
        }
    }

    public bool StdMia
    {
        get
        {
            // Unlike the other shortcuts, an empty list yields true here.
            if (_FldStdList.Count == 0)
                return true;

            return _FldStdList[0].StdMia;
        }
    }

    public bool TreeSeparateFill
    {
        get
        {
            if (_FldStdList.Count == 0)
                return false;

            return _FldStdList[0].TreeSeparateFill;
        }
    }

    public bool MultiSel
    {
        get
        {
            if (_FldStdList.Count == 0)
                return false;

            return _FldStdList[0].MultiSel;
        }
    }

    public bool CheckDescendant
    {
        get
        {
            if (_FldStdList.Count == 0)
                return false;

            return _FldStdList[0].CheckDescendant;
        }
    }

    public string StdFilter
    {
        get
        {
            if (_FldStdList.Count == 0)
                return "";

            return _FldStdList[0].StdFilter;
        }
    }

    public string StdFilterSpec
    {
        get
        {
            if (_FldStdList.Count == 0)
                return "";

            return _FldStdList[0].StdFilterSpec;
        }
    }

    public string ListFill
    {
        get
        {
            if (_FldStdList.Count == 0)
                return "";

            return _FldStdList[0].ListFill;
        }
    }

    public string ListGrpSpec
    {
        get
        {
            if (_FldStdList.Count == 0)
                return "";

            return _FldStdList[0].ListGrpSpec;
        }
    }

    public bool InputFingerPrint;
    public CESEnum_RtnTypeOnFpMatched RtnTypeOnFpMatched;
    public string RtnOnFpMatched = "";
    public string RtnOnFpMatchFail="";
    public CESEnum_ScopeOfFpMatch ScopeOfFpMatch;
    public int RtfIdForFpMatch;
    public CESEnum_FldMeanForFpMatch FldMeanForFpMatch;

    public int FpTmpSource;
    internal string m_FpTmpTable = "";
    internal string m_FpTmpFld = "";
    internal string m_ShowFld = "";
    public int FpTmpTable;
    public int FpTmpFldId;
    public int ShowFld;
    public bool FilterNoMatch;
    public bool ChgLinkOpCond;
    public string OpCondSpec = "";
    public string OpCondSpecLinkRt = "";
    #region 私有方法

    /// <summary>
    /// Copies Id, Name, InnerType, IsPk and IsVirtual into their _0 snapshots and sets ExistsInDB,
    /// so it must run after those values match the stored row; later edits can then be compared
    /// with the snapshot.
    /// </summary>
    internal override void RefreshByDB_()
    {
        Id_0 = Id;
        DBField.Name_0 = Name;
        DBField.InnerType_0 = InnerType; 
        DBField.IsPk_0 = IsPk;
        DBField.IsVirtual_0=IsVirtual;
        ExistsInDB = true;
    }

    /// <summary>
    /// Reports whether another field's cell range shares at least one cell with this one on the
    /// same RtId and sheet. A field with the same Id and Name counts as itself and never overlaps.
    /// </summary>
    public bool OverlapWith(ESRtField f)
    {
        if (RtId != f.RtId)
            return false;

        if (SheetId != f.SheetId)
            return false;

        if (Id == f.Id && Name == f.Name)  //跳过自己
            return false;

        bool lineDrill;
        bool columnDrill;

        // Closed intervals overlap when either start lies inside the other interval. Example: rows
        // 2..5 against 4..8 gives 2<=4<=5, so the rows overlap.
        if (Rf <= f.Rf && f.Rf <= Rt || f.Rf <= Rf && Rf <= f.Rt)
            lineDrill = true;
        else
            lineDrill = false;

        // Same test on columns. Example: columns 1..1 against 3..3 fails both checks (3 is not
        // <=1, and 1 is not >=3), so there is no overlap even if the rows meet.
        if (Cf <= f.Cf && f.Cf <= Ct || f.Cf <= Cf && Cf <= f.Ct)
            columnDrill = true;
        else
            columnDrill = false;


        if (lineDrill)
            if (columnDrill)
                return true;

        return false;
    }

    /// <summary>
    /// Builds the field's "Field" element in doc. Scalar settings become attributes, with booleans
    /// written as "1"/"0" and enums as their integer values. Then the child nodes are added in this
    /// order: FldLinks, the database field's own element, fldPropBinds, FldStds and idParts. m_Read
    /// reads the same attribute names, so renaming one here breaks round trips.
    /// </summary>
    internal XmlElement m_Info(XmlDocument doc)
    {
        XmlElement fldLinks;
        XmlElement fldLink;

        //主节点(字段信息)
        XmlElement f = doc.CreateElement("Field");

        #region 设置主节点属性
        // StdType is computed from the standard list at this moment, not stored.
        f.SetAttribute("StdType", ((int)StdType).ToString());

        f.SetAttribute("RtfNo", No.ToString());
        f.SetAttribute("SheetId", SheetId.ToString());  
        f.SetAttribute("DataRng", DataRng);
        f.SetAttribute("Rf", Rf.ToString());
        f.SetAttribute("Rt", Rt.ToString());   
        f.SetAttribute("Cf", Cf.ToString());    
        f.SetAttribute("Ct", Ct.ToString());  
        f.SetAttribute("IsIndex", IsIndex ? "1" : "0");   
        f.SetAttribute("FullName", FullName);
        f.SetAttribute("NotNull", NotNull ? "1" : "0");
        f.SetAttribute("NotNullCond", NotNullCond.Cond);
        f.SetAttribute("NotNullCondSpec", NotNullCond.Spec);
        f.SetAttribute("NotNullCondDistinct", NotNullCond.Distinct ? "1" : "0");
        // Some attribute names differ from property names (IfHidden, FldAlias, FldPrompt, RtfNo,
        // Len, FldId); m_Read uses the same spellings.
        f.SetAttribute("IfHidden", Hidden ? "1" : "0");
        f.SetAttribute("NoClear", NoClear ? "1" : "0");
        f.SetAttribute("Locked", Locked ? "1" : "0"); 
        f.SetAttribute("FldAlias", Alias);
        f.SetAttribute("FldPrompt", Prompt);
        f.SetAttribute("FillPrompt", FillPrompt);
        f.SetAttribute("HeadMark", HeadMark.ToString()); 
        f.SetAttribute("OrdNo", OrdNo.ToString());
        f.SetAttribute("OrdType", ((int)OrdType).ToString());
        f.SetAttribute("GrpNo", GrpNo.ToString());
        f.SetAttribute("GrpOrdType", ((int)GrpOrdType).ToString());
        f.SetAttribute("GrpSortFlds", GrpSortFlds);
        f.SetAttribute("IsFindFld", IsFindFld ? "1" : "0");
        f.SetAttribute("Name", Name);
        f.SetAttribute("LinkType", ((int)LinkType).ToString());
        f.SetAttribute("IsMerge", IsMerge ? "1" : "0");
        // The merge dependency is written by name (MergeDependFldName); the numeric MergeDependFld
        // is not written.
        f.SetAttribute("MergeDependFld", MergeDependFldName);
        f.SetAttribute("Id", Id.ToString());
        f.SetAttribute("FldSpecial", FldSpecial ? "1" : "0");
        f.SetAttribute("InputFingerPrint", InputFingerPrint ? "1" : "0");
        f.SetAttribute("RtnTypeOnFpMatched", ((int)RtnTypeOnFpMatched).ToString()); 
        f.SetAttribute("RtnOnFpMatched", RtnOnFpMatched);
        f.SetAttribute("RtnOnFpMatchFail", RtnOnFpMatchFail);
        f.SetAttribute("ScopeOfFpMatch", ((int)ScopeOfFpMatch).ToString());
        f.SetAttribute("RtfIdForFpMatch", RtfIdForFpMatch.ToString());
        f.SetAttribute("FldMeanForFpMatch", ((int)FldMeanForFpMatch).ToString());
        f.SetAttribute("FpTmpSource", FpTmpSource.ToString());
        
        f.SetAttribute("Len", L.ToString());
        f.SetAttribute("FldId", BaseFldId.ToString()); //FldId属性
        f.SetAttribute("IsVirtual", IsVirtual ? "1" : "0");
        f.SetAttribute("DateAutoPopup", DateAutoPopup ? "1" : "0");
        f.SetAttribute("DataEncrypt", DataEncrypt ? "1" : "0"); 
        f.SetAttribute("DataDecrypt", DataDecrypt ? "1" : "0"); //数据解密
        // The three table, field and show-field names are written only when FpTmpSource is 1;
        // m_Read still reads FpTmpFld and ShowFld, and gets "" if they are absent.
        if (FpTmpSource == 1)
        {
            f.SetAttribute("FpTmpTable", m_FpTmpTable);
            f.SetAttribute("FpTmpFld", m_FpTmpFld);
            f.SetAttribute("ShowFld", m_ShowFld);
        }
        f.SetAttribute("DataFormat", DataFormat);
        f.SetAttribute("DFApplyToStdList", DFApplyToStdList ? "1" : "0");
        f.SetAttribute("OverPrint", OverPrint ? "1" : "0");
        f.SetAttribute("NoPrint", NoPrint ? "1" : "0");;
        f.SetAttribute("DispTotal", DispTotal ? "1" : "0");
        #endregion

        #region 加入联动信息

        // The FldLinks element is appended even when there are no links, so readers always find
        // the node.
        fldLinks = doc.CreateElement("FldLinks");
        f.AppendChild(fldLinks);
        fldLink = null;

        foreach (ESRtFldLink link in FldLinks)
        {
            fldLink = doc.CreateElement("FldLink");
            fldLinks.AppendChild(fldLink);
            fldLink.SetAttribute("LinkRtName", link.LinkRtName);
            fldLink.SetAttribute("LinkUrl", link.LinkToUrlDesc);
            fldLink.SetAttribute("LinkEditMode", ((int)link.LinkEditMode).ToString());
            fldLink.SetAttribute("LinkIgnoreFill", link.LinkIgnoreFill ? "1" : "0");
            fldLink.SetAttribute("opCond", link.OpCond);
            fldLink.SetAttribute("CheckAuth", link.CheckAuth ? "1" : "0");
            fldLink.SetAttribute("LinkPara", link.LinkPara);
            fldLink.SetAttribute("CloseOriCase", link.CloseOriCase ? "1" : "0");
            fldLink.SetAttribute("SaveOriCase", link.SaveOriCase ? "1" : "0");
        }

        #endregion

        //加入dataType节点
        f.AppendChild(DBField.ToXmlElement(doc));

        // Predefined (internal) fields get no extra dataType attributes.
        if (!DBField.PreDefined)  //内部字段不需加附加信息
        {
            #region dataType 节点附加信息
            // Looks up a dataType node by this path relative to f; the extra attributes are added
            // only if such a node is found.
            XmlNode dataTypeNode = f.SelectSingleNode("Field/dataType");

            if (dataTypeNode != null)
            {
                dataTypeNode.Attributes.Append(doc.CreateAttribute("IgnoreChar")).Value=IgnoreChar;
                dataTypeNode.Attributes.Append(doc.CreateAttribute("FileSizeLimit")).Value=FileSizeLimit;
                dataTypeNode.Attributes.Append(doc.CreateAttribute("FileExt")).Value=FileExt;
                // IsMulti is derived rather than stored: "1" only when SpecialBaseType is files.
                dataTypeNode.Attributes.Append(doc.CreateAttribute("IsMulti")).Value=(SpecialBaseType == CESEnum_SpecialBaseType.files) ? "1" : "0";
                dataTypeNode.Attributes.Append(doc.CreateAttribute("AutoCompress")).Value=AutoCompress ? "1" : "0";
            }
            #endregion
        }

        #region 加入字段属性绑定节点
        // The property-binding node is written only when there is at least one binding.
        if (PropBinds!=null && PropBinds.Count > 0)
        {
            XmlElement clrpbs = doc.CreateElement("fldPropBinds");
            f.AppendChild(clrpbs);
            XmlElement clrpb = null;

            foreach (ESRtFldPropBind pb in PropBinds)
            {
                clrpb = doc.CreateElement("item");
                clrpbs.AppendChild(clrpb);
                clrpb.SetAttribute("type", ((int)pb.Type).ToString());
                clrpb.SetAttribute("bindRtfName", pb.BindRtfName.ToString());
            }
        }
        #endregion

        #region 加入标准节点
        // An empty standard list gives unknown, so the element is returned here without FldStds or
        // idParts.
        if (StdType == CESEnum_StdType.unknown)
            return f;

        //加入FldStd
        XmlElement fldStds = doc.CreateElement("FldStds");
        f.AppendChild(fldStds);

        //加入FldStds
        XmlElement fStd = null;

        // One FldStd element per standard, in list order, carrying that standard's own settings
        // and its FldSign signature options.
        foreach (ESRtFldStd std in FldStdList)
        {
            fStd = doc.CreateElement("FldStd");
            fldStds.AppendChild(fStd);

            #region 标准普通属性

            fStd.SetAttribute("StdName", std.StdName);
            fStd.SetAttribute("StdType", ((int)std.StdType).ToString());
            fStd.SetAttribute("TreeSeparateFill", std.TreeSeparateFill ? "1" : "0");
            fStd.SetAttribute("StdIsMultiSel", std.MultiSel ? "1" : "0");
            fStd.SetAttribute("AutoPopup", std.AutoPopup.ToString());
            fStd.SetAttribute("StdFilter", std.StdFilter);
            fStd.SetAttribute("stdValRefresh", std.StdValRefresh ? "1" : "0");
            fStd.SetAttribute("opCond", std.OpCond);

            fStd.SetAttribute("autoIdGen", ((int)std.AutoIdGen).ToString());
            fStd.SetAttribute("noBindNoId", std.NoBindNoId ? "1" : "0");
            fStd.SetAttribute("newIdBindChg", std.NewIdBindChg ? "1" : "0");

            fStd.SetAttribute("filterNoMatch", std.FilterNoMatch ? "1" : "0");
            fStd.SetAttribute("treeRtnType", std.TreeRtnType.ToString());
            fStd.SetAttribute("useTypeOf2dBarcode", ((int)std.UseTypeOf2dBarcode).ToString());
            fStd.SetAttribute("BarcodeMia", std.BarcodeMia ? "1" : "0");
            fStd.SetAttribute("BarcodeContainFldName", std.BarcodeContainFldName ? "1" : "0");
            fStd.SetAttribute("DistinctFromSelf", std.DistinctFromSelf ? "1" : "0");
            fStd.SetAttribute("CheckDescendant", std.CheckDescendant ? "1" : "0");
            fStd.SetAttribute("ListFill", std.ListFill);
            fStd.SetAttribute("StdMia", std.StdMia ? "1" : "0");
            fStd.SetAttribute("LimitExpand", std.LimitExpand ? "1" : "0");
            fStd.SetAttribute("MergeFill", std.MergeFill ? "1" : "0");
            fStd.SetAttribute("SeparatorChar", std.SeparatorChar);

            fStd.SetAttribute("FillDirect", ((int)std.FillDirect).ToString());
            fStd.SetAttribute("SortByNode", std.SortByNode ? "1" : "0");
            fStd.SetAttribute("DropdownMode", std.DropdownMode ? "1" : "0");

            fStd.SetAttribute("LinkRtName", std.LinkRtName);
            fStd.SetAttribute("LinkType", ((int)std.LinkType).ToString());

            fStd.SetAttribute("UseHW", std.FldSign.UseHW ? "1" : "0");
            fStd.SetAttribute("UseSignPad", std.FldSign.UseSignPad ? "1" : "0");
            fStd.SetAttribute("BindRtfNames", std.FldSign.BindRtfNames);
            fStd.SetAttribute("Float", std.FldSign.Float ? "1" : "0");
            fStd.SetAttribute("Style", std.FldSign.Style);

            // When a standard has a description, the text is loaded as XML through doc and its
            // root element is appended under this FldStd node.
            if (!string.IsNullOrEmpty(std.StdDesc))
            {
                doc.LoadXml(std.StdDesc);
                fStd.AppendChild(doc.DocumentElement);
            }
            #endregion
        }

        #region 加入标准绑定参数节点

        // HasBindFld already implies a single standard, so FldIdBinds and FldStdList[0] below
        // refer to that one standard.
        if (HasBindFld)
        {
            if (StdType == CESEnum_StdType.stdAutoId
                    || StdType == CESEnum_StdType.std2dBarcode
                    || StdType == CESEnum_StdType.stdInfoCollection
                    || StdType == CESEnum_StdType.stdOCR) 
            {
                XmlElement idParts = doc.CreateElement("idParts");
                f.AppendChild(idParts);

                XmlElement idPart = null;
                foreach (ESRtFldStd_BindTo to in FldIdBinds)
                {
                    idPart = doc.CreateElement("idPart");
                    idParts.AppendChild(idPart);

                    idPart.SetAttribute("partId", to.PartId.ToString());
                    // The binding is written as table and field names joined by a dot, e.g.
                    // BindDtName "Order" and BindRtfName "Amount" give "Order.Amount".
                    idPart.SetAttribute("bindRtfName", to.BindDtName +"."+ to.BindRtfName);

                    // For a 2D barcode standard whose link type is not None, each part also
                    // records its content as linkRtfName.
                    if (StdType == CESEnum_StdType.std2dBarcode)
                        if (FldStdList[0].LinkType != CesEnum_2dBarcodeLinkType.None)
                            idPart.SetAttribute("linkRtfName", to.Content);
                }
            }
        }
        #endregion
        
        #endregion

        return f;
    }

    void m_SetIdPartProp(string part, ref string rtfName, ref int type,ref  bool isBindAttch, ref bool isLinkAttch)
    {
    }

    #endregion

    #region 公开方法

    /// <summary>
    /// Fills the field from an element written by m_Info: first the Field element's own attributes,
    /// then the database-side attributes on its child "Field" node. Booleans are true only when the
    /// stored value is exactly 1. Id, links, property bindings and standards are not read here.
    /// </summary>
    internal void m_Read(XmlElement fInfo)
    {
        No=Pubfunc.getNodeAttr(fInfo,"RtfNo",0);
        SheetId=Pubfunc.getNodeAttr(fInfo, "SheetId" ,0);
        DataRng=Pubfunc.getNodeAttr(fInfo, "DataRng" ,"");
        Rf=Pubfunc.getNodeAttr(fInfo, "Rf" ,0);
        Rt=Pubfunc.getNodeAttr(fInfo, "Rt" ,0);
        Cf=Pubfunc.getNodeAttr(fInfo, "Cf" ,0);
        Ct=Pubfunc.getNodeAttr(fInfo, "Ct" ,0);
        IsIndex= Pubfunc.getNodeAttr(fInfo, "IsIndex" ,0)==1;
        // FullName has to be read before GrpSortFlds because the fallback sort list below is built
        // from it.
        FullName=Pubfunc.getNodeAttr(fInfo, "FullName" ,"");
        Hidden= Pubfunc.getNodeAttr(fInfo, "IfHidden" ,0)==1;
        NoClear= Pubfunc.getNodeAttr(fInfo, "NoClear" ,0)==1;
        Locked= Pubfunc.getNodeAttr(fInfo, "Locked" ,0)==1;
        Alias=Pubfunc.getNodeAttr(fInfo, "FldAlias" ,"");
        Prompt=Pubfunc.getNodeAttr(fInfo, "FldPrompt" ,"");
        FillPrompt=Pubfunc.getNodeAttr(fInfo, "FillPrompt" ,"");
        HeadMark=Pubfunc.getNodeAttr(fInfo, "HeadMark" ,0);
        OrdNo=Pubfunc.getNodeAttr(fInfo, "OrdNo" ,0);
        OrdType=(CESEnum_OrdType)Pubfunc.getNodeAttr(fInfo, "OrdType" ,0);
        GrpNo = Pubfunc.getNodeAttr(fInfo, "GrpNo", 0);
        GrpOrdType = (CESEnum_OrdType)Pubfunc.getNodeAttr(fInfo, "GrpOrdType", 0);
        GrpSortFlds = Pubfunc.getNodeAttr(fInfo,"GrpSortFlds","");
        // For groups saved without a sort list, a single sort on the field itself is created.
        // Example: FullName "T.Amt" with descending GrpOrdType gives <sorts><sort fld="T.Amt"
        // desc="1"/></sorts>.
        if (GrpNo != 0 && string.IsNullOrEmpty(GrpSortFlds))  //兼容
            GrpSortFlds = string.Format("<sorts><sort fld=\"{0}\" {1}/></sorts>", FullName, GrpOrdType==CESEnum_OrdType.eOrderByDesc?"desc=\"1\"":"");
        IsFindFld= Pubfunc.getNodeAttr(fInfo, "IsFindFld" ,0)==1;
        IsMerge = Pubfunc.getNodeAttr(fInfo, "IsMerge", 0) == 1;
        MergeDependFldName = Pubfunc.getNodeAttr(fInfo, "MergeDependFld", "");
        InputFingerPrint= Pubfunc.getNodeAttr(fInfo, "InputFingerPrint" ,0)==1;
        RtnTypeOnFpMatched =(CESEnum_RtnTypeOnFpMatched)Pubfunc.getNodeAttr(fInfo, "RtnTypeOnFpMatched" ,0);
        RtnOnFpMatched =Pubfunc.getNodeAttr(fInfo, "RtnOnFpMatched" ,"");
        RtnOnFpMatchFail= Pubfunc.getNodeAttr(fInfo, "RtnOnFpMatchFail" ,"");
        ScopeOfFpMatch=(CESEnum_ScopeOfFpMatch)Pubfunc.getNodeAttr(fInfo, "ScopeOfFpMatch" ,0);
        FldMeanForFpMatch=(CESEnum_FldMeanForFpMatch)Pubfunc.getNodeAttr(fInfo, "FldMeanForFpMatch" ,0);

        FpTmpSource = Pubfunc.getNodeAttr(fInfo, "FpTmpSource" ,0);
        m_FpTmpFld= Pubfunc.getNodeAttr(fInfo, "FpTmpFld" ,"");
        m_ShowFld = Pubfunc.getNodeAttr(fInfo, "ShowFld", "");
		FldSpecial= Pubfunc.getNodeAttr(fInfo, "FldSpecial" ,0)==1;
        DataFormat = Pubfunc.getNodeAttr(fInfo,"DataFormat","");
        DFApplyToStdList = Pubfunc.getNodeAttr(fInfo,"DFApplyToStdList",0) == 1;
        BaseFldId = Pubfunc.getNodeAttr(fInfo, "FldId", 0);
        NotNull= Pubfunc.getNodeAttr(fInfo, "NotNull" ,0)==1;
        NotNullCond.Cond =Pubfunc.getNodeAttr(fInfo, "NotNullCond" ,"");
        NotNullCond.Spec = Pubfunc.getNodeAttr(fInfo, "NotNullCondSpec", "");
        // NotNullCondDistinct, DateAutoPopup and DispTotal pass 1 as the default argument,
        // matching their true initial values; the other flags pass 0.
        NotNullCond.Distinct= Pubfunc.getNodeAttr(fInfo, "NotNullCondDistinct" ,1)==1;
        OverPrint = Pubfunc.getNodeAttr(fInfo,"OverPrint",0) == 1;
        NoPrint = Pubfunc.getNodeAttr(fInfo,"NoPrint",0) == 1;
        IsVirtual = Pubfunc.getNodeAttr(fInfo, "IsVirtual", 0) == 1;
        DateAutoPopup = Pubfunc.getNodeAttr(fInfo, "DateAutoPopup", 1) == 1;
        DataEncrypt = Pubfunc.getNodeAttr(fInfo,"DataEncrypt",0) == 1;
        DataDecrypt = Pubfunc.getNodeAttr(fInfo, "DataDecrypt", 0) == 1;
        DispTotal = Pubfunc.getNodeAttr(fInfo,"DispTotal",1) == 1;

        // Database-side values come from a child element named "Field", not from fInfo itself.
        XmlElement fieldNode = (XmlElement)fInfo.SelectSingleNode("Field");

        DataType= Pubfunc.getNodeAttr(fieldNode, "DataType" ,"");
        BaseType=(CESEnum_BaseType)Pubfunc.getNodeAttr(fieldNode, "BaseType" ,0);
        InnerType= Pubfunc.getNodeAttr(fieldNode, "InnerType" ,"");
        IsPk= Pubfunc.getNodeAttr(fieldNode, "IfPk" ,0)==1;
        PicType= Pubfunc.getNodeAttr(fieldNode, "PicType" ,"");
        // The child's "Len" attribute is read twice, into DataLen here and into L at the end.
        DBField.DataLen= Pubfunc.getNodeAttr(fieldNode, "Len" ,0);
        DBField.Expr= Pubfunc.getNodeAttr(fieldNode, "Expr" ,"");
        IsIdentity= Pubfunc.getNodeAttr(fieldNode, "IsIdentity" ,0)==1;
        // The child node stores the name as "FldName", while m_Info writes it as "Name" on the
        // outer element.
        Name= Pubfunc.getNodeAttr(fieldNode, "FldName" ,"");
        RealName= Pubfunc.getNodeAttr(fieldNode, "RealName" ,"");
        DBField.L= Pubfunc.getNodeAttr(fieldNode, "Len", 0);
        
    }
    #endregion
}
