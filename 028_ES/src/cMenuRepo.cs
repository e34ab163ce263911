/*
 * Loads the menu entries a user may see and returns them as cMenus lists keyed by item id.
 * cMenuRepo builds SQL over the ES_v_UserMenu view for one user or for the intersection of several
 * users. It reads designer menus through the ES_v_DesignerMenu sub table set up in Init_, and
 * builds a task list from open and completed work items. Each query method fills one
 * CESType_ESMenuItem per row and adds it through cMenus.Add, which prefixes group and micro-app
 * keys. When a query fails, the methods record the error with SetErr and return null.
 */
using System;
using System.Collections.Generic;
using CLDBCommon;
using NPOI.HSSF.Util;
using System.IO;

/// <summary>
/// One menu row as handed to callers. The query methods fill different subsets of these fields, and
/// GetWiTree reuses several of them to carry work-item data.
/// </summary>
public class CESType_ESMenuItem
{
  /// <summary>
  /// M and V are the values cMenus.Add gives a key prefix. In GetWiTree this holds the task id as
  /// text.
  /// </summary>
  public string ItmType = "";
  public string Id = "";
  public string Name = "";
  /// <summary>
  /// GetWiTree stores the work-item state here.
  /// </summary>
  public string Menu = "";
  /// <summary>
  /// GetWiTree stores the work-item count for the task and state here.
  /// </summary>
  public string MenuPath = "";
  public string Path = ""; //待办路径
  public bool HasGrp = false; // 是否底下为分组，如果是则要展开
  public string IconPath = ""; // logo图标
  /// <summary>
  /// Compared with 1, 2 and 4 in the GetAll filters; onlyNewTmp keeps only 1.
  /// </summary>
  public int ObjType = 0;
  /// <summary>
  /// Key for banner items, and the base of the cached icon file name.
  /// </summary>
  public int ObjId = 0;
  public bool IsStart = false; // 是否启动的微应用
  public int ReadCount = 0; // 已读未处理工单数
  public string MenuIdPath = ""; // 菜单Id路径，wiTree会返回路径icon
}

/// <summary>
/// Menu list keyed by item id. This Add(item) derives the key and calls the two-argument Add of the
/// base list.
/// </summary>
public class cMenus : BOList<CESType_ESMenuItem>
{
  /// <summary>
  /// 包含子树与应用微应用，key加前缀
  /// </summary>
  /// <param name="item"></param>
  public new void Add(CESType_ESMenuItem item)
  {
    // Prefixing keeps a group and an item that share an id apart, e.g. group 12 is stored as M12
    // and a plain item 12 as 12. GetAll and GetAllOfDesigner rebuild the same key for their
    // ContainsKey checks.
    if (item.ItmType == "M")
    {
      this.Add("M" + item.Id, item);
    }
    else if (item.ItmType == "V")
    {
      this.Add("V" + item.Id, item);
    }
    else
    {
      this.Add(item.Id, item);
    }
  }
}

/// <summary>
/// Repository for user menus on top of BOSet. The constructor runs Init_ so the table layout exists
/// before any query.
/// </summary>
public class cMenuRepo : BOSet
{
  public cMenuRepo()
  {
    Init_();
  }

