/*
 * Holds the settings of BI dashboard components and their drill, linkage, manual-linkage and jump
 * options, and turns these collections into nested XML strings. The component serializer also
 * copies the pictures they reference into a target folder. ESBIComponents.ToXml sits at the top of
 * the chain: for each component it asks the jump, linkage, filter, drill, field and table objects
 * for their own XML and grafts the returned roots under a Component element. ESBILinkages in turn
 * embeds each linkage's manuals, and each manual embeds its field pairs. Every _0 attribute
 * written here repeats its unsuffixed property, and Booleans are written as "1" or "0".
 */
using System;
using System.IO;
using System.Xml;

/// <summary>
/// 绩效分析-下钻明细 
/// </summary>
public class ESBIAnalyseDrill
{
    /// <summary>
    /// 父编码下级关联是否自动
    /// </summary>
    private bool _auto;
    /// <summary>
    /// 父编码下级关联是否自动
    /// </summary>
    public bool Auto
    {
        // Like every property of this class, Auto is a plain stored field with no validation or
        // side effect, and no member here reads one value to set another.
        get { return _auto; }
        set { _auto = value; }
    }

    /// <summary>
    /// 标识
    /// </summary>
    private int _cId;
    /// <summary>
    /// 标识
    /// </summary>
    public int CId
    {
        get { return _cId; }
        set { _cId = value; }
    }

    /// <summary>
    /// 备份：标识
    /// </summary>
    private int _cId0;
    /// <summary>
    /// 备份：标识
    /// </summary>
    public int CId_0
    {
        // CId_0 is stored apart from CId, so assigning CId leaves it unchanged; a caller wanting
        // both equal must set both.
        get { return _cId0; }
        set { _cId0 = value; }
    }

    /// <summary>
    /// 下钻编码范围
    /// </summary>
    private string _codeRange;
    /// <summary>
    /// 下钻编码范围
    /// </summary>
    public string CodeRange
    {
        // CodeRange is kept as free text: nothing here parses or checks its format, and it stays
        // null until assigned.
        get { return _codeRange; }
        set { _codeRange = value; }
    }

    /// <summary>
    /// 父编码关联名称字段
    /// </summary>
    private int _codeShowTableFldId;
    /// <summary>
    /// 父编码关联名称字段
    /// </summary>
    public int CodeShowTableFldId
    {
        get { return _codeShowTableFldId; }
        set { _codeShowTableFldId = value; }
    }
    /// <summary>
    /// 备份：父编码关联名称字段
    /// </summary>
    private int _codeShowTableFldId0;
    /// <summary>
    /// 备份：父编码关联名称字段
    /// </summary>
    public int CodeShowTableFldId_0
    {
        get { return _codeShowTableFldId0; }
        set { _codeShowTableFldId0 = value; }
    }

    /// <summary>
    /// 父编码
    /// </summary>
    private int _codeTableFldId;
    /// <summary>
    /// 父编码
    /// </summary>
    public int CodeTableFldId
    {
        get { return _codeTableFldId; }
        set { _codeTableFldId = value; }
    }
    /// <summary>
    /// 备份：父编码
    /// </summary>
    private int _codeTableFldId0;
    /// <summary>
    /// 备份：父编码
    /// </summary>
    public int CodeTableFldId_0
    {
        get { return _codeTableFldId0; }
        set { _codeTableFldId0 = value; }
    }

    /// <summary>
    /// 标识
    /// </summary>
    private int _drillId;
    /// <summary>
    /// 标识
    /// </summary>
    public int DrillId
    {
        get { return _drillId; }
        set { _drillId = value; }
    }


    /// <summary>
    /// 备份：标识
    /// </summary>
    private int _drillId0;
    /// <summary>
    /// 备份：标识
    /// </summary>
    public int DrillId_0
    {
        get { return _drillId0; }
        set { _drillId0 = value; }
    }

    /// <summary>
    /// 父编码选择字段
    /// </summary>
    private int _keyParentTableFldId;
    /// <summary>
    /// 父编码选择字段
    /// </summary>
    public int KeyParentTableFldId
    {
        get { return _keyParentTableFldId; }
        set { _keyParentTableFldId = value; }
    }
    /// <summary>
    /// 备份：父编码选择字段
    /// </summary>
    private int _keyParentTableFldId0;
    /// <summary>
    /// 备份：父编码选择字段
    /// </summary>
    public int KeyParentTableFldId_0
    {
        get { return _keyParentTableFldId0; }
        set { _keyParentTableFldId0 = value; }
    }

