/*
 * Holds BI table, table-field, analysis-filter, analysis-field and drill settings in plain
 * property bags with no validation, and turns several of them into XML strings. Each ToXml creates
 * a fresh XmlDocument and builds one root element that is never attached to the document. It sets
 * attributes on that root and returns root.OuterXml. Nested lists are written by calling their own
 * ToXml, parsing the result back with LoadXml, and moving the parsed element under the root. So
 * ESBITables calls ESBITable.ToXml, which in turn calls the ToXml of each of its five child lists.
 */
using System;
using System.Xml;

using System.Xml.Serialization;
using System.Xml.Schema;


#region 结点,XML元素的扩展信息
/// <summary>
/// ESBITableField 的摘要说明。
/// </summary>
public class ESBITableField
{
	/// <summary>
	/// Each field only backs a get/set property below. Every "_0" field (fldId0, tableId0 and so
	/// on) is stored apart from its unsuffixed partner, and nothing in this class copies one into
	/// the other.
	/// </summary>
	private string calFormula;
	private int fldId;
	private int fldId0;
	private int geoType;
	private int orderNum;		
	private string rename;
	private int srcReNodeId;
	private int srcReNodeId0;
	private int srcTableFldId;
	private int srcTableFldId0;
	private int sumMode;
	private int tableFldId;
	private int tableFldId0;
	private int tableId;
	private int tableId0;
    /// <summary>
    /// Stays null until BITableGeoMatchList is set, because the constructor assigns nothing.
    /// </summary>
    private ESBITableGeoMatchs geoMatchList;
	private string dtName;
	private string fldName;
	
	public string CalFormula
	{
		set{calFormula=value;}
		get{return calFormula;}
	}
	
	public int FldId
	{
		set{fldId=value;}
		get{return fldId;}
	}
	
	public int FldId_0
	{
		set{fldId0=value;}
		get{return fldId0;}
	}
	
	public int GeoType
	{
		set{geoType=value;}
		get{return geoType;}
	}
	
	public int OrderNum
	{
		set{orderNum=value;}
		get{return orderNum;}
	}
	
	public string Rename
	{
		set{rename=value;}
		get{return rename;}
	}
	
	public int SrcReNodeId
	{
		set{srcReNodeId=value;}
		get{return srcReNodeId;}
	}
	
	public int SrcReNodeId_0
	{
		set{srcReNodeId0=value;}
		get{return srcReNodeId0;}
	}
	
	public int SrcTableFldId
	{
		set{srcTableFldId=value;}
		get{return srcTableFldId;}
	}
	
	public int SrcTableFldId_0
	{
		set{srcTableFldId0=value;}
		get{return srcTableFldId0;}
	}
	
	public int SumMode
	{
		set{sumMode=value;}
		get{return sumMode;}
	}
	
	public int TableFldId
	{
		set{tableFldId=value;}
		get{return tableFldId;}
	}
	
	public int TableFldId_0
	{
		set{tableFldId0=value;}
		get{return tableFldId0;}
	}
	
	public int TableId
	{
		set{tableId=value;}
		get{return tableId;}
	}
	
	public int TableId_0
	{
		set{tableId0=value;}
		get{return tableId0;}
	}
    
    public ESBITableGeoMatchs BITableGeoMatchList
    {
        set { geoMatchList = value; }
        get { return geoMatchList; }
    }
    

	public string DtName
	{
		set{dtName=value;}
		get{return dtName;}
	}
	
	public string FldName
	{
		set{fldName=value;}
		get{return fldName;}
	}
	
	/// <summary>
	/// After construction every int field is 0 and every string, along with geoMatchList, is null.
	/// </summary>
	public ESBITableField()
	{
	}
}
#endregion


