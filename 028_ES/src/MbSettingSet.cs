/*
 * Defines MbStyle, a serializable holder for one style row, and MbStyleRepository, which loads and
 * saves those rows in ES_MbStyle on top of BOSet. Init_ declares the columns, Bof_GetBo turns a
 * loaded row into an MbStyle, and Bof_SetBo copies one back into field values. GetAll and GetOne
 * read through MainTable filters, while GetActiveStyles runs its own SQL that checks the theme
 * table. Save inserts when StyleId is 0 and updates otherwise, inside a transaction. All these
 * methods share MainTable's values and filters, and each of them except GetActiveStyles clears
 * them first.
 */
using CLDBCommon;
using ICSharpCode.SharpZipLib.Zip;
using ICSharpCode.SharpZipLib.Zip.Compression;
using ICSharpCode.SharpZipLib.Zip.Compression.Streams;
using Newtonsoft.Json;
using NPOI.HSSF.UserModel;
using NPOI.HPSF;
using NPOI.HSSF.Util;
using NPOI.SS.UserModel;
using NPOI.SS.Util;
using NPOI.XSSF.UserModel;
using NPOI.XWPF.UserModel;
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.IO.Compression;
using System.Linq;
using System.Media;
using System.Runtime.Remoting;
using System.Security.Principal;
using System.Web;
using System.Xml.Serialization;

/// <summary>
/// Property bag for one ES_MbStyle row; Enable and Readonly are booleans here and 1 or 0 in the
/// table.
/// </summary>
[Serializable]
public class MbStyle
{
    #region field, property
    private int _StyleId;
    private string _Name;
    private bool _Enable;
    private bool _Readonly;
    private string _Selecter;
    private string _Scope;
    private string _Preview;
    private string _Page;
    private string _Category;
    private string _Filter;
    private string _Content;
    private string _Attached;
    private int _ThemeId;
    #endregion
    #region property
    public int StyleId
    {
        get { return _StyleId; }
        set { _StyleId = value; }
    }
    public string Name
    {
        get { return _Name; }
        set { _Name = value; }
    }
    public bool Enable
    {
        get { return _Enable; }
        set { _Enable = value; }
    }
    public bool Readonly
    {
        get { return _Readonly; }
        set { _Readonly = value; }
    }
    public string Selecter
    {
        get { return _Selecter; }
        set { _Selecter = value; }
    }
    public string Scope
    {
        get { return _Scope; }
        set { _Scope = value; }
    }
    public string Preview
    {
        get { return _Preview; }
        set { _Preview = value; }
    }
    public string Page
    {
        get { return _Page; }
        set { _Page = value; }
    }
    public string Category
    {
        get { return _Category; }
        set { _Category = value; }
    }
    public string Filter
    {
        get { return _Filter; }
        set { _Filter = value; }
    }
    public string Content
    {
        get { return _Content; }
        set { _Content = value; }
    }
    public string Attached
    {
        get { return _Attached; }
        set { _Attached = value; }
    }
    public int ThemeId
    {
        get { return _ThemeId; }
        set { _ThemeId = value; }
    }
    #endregion
}

public class MbStyleRepository : BOSet
{
    protected override void Init_()
    {
        MainTable.SetTableName("ES_MbStyle", "", "", "", "");

        // StyleId is the only column with the sixth argument true and a SysId kind,
        // SysIdMbStyleId, other than none.
        MainTable.AddField("StyleId", ESDataTypes.eInt, "", "", 0, true, CESEnum_SysId.SysIdMbStyleId, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "");
        MainTable.AddField("Name", ESDataTypes.eStr, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "");
        MainTable.AddField("Enable", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "");
        MainTable.AddField("Readonly", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "");
        MainTable.AddField("Selecter", ESDataTypes.eStr, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "");
        MainTable.AddField("Scope", ESDataTypes.eStr, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "");
        MainTable.AddField("Preview", ESDataTypes.eStr, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "");
        MainTable.AddField("Page", ESDataTypes.eStr, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "");
        MainTable.AddField("Category", ESDataTypes.eStr, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "");
        MainTable.AddField("Filter", ESDataTypes.eStr, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "");
        MainTable.AddField("Content", ESDataTypes.eStr, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "");
        MainTable.AddField("Attached", ESDataTypes.eStr, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "");
        MainTable.AddField("ThemeId", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "");
        MainTable.AddField("UpdTime", ESDataTypes.eDateTime, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "");
    }

    #region "构造函数"
    public MbStyleRepository()
    {
        Init_();
    }

    public MbStyleRepository(CESTypeConnState connSt) : this()
    {
        Connect(connSt);
    }
    #endregion