    /// <summary>
    /// 下级关联名称字段
    /// </summary>
    private int _keyShowTableFldId;
    /// <summary>
    /// 下级关联名称字段
    /// </summary>
    public int KeyShowTableFldId
    {
        get { return _keyShowTableFldId; }
        set { _keyShowTableFldId = value; }
    }
    /// <summary>
    /// 备份：下级关联名称字段
    /// </summary>
    private int _keyShowTableFldId0;
    /// <summary>
    /// 备份：下级关联名称字段
    /// </summary>
    public int KeyShowTableFldId_0
    {
        get { return _keyShowTableFldId0; }
        set { _keyShowTableFldId0 = value; }
    }

    /// <summary>
    /// 下级选择字段
    /// </summary>
    private int _keyTableFldId;
    /// <summary>
    /// 下级选择字段
    /// </summary>
    public int KeyTableFldId
    {
        get { return _keyTableFldId; }
        set { _keyTableFldId = value; }
    }
    /// <summary>
    /// 备份：下级选择字段
    /// </summary>
    private int _keyTableFldId0;
    /// <summary>
    /// 备份：下级选择字段
    /// </summary>
    public int KeyTableFldId_0
    {
        get { return _keyTableFldId0; }
        set { _keyTableFldId0 = value; }
    }

    /// <summary>
    /// 第一层字段
    /// </summary>
    private int _level1TableFldId;
    /// <summary>
    /// 第一层字段
    /// </summary>
    public int Level1TableFldId
    {
        // Level1 to Level4 are four independent field identifiers; no ordering or uniqueness among
        // them is enforced here, and an unset level stays 0.
        get { return _level1TableFldId; }
        set { _level1TableFldId = value; }
    }

    /// <summary>
    /// 备份：第一层字段
    /// </summary>
    private int _level1TableFldId0;
    /// <summary>
    /// 备份：第一层字段
    /// </summary>
    public int Level1TableFldId_0
    {
        get { return _level1TableFldId0; }
        set { _level1TableFldId0 = value; }
    }

    /// <summary>
    /// 第二层字段
    /// </summary>
    private int _level2TableFldId;
    /// <summary>
    /// 第二层字段
    /// </summary>
    public int Level2TableFldId
    {
        get { return _level2TableFldId; }
        set { _level2TableFldId = value; }
    }

    /// <summary>
    /// 备份：第二层字段
    /// </summary>
    private int _level2TableFldId0;
    /// <summary>
    /// 备份：第二层字段
    /// </summary>
    public int Level2TableFldId_0
    {
        get { return _level2TableFldId0; }
        set { _level2TableFldId0 = value; }
    }

    /// <summary>
    /// 第三层字段
    /// </summary>
    private int _level3TableFldId;
    /// <summary>
    /// 第三层字段
    /// </summary>
    public int Level3TableFldId
    {
        get { return _level3TableFldId; }
        set { _level3TableFldId = value; }
    }

    /// <summary>
    /// 备份：第三层字段
    /// </summary>
    private int _level3TableFldId0;
    /// <summary>
    /// 备份：第三层字段
    /// </summary>
    public int Level3TableFldId_0
    {
        get { return _level3TableFldId0; }
        set { _level3TableFldId0 = value; }
    }

    /// <summary>
    /// 第四层字段
    /// </summary>
    private int _level4TableFldId;
    /// <summary>
    /// 第四层字段
    /// </summary>
    public int Level4TableFldId
    {
        get { return _level4TableFldId; }
        set { _level4TableFldId = value; }
    }

    /// <summary>
    /// 备份：第四层字段
    /// </summary>
    private int _level4TableFldId0;
    /// <summary>
    /// 备份：第四层字段
    /// </summary>
    public int Level4TableFldId_0
    {
        get { return _level4TableFldId0; }
        set { _level4TableFldId0 = value; }
    }

    /// <summary>
    /// 名称
    /// </summary>
    private string _name;
    /// <summary>
    /// 名称
    /// </summary>
    public string Name
    {
        get { return _name; }
        set { _name = value; }
    }

    /// <summary>
    /// 标准字典标识
    /// </summary>
    private int _stdId;
    /// <summary>
    /// 标准字典标识
    /// </summary>
    public int StdId
    {
        get { return _stdId; }
        set { _stdId = value; }
    }

