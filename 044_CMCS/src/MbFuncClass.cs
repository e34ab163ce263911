// 类的说明: 功能
public class MbFuncClass
{
	#region 私有变量定义
	/// <summary>
	/// Until a setter runs, the int fields hold 0 and the string fields hold null.
	/// </summary>
	private int funcId;
	private string funcName;
	private int linkType;
	private string linkId;
	private int classId;
	#endregion

	#region 属性定义
	// 功能ID
	public int FuncId
	{
		// The value is stored as given, with no range check, so zero or negative IDs are kept.
		set
		{
			funcId = value;
		}
		get
		{
			return funcId;
		}
	}

	// 功能名称
	public string FuncName
	{
		set
		{
			funcName = value;
		}
		get
		{
			return funcName;
		}
	}

	// 链接方式
	public int LinkType
	{
		set
		{
			linkType = value;
		}
		get
		{
			return linkType;
		}
	}

	// 链接内容
	public string LinkId
	{
		set
		{
			// Null is stored unchanged; nothing here checks it against LinkType.
			linkId = value;
		}
		get
		{
			return linkId;
		}
	}

    // 功能分类
    public int ClassId
    {
        set
        {
            classId = value;
        }
        get
        {
            return classId;
        }
    }
	#endregion

	#region 构造函数
	/// <summary>
	/// The constructor sets nothing, so callers fill the object through the setters.
	/// </summary>
	public MbFuncClass()
	{
	}
	#endregion
}