#region 结点,XML元素的扩展信息
/// <summary>
/// 分析集合对象
/// </summary>
public class ESBITables : BOList<ESBITable>
{
	/// <summary>
	/// 将分析集合对象转换成XML
	/// </summary>
	/// <returns>XML字符串</returns>
	public string ToXml()
	{
        // The root element belongs to doc but is never appended to it, so the LoadXml calls in the
        // loop leave root and its growing subtree alone.
        XmlDocument doc = new XmlDocument();
		XmlElement root = doc.CreateElement("BITables");

		// Items are read by index from 0 to Count - 1. An empty list skips the loop and the method
		// returns "<BITables />".
		for(int i = 0; i < this.Count; i++)
		{
            ESBITable item = this.Item(i);
            // LoadXml discards whatever doc held and parses this item's "<BITable ...>" string as
            // the new document element. The string comes from OuterXml, so it is well-formed.
            doc.LoadXml(item.ToXml());
            // Appending moves the parsed element out of doc and under root. Both belong to the
            // same document, so no ImportNode is needed, and the next LoadXml starts from an empty
            // doc. Two items give "<BITables><BITable .../><BITable .../></BITables>".
            root.AppendChild(doc.DocumentElement);
		}		

		// The result is taken from root rather than from doc, because root was never placed in
		// doc.
		return root.OuterXml;
	}
}
#endregion


#region 结点,XML元素的扩展信息
/// <summary>
/// Describes one BI table together with its field, logic, regroup, renode and relation lists, and
/// writes it as a "&lt;BITable&gt;" element.
/// </summary>
public class ESBITable 
{
    /// <summary>
    /// A public field rather than a property. It starts false and is not written by ToXml.
    /// </summary>
    public bool ExistsInDB = false;
    /// <summary>
    /// 维表字段列表信息
    /// </summary>
    private ESBITableFields fieldList;
    /// <summary>
    /// 系统，1：是系统维表，0：不是
    /// </summary>
    private int builtIn;
    /// <summary>
    /// 分类
    /// </summary>
    private int classId;
    /// <summary>
    /// createTime is kept on the object, but ToXml writes neither it nor ClassId, CreateUser,
    /// CreateUserId, DtId or ObjId.
    /// </summary>
    private System.DateTime createTime;
    /// <summary>
    /// 创建人
    /// </summary>
    private string createUser;
    /// <summary>
    /// 创建人ID
    /// </summary>
    private int createUserId;
    /// <summary>
    /// 数据视图
    /// </summary>
    private string dataView;
    /// <summary>
    /// 数据库类型
    /// </summary>
    private int dbType;
    /// <summary>
    /// 数据表所属数据源ID
    /// </summary>
    private int dtId;
    /// <summary>
    /// 过滤条件
    /// </summary>
    private string filterCond;
    /// <summary>
    /// 是否自动生成数据视图
    /// </summary>
    private bool genDataView;
    /// <summary>
    /// 分析ID
    /// </summary>
    private int objId;
    /// <summary>
    /// 比较精密的限制字符串
    /// </summary>
    private string ruleSpec;
    /// <summary>
    /// 表Id
    /// </summary>
    private int tableId;
    /// <summary>
    /// 维表Id
    /// </summary>
    private int tableId0;
    /// <summary>
    /// 维表名称
    /// </summary>
    private string tableName;
    /// <summary>
    /// Each of these lists, and fieldList, starts null. ToXml calls ToXml on all five, so all of
    /// them must be set before serializing, or a NullReferenceException is thrown.
    /// </summary>
    private ESBITableLogics logicsList;
    private ESBITableReGroups reGroupsList;
    private ESBITableReNodes reNodesList;
    private ESBITableRelations relationsList;
    private string classFullName;

    public ESBITableFields FieldList
    {
        get { return fieldList; }
        set { fieldList = value; }
    }


    /// <summary>
    /// 系统，1：是系统维表，0：不是
    /// </summary>
    public int BuiltIn
    {
        get { return builtIn; }
        set { builtIn = value; }
    }

    /// <summary>
    /// 分类
    /// </summary>
    public int ClassId
    {
        get { return classId; }
        set { classId = value; }
    }

    /// <summary>
    /// 创建时间
    /// </summary>
    public System.DateTime CreateTime
    {
        get { return createTime; }
        set { createTime = value; }
    }
    

    /// <summary>
    /// 创建者名字
    /// </summary>
    public string CreateUser
    {
        get { return createUser; }
        set { createUser = value; }
    }

    /// <summary>
    /// 创建者ID
    /// </summary>
    public int CreateUserId
    {
        get { return createUserId; }
        set { createUserId = value; }
    }