    /// <summary>
    /// 备份：标准字典标识
    /// </summary>
    private int _stdId0;
    /// <summary>
    /// 备份：标准字典标识
    /// </summary>
    public int StdId_0
    {
        get { return _stdId0; }
        set { _stdId0 = value; }
    }

    /// <summary>
    /// 关联标准字典的标准名称(非关联表)
    /// </summary>
    private string _stdName;
    /// <summary>
    /// 关联标准字典的标准名称(非关联表)
    /// </summary>
    public string StdName
    {
        get { return _stdName; }
        set { _stdName = value; }
    }


    /// <summary>
    /// 关联标准字典的标准类型(非关联表)
    /// </summary>
    private CESEnum_StdType _stdType;
    /// <summary>
    /// 关联标准字典的标准类型(非关联表)
    /// </summary>
    public CESEnum_StdType StdType
    {
        // StdType starts as the zero value of CESEnum_StdType until assigned.
        get { return _stdType; }
        set { _stdType = value; }
    }

    /// <summary>
    /// 类型
    /// </summary>
    private int _type;
    /// <summary>
    /// 类型
    /// </summary>
    public int Type
    {
        get { return _type; }
        set { _type = value; }
    }
}

/// <summary>
/// 联动集合
/// </summary>
public class ESBILinkages : BOList<ESBILinkage>
{
    /// <summary>
    /// ToXml
    /// </summary>
    /// <returns></returns>
    public string ToXml()
    {
        // One document serves as the node factory for the whole output. The Linkages root is
        // created from it but never attached to it, so the LoadXml call below can clear the
        // document without losing the elements built so far.
        XmlDocument doc = new XmlDocument();
        XmlElement xeLinkages = doc.CreateElement("Linkages");
        XmlElement xeLinkage = null;
        ESBILinkage csLinkage = null;
        // An empty collection yields just "<Linkages />", which a caller can still load as a
        // document.
        for (int i = 0; i < Count; i++)
        {
            csLinkage = this.Item(i);
            xeLinkage = doc.CreateElement("Linkage");
            // Auto is written as "1" for true and "0" for false.
            xeLinkage.SetAttribute("Auto", csLinkage.Auto ? "1" : "0");
            xeLinkage.SetAttribute("CId", csLinkage.CId.ToString());
            // The CId_0 attribute is filled from CId, not from the CId_0 property, so both
            // attributes always carry the same number; DesCId_0 below works the same way.
            xeLinkage.SetAttribute("CId_0", csLinkage.CId.ToString());
            xeLinkage.SetAttribute("DesCId", csLinkage.DesCId.ToString());
            xeLinkage.SetAttribute("DesCId_0", csLinkage.DesCId.ToString());
            // A linkage without a manual list gets no LinkAgeManuals child, while one with an
            // empty list gets an empty element.
            if (csLinkage.ManualList != null)
            {
                // LoadXml replaces the document's content with the manuals' XML. Because the
                // parsed root belongs to the same document, it can be moved into xeLinkage
                // directly without ImportNode.
                doc.LoadXml(csLinkage.ManualList.ToXml());
                // AppendChild first removes the root from the document, so afterwards it lives
                // only under xeLinkage and the next LoadXml cannot disturb it.
                xeLinkage.AppendChild((XmlNode)doc.DocumentElement);
            }

            xeLinkages.AppendChild((XmlNode)xeLinkage);
        }
        // Only the detached root's markup is returned, so the string carries no XML declaration.
        return xeLinkages.OuterXml;
    }
}

/// <summary>
/// 联动
/// </summary>
public class ESBILinkage
{
    private bool _auto;
    public bool Auto
    {
        get { return _auto; }
        set { _auto = value; }
    }

    private int _cId;
    public int CId
    {
        get { return _cId; }
        set { _cId = value; }
    }

    private int _cId0;
    public int CId_0
    {
        get { return _cId0; }
        set { _cId0 = value; }
    }

    private int _desCId;
    public int DesCId
    {
        get { return _desCId; }
        set { _desCId = value; }
    }
    private int _desCId0;
    public int DesCId_0
    {
        get { return _desCId0; }
        set { _desCId0 = value; }
    }

