/*
 * Turns a field's edit-style code and name into an input kind (InputDsType), plus the dropdown or
 * standard-query name that goes with it. Hidden and Locked are derived from that kind rather than
 * stored. Init runs Refresh first, and then, for non-negative styles, lets a special base type
 * replace the kind Refresh chose. The small holder classes below carry a sheet position, an
 * operator with department, and an RC record that points to its operator.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

using CLDBCommon;



/// <summary>
/// 字段界面输入属性。字段的帐面的界面属性、输入与帐面属性的关系
/// </summary>
public class FldUiProp
{
  public int ControlType { get; set; }

  public int Trigger { get; set; }
  
  public string DropdownName { get; set; }

  public CESEnum_InputDsType InputDsType { get; set; }

  /// <summary>
  /// 输入自定义值的名称。 搜索框和下拉框的名称
  /// </summary>
  public string InputDsName
  {
    // Picks the name by kind. Dropdown gives DropdownName, tree and list give StdName (possibly
    // null), signature gives StdName or "" when StdName is null, and every other kind gives "".
    get
    {
      string strReturn = "";
      switch (InputDsType)
      {
        case CESEnum_InputDsType.dropdown:
          strReturn = DropdownName;
          break;
        case CESEnum_InputDsType.tree:
        case CESEnum_InputDsType.list:
          strReturn = StdName;
          break;
        case CESEnum_InputDsType.signature:
          if (StdName != null)
          {
            strReturn = StdName;
          }
          else
          {
            strReturn = "";
          }
          break;
        default:
          strReturn = "";
          break;
      }
      return strReturn;
    }
  }


  /// <summary>
  /// 标准查询配置的名称
  /// </summary>
  public string StdName { get; set; }

  /// <summary>
  /// 过滤条件
  /// </summary>
  Dictionary<string, string> m_hStdFilter;

  /// <summary>
  /// 过滤条件。
  /// </summary>
  public Dictionary<string, string> StdFilters { get { return m_hStdFilter; } }


  /// <summary>
  /// Both flags come only from InputDsType, which Refresh sets from negative style codes: -2 or
  /// lower makes the field hidden, and -1 makes it locked.
  /// </summary>
  public bool Hidden { get { return (InputDsType == CESEnum_InputDsType.hidden); } }
  public bool Locked { get { return (InputDsType == CESEnum_InputDsType.locked); } }

  public bool Readonly { get; set; }

  public int format { get; set; }

  /// <summary>
  /// DefValType
  /// </summary>
  public int Dvt { get; set; }

  /// <summary>
  /// 单元格超链接、p_backcolor等属性定义
  /// </summary>
  public string Link { get; set; }

  public FldUiProp()
  {
    // Each constructor creates the filter dictionary, so StdFilters is not null on any constructed
    // object, and the copy constructor can clear and fill it.
    m_hStdFilter = new Dictionary<string, string>();  
  }

  public FldUiProp(int baseType, int s, string sn = "")
  {
    m_hStdFilter = new Dictionary<string, string>();
    Init(baseType, s, sn);
  }

  /// <summary>
  /// Copies Trigger, InputDsType, DropdownName, StdName, Readonly and format, and copies the filter
  /// entries into this object's own dictionary. ControlType, Dvt and Link are not copied. A null
  /// source leaves every member at its default, with an empty filter.
  /// </summary>
  public FldUiProp(FldUiProp uiprop)
  {
    m_hStdFilter = new Dictionary<string, string>();
    if (uiprop != null)
    {
      Trigger = uiprop.Trigger;
      InputDsType = uiprop.InputDsType;
      DropdownName = uiprop.DropdownName;
      StdName = uiprop.StdName;
      this.StdFilters.Clear();
      foreach (string strKey in uiprop.StdFilters.Keys)
      {
        this.StdFilters.Add(strKey, uiprop.StdFilters[strKey]);
      }
      Readonly = uiprop.Readonly;
      format = uiprop.format;
    }
  }


  /// <summary>
  /// Negative codes return early, so DropdownName and StdName keep their old values. A non-negative
  /// code that matches no case leaves InputDsType unchanged.
  /// </summary>
  public void Refresh(int s, string sn) 
  {
    if (s < -1)
    {
      InputDsType = CESEnum_InputDsType.hidden;
      return;
    }
    else if(s == -1) {
      InputDsType = CESEnum_InputDsType.locked;
      return;
    }

    switch (s)
    {
      case (int)CESEnum_ESWebCoreEditStyle.dropdown:
        InputDsType = CESEnum_InputDsType.dropdown;
        DropdownName = sn;
        break;
      case (int)CESEnum_ESWebCoreEditStyle.tree:
        InputDsType = CESEnum_InputDsType.tree;
        // sn is cut before the first "[D]" marker, so "Dept[D]x" stores "Dept", while "Dept" is
        // stored whole. sn must not be null because IndexOf is called on it.
        if (sn.IndexOf("[D]") == -1)
          StdName = sn;
        else
          StdName = sn.Substring(0, sn.IndexOf("[D]"));
        break;
      case (int)CESEnum_ESWebCoreEditStyle.list:
        InputDsType = CESEnum_InputDsType.list;
        if (sn.IndexOf("[D]") == -1)
          StdName = sn;
        else
        StdName = sn.Substring(0, sn.IndexOf("[D]"));
        break;
      case (int)CESEnum_ESWebCoreEditStyle.dynamic:
        InputDsType = CESEnum_InputDsType.@dynamic;
        break;
      case (int)CESEnum_ESWebCoreEditStyle.k2dBarcodeUseTypeDecode:
        InputDsType = CESEnum_InputDsType.qrcode;
        break;
      case (int)CESEnum_ESWebCoreEditStyle.k2dBarcodeUseTypeEncode:
        InputDsType = CESEnum_InputDsType.qrEncode;
        break;
      case (int)CESEnum_ESWebCoreEditStyle.sign:
        InputDsType = CESEnum_InputDsType.signature;
        // Signature and infoCollection store sn whole, without trimming at "[D]".
        StdName = sn; 
        break;
      case (int) CESEnum_ESWebCoreEditStyle.infoCollection:
        InputDsType = CESEnum_InputDsType.infoCollection;
        StdName = sn;
        break;
    }
  }

  /// <summary>
  /// The order matters: Refresh sets the kind first, then a matched special base type replaces it.
  /// For example, a dropdown style with base type img ends as img, but DropdownName stays set. When
  /// s is below 0, the return keeps hidden or locked, and the base type is ignored.
  /// </summary>
  public void Init(int specialBaseType, int s, string sn = "")
  {
    Refresh(s, sn);

    if (s < 0)
    {
      return;
    }

    switch ((CESEnum_SpecialBaseType)specialBaseType)
    {
      case CESEnum_SpecialBaseType.location:
        InputDsType = CESEnum_InputDsType.location;
        break;
      case CESEnum_SpecialBaseType.address:
        InputDsType = CESEnum_InputDsType.address;
        break;
      case CESEnum_SpecialBaseType.img:
        InputDsType = CESEnum_InputDsType.img;
        break;
      case CESEnum_SpecialBaseType.twoDBarcode:
        InputDsType = CESEnum_InputDsType.qrcode;
        break;
      case CESEnum_SpecialBaseType.signature:
        InputDsType = CESEnum_InputDsType.signature;
        break;
      case CESEnum_SpecialBaseType.@file:
        InputDsType = CESEnum_InputDsType.file;
        break;
      case CESEnum_SpecialBaseType.files:
        InputDsType = CESEnum_InputDsType.files;
        break;
      default:
        break;
    }
  }
}

/// <summary>
/// 记录的地理位置
/// </summary>
public class RtLocation {
  /// <summary>
  /// 工作表ID
  /// </summary>
  public int SheetId { get; set; }

  /// <summary>
  /// 数据行ID
  /// </summary>
  public int R1 { get; set; }

  /// <summary>
  /// 列ID
  /// </summary>
  public int C1 { get; set; }

  public int R2 { get; set; }
  public int C2 { get; set; }

  public RtLocation() { }
}


/// <summary>
/// 操作进行的人员信息。有Id和统一名。同时人员应该是部门的
/// </summary>
public class OperateUser {
  /// <summary>
  /// 操作人员的ID
  /// </summary>
  public int UserId { get; set; }
  /// <summary>
  /// 操作人员的统一用户名
  /// </summary>
  public string UserName { get; set; }

  // 人员所在部门。在多级部门情况下,可能属性应该是subDeptId
  public int DeptId { get; set; }

  public string DeptName { get; set; }

  public OperateUser() { }
}

/// <summary>
/// Groups an RC's id, category and description with the operator. The constructor does not create
/// Operator, so it stays null until it is assigned.
/// </summary>
public class RCInfo {
  /// <summary>
  /// RC的ID。辑数
  /// </summary>
  public string RcId { get; set; }

  /// <summary>
  /// RC的分类
  /// </summary>
  public string RtId { get; set; }

  /// <summary>
  /// RC的描述
  /// </summary>
  public string RcDesc { get; set; }

  /// <summary>
  /// 操作人员信息
  /// </summary>
  public OperateUser Operator { get; set; }

  public RCInfo() { }
}