  protected override void Init_()
  {
    // The main table is the ES_v_UserMenu view. The GetAll and GetWiTree methods query it and
    // related tables with their own SQL rather than through this layout.
    this.SetMainTable("ES_v_UserMenu", "");
    this.AddFldInMain("ItmType", ESDataTypes.ftString);
    this.AddFldInMain("UserId", ESDataTypes.ftInteger);
    this.AddFldInMain("ObjId", ESDataTypes.ftInteger);
    this.AddFldInMain("C", ESDataTypes.ftInteger);
    this.AddFldInMain("Name", ESDataTypes.ftString);
    this.AddFldInMain("Menu", ESDataTypes.ftString);
    this.AddFldInMain("MenuPath", ESDataTypes.ftString);
    this.AddFldInMain("Level", ESDataTypes.ftInteger);
    this.AddFldInMain("OrdNum", ESDataTypes.ftInteger);
    this.AddFldInMain("OrdPath", ESDataTypes.ftString);
    this.AddFldInMain("RtNo", ESDataTypes.ftString);
    this.AddFldInMain("ObjType", ESDataTypes.ftInteger);
    this.AddFldInMain("Id", ESDataTypes.ftString);
    this.AddFldInMain("HasGrp", ESDataTypes.ftInteger);
    this.AddFldInMain("R", ESDataTypes.ftInteger);
    this.AddFldInMain("TmpOrdNum", ESDataTypes.ftInteger);
    this.AddFldInMain("BoOrdNum", ESDataTypes.ftInteger);

    // ES_BannerItem is linked to the main table on ObjId. ES_v_DesignerMenu is the sub table that
    // GetAllOfDesigner reads through SubTable.
    this.AddSubTable("ES_BannerItem");
    this.AddFldInSub("ES_BannerItem", "BannerId", ESDataTypes.ftInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true);
    this.AddFldInSub("ES_BannerItem", "ObjId", ESDataTypes.ftInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true);
    this.AddFk("ES_BannerItem", "ObjId", "ObjId");
    this.AddSubTable("ES_v_UserAgent");
    this.AddFldInSub("ES_v_UserAgent", "RtId", ESDataTypes.ftString, "", "", 0, false, CESEnum_SysId.none, false, "", true);
    this.AddFldInSub("ES_v_UserAgent", "UserId", ESDataTypes.ftInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true);
    this.AddFldInSub("ES_v_UserAgent", "AgentUserId", ESDataTypes.ftInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true);

    // 表层菜单
    this.AddSubTable("ES_v_DesignerMenu");
    this.AddFldInSub("ES_v_DesignerMenu", "ItmType", ESDataTypes.ftString, "", "", 0, false, CESEnum_SysId.none, false, "", true);
    this.AddFldInSub("ES_v_DesignerMenu", "UserId", ESDataTypes.ftInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true);
    this.AddFldInSub("ES_v_DesignerMenu", "RtId", ESDataTypes.ftString, "", "", 0, false, CESEnum_SysId.none, false, "", true);
    this.AddFldInSub("ES_v_DesignerMenu", "RtName", ESDataTypes.ftString, "", "", 0, false, CESEnum_SysId.none, false, "", true);
    this.AddFldInSub("ES_v_DesignerMenu", "Menu", ESDataTypes.ftString, "", "", 0, false, CESEnum_SysId.none, false, "", true);
    this.AddFldInSub("ES_v_DesignerMenu", "MenuPath", ESDataTypes.ftString, "", "", 0, false, CESEnum_SysId.none, false, "", true);
    this.AddFldInSub("ES_v_DesignerMenu", "Qry", ESDataTypes.ftInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true);
    this.AddFldInSub("ES_v_DesignerMenu", "Rewrite", ESDataTypes.ftInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true);
    this.AddFldInSub("ES_v_DesignerMenu", "Map", ESDataTypes.ftInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true);
    this.AddFldInSub("ES_v_DesignerMenu", "Level", ESDataTypes.ftInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true);
    this.AddFldInSub("ES_v_DesignerMenu", "OrdNum", ESDataTypes.ftInteger, "", "", 0, false, CESEnum_SysId.none, false, "", true);
    this.AddFldInSub("ES_v_DesignerMenu", "Path", ESDataTypes.ftString, "", "", 0, false, CESEnum_SysId.none, false, "", true);
  }