    /// <summary>
    /// 数据视图
    /// </summary>
    public string DataView
    {
        get { return dataView; }
        set { dataView = value; }
    }

    /// <summary>
    /// 驱动 4：Oracle
    /// 3：ACCESS
    /// 2：EXCEL
    /// 1：SQLSERVER
    /// -1：自定义
    /// </summary>
    public int DBType
    {
        // The stored code is written by ToXml as its decimal text, for example 4 becomes
        // DBType="4".
        get { return dbType; }
        set { dbType = value; }
    }

    /// <summary>
    /// 对应数据源表的ID, 0表示视图执行的结果
    /// </summary>
    public int DtId
    {
        get { return dtId; }
        set { dtId = value; }
    }


    /// <summary>
    /// 过滤条件
    /// </summary>
    public string FilterCond
    {
        get { return filterCond; }
        set { filterCond = value; }
    }

    /// <summary>
    /// 是否自动创建视图：1：自动创建 0：不自动创建
    /// </summary>
    public bool GenDataView
    {
        get { return genDataView; }
        set { genDataView = value; }
    }

    /// <summary>
    /// 当是以分析对象建立时，分析Id
    /// </summary>
    public int ObjId
    {
        get { return objId; }
        set { objId = value; }
    }

    /// <summary>
    /// 在DtId==0时，更加精密的 限制字符串
    /// </summary>
    public string RuleSpec
    {
        get { return ruleSpec; }
        set { ruleSpec = value; }
    }

    /// <summary>
    /// 前台ID，是这里的主键
    /// 需要同时更新到报表格中
    /// </summary>
    public int TableId
    {
        get { return tableId; }
        set { tableId = value; }
    }

    /// <summary>
    /// 前台ID 维表Id
    /// 需要同时更新到报表格中
    /// </summary>
    public int TableId_0
    {
        get { return tableId0; }
        set { tableId0 = value; }
    }

    /// <summary>
    /// 表名称
    /// </summary>
    public string TableName
    {
        get { return tableName; }
        set { tableName = value; }
    }

    /// <summary>
    /// 维表逻辑表的列表
    /// </summary>
    public ESBITableLogics LogicsList
    {
        get { return logicsList; }
        set { logicsList = value; }
    }

    public ESBITableReGroups ReGroupsList
    {
        get { return reGroupsList; }
        set { reGroupsList = value; }
    }

    public ESBITableReNodes ReNodesList
    {
        get { return reNodesList; }
        set { reNodesList = value; }
    }

    public ESBITableRelations RelationsList
    {
        get { return relationsList; }
        set { relationsList = value; }
    }

    public string ClassFullName
    {
        set { classFullName = value; }
        get { return classFullName; }
    }

    /// <summary>
    /// 将对象转换成XML的<BITable></BITable>
    /// </summary>
    public string ToXml()
    {
        // The root attributes are written first and the child lists after them. Attribute values
        // containing characters such as & or < are escaped by the XmlElement when OuterXml is
        // produced.
        XmlDocument doc = new XmlDocument();
        XmlElement root = doc.CreateElement("BITable");
        root.SetAttribute("BuiltIn", this.BuiltIn.ToString());
        root.SetAttribute("DataView", this.DataView);
        root.SetAttribute("DBType", this.DBType.ToString());
        root.SetAttribute("FilterCond", this.FilterCond);
        // The bool is written as "1" or "0", the same convention the GenDataView summary
        // documents, and not as "True"/"False".
        root.SetAttribute("GenDataView", this.GenDataView ? "1" : "0");
        root.SetAttribute("RuleSpec", this.RuleSpec);
        root.SetAttribute("TableName", this.TableName);
        root.SetAttribute("ClassFullName", this.ClassFullName);

        //用于导入分析对象
        root.SetAttribute("TableId", this.TableId.ToString());
        root.SetAttribute("TableId_0", this.TableId.ToString());
        
        // The child elements appear under BITable in a fixed order: fields, logics, regroups,
        // renodes, relations. Each step reloads doc and then moves its document element under
        // root, using the same pattern as ESBITables.ToXml.
        doc.LoadXml(FieldList.ToXml());
        root.AppendChild(doc.DocumentElement);

        doc.LoadXml(LogicsList.ToXml());
        root.AppendChild(doc.DocumentElement);

        doc.LoadXml(ReGroupsList.ToXml());
        root.AppendChild(doc.DocumentElement);

        doc.LoadXml(ReNodesList.ToXml());
        root.AppendChild(doc.DocumentElement);


        doc.LoadXml(RelationsList.ToXml());
        root.AppendChild(doc.DocumentElement);

        // Returns a single "<BITable ...>" element string with five child elements.
        // ESBITables.ToXml parses this string back in.
        return root.OuterXml;
    }
}
#endregion