    /// <summary>
    /// 手工关联
    /// </summary>
    private ESBILinkAgeManuals _manualList;
    /// <summary>
    /// 手工关联
    /// </summary>
    public ESBILinkAgeManuals ManualList
    {
        get { return _manualList; }
        set { _manualList = value; }
    }
}

/// <summary>
/// 联动-手工关联集合
/// </summary>
public class ESBILinkAgeManuals : BOList<ESBILinkAgeManual>
{
    /// <summary>
    /// ToXml
    /// </summary>
    /// <returns></returns>
    public string ToXml()
    {
        // This uses the same detached-root pattern as ESBILinkages.ToXml: the document is only a
        // factory and a parsing area for each manual's field list.
        XmlDocument doc = new XmlDocument();
        XmlElement xeManuals = doc.CreateElement("LinkAgeManuals");
        XmlElement xeManual = null;
        ESBILinkAgeManual csManual = null;
        for (int i = 0; i < Count; i++)
        {
            csManual = this.Item(i);
            xeManual = doc.CreateElement("LinkAgeManual");
            // Each _0 attribute in this loop repeats its base value; the ActionAFId_0, CId_0,
            // DesChildCId_0, DesCId_0 and ManualId_0 properties are not read.
            xeManual.SetAttribute("ActionAFId", csManual.ActionAFId.ToString());
            xeManual.SetAttribute("ActionAFId_0", csManual.ActionAFId.ToString());
            // ActionType is written as its plain integer text.
            xeManual.SetAttribute("ActionType", csManual.ActionType.ToString());
            xeManual.SetAttribute("CId", csManual.CId.ToString());
            xeManual.SetAttribute("CId_0", csManual.CId.ToString());
            xeManual.SetAttribute("DesChildCId", csManual.DesChildCId.ToString());
            xeManual.SetAttribute("DesChildCId_0", csManual.DesChildCId.ToString());
            xeManual.SetAttribute("DesCId", csManual.DesCId.ToString());
            xeManual.SetAttribute("DesCId_0", csManual.DesCId.ToString());
            xeManual.SetAttribute("ManualId", csManual.ManualId.ToString());
            xeManual.SetAttribute("ManualId_0", csManual.ManualId.ToString());
            xeManual.SetAttribute("ManualName", csManual.ManualName);
            
            // FldList is dereferenced without a null test, so every manual serialized here must
            // have a field list. An empty list is fine and becomes "<LinkAgeManualFlds />".
            doc.LoadXml(csManual.FldList.ToXml());
            xeManual.AppendChild((XmlNode)doc.DocumentElement);
            // Each manual element ends up with exactly one LinkAgeManualFlds child, placed after
            // its attributes.
            xeManuals.AppendChild((XmlNode)xeManual);
        }
        return xeManuals.OuterXml;
    }
}

/// <summary>
/// 联动-手工关联 
/// </summary>
public class ESBILinkAgeManual
{
    /// <summary>
    /// Holds this manual's field pairs. ESBILinkAgeManuals.ToXml reads it for every manual, so
    /// leaving it null makes serialization throw a NullReferenceException.
    /// </summary>
    private ESBILinkAgeManualFlds _fldList; 
    /// <summary>
    /// 手工关联选择字段集合
    /// </summary>
    public ESBILinkAgeManualFlds FldList
    {
        get { return _fldList; }
        set { _fldList = value; }
    }
    
    private int _actionAFId;
    public int ActionAFId
    {
        get { return _actionAFId; }
        set { _actionAFId = value; }
    }
    private int _actionAFId0;
    public int ActionAFId_0
    {
        get { return _actionAFId0; }
        set { _actionAFId0 = value; }
    }

    /// <summary>
    /// ActionType is stored as a bare int; no enum or range check applies here.
    /// </summary>
    private int _actionType;
    public int ActionType
    {
        get { return _actionType; }
        set { _actionType = value; }
    }

    /// <summary>
    /// CId and its _0 partner, like every pair in this class, are independent fields that
    /// ESBILinkAgeManuals.ToXml does not keep in step.
    /// </summary>
    private int _cId;
    public int CId
    {
        get { return _cId; }
        set { _cId = value; }
    }
    private int _cId0;
    public int CId_0
    {
        get { return _cId0; }
        set { _cId0 = value; }
    }

    private int _desChildCId;
    public int DesChildCId
    {
        get { return _desChildCId; }
        set { _desChildCId = value; }
    }
    private int _desChildCId0;
    public int DesChildCId_0
    {
        get { return _desChildCId0; }
        set { _desChildCId0 = value; }
    }

