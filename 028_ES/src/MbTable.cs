/*
 * Declares MbTable and MbField, two serializable classes that only hold values through
 * field-backed properties and carry no logic. An MbTable keeps a list of MbField objects in
 * Fields. Both classes have an RttId property, so a field can be matched to its table by that
 * value. Neither class reads or writes a database itself.
 */
using ESCore;
using System;
using System.Collections.Generic;
using System.Web;
using Newtonsoft.Json;
using System.Data.Common;
using System.Data.OleDb;

[Serializable]
public class MbTable
{
    private string _RtId;
    private int _RttId;
    private string _Title;
    private int _ShowStyle;
    private string _IndexSpec;
    private string _IndexDesc;
    private int _SortNo;
    private int _Style;
    private int _R;
    private int _W;

    /// <summary>
    /// Fields is a public field, not a property, and starts as an empty list, so items can be added
    /// to a new MbTable without a null check. Nothing in this class fills or sorts it.
    /// </summary>
    public List<MbField> Fields = new List<MbField>();

    #region property
    public string RtId
    {
        get { return _RtId; }
        set { _RtId = value; }
    }
    public int RttId
    {
        get { return _RttId; }
        set { _RttId = value; }
    }
    public string Title
    {
        get { return _Title; }
        set { _Title = value; }
    }
    public int ShowStyle
    {
        get { return _ShowStyle; }
        set { _ShowStyle = value; }
    }
    public string IndexSpec
    {
        get { return _IndexSpec; }
        set { _IndexSpec = value; }
    }
    public string IndexDesc
    {
        get { return _IndexDesc; }
        set { _IndexDesc = value; }
    }
    public int SortNo
    {
        get { return _SortNo; }
        set { _SortNo = value; }
    }
    public int Style
    {
        get { return _Style; }
        set { _Style = value; }
    }
    public int R
    {
        get { return _R; }
        set { _R = value; }
    }
    public int W
    {
        get { return _W; }
        set { _W = value; }
    }
    #endregion
}

/// <summary>
/// One entry of MbTable.Fields. SortNo and hidden are stored as given; no ordering or filtering is
/// applied here.
/// </summary>
[Serializable]
public class MbField
{
    private int _RttId;
    private int _RtfId;
    private string _Name;
    private string _Title;
    private int _SortNo;
    private int _IfHasExcelFunc;
    private int _R;
    private int _W;
    private bool _hidden;

    #region property
    public int RttId
    {
        get { return _RttId; }
        set { _RttId = value; }
    }
    public int RtfId
    {
        get { return _RtfId; }
        set { _RtfId = value; }
    }
    public string Name
    {
        get { return _Name; }
        set { _Name = value; }
    }
    public string Title
    {
        get { return _Title; }
        set { _Title = value; }
    }
    public int SortNo
    {
        get { return _SortNo; }
        set { _SortNo = value; }
    }
    public int IfHasExcelFunc
    {
        get { return _IfHasExcelFunc; }
        set { _IfHasExcelFunc = value; }
    }
    public int R
    {
        get { return _R; }
        set { _R = value; }
    }
    public int W
    {
        get { return _W; }
        set { _W = value; }
    }
    public bool hidden
    {
        get { return _hidden; }
        set { _hidden = value; }
    }
    #endregion
}