#region 结点,XML元素的扩展信息
/// <summary>
/// 分析过滤条件对象
/// </summary>
public class ESBIAnalyseFilter
{
	/// <summary>
	/// Backing fields for the four properties below. CId and CId_0 are separate values.
	/// </summary>
	private int cId;
	private int cId0;
	private string filterCond;
	private string ruleSpec;
	
	public int CId
	{
		set{cId=value;}
		get{return cId;}
	}
	
	public int CId_0
	{
		set{cId0=value;}
		get{return cId0;}
	}
	
	public string FilterCond
	{
		set{filterCond=value;}
		get{return filterCond;}
	}
	
	public string RuleSpec
	{
		set{ruleSpec=value;}
		get{return ruleSpec;}
	}

    /// <summary>
    /// 将分析集合对象转换成XML
    /// </summary>
    /// <returns>XML字符串</returns>
    public string ToXml()
    {
        // Produces a single "<AnalyseFilter>" element with four attributes and no children. The
        // integer ids are written as decimal text.
        XmlDocument doc = new XmlDocument();
        XmlElement root = doc.CreateElement("AnalyseFilter");
        root.SetAttribute("CId", this.CId.ToString());
        root.SetAttribute("CId_0", this.CId.ToString());
        root.SetAttribute("FilterCond", this.FilterCond);
        root.SetAttribute("RuleSpec", this.RuleSpec);

        return root.OuterXml;
    }
}
#endregion

#region 结点,XML元素的扩展信息
/// <summary>
/// 分析集合对象
/// </summary>
public class ESBIAnalyseFlds  : BOList<ESBIAnalyseFld> 
{
    /// <summary>
    /// 将分析集合对象转换成XML
    /// </summary>
    /// <returns>XML字符串</returns>
    public string ToXml()
    {
        // Unlike ESBITables.ToXml, this method creates each child element directly from doc
        // instead of parsing strings, so doc is never loaded and root stays detached.
        XmlDocument doc = new XmlDocument();
        XmlElement root = doc.CreateElement("AnalyseFlds");
        XmlElement xefld = null;

        ESBIAnalyseFld fld = null;
        // An empty collection skips the loop and the method returns "<AnalyseFlds />". Otherwise
        // there is one "<AnalyseFld>" per item, in index order.
        for (int i = 0; i < this.Count; i++)
        {
            fld = this.Item(i);
            // A new element is created on every pass, so no attributes carry over from the
            // previous item.
            xefld = doc.CreateElement("AnalyseFld");

            xefld.SetAttribute("AFId", fld.AFId.ToString());
            xefld.SetAttribute("AFId_0", fld.AFId.ToString());
            xefld.SetAttribute("Axis", fld.Axis.ToString());
            xefld.SetAttribute("CId", fld.CId.ToString());
            xefld.SetAttribute("CId_0", fld.CId.ToString());
            xefld.SetAttribute("DateGroupType", fld.DateGroupType.ToString());
            xefld.SetAttribute("DrillId", fld.DrillId.ToString());
            xefld.SetAttribute("DrillId_0", fld.DrillId.ToString());
            xefld.SetAttribute("FastCalMode", fld.FastCalMode.ToString());
            xefld.SetAttribute("FormatNum", fld.FormatNum.ToString());
            xefld.SetAttribute("FormatPrefix", fld.FormatPrefix);
            xefld.SetAttribute("FormatSuffix", fld.FormatSuffix);
            xefld.SetAttribute("FormatType", fld.FormatType.ToString());
            xefld.SetAttribute("FormatUnit", fld.FormatUnit);
            xefld.SetAttribute("OrderNum", fld.OrderNum.ToString());
            xefld.SetAttribute("OrderType", fld.OrderType.ToString());
            xefld.SetAttribute("Rename", fld.Rename);
            xefld.SetAttribute("Status", fld.Status.ToString());
            xefld.SetAttribute("Styles", fld.Styles);
            xefld.SetAttribute("SumMode", fld.SumMode.ToString());
            xefld.SetAttribute("TableFldId", fld.TableFldId.ToString());
            xefld.SetAttribute("TableFldId_0", fld.TableFldId.ToString());

            // Written as "1" or "0". For example, a field with ThousandSymbol true gets
            // ThousandSymbol="1".
            xefld.SetAttribute("ThousandSymbol", fld.ThousandSymbol ? "1" : "0");
            
            // The child element was created by doc, the same document that owns root, so it can be
            // appended without importing.
            root.AppendChild(xefld);
        }

        // The result comes from the detached root, so doc itself holds no content here.
        return root.OuterXml;
    }
}
#endregion


