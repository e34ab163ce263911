/*
 * Plain data holders for a nested menu tree and one report query condition; the empty constructors
 * leave every field null.
 */
using System.Collections.Generic;
using System.Web;

/// <summary>
/// 动态菜单配置数据结构
/// </summary>
public class DynamicMenu
{
    public string Name;
    /// <summary>
    /// Child menus of the same type, so menus can nest to any depth.
    /// </summary>
    public List<DynamicMenu> SubMenus;

    public DynamicMenu()
    {
    }
}

/// <summary>
/// 报表查询组合条件数据结构
/// </summary>
public class CESType_ESQryCond
{
    public string Field;
    public string Op;
    public string Value;
    public string Value1;

    public CESType_ESQryCond()
    {
    }
}
