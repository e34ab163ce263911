using System;
using System.Collections.Generic;
using System.Reflection;
using System.Resources;
using System.Globalization;
using System.Threading;

/// <summary>
/// Looks up resource strings by id for the current UI culture and fills '@' placeholders in message
/// templates.
/// </summary>
internal static class ResourceExternal
{
    // 通过当前线程获取信息
    private static ResourceManager rm=new ResourceManager (Assembly.GetExecutingAssembly().FullName.Split(',')[0].Replace("_x64","").Replace("_x86","")+".Resources.res", Assembly.GetExecutingAssembly());
    /// <summary>
    /// Cache keyed by culture name plus id, e.g. "zh-CN" + "R39709". Only strings that were found
    /// are stored, so a missing id is looked up again on every call.
    /// </summary>
    private static Dictionary<string, string> msgDic = new Dictionary<string, string>();
    /// <summary>
    /// 读取资源串
    /// </summary>
    /// <param name="msgId">资源字符串Id</param>
    /// <param name="defaultText">没有读取到的话，返回的默认错误串</param>
    /// <returns></returns>
    public static string LoadResString(string msgId ,string defaultText="")
    {
      try 
      {
        // Ids are stored with an "R" prefix, so 39709 and "R39709" resolve to the same entry.
        if (!msgId.StartsWith("R"))
        {
          msgId="R"+msgId;
        }
        string ret="";
        CultureInfo ci=Thread.CurrentThread.CurrentUICulture;
        if (!msgDic.TryGetValue(ci.Name+msgId,out ret))
        {
          ret = rm.GetString(msgId, ci);
          // A missing string returns defaultText, or else "Undefined Resource R<id>". Neither is
          // cached, so a later call can pass a different default.
          if (ret==null)
          {
            if (!string.IsNullOrEmpty(defaultText)) 
            {
              ret=defaultText;
            }
            else
            {
              ret="Undefined Resource "+msgId;
            }
            return ret;
          }
          msgDic.Add(ci.Name+msgId,ret);
        }
        return ret;
      }  
      catch (Exception ex) 
      {
        // Any failure, including a null msgId, yields the placeholder text instead of an
        // exception.
        Console.WriteLine(ex.ToString());
        return "Undefined Resource "+msgId;
      }
    }

    // 直接读取资源串
    internal static string LoadResString(string msgId, CultureInfo ci)
    {
      // Skips the "R" prefixing and the cache. A missing id gives an empty string, not a
      // placeholder.
      string ret = rm.GetString(msgId, ci);
      if (ret == null)
      {
        return string.Empty;
      }
      return ret;
    }

    /// <summary>
    /// 读取资源串
    /// </summary>
    /// <param name="msgId">资源字符串Id</param>
    /// <param name="defaultText">没有读取到的话，返回的默认错误串</param>
    /// <returns></returns>
    public static string LoadResString(int msgId,string defaultText="")
    {
      return LoadResString("R"+msgId.ToString(),defaultText);
    }
    /// <summary>
    /// 替换、生成实际的消息串
    /// </summary>
    /// <param name="errCode">错误码，一般和资源ID一致</param>
    /// <param name="paras">替换上串中的@，格式为dud@errorcode@desc</param>
    /// <returns>替换上串中的@</returns>
    public static string ErrMsg(int errCode,params string[] paras)
    {
      // The empty default means an unknown code produces "Undefined Resource R<code>".
      string ret=LoadResString("R"+errCode.ToString(),"");
      ret=ErrMsg(ret,paras);
      return ret;
    }
    /// <summary>
    /// ERR消息，可传递里中串
    /// </summary>
    /// <param name="errCode"></param>
    /// <param name="paras"></param>
    /// <returns></returns>
    public static string ErrMsg(string msg,params string[] paras)
    {
      string ret=msg;
      int j=0;
      for (int i=0;i<paras.Length ;i++) 
      {
        // Each parameter replaces the first remaining '@' and is wrapped in brackets: "删除数据库 @
        // ......" with {"ESModel"} gives "删除数据库 [ESModel] ......". Parameters beyond the '@' count
        // are ignored, and unused '@' stay. The search restarts at the start, so an '@' inside an
        // inserted value is taken by the next parameter.
        j=ret.IndexOf('@');
        if (j>=0) 
        {
          // 格式化产生的参数，都用[]加起来
          ret=ret.Substring(0,j)+"["+paras[i]+"]"+ret.Substring(j+1);
        }
      }
      return ret;
    }
    /// <summary>
    /// 从资源中读取，并替换串
    /// </summary>
    /// <param name="errCode"></param>
    /// <param name="paras"></param>
    /// <returns></returns>
    public static string ErrMsg2(int errCode,params string[] paras)
    {
      string ret=LoadResString("R"+errCode.ToString(),"");
      int j=0;
      for (int i=0;i<paras.Length ;i++) 
      {
        // Same replacement as ErrMsg but without brackets.
        j=ret.IndexOf('@');
        if (j>=0) 
        {
          //为了方便与函数名做字符串拼接，直接传入，不再加[]
          ret=ret.Substring(0,j)+paras[i]+ret.Substring(j+1);
        }
      }
      return ret;
    }
    /// <summary>
    /// 读取资源串
    /// </summary>
    /// <param name="recourceId">资源句柄值，一般为100000以上, 为数据库中的int值</param>
    /// <returns>对应的资源串</returns>
    public static string Name(int recourceId)
    {
      // With no parameters, the resource text comes back unchanged, '@' included.
      return ErrMsg(recourceId);
    }

}
/// <summary>
/// 数据过滤条件
/// </summary>
public class CESType_DataFilterCond
{ 
  /// <summary>
  /// 公式单元集合
  /// </summary>
  /// <returns></returns>
  public CESType_DataFilterCondItemList CondList
  { 
    get{return this.m_oList;}
  }