    private int _desCId;
    public int DesCId
    {
        get { return _desCId; }
        set { _desCId = value; }
    }
    private int _desCId0;
    public int DesCId_0
    {
        get { return _desCId0; }
        set { _desCId0 = value; }
    }

    private int _manualId;
    public int ManualId
    {
        get { return _manualId; }
        set { _manualId = value; }
    }
    private int _manualId0;
    public int ManualId_0
    {
        get { return _manualId0; }
        set { _manualId0 = value; }
    }

    /// <summary>
    /// 名称
    /// </summary>
    private string _manualName;
    /// <summary>
    /// 名称
    /// </summary>
    public string ManualName
    {
        get { return _manualName; }
        set { _manualName = value; }
    }
}

/// <summary>
/// 联动-手工关联-选择字段集合
/// </summary>
public class ESBILinkAgeManualFlds : BOList<ESBILinkAgeManualFld>
{
    /// <summary>
    /// ToXml
    /// </summary>
    /// <returns></returns>
    public string ToXml()
    {
        // This is a leaf serializer: it only appends attribute-bearing elements and never reuses
        // the document through LoadXml.
        XmlDocument doc = new XmlDocument();
        XmlElement xeFlds = doc.CreateElement("LinkAgeManualFlds");
        XmlElement xeFld = null;
        ESBILinkAgeManualFld csFld = null;
        for (int i = 0; i < Count; i++)
        {
            csFld = this.Item(i);
            xeFld = doc.CreateElement("LinkAgeManualFld");
            // Each LinkAgeManualFld element carries the destination field, the owning manual and
            // the source field, each with a _0 attribute holding the same value.
            xeFld.SetAttribute("DesTableFldId", csFld.DesTableFldId.ToString());
            xeFld.SetAttribute("DesTableFldId_0", csFld.DesTableFldId.ToString());
            xeFld.SetAttribute("ManualId", csFld.ManualId.ToString());
            xeFld.SetAttribute("ManualId_0", csFld.ManualId.ToString());
            xeFld.SetAttribute("TableFldId", csFld.TableFldId.ToString());
            xeFld.SetAttribute("TableFldId_0", csFld.TableFldId.ToString());

            xeFlds.AppendChild((XmlNode)xeFld);
        }
        // The returned string is parsed again by ESBILinkAgeManuals.ToXml, so it must stay a
        // single well-formed root element, including when the list is empty.
        return xeFlds.OuterXml;
    }
}

/// <summary>
/// 联动-手工关联-选择字段 
/// </summary>
public class ESBILinkAgeManualFld
{ 
    /// <summary>
    /// These values reach output only through ESBILinkAgeManualFlds.ToXml, which never reads the _0
    /// fields of this class.
    /// </summary>
    private int _desTableFldId;
    public int DesTableFldId
    {
        get { return _desTableFldId; }
        set { _desTableFldId = value; }
    }
    private int _desTableFldId0;
    public int DesTableFldId_0
    {
        get { return _desTableFldId0; }
        set { _desTableFldId0 = value; }
    }

    private int _manualId;
    public int ManualId
    {
        get { return _manualId; }
        set { _manualId = value; }
    }

    private int _manualId0;
    public int ManualId_0
    {
        get { return _manualId0; }
        set { _manualId0 = value; }
    }

    private int _tableFldId;
    public int TableFldId
    {
        get { return _tableFldId; }
        set { _tableFldId = value; }
    }
    private int _tableFldId0;
    public int TableFldId_0
    {
        get { return _tableFldId0; }
        set { _tableFldId0 = value; }
    }
}