#region 结点,XML元素的扩展信息
/// <summary>
/// ESBIAnalyseFld 的摘要说明。
/// </summary>
public class ESBIAnalyseFld
{
	/// <summary>
	/// Backing fields for the plain properties below. None of them are checked or range-limited.
	/// The "_0" fields are kept separately from their partners.
	/// </summary>
	private int afId;
	private int afId0;
	private int axis;
	private int cId;
	private int cId0;
	private int dateGroupType;
	private int drillId;
	private int drillId0;
	private int fastCalMode;
	private int formatNum;
	private string formatPrefix;
	private string formatSuffix;
	private int formatType;
	private string formatUnit;
	private int orderNum;
	private int orderType;
	private string rename;
	private int status;
	private string styles;
	private int sumMode;
	private int tableFldId;
	private int tableFldId0;
	/// <summary>
	/// 是否显示千分号
	/// </summary>
	private bool thousandSymbol;
	
	public int AFId
	{
		set{afId=value;}
		get{return afId;}
	}
	
	public int AFId_0
	{
		set{afId0=value;}
		get{return afId0;}
	}
	
	public int Axis
	{
		set{axis=value;}
		get{return axis;}
	}
	
	public int CId
	{
		set{cId=value;}
		get{return cId;}
	}
	
	public int CId_0
	{
		set{cId0=value;}
		get{return cId0;}
	}
	
	public int DateGroupType
	{
		set{dateGroupType=value;}
		get{return dateGroupType;}
	}
	
	public int DrillId
	{
		set{drillId=value;}
		get{return drillId;}
	}
	
	public int DrillId_0
	{
		set{drillId0=value;}
		get{return drillId0;}
	}
	
	public int FastCalMode
	{
		set{fastCalMode=value;}
		get{return fastCalMode;}
	}
	
	public int FormatNum
	{
		set{formatNum=value;}
		get{return formatNum;}
	}
	
	public string FormatPrefix
	{
		set{formatPrefix=value;}
		get{return formatPrefix;}
	}
	
	public string FormatSuffix
	{
		set{formatSuffix=value;}
		get{return formatSuffix;}
	}
	
	public int FormatType
	{
		set{formatType=value;}
		get{return formatType;}
	}
	
	public string FormatUnit
	{
		set{formatUnit=value;}
		get{return formatUnit;}
	}
	
	public int OrderNum
	{
		set{orderNum=value;}
		get{return orderNum;}
	}
	
	public int OrderType
	{
		set{orderType=value;}
		get{return orderType;}
	}
	
	public string Rename
	{
		set{rename=value;}
		get{return rename;}
	}
	
	public int Status
	{
		set{status=value;}
		get{return status;}
	}
	
	public string Styles
	{
		set{styles=value;}
		get{return styles;}
	}
	
	public int SumMode
	{
		set{sumMode=value;}
		get{return sumMode;}
	}
	
	public int TableFldId
	{
		set{tableFldId=value;}
		get{return tableFldId;}
	}
	
	public int TableFldId_0
	{
		set{tableFldId0=value;}
		get{return tableFldId0;}
	}
	