    #region public & internal methods
    /// <summary>
    /// Reads row r of the last loaded result; Enable and Readonly become true only for the stored
    /// value 1.
    /// </summary>
    private MbStyle Bof_GetBo(int r = 0)
    {
        MbStyle bo = new MbStyle();
        bo.StyleId = MainTable.GetFldValue<int>("StyleId", r);
        bo.Name = MainTable.GetFldValue<string>("Name", r);
        bo.Enable = MainTable.GetFldValue<int>("Enable", r) == 1;
        bo.Readonly = MainTable.GetFldValue<int>("Readonly", r) == 1;
        bo.Selecter = MainTable.GetFldValue<string>("Selecter", r);
        bo.Scope = MainTable.GetFldValue<string>("Scope", r);
        bo.Preview = MainTable.GetFldValue<string>("Preview", r);
        bo.Page = MainTable.GetFldValue<string>("Page", r);
        bo.Category = MainTable.GetFldValue<string>("Category", r);
        bo.Filter = MainTable.GetFldValue<string>("Filter", r);
        bo.Content = MainTable.GetFldValue<string>("Content", r);
        bo.Attached = MainTable.GetFldValue<string>("Attached", r);
        bo.ThemeId = MainTable.GetFldValue<int>("ThemeId", r);
        return bo;
    }
    /// <summary>
    /// Writes every property into the field values used by the following Add2DB or Update2DB, with
    /// booleans as 1 or 0.
    /// </summary>
    private void Bof_SetBo(MbStyle x)
    {
        MainTable.SetFldValue("StyleId", x.StyleId);
        MainTable.SetFldValue("Name", x.Name);
        MainTable.SetFldValue("Enable", (x.Enable ? 1 : 0));
        MainTable.SetFldValue("Readonly", (x.Readonly ? 1 : 0));
        MainTable.SetFldValue("Selecter", x.Selecter);
        MainTable.SetFldValue("Scope", x.Scope);
        MainTable.SetFldValue("Preview", x.Preview);
        MainTable.SetFldValue("Page", x.Page);
        MainTable.SetFldValue("Category", x.Category);
        MainTable.SetFldValue("Filter", x.Filter);
        MainTable.SetFldValue("Content", x.Content);
        MainTable.SetFldValue("Attached", x.Attached);
        MainTable.SetFldValue("ThemeId", x.ThemeId);
    }

    /// <summary>获取全部样式数组</summary>
    public List<MbStyle> GetAll(int themeId = 0)
    {
        List<MbStyle> r = new List<MbStyle>();
        ClearValuesAndFilter();

        MainTable.SetFilter("ThemeId", themeId);

        if (MainTable.GetList() == false)
        {
            SetErr(MainTable.ErrInfo);
            return r;
        }
        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            r.Add(Bof_GetBo(i));
        }

        return r;
    }
    /// <summary>获取当前所有可用的样式</summary>
    public List<MbStyle> GetActiveStyles()
    {
        List<MbStyle> r = new List<MbStyle>();

        // Selects styles with ThemeId 0 plus those whose theme row in ES_MbTheme has Selected = 1;
        // the column list matches what Bof_GetBo reads. The query goes through m_oDba directly,
        // without MainTable's filters, and GetListFromRs loads the rows so Bof_GetBo can read them
        // by index.
        string sql = @"SELECT StyleId,Name,Enable,Readonly,Selecter,Scope,Preview,Page,Category,Filter,Content,Attached,ThemeId
  FROM ES_MbStyle where ThemeId =0 or exists (select 1 from ES_MbTheme where Selected=1 and ThemeId=ES_MbStyle.ThemeId)";

        CLDBCommon.IESRecordset rd = m_oDba.ExecQuery(sql);

        MainTable.GetListFromRs(rd);

        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            r.Add(Bof_GetBo(i));
        }

        return r;
    }
    /// <summary>根据id获取样式</summary>
    public MbStyle GetOne(int styleId)
    {
        // Clearing first keeps a filter left by GetAll from narrowing this lookup. When GetOne
        // reports failure, the method returns null with MainTable's error copied.
        ClearValuesAndFilter();
        MainTable.SetFilter("StyleId", styleId);
        if (MainTable.GetOne() == false)
        {
            SetErr(MainTable.ErrInfo);
            return null;
        }
        MbStyle x = Bof_GetBo();

        return x;
    }
    /// <summary>保存样式</summary>
    public bool Save(MbStyle x)
    {
        bool isLocalTrans = false;
        try
        {
            // As in the settings repository, isLocalTrans flows through BeginTrans, CommitTrans
            // and EndTrans, so the finally block ends the transaction on every exit.
            BeginTrans(ref isLocalTrans);

            ClearValuesAndFilter();
            // Bof_SetBo runs for both branches. Only the update branch then sets StyleId again
            // with the three-argument form before Update2DB.
            Bof_SetBo(x);
            if (x.StyleId == 0)
            {
                if (MainTable.Add2DB() == false)
                {
                    SetErr(MainTable.ErrInfo);
                    return false;
                }
            }
            else
            {
                MainTable.SetFldValue("StyleId", x.StyleId, x.StyleId);
                if (MainTable.Update2DB() == false)
                {
                    SetErr(MainTable.ErrInfo);
                    return false;
                }
            }

            return CommitTrans(ref isLocalTrans);
        }
        catch (Exception e)
        {
            // Exceptions become a Customed error and a false result.
            SetErr($"Error in MbStyleRepository.Save: {e.Message}", CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(isLocalTrans);
        }
    }
    /// <summary>
    /// Left empty; the private Bof_ methods do the row mapping.
    /// </summary>
    protected override void GetBO_()
    {
    }

    protected override void SetBO_()
    {
    }
    #endregion
}