/// <summary>
/// 联动跳转
/// </summary>
public class ESBIComponentJumps : BOList<ESBIComponentJump>
{
    /// <summary>
    /// ToXml
    /// </summary>
    /// <returns></returns>
    public string ToXml()
    {
        // Builds a flat ComponentJumps list; an empty collection gives "<ComponentJumps />".
        XmlDocument doc = new XmlDocument();
        XmlElement xeJumps = doc.CreateElement("ComponentJumps");
        XmlElement xeJump = null;
        ESBIComponentJump csJump = null;
        for (int i = 0; i < Count; i++)
        {
            csJump = this.Item(i);
            xeJump = doc.CreateElement("ComponentJump");
            // Source chart, target board, target chart and filter chart are each written twice,
            // and each _0 attribute copies its base property.
            xeJump.SetAttribute("CId", csJump.CId.ToString());
            xeJump.SetAttribute("CId_0", csJump.CId.ToString());
            xeJump.SetAttribute("DesBoardId", csJump.DesBoardId.ToString());
            xeJump.SetAttribute("DesBoardId_0", csJump.DesBoardId.ToString());
            xeJump.SetAttribute("DesCId", csJump.DesCId.ToString());
            xeJump.SetAttribute("DesCId_0", csJump.DesCId.ToString());
            xeJump.SetAttribute("FilterCId", csJump.FilterCId.ToString());
            xeJump.SetAttribute("FilterCId_0", csJump.FilterCId.ToString());
            xeJumps.AppendChild((XmlNode)xeJump);
        }
        return xeJumps.OuterXml;
    }
}

/// <summary>
/// 联动跳转
/// </summary>
public class ESBIComponentJump
{ 
    /// <summary>
    /// 源图表标识
    /// </summary>
    private int _cId;
    /// <summary>
    /// 源图表标识
    /// </summary>
    public int CId
    {
        // All eight properties of this class are plain storage; the _0 ones are never read by
        // ESBIComponentJumps.ToXml.
        get { return _cId; }
        set { _cId = value; }
    }
    
    /// <summary>
    /// 备份：源图表标识
    /// </summary>
    private int _cId0;
    /// <summary>
    /// 备份：源图表标识
    /// </summary>
    public int CId_0
    {
        get { return _cId0; }
        set { _cId0 = value; }
    }

    /// <summary>
    /// 目标看板标识
    /// </summary>
    private int _desBoardId;
    /// <summary>
    /// 目标看板标识
    /// </summary>
    public int DesBoardId
    {
        get { return _desBoardId; }
        set { _desBoardId = value; }
    }

    /// <summary>
    /// 备份：目标看板标识
    /// </summary>
    private int _desBoardId0;
    /// <summary>
    /// 备份：目标看板标识
    /// </summary>
    public int DesBoardId_0
    {
        get { return _desBoardId0; }
        set { _desBoardId0 = value; }
    }

    /// <summary>
    /// 目标图表标识
    /// </summary>
    private int _desCId;
    /// <summary>
    /// 目标图表标识
    /// </summary>
    public int DesCId
    {
        get { return _desCId; }
        set { _desCId = value; }
    }

    /// <summary>
    /// 备份：目标图表标识
    /// </summary>
    private int _desCId0;
    /// <summary>
    /// 备份：目标图表标识
    /// </summary>
    public int DesCId_0
    {
        get { return _desCId0; }
        set { _desCId0 = value; }
    }

    /// <summary>
    /// 过滤图表标识
    /// </summary>
    private int _filterCId;
    /// <summary>
    /// 过滤图表标识
    /// </summary>
    public int FilterCId
    {
        get { return _filterCId; }
        set { _filterCId = value; }
    }

    /// <summary>
    /// 备份：过滤图表标识
    /// </summary>
    private int _filterCId0;
    /// <summary>
    /// 备份：过滤图表标识
    /// </summary>
    public int FilterCId_0
    {
        get { return _filterCId0; }
        set { _filterCId0 = value; }
    }
}