	/// <summary>
	/// 是否显示千分号
	/// </summary>
	public bool ThousandSymbol
	{
		set{thousandSymbol=value;}
		get{return thousandSymbol;}
	}
	
	/// <summary>
	/// Leaves every int at 0, thousandSymbol false, and every string null.
	/// </summary>
	public ESBIAnalyseFld()
	{
	}
}
#endregion

#region 结点,XML元素的扩展信息
/// <summary>
/// 分析集合对象
/// </summary>
public class ESBIAnalyseDrills  : BOList<ESBIAnalyseDrill> 
{
    /// <summary>
    /// 将分析集合对象转换成XML
    /// </summary>
    /// <returns>XML字符串</returns>
    public string ToXml()
    {
        // Builds "<AnalyseDrills>" with one "<AnalyseDrill>" child per item, in the same
        // detached-root way as ESBIAnalyseFlds.ToXml. An empty collection returns "<AnalyseDrills
        // />".
        XmlDocument doc = new XmlDocument();
        XmlElement root = doc.CreateElement("AnalyseDrills");
        XmlElement xefld = null;

        ESBIAnalyseDrill fld = null;
        for (int i = 0; i < this.Count; i++)
        {
            fld = this.Item(i);
            xefld = doc.CreateElement("AnalyseDrill");

            // Auto is written as "1" or "0", not "True"/"False".
            xefld.SetAttribute("Auto", fld.Auto ? "1" : "0");
            xefld.SetAttribute("CId", fld.CId.ToString());
            xefld.SetAttribute("CId_0", fld.CId.ToString());
            xefld.SetAttribute("CodeRange", fld.CodeRange);
            xefld.SetAttribute("CodeShowTableFldId", fld.CodeShowTableFldId.ToString());
            xefld.SetAttribute("CodeShowTableFldId_0", fld.CodeShowTableFldId.ToString());
            xefld.SetAttribute("CodeTableFldId", fld.CodeTableFldId.ToString());
            xefld.SetAttribute("CodeTableFldId_0", fld.CodeTableFldId.ToString());
            xefld.SetAttribute("DrillId", fld.DrillId.ToString());
            xefld.SetAttribute("DrillId_0", fld.DrillId.ToString());
            xefld.SetAttribute("KeyParentTableFldId", fld.KeyParentTableFldId.ToString());
            xefld.SetAttribute("KeyParentTableFldId_0", fld.KeyParentTableFldId.ToString());
            xefld.SetAttribute("KeyShowTableFldId", fld.KeyShowTableFldId.ToString());
            xefld.SetAttribute("KeyShowTableFldId_0", fld.KeyShowTableFldId.ToString());
            xefld.SetAttribute("KeyTableFldId", fld.KeyTableFldId.ToString());
            xefld.SetAttribute("KeyTableFldId_0", fld.KeyTableFldId.ToString());
            xefld.SetAttribute("Level1TableFldId", fld.Level1TableFldId.ToString());
            xefld.SetAttribute("Level1TableFldId_0", fld.Level1TableFldId.ToString());
            xefld.SetAttribute("Level2TableFldId", fld.Level2TableFldId.ToString());
            xefld.SetAttribute("Level2TableFldId_0", fld.Level2TableFldId.ToString());
            xefld.SetAttribute("Level3TableFldId", fld.Level3TableFldId.ToString());

            xefld.SetAttribute("Level3TableFldId_0", fld.Level3TableFldId.ToString());
            xefld.SetAttribute("Level4TableFldId", fld.Level4TableFldId.ToString());
            xefld.SetAttribute("Level4TableFldId_0", fld.Level4TableFldId.ToString());
            xefld.SetAttribute("Name", fld.Name);
            xefld.SetAttribute("StdId", fld.StdId.ToString());
            xefld.SetAttribute("StdId_0", fld.StdId.ToString());
            xefld.SetAttribute("StdName", fld.StdName);
            // StdType is cast to int before ToString, so the attribute holds its integer value
            // rather than a name.
            xefld.SetAttribute("StdType", ((int)fld.StdType).ToString());
            xefld.SetAttribute("Type", fld.Type.ToString());
            root.AppendChild(xefld);
        }

        // The element order in the result follows the index order of the collection.
        return root.OuterXml;
    }
}
#endregion