  /// <summary>
  /// Maps one zero-based row of the main table to a menu item, reading RtId and RtName into Id and
  /// Name, as GetAllOfDesigner does for its sub table.
  /// </summary>
  private CESType_ESMenuItem ReadDesignerMenuItem(int rwNo_0)
  {
    CESType_ESMenuItem result = new CESType_ESMenuItem();
    result.ItmType = this.MainTable.GetFldValue<string>("ItmType", rwNo_0);
    result.Id = this.MainTable.GetFldValue<string>("RtId", rwNo_0);
    result.Name = this.MainTable.GetFldValue<string>("RtName", rwNo_0);
    result.Menu = this.MainTable.GetFldValue<string>("Menu", rwNo_0);
    result.MenuPath = this.MainTable.GetFldValue<string>("MenuPath", rwNo_0);
    result.Path = this.MainTable.GetFldValue<string>("Path", rwNo_0);
    return result;
  }

  /// <summary>
  /// 只保留逗号分隔清单中的整数项
  /// </summary>
  private static string SafeIdList(string ids)
  {
    // Parses each comma-separated part and writes back the parsed integer, so spaces and
    // non-numeric parts drop out, e.g. " 3, x,04" becomes "3,4". Null or empty input gives an
    // empty string. The result is pasted straight into IN (...) clauses.
    List<string> result = new List<string>();
    if (!string.IsNullOrEmpty(ids))
    {
      foreach (string part in ids.Split(','))
      {
        int id;
        if (int.TryParse(part.Trim(), out id))
        {
          result.Add(id.ToString());
        }
      }
    }
    return string.Join(",", result.ToArray());
  }

  /// <summary>
  /// 取得用户所有子树菜单清单
  /// </summary>
  /// <param name="userId"></param>
  /// <returns></returns>
  public cMenus GetAll(int userId, int agentId = 0, bool onlyNewTmp = false, int bannerId = 0, string objTypes = "", bool withIcon = false)
  {
    // The select list, FROM list and WHERE clause are built separately so each optional filter can
    // add to all three. Parameters are added with SetCol in the same order as their ? marks
    // appear, and later filters must keep that order.
    string sql = "";
    cESParams paras = new cESParams();
    string columns_L1 = ""; // 第一级
    string tables_L1 = "";
    string filter_L1 = "";

    columns_L1 = "a.itmType,a.Id,a.Name,a.Menu,a.menuPath,a.hasGrp,a.objType,a.ObjId,a.MenuIdPath";
    if (withIcon)
    {
      // Icon blobs are selected only on request, since each one is written to a file below.
      columns_L1 = columns_L1 + ",LogoImgData";
    }
    tables_L1 = "ES_v_UserMenu a";
    filter_L1 = "a.UserId=?";

    DBHelper.SetCol(ref paras, "userId", userId, ESDataTypes.ftInteger);

    if (onlyNewTmp == true)
    {
      // objType=1只限工单菜单，且工单是有新进展的
      filter_L1 = filter_L1 + " and a.objType=? and ( a.c> ? or a.r > ?)";
      DBHelper.SetCol(ref paras, "objType", 1, ESDataTypes.ftInteger);
      DBHelper.SetCol(ref paras, "c", 0, ESDataTypes.ftInteger);
      DBHelper.SetCol(ref paras, "r", 0, ESDataTypes.ftInteger);
    }

    if (!string.IsNullOrEmpty(objTypes))
    {
      // objTypes is reduced to plain integers before being inlined, e.g. "1,2" adds a.objType in
      // (1,2).
      filter_L1 = filter_L1 + " and a.objType in (" + SafeIdList(objTypes) + ")";
    }

    if (bannerId != 0)
    {
      // 微应用轮播图微应用关联的菜单项
      columns_L1 = columns_L1 + ",b.isStart";
      // The join keeps only menu rows whose ObjId is an item of this banner. It also adds
      // b.isStart, which the read loop reads only in this case.
      tables_L1 = tables_L1 + ",ES_BannerItem b";
      filter_L1 = filter_L1 + " and a.objId=b.objId and b.bannerId=?";
      DBHelper.SetCol(ref paras, "bannerId", bannerId, ESDataTypes.ftInteger);
    }

    if (agentId != 0)
    {
      // With an agent, objType 4 rows are always kept. objType 1 and 2 rows are kept only if
      // ES_v_UserAgent links that Id and this user to the agent.
      filter_L1 = filter_L1 + @" and (a.objType=4 or 
     ((a.objType=1 or a.objType=2) and exists(select 1 from ES_v_UserAgent 
                          where rtId=a.Id and userId=a.userId 
                          and agentUserId=?)))";
      DBHelper.SetCol(ref paras, "agentUserId", agentId, ESDataTypes.ftInteger);
    }