  /// <summary>
  /// 间接取得非单值统计条件集合
  /// </summary>
  /// <returns></returns>
  public List<CESType_DataFilterCondItem> CondList_NotWithCount
  {
    // Split on an exact, case-sensitive match of op against "count". The two lists together hold
    // every item exactly once.
    get{return this.m_oList.FindAll(o => o.op != "count");}
  }

  /// <summary>
  /// 间接取得单值统计条件集合
  /// </summary>
  /// <returns></returns>
  public List<CESType_DataFilterCondItem> CondList_OnlyCount
  {
    get{return this.m_oList.FindAll(o => o.op == "count");}
  }

  private CESType_DataFilterCondItemList m_oList = new CESType_DataFilterCondItemList();
}
public class CESType_DataFilterCondItemList : BOList<CESType_DataFilterCondItem>
{
}
/// <summary>
/// ES数据过滤项单元
/// </summary>
public class CESType_DataFilterCondItem
{
  /// <summary>
  /// 表名
  /// </summary>
  public string TName            = "";
  /// <summary>
  /// 字段名
  /// </summary>
  public string FName            = "";
  /// <summary>
  /// 字段的基本数据类型
  /// </summary>
  public CESEnum_BaseType BaseType    = CESEnum_BaseType.esBaseTypeNum;
  /// <summary>
  /// 操作类型
  /// </summary>
  public string op  = "=";
  /// <summary>
  /// 比较值串1
  /// </summary>
  public string v = "";
  /// <summary>
  /// 比较值串2
  /// </summary>
  public string v1 = "";
  /// <summary>
  /// 任务的真实表名(适应多次调用一个算法时的情况)
  /// </summary>
  public string TRealName = "";
  /// <summary>
  /// 左括号,继续条件表达式时用
  /// </summary>
  public string LeftBracket = "";
  /// <summary>
  /// 右括号,继续条件表达式时用
  /// </summary>
  public string RightBracket = "";
  /// <summary>
  /// 逻辑操作符,继续条件表达式时用
  /// </summary>
  public string Logic = "";
  /// <summary>
  /// 时间日期值类型
  /// </summary>
  public CesEnum_FilterDateType DateValueType;
  /// <summary>
  /// 1: TableFilter 2:ScalarFilter 3:ArrayFilter 4:UniqueFilter
  /// </summary>
  public int type = 0;
}
/// <summary>
/// 数据库列
/// </summary>
public class CESType_DDColumn
{
  /// <summary>
  /// 通用的列类型
  /// </summary>
  public int typeNumber=0;
  /// <summary>
  /// 列的长度
  /// </summary>
  public int Length=0;
  /// <summary>
  /// 小数点后的右侧位数
  /// </summary>
  public int scale=0;
  // 是否允许空
  public bool nullable=false;
  // 列名
  public string columnName = "";
  // 列类型名
  public string typeName = "";

  /// <summary>
  /// 映射Oracle和Sql Server不同的数据类型串，可能用在生成脚本中
  /// </summary>
  public string mapType="";
  /// <summary>
  /// 基本数据类型
  /// </summary>
  public CESEnum_BaseType baseType = CESEnum_BaseType.esBaseTypeNum;
}