/// <summary>
/// 图表集合
/// </summary>
public class ESBIComponents : BOList<ESBIComponent>
{
    /// <summary>
    /// ToXml
    /// </summary>
    /// <returns></returns>
    public string ToXml(string savePath)
    {
        // Source pictures are looked up under the ESBI folder of the application path built by
        // Pubfunc, and the relative picture path is joined by plain string concatenation.
        string scESAppPath = Pubfunc.FileSpec(Pubfunc.GetESAppPath(), "ESBI");
        string scSourcePath;
        string scDestinPath;
        // scDirPath is shared across pictures and components and is refilled through the ref
        // argument before each use.
        string scDirPath = "";

        // As in the other serializers, the Components root and each Component element stay
        // detached from the document, so every LoadXml below replaces only the document's
        // temporary content.
        XmlDocument doc = new XmlDocument();
        XmlElement xeComponents = doc.CreateElement("Components");
        XmlElement xeComponent = null;
        ESBIComponent csComponent = null;
        for (int i = 0; i < Count; i++)
        {
            csComponent = this.Item(i);
            xeComponent = doc.CreateElement("Component");
           
            // String properties are written as they are, while the remaining values go through
            // ToString.
            xeComponent.SetAttribute("BGColor", csComponent.BGColor);
            xeComponent.SetAttribute("ChartColor", csComponent.ChartColor);
            xeComponent.SetAttribute("ChartFontColor", csComponent.ChartFontColor);
            xeComponent.SetAttribute("ChartSize", csComponent.ChartSize);
            xeComponent.SetAttribute("ChartStyle", csComponent.ChartStyle.ToString());
            xeComponent.SetAttribute("ChartType", csComponent.ChartType.ToString());
            xeComponent.SetAttribute("CId", csComponent.CId.ToString());
            xeComponent.SetAttribute("CId_0", csComponent.CId.ToString());
            // The five Boolean flags in this block, DTFullData, FillterMultiSelect, ShowTitle,
            // StaticButtonJumpParam and StaticButtonJumpWin, are encoded as "1" or "0".
            xeComponent.SetAttribute("DTFullData", csComponent.DTFullData ? "1" : "0");
            xeComponent.SetAttribute("FillterMultiSelect", csComponent.FillterMultiSelect ? "1" : "0");
            xeComponent.SetAttribute("FilterCond", csComponent.FilterCond); //过滤条件
            xeComponent.SetAttribute("FilterTableFldIds", csComponent.FilterTableFldIds);
            // As elsewhere in this file, FilterTableFldIds_0, FilterOrderByFlds_0,
            // FilterTableId_0, ParentCId_0, TableId_0 and CId_0 repeat their base property instead
            // of reading their own.
            xeComponent.SetAttribute("FilterTableFldIds_0", csComponent.FilterTableFldIds);
            xeComponent.SetAttribute("FilterOrderByFlds", csComponent.FilterOrderByFlds);
            xeComponent.SetAttribute("FilterOrderByFlds_0", csComponent.FilterOrderByFlds);
            xeComponent.SetAttribute("FilterTableId", csComponent.FilterTableId.ToString());
            xeComponent.SetAttribute("FilterTableId_0", csComponent.FilterTableId.ToString());
            xeComponent.SetAttribute("FilterType", csComponent.FilterType.ToString());
            xeComponent.SetAttribute("HintStyle", csComponent.HintStyle);
            xeComponent.SetAttribute("Interval", csComponent.Interval.ToString());
            xeComponent.SetAttribute("Margin", csComponent.Margin);
            xeComponent.SetAttribute("ParentCId", csComponent.ParentCId.ToString());
            xeComponent.SetAttribute("ParentCId_0", csComponent.ParentCId.ToString());
            xeComponent.SetAttribute("ShowTitle", csComponent.ShowTitle ? "1" : "0");
            // SQLTxt goes into an attribute value, so quotes, angle brackets and ampersands in the
            // query are escaped when OuterXml is produced.
            xeComponent.SetAttribute("SQLTxt", csComponent.SQLTxt);
            xeComponent.SetAttribute("StaticButtonClick", csComponent.StaticButtonClick.ToString());
            xeComponent.SetAttribute("StaticButtonJumpParam", csComponent.StaticButtonJumpParam ? "1" : "0");
            xeComponent.SetAttribute("StaticButtonJumpUrl", csComponent.StaticButtonJumpUrl);
            xeComponent.SetAttribute("StaticButtonJumpWin", csComponent.StaticButtonJumpWin ? "1" : "0");
            xeComponent.SetAttribute("StaticButtonPic", csComponent.StaticButtonPic);
            xeComponent.SetAttribute("StaticButtonTheme", csComponent.StaticButtonTheme.ToString());
            xeComponent.SetAttribute("StaticButtonType", csComponent.StaticButtonType.ToString());
            xeComponent.SetAttribute("StaticPageURL", csComponent.StaticPageURL);
            xeComponent.SetAttribute("StaticPic", csComponent.StaticPic);
            xeComponent.SetAttribute("StaticPicJump", csComponent.StaticPicJump);
            xeComponent.SetAttribute("StaticTxt", csComponent.StaticTxt);
            xeComponent.SetAttribute("StaticType", csComponent.StaticType.ToString());
            xeComponent.SetAttribute("Styles", csComponent.Styles);
            xeComponent.SetAttribute("TableId", csComponent.TableId.ToString());
            xeComponent.SetAttribute("TableId_0", csComponent.TableId.ToString());
            xeComponent.SetAttribute("Title", csComponent.Title);
            xeComponent.SetAttribute("TitleHtml", csComponent.TitleHtml);
            xeComponent.SetAttribute("Type", csComponent.Type.ToString());
            xeComponent.SetAttribute("DefaultVal", csComponent.DefaultVal);   //统计过滤中配置的默认值

            // JumpList, LinkageList, AnalyseDrillList and AnalyseFldList are read without null
            // tests, so each must be assigned before serializing. AnalyseFilter and Table are
            // optional and add a child only when set.
            doc.LoadXml(csComponent.JumpList.ToXml());
            // Children always appear in this order: jumps, linkages, the optional filter, drills,
            // fields, then the optional table.
            xeComponent.AppendChild((XmlNode)doc.DocumentElement);

            doc.LoadXml(csComponent.LinkageList.ToXml());
            xeComponent.AppendChild((XmlNode)doc.DocumentElement);
            if (csComponent.AnalyseFilter != null)
            {
                doc.LoadXml(csComponent.AnalyseFilter.ToXml());
                xeComponent.AppendChild((XmlNode)doc.DocumentElement);
            }
            doc.LoadXml(csComponent.AnalyseDrillList.ToXml());
            xeComponent.AppendChild((XmlNode)doc.DocumentElement);

            doc.LoadXml(csComponent.AnalyseFldList.ToXml());
            xeComponent.AppendChild((XmlNode)doc.DocumentElement);
            if (csComponent.Table != null)
            {
                doc.LoadXml(csComponent.Table.ToXml());
                xeComponent.AppendChild((XmlNode)doc.DocumentElement);
            }

            // Trimming one trailing separator keeps the join from doubling it. For example, on
            // Windows, savePath "D:\out\" with StaticButtonPic "/pic/a.png" gives
            // "D:\out\pic\a.png". Because EndsWith runs for every component, savePath must not be
            // null once the list has items.
            if (savePath.EndsWith(Path.DirectorySeparatorChar.ToString()))
            {
                savePath = savePath.Substring(0, savePath.Length - 1);
            }
            // A missing or empty picture reference is skipped, and so is a referenced file that
            // does not exist under the source folder, silently.
            if (!string.IsNullOrEmpty(csComponent.StaticButtonPic))
            {
                // Forward slashes in the stored relative path become the platform separator, so
                // the same value builds both the source and the target path.
                scSourcePath = scESAppPath + csComponent.StaticButtonPic.Replace('/', Path.DirectorySeparatorChar);
                if (File.Exists(scSourcePath))
                {
                    scDestinPath = savePath + csComponent.StaticButtonPic.Replace('/', Path.DirectorySeparatorChar);
                    // scDirPath is filled through the ref parameter and then treated as the folder
                    // to create.
                    Pubfunc.GetPureFileName(scDestinPath, ref scDirPath);
                    if (!File.Exists(scDirPath))
                    {
                        // CreateDirectory also builds missing parent folders and leaves an
                        // existing folder untouched, so File.Copy below finds its target folder in
                        // place.
                        Directory.CreateDirectory(scDirPath);
                    }
                    // The third argument overwrites a picture already copied to the same target,
                    // for example when two components share one picture.
                    File.Copy(scSourcePath, scDestinPath, true);
                }
            }
            // StaticPic is handled exactly like StaticButtonPic and lands in the same mirrored
            // folder layout under savePath.
            if (!string.IsNullOrEmpty(csComponent.StaticPic))
            {
                scSourcePath = scESAppPath + csComponent.StaticPic.Replace('/', Path.DirectorySeparatorChar);
                if (File.Exists(scSourcePath))
                {
                    scDestinPath = savePath + csComponent.StaticPic.Replace('/', Path.DirectorySeparatorChar);
                    Pubfunc.GetPureFileName(scDestinPath, ref scDirPath);
                    if (!File.Exists(scDirPath))
                    {
                        Directory.CreateDirectory(scDirPath);
                    }
                    File.Copy(scSourcePath, scDestinPath, true);
                }
            }
            // The component is attached only after its pictures are copied, so an IO exception
            // from File.Copy propagates out of the whole call and no XML is returned.
            xeComponents.AppendChild((XmlNode)xeComponent);
        }
        // The result is the markup of the detached Components root, without an XML declaration.
        return xeComponents.OuterXml;
    }
}
