/*
 * Maps one row of the ES_MbSetting table to an MbSetting object and back, on top of the BOSet
 * base. The constructors run Init_ to declare the table and its columns, and the connection
 * overload then applies the connection state. GetMbSetting reads the first row and converts it
 * with Bof_GetBo. Save writes an object through Bof_SetBo inside a transaction, inserting when
 * SettingId is 0 and updating otherwise. The login background image is a blob field: on save its
 * path is resolved against the work directory and checked to lie under its root, and on read the
 * loaded file is renamed with a .jpg extension.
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
using System.Data.Common;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.IO;
using System.IO.Compression;
using System.Media;
using System.Runtime.Remoting;
using System.Security.Principal;
using System.Web;
using System.Xml.Serialization;

public class MbSettingRepository : BOSet
{
    /// <summary>
    /// Declares the table name and each column with its data type. Bof_GetBo and Bof_SetBo look
    /// these columns up by name, so a new setting needs a field here and a line in both methods.
    /// SettingId is the only column with the sixth argument set to true.
    /// </summary>
    protected override void Init_()
    {
        MainTable.SetTableName("ES_MbSetting", "", "", "", "");

        MainTable.AddField("SettingId", ESDataTypes.eInt, "", "", 0, true, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "");
        MainTable.AddField("FillInReturnPage", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "");
        MainTable.AddField("ShowAllClass", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "");
        MainTable.AddField("WorkItemPrompt", ESDataTypes.eStr, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "");
        MainTable.AddField("BarcodeSearchForm", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "");
        MainTable.AddField("AppTitle", ESDataTypes.eStr, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "");
        MainTable.AddField("ScenarioLayout", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "");
        MainTable.AddField("UpdTime", ESDataTypes.eDateTime, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "");
        MainTable.AddField("LoginTitle", ESDataTypes.eStr, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "");
        MainTable.AddField("LoginHeightRatio", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "");
        MainTable.AddField("LoginBgColor", ESDataTypes.eStr, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "");
        MainTable.AddField("LoginFontColor", ESDataTypes.eStr, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "");
        MainTable.AddField("LoginBgImg", ESDataTypes.eBlob, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "");
        MainTable.AddField("LoginFont", ESDataTypes.eStr, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "");
        MainTable.AddField("LoginFontSize", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "");
        MainTable.AddField("LabelSpan", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "");
        MainTable.AddField("ThemeColor", ESDataTypes.eStr, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "");
        MainTable.AddField("BgColor", ESDataTypes.eStr, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "");
        MainTable.AddField("RequireColor", ESDataTypes.eStr, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "");
        MainTable.AddField("Style", ESDataTypes.eStr, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "");
        MainTable.AddField("Visitor", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "");
    }
    #region "构造函数"
    /// <summary>
    /// Init_ must run before any read or write, because GetFldValue and SetFldValue look up the
    /// field list it builds.
    /// </summary>
    public MbSettingRepository()
    {
        Init_();
    }

    /// <summary>
    /// Chains to the parameterless constructor, so the schema exists before Connect attaches the
    /// connection state.
    /// </summary>
    public MbSettingRepository(CESTypeConnState connSt) : this()
    {
        Connect(connSt);
    }
    #endregion

    #region public & internal methods
    /// <summary>
    /// Builds an MbSetting from row r of the last loaded result; r defaults to 0, the row
    /// GetMbSetting uses. Integer flags become booleans by comparing with 1, so a stored 2 reads as
    /// false. ScenarioLayout is cast to Enum_ScenarioLayout without a range check.
    /// </summary>
    private MbSetting Bof_GetBo(int r = 0)
    {
        MbSetting bo = new MbSetting();
        bo.SettingId = MainTable.GetFldValue<int>("SettingId", r);
        bo.FillInReturnPage = MainTable.GetFldValue<int>("FillInReturnPage", r);
        bo.ShowAllClass = MainTable.GetFldValue<int>("ShowAllClass", r);
        bo.WorkItemPrompt = MainTable.GetFldValue<string>("WorkItemPrompt", r);
        bo.BarcodeSearchForm = (MainTable.GetFldValue<int>("BarcodeSearchForm", r) == 1);
        bo.AppTitle = MainTable.GetFldValue<string>("AppTitle", r);
        bo.ScenarioLayout = (Enum_ScenarioLayout)MainTable.GetFldValue<int>("ScenarioLayout", r);
        bo.LoginTitle = MainTable.GetFldValue<string>("LoginTitle", r);
        bo.LoginHeightRatio = MainTable.GetFldValue<int>("LoginHeightRatio", r);
        bo.LoginBgColor = MainTable.GetFldValue<string>("LoginBgColor", r);
        bo.LoginFontColor = MainTable.GetFldValue<string>("LoginFontColor", r);
        // GetFldSource yields a file path, which the next step renames on disk: a path ending in
        // abc becomes abc.jpg, and the property takes the new name.
        bo.LoginBgImg = MainTable.GetFldSource("LoginBgImg", r);
        if (!string.IsNullOrWhiteSpace(bo.LoginBgImg)) 
        { 
            File.Move(bo.LoginBgImg, bo.LoginBgImg + ".jpg"); 
            bo.LoginBgImg += ".jpg"; 
        }
        bo.LoginFont = MainTable.GetFldValue<string>("LoginFont", r);
        bo.LoginFontSize = MainTable.GetFldValue<int>("LoginFontSize", r);
        bo.LabelSpan = MainTable.GetFldValue<int>("LabelSpan", r);
        bo.ThemeColor = MainTable.GetFldValue<string>("ThemeColor", r);
        bo.BgColor = MainTable.GetFldValue<string>("BgColor", r);
        bo.RequireColor = MainTable.GetFldValue<string>("RequireColor", r);
        bo.Style = MainTable.GetFldValue<string>("Style", r);   
        bo.Visitor = (MainTable.GetFldValue<int>("Visitor", r) == 1);
        // A Style made of a single double-quote character is returned as an empty string; the
        // IsNullOrEmpty test alone would let it through.
        if (!string.IsNullOrEmpty(bo.Style) && bo.Style == "\"")
        {
            bo.Style = "";
        }
        return bo;
    }
    /// <summary>
    /// Copies the properties of x into the field values used by the next Add2DB or Update2DB,
    /// writing booleans as 1 or 0 to match the == 1 test in Bof_GetBo. A non-empty LoginBgImgSource
    /// from the caller is stored as given; an empty one is derived from x.LoginBgImg below.
    /// </summary>
    private void Bof_SetBo(MbSetting x, string LoginBgImgSource = "")
    {
        MainTable.SetFldValue("SettingId", x.SettingId, x.SettingId);
        MainTable.SetFldValue("FillInReturnPage", x.FillInReturnPage);
        MainTable.SetFldValue("ShowAllClass", x.ShowAllClass);
        MainTable.SetFldValue("WorkItemPrompt", x.WorkItemPrompt);
        MainTable.SetFldValue("BarcodeSearchForm", (x.BarcodeSearchForm ? 1 : 0));
        MainTable.SetFldValue("AppTitle", x.AppTitle);
        MainTable.SetFldValue("ScenarioLayout", x.ScenarioLayout);
        MainTable.SetFldValue("LoginTitle", x.LoginTitle);
        MainTable.SetFldValue("LoginHeightRatio", x.LoginHeightRatio);
        MainTable.SetFldValue("LoginBgColor", x.LoginBgColor);
        MainTable.SetFldValue("LoginFontColor", x.LoginFontColor);
        // 登录页配置 - 背景
        if (string.IsNullOrWhiteSpace(LoginBgImgSource)
            && !string.IsNullOrWhiteSpace(x.LoginBgImg))
        {
            if (x.LoginBgImg.StartsWith("chart/"))
            {
                LoginBgImgSource = st.loginInfo.workDir.Substring(0, st.loginInfo.workDir.IndexOf(Path.DirectorySeparatorChar + "chart" + Path.DirectorySeparatorChar)) + Path.DirectorySeparatorChar + x.LoginBgImg.Replace('/', Path.DirectorySeparatorChar);
            }
            else
            {
                LoginBgImgSource = x.LoginBgImg.Replace('/', Path.DirectorySeparatorChar);
            }
            // The root for the check is that same prefix of workDir, or the whole of workDir when
            // it has no chart segment. A null workDir becomes an empty string, which IsUnderDir
            // maps to the current directory.
            string workDir = st.loginInfo.workDir ?? "";
            int chartPos = workDir.IndexOf(Path.DirectorySeparatorChar + "chart" + Path.DirectorySeparatorChar);
            string rootDir = chartPos >= 0 ? workDir.Substring(0, chartPos) : workDir;
            // A path that resolves outside the root, for example through .. segments, raises
            // ArgumentException, which Save catches and reports as an error.
            if (!IsUnderDir(LoginBgImgSource, rootDir))
            {
                throw new ArgumentException("Invalid background image path: " + x.LoginBgImg);
            }
        }
        MainTable.SetFldBlob("LoginBgImg", LoginBgImgSource);
        MainTable.SetFldValue("LoginFontColor", x.LoginFontColor);
        MainTable.SetFldValue("LoginFont", x.LoginFont);
        MainTable.SetFldValue("LoginFontSize", x.LoginFontSize);
        MainTable.SetFldValue("LabelSpan", x.LabelSpan);
        // 主题样式 - 界面主题
        MainTable.SetFldValue("ThemeColor", x.ThemeColor);
        MainTable.SetFldValue("BgColor", x.BgColor);
        MainTable.SetFldValue("RequireColor", x.RequireColor);
        MainTable.SetFldValue("Style", x.Style);

        MainTable.SetFldValue("Visitor", (x.Visitor ? 1 : 0));
    }
    /// <summary>
    /// Resolves both paths with Path.GetFullPath, which collapses . and .. segments, then compares
    /// prefixes without regard to case. The base gets exactly one trailing separator, so for dir
    /// D:\app the path D:\app2\x.jpg fails and D:\app\img\x.jpg passes.
    /// </summary>
    private static bool IsUnderDir(string path, string dir)
    {
        string full = Path.GetFullPath(path);
        string baseDir = Path.GetFullPath(string.IsNullOrEmpty(dir) ? "." : dir).TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
        return full.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase);
    }
    /// <summary>
    /// SD端的通用屏界面配置
    /// </summary>
    public MbSetting GetMbSetting()
    {
        // Clears errors and any earlier filter, so GetOne reads the table without conditions and
        // Bof_GetBo takes its first row.
        ClearErr();
        ClearValuesAndFilter();
        if(MainTable.GetOne() == false || MainTable.RecordNum == 0)
        {
            SetErr(MainTable.ErrInfo);
            return null;
        }
        MbSetting x = Bof_GetBo();

        return x;
    }
    public bool Save(MbSetting x)
    {
        bool isLocalTrans = false;
        try
        {
            // isLocalTrans is passed by reference through BeginTrans, CommitTrans and EndTrans.
            // Because EndTrans sits in the finally block, every exit ends the transaction,
            // including the early false returns and caught exceptions.
            BeginTrans(ref isLocalTrans);

            ClearValuesAndFilter();
            // A new record is inserted with SettingId 1, the only id this path writes. The
            // caller's object keeps that id even when Add2DB fails.
            if (x.SettingId == 0)
            {
                x.SettingId = 1;
                Bof_SetBo(x);
                if (MainTable.Add2DB() == false)
                {
                    SetErr(MainTable.ErrInfo);
                    return false;
                }
            }
            else
            {
                Bof_SetBo(x);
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
            // Exceptions, including the ArgumentException from the image path check, become a
            // Customed error, so callers only see false.
            SetErr($"Error in MbSettingRepository.Save: {e.Message}", CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(isLocalTrans);
        }
    }
    /// <summary>
    /// Left empty; the private Bof_GetBo and Bof_SetBo do the row mapping instead.
    /// </summary>
    protected override void GetBO_()
    {
    }

    protected override void SetBO_()
    {
    }
    #endregion

}