    // 查询子树数据集
    sql = "select {0} from {1} where {2}";
    sql = string.Format(sql, columns_L1, tables_L1, filter_L1);
    // The ORDER BY decides the order in which items are added to the list.
    sql = sql + " order by a.ordPath,a.ordNum,a.BoOrdNum,a.objType,a.TmpOrdNum,a.rtNo";

    IESRecordset rds = null;
    try
    {
      rds = m_oDba.ExecQuery(sql, paras);
      // lProc remembers the ObjIds whose icon has been handled. A blob shared by several rows is
      // written once per call, and later rows with that ObjId get no IconPath.
      List<int> lProc = new List<int>();
      bool got = false;
      string fpath = "";
      string tdir = DBHelper.GetKKWkDir(m_oConnState);

      CESType_ESMenuItem menu_item_L1 = null;
      // key无意义，菜单树选择菜单时，并不是按树型展现，就是一个菜单列表
      cMenus L1Items = new cMenus();
      while (!rds.eof)
      {
        menu_item_L1 = new CESType_ESMenuItem();
        menu_item_L1.ItmType = rds.get_fieldsText("ItmType");
        menu_item_L1.Id = rds.get_fieldsText("Id");
        menu_item_L1.Name = rds.get_fieldsText("Name");
        menu_item_L1.Menu = rds.get_fieldsText("Menu");
        menu_item_L1.MenuPath = rds.get_fieldsText("MenuPath");
        // Any nonzero HasGrp counts as true.
        menu_item_L1.HasGrp = (rds.get_fieldsInt("HasGrp") == 0 ? false : true);
        menu_item_L1.ObjType = rds.get_fieldsInt("ObjType");
        menu_item_L1.MenuIdPath = rds.get_fieldsText("MenuIdPath");
        if (bannerId != 0)
        {
          // isStart is in the select list only when bannerId is set, so it is read only in that
          // case.
          menu_item_L1.IsStart = (rds.get_fieldsInt("isStart") == 0 ? false : true);
        }
        menu_item_L1.ObjId = rds.get_fieldsInt("ObjId");
        if (withIcon && !lProc.Contains(menu_item_L1.ObjId))
        {
          got = false;
          // The icon file is named after the ObjId, e.g. ObjId 57 goes to 57.png in the work
          // directory from GetKKWkDir.
          fpath = Pubfunc.FileSpec(tdir, menu_item_L1.ObjId.ToString() + ".png");
          rds.ReadBlobToFile("LogoImgData", fpath, ref got);
          if (got == false)
          {
            menu_item_L1.IconPath = fpath;
          }
          lProc.Add(menu_item_L1.ObjId);
        }

        // Goes through cMenus.Add, so the key is the item id with its M or V prefix.
        L1Items.Add(menu_item_L1);

        rds.MoveNext();
      }

      return L1Items;
    }
    catch (Exception ex)
    {
      // Any exception while querying or reading is recorded on this object and reported as a null
      // result. The finally block still disposes the recordset.
      this.SetErr("Error in cMenuRepo.GetAll: " + ex.Message, CESEnum_ErrType.Customed);
      return null;
    }
    finally
    {
      if (rds != null)
      {
        rds.Dispose();
      }
    }
  }

  /// <summary>
  /// 取得用户集（用户组）所有子树菜单清单，交集处理
  /// </summary>
  /// <param name="userIds"></param>
  /// <param name="onlyNewTmp"></param>
  /// <param name="objTypes"></param>
  /// <returns></returns>
  public cMenus GetAll(string userIds, bool onlyNewTmp = false, string objTypes = "")
  {
    // Intersection across users: userIds is reduced to integers, and len is the number of ids,
    // e.g. "4,9" gives len 2.
    userIds = SafeIdList(userIds);
    int len = userIds.Split(',').Length;
    string sql = "";
    cESParams paras = new cESParams();
    string columns_L1 = ""; // 第一级
    string tables_L1 = "";
    string filter_L1 = "";

    columns_L1 = "a.itmType,a.Id,a.Name,a.Menu,a.menuPath,a.hasGrp,a.objType,a.ObjId,a.MenuIdPath";
    tables_L1 = "ES_v_UserMenu a";
    // The cleaned user ids are inlined rather than passed as parameters. This overload has no
    // bannerId, agentId or icon options.
    filter_L1 = "a.UserId in (" + userIds + ")";

    if (onlyNewTmp == true)
    {
      // objType=1只限工单菜单，且工单是有新进展的
      filter_L1 = filter_L1 + " and a.objType=? and ( a.c> ? or a.r > ?)";
      DBHelper.SetCol(ref paras, "objType", 1, ESDataTypes.ftInteger);
      DBHelper.SetCol(ref paras, "c", 0, ESDataTypes.ftInteger);
      DBHelper.SetCol(ref paras, "r", 0, ESDataTypes.ftInteger);
    }

    if (!string.IsNullOrEmpty(objTypes))
    {
      filter_L1 = filter_L1 + " and a.objType in (" + SafeIdList(objTypes) + ")";
    }

    // 查询子树数据集
    sql = "select {0} from {1} where {2}";
    sql = string.Format(sql, columns_L1, tables_L1, filter_L1);
    sql = sql + " order by a.ordPath,a.ordNum,a.objType,a.TmpOrdNum,a.rtNo";

    IESRecordset rds = null;
    try
    {
      // The first pass counts rows per ObjId across all the given users.
      Dictionary<int, int> dct = new Dictionary<int, int>();
      string key = "";
      int objId = 0;
      rds = m_oDba.ExecQuery(sql, paras);
      while (!rds.eof)
      {
        objId = rds.get_fieldsInt("ObjId");
        if (dct.ContainsKey(objId))
        {
          dct[objId] = dct[objId] + 1;
        }
        else
        {
          dct.Add(objId, 1);
        }
        rds.MoveNext();
      }

      // The second pass rewinds the same recordset. It keeps an item only if its ObjId was counted
      // at least len times, e.g. with two users, ObjId 8 seen twice is kept and ObjId 8 seen once
      // is skipped.
      rds.MoveFirst();

      CESType_ESMenuItem menu_item_L1 = null;
      // key无意义，菜单树选择菜单时，并不是按树型展现，就是一个菜单列表
      cMenus L1Items = new cMenus();
      while (!rds.eof)
      {
        objId = rds.get_fieldsInt("ObjId");
        // Group and micro-app items get the same "M" or "V" prefix that cMenus.Add uses, so the
        // ContainsKey check matches entries already added.
        if (rds.get_fieldsText("ItmType") == "M")
        {
          key = "M" +rds.get_fieldsText("Id");
        }
        else if (rds.get_fieldsText("ItmType") == "V")
        {
          key = "V" + rds.get_fieldsText("Id");
        }
        else
        {
          key = rds.get_fieldsText("Id");
        }
        // The ContainsKey check drops the copies of a kept item that come from the other users'
        // rows, so each key is added once.
        if (dct[objId] < len || L1Items.ContainsKey(key))
        {
          rds.MoveNext();
          continue;
        }
        
        // Unlike the one-user overload, this leaves ObjId, IsStart and IconPath at their defaults.
        menu_item_L1 = new CESType_ESMenuItem();
        menu_item_L1.ItmType = rds.get_fieldsText("ItmType");
        menu_item_L1.Id = rds.get_fieldsText("Id");
        menu_item_L1.Name = rds.get_fieldsText("Name");
        menu_item_L1.Menu = rds.get_fieldsText("Menu");
        menu_item_L1.MenuPath = rds.get_fieldsText("MenuPath");
        menu_item_L1.HasGrp = (rds.get_fieldsInt("HasGrp") == 0 ? false : true);
        menu_item_L1.ObjType = rds.get_fieldsInt("ObjType");
        menu_item_L1.MenuIdPath = rds.get_fieldsText("MenuIdPath");

        L1Items.Add(menu_item_L1);

        rds.MoveNext();
      }

      return L1Items;
    }
    catch (Exception ex)
    {
      this.SetErr("Error in cMenuRepo.GetAll: " + ex.Message, CESEnum_ErrType.Customed);
      return null;
    }
    finally
    {
      if (rds != null)
      {
        rds.Dispose();
      }
    }
  }

  /// <summary>
  /// 取得设计器菜单集清单
  /// </summary>
  /// <param name="userId"></param>
  public cMenus GetAllOfDesigner(int userId,
    bool qry = false,
    bool rewrite = false,
    bool map = false)
  {
    this.ClearValuesAndFilter();
    BOTable ts = this.SubTable("ES_v_DesignerMenu");
    // userId 0 means all users (UserId > 0). The qry, rewrite and map flags apply only to a single
    // user, and each one adds an equals-1 filter.
    if (userId == 0)
    {
      ts.SetFilter("UserId", 0, ">");
    }
    else
    {
      ts.SetFilter("UserId", userId, "=");
      if (qry == true)
      {
        ts.SetFilter("Qry", 1, "=");
      }
      if (rewrite == true)
      {
        ts.SetFilter("ReWrite", 1, "=");
      }
      if (map == true)
      {
        ts.SetFilter("Map", 1, "=");
      }
    }


    // Rows are ordered by Level then OrdNum, with the names bracketed for the current DBMS. A
    // failed load copies the sub table's error and returns null.
    if (ts.GetList(false, "", SqlHelper.AddSquareBrackets("Level,OrdNum", ',', this.DBMSType2)) == false)
    {
      this.SetErr(ts.ErrInfo);
      return null;
    }

    cMenus result = new cMenus();
    CESType_ESMenuItem rt = null;
    for (int rwNo_0 = 0; rwNo_0 < ts.RecordNum; rwNo_0++)
    {
      rt = new CESType_ESMenuItem();
      rt.ItmType = ts.GetFldValue<string>("ItmType", rwNo_0);
      rt.Id = ts.GetFldValue<string>("RtId", rwNo_0);
      rt.Name = ts.GetFldValue<string>("RtName", rwNo_0);
      rt.Menu = ts.GetFldValue<string>("Menu", rwNo_0);
      rt.MenuPath = ts.GetFldValue<string>("MenuPath", rwNo_0);
      rt.Path = ts.GetFldValue<string>("Path", rwNo_0);

      // With all users the same template can come back in several rows, so rows whose key (Id
      // with the prefix cMenus.Add uses) is already in the result are skipped.
      if (userId == 0)
      {
        if (!result.ContainsKey((rt.ItmType == "M" || rt.ItmType == "V" ? rt.ItmType : "") + rt.Id))
        {
          result.Add(rt);
        }
      }
      else
      {
        result.Add(rt);
      }
    }
    return result;
  }

  public cMenus GetWiTree(int userId, 
    CESEnum_wiState state, 
    int agentId = 0, 
    int taskId = 0, 
    string doneTimeScope = "",
    string rtId = "",
    int bannerId = 0)
  {
    // Builds one entry per task and work-item state for a user. An inner query counts work items
    // per tId and state, and an outer query joins task, template and business object to name them.
    string sql = "";
    cESParams paras = new cESParams();
    string sql_L1 = "";
    // wiState_Any and wiState_No add the open part: state 0 items on the user's to-do rows, in
    // cases that are not hidden, with menuPath as the count and readcount as the sum of HaveRead.
    // Where state1 is 1, only tasks with OtherVisible = 1 remain, or items completed by this user
    // in tasks with OtherVisible = 0. The NOLOCK hint is added only on SQL Server.
    if (state == CESEnum_wiState.wiState_Any || 
      state == CESEnum_wiState.wiState_No)
    {
      // add未结束
      sql_L1 = string.Concat("select a.tId,state,count(*) as menuPath,sum(b.HaveRead) as readcount from ES_Workitem a join ES_Witodo b ",m_oDba.DBMSType == DBMSTypes.SqlServer ? "WITH(NOLOCK)" : "" ,  " on a.wiId = b.wiId and b.UserId = ? " +
        " where a.wiType<=2 and (a.state1<>1 or (a.state1=1 and ((a.ComBy = b.UserId and a.tId in (select tId from ES_WfTask wft where wft.OtherVisible = 0)) "
        + "or a.tId in (select tId from ES_WfTask wft where wft.OtherVisible = 1)))) "
        + " and exists (select 1 from ES_RepCase rep where a.rcId=rep.rcId and rep.HidState=0) and a.state=0");
      DBHelper.SetCol(ref paras, "userId", userId, ESDataTypes.ftInteger);

      if (taskId != 0)
      {
        sql_L1 = sql_L1 + " and a.tId=?";
        DBHelper.SetCol(ref paras, "tId", taskId, ESDataTypes.ftInteger);
      }

      sql_L1 = sql_L1 + " group by a.tId,a.state";
      sql = sql_L1;
    }
    // wiState_Com and wiState_No add the completed part: state 2 items completed by the user, with
    // readcount fixed at 0.
    if (state == CESEnum_wiState.wiState_Com ||
      state == CESEnum_wiState.wiState_No)
    {
      // add已结束
      if (state == CESEnum_wiState.wiState_Com && doneTimeScope == "no")
      {
        // doneTimeScope "no" with wiState_Com uses where 1=2, which returns no rows. The outer
        // query then comes back empty but keeps the same columns.
        sql_L1 = "select tId,state,count(*) as menuPath,0 as readcount from ES_Workitem a where 1=2 " +
          " group by a.tId,a.state";
      }
      else
      {
        sql_L1 = "select tId,state,count(*) as menuPath,0 as readcount from ES_Workitem a where a.wiType<=2" +
          " and exists (select 1 from ES_RepCase rep where a.rcId=rep.rcId and rep.HidState=0)" +
          " and a.state=2 and a.comBy=?";
        DBHelper.SetCol(ref paras, "comBy", userId, ESDataTypes.ftInteger);
        if (taskId != 0)
        {
          sql_L1 = sql_L1 + " and a.tId=?";
          DBHelper.SetCol(ref paras, "tId1", taskId, ESDataTypes.ftInteger);
        }

        string st = "";
        string et = "";
        // A doneTimeScope that splits at a comma into a start and an end limits comDate to that
        // inclusive range. Both halves go through Convert.ToDateTime.
        if (Pubfunc.SplitStr(doneTimeScope, ",", ref st, ref et))
        {
          sql_L1 = sql_L1 + " and a.comDate>=? and a.comDate<=?";
          DBHelper.SetCol(ref paras, "startDate", Convert.ToDateTime(st), ESDataTypes.ftDate);
          DBHelper.SetCol(ref paras, "endDate", Convert.ToDateTime(et), ESDataTypes.ftDate);
        }

        sql_L1 = sql_L1 + " group by a.tId,a.state";
      }

      // Appends the completed query to sql, joined by union all when the open part is already
      // there, as it is for wiState_No.
      Pubfunc.f_appItemToList(sql_L1, ref sql, " union all ", false);
    }

    // The outer query relabels columns as menu fields: itmType is the task id, Menu the state and
    // menuPath the count. The read loop puts rtName into Path and rt.Path into MenuIdPath. Id
    // joins rtId, tId and state, e.g. rtId R1, tId 5 and state 0 give R1/5-0, so the open and
    // completed entries of one task get different keys.
    sql_L1 = "select a.tId as itmType " +
      ",wft.rtId{0}'/'{0}cast(a.tId as nvarchar){0}'-'{0}cast(a.state as nvarchar) as Id " +
      ",rt.rtName as rtName" +
      ",wft.tName as " + SqlHelper.AddSquareBrackets("Name", this.m_oDba.DBMSType) +
      " ,a.state as Menu" +
      ",a.menuPath,rt.hasGrp,a.readCount ,rt.Path" +
      " from (" + sql + ") a,ES_WfTask wft,ES_v_Tmp rt,ES_BO bo where a.tId=wft.tId and wft.delFlag=0 and wft.rtId=rt.rtId and bo.objId = rt.objId";
    // {0} becomes + on SQL Server and || elsewhere, for string concatenation.
    sql_L1 = string.Format(sql_L1, this.m_oDba.DBMSType == DBMSTypes.SqlServer ? "+" : "||");
    if (bannerId != 0)
    {
      // 微应用轮播图微应用关联的菜单项
      sql_L1 = sql_L1 + @" and rt.rtId in (select rtId from ES_BannerItem itm,ES_v_BO bo 
                   where itm.bannerId=?
                       and itm.objId=bo.objId and bo.objType=1)";
      DBHelper.SetCol(ref paras, "bannerId", bannerId, ESDataTypes.ftInteger);
    }
    if (!string.IsNullOrEmpty( rtId))
    {
      sql_L1 = sql_L1 + " and rt.rtId=?";
      DBHelper.SetCol(ref paras, "rtId", rtId, ESDataTypes.ftString);
    }
    // The agent filter adds two more ? marks, so userId is added again as userId1 after the
    // earlier parameters.
    if (agentId != 0)
    {
      sql_L1 = sql_L1 + @" and exists(select 1 from ES_v_UserAgent 
            where rtId=rt.rtId 
              and userId=? and agentUserId=?)";
      DBHelper.SetCol(ref paras, "userId1", userId, ESDataTypes.ftInteger);
      DBHelper.SetCol(ref paras, "agentId", agentId, ESDataTypes.ftInteger);
    }
    // Open entries (state 0) sort before completed ones (state 2), then entries follow template
    // order.
    sql_L1 = sql_L1 + " order by a.state, rt.ordPath, rt.ordNum, bo.BoOrdNum, rt.RtNo, wft.tName";
    sql = sql_L1;

    IESRecordset rds = null;
    try
    {
      rds = m_oDba.ExecQuery(sql, paras);
      CESType_ESMenuItem menu_item_L1 = null;
      cMenus L1Items=new cMenus();
      while (!rds.eof)
      {
        menu_item_L1 = new CESType_ESMenuItem();
        // ItmType, Menu and MenuPath come from numeric columns and are turned into text with
        // ToString.
        menu_item_L1.ItmType = rds.get_fields("ItmType").ToString();
        menu_item_L1.Id = rds.get_fieldsText("Id");
        menu_item_L1.Name = rds.get_fieldsText("Name");
        menu_item_L1.Menu = rds.get_fields("Menu").ToString();
        menu_item_L1.MenuPath = rds.get_fields("MenuPath").ToString();
        menu_item_L1.HasGrp = (rds.get_fieldsInt("HasGrp") == 0 ? false : true);
        menu_item_L1.Path = rds.get_fieldsText("RtName");
        menu_item_L1.ReadCount = rds.get_fieldsInt("ReadCount");
        menu_item_L1.MenuIdPath= rds.get_fieldsText("Path");

        L1Items.Add(menu_item_L1);

        rds.MoveNext();
      }
      return L1Items;
    }
    catch (Exception ex)
    {
      this.SetErr("Error in cMenuRepo.GetWiTree: " + ex.Message, CESEnum_ErrType.Customed);
      return null;
    }
    finally
    {
      if (rds != null)
      {
        rds.Dispose();
      }
    }
  }

}
