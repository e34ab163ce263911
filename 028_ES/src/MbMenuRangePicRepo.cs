/*
 * Stores picture ranges: a MbMenuRange row plus an ES_MbMenuRangePic row holding a subtitle, a
 * height, colours, a background-image blob and an autoplay flag. _GetBO reads the blob as a file
 * path and renames that file with a ".jpg" suffix before returning. _SetBO turns the object's
 * BgImage into a local file path for the blob. GetOne filters both tables by MRId, and Save
 * inserts under a new MRId or updates, inside one transaction.
 */
using System;
using System.Web;
using CLDBCommon;
using System.IO;

public class MbMenuRangePic : MbMenuRange
{
    private string _subTitle;
    private int _height;
    private string _bgColor;
    private string _fontColor;
    private string _bgImage;
    private bool _autoplay;

    public string SubTitle
    {
        get { return _subTitle; }
        set { _subTitle = value; }
    }

    public int Height
    {
        get { return _height; }
        set { _height = value; }
    }

    public string BgColor
    {
        get { return _bgColor; }
        set { _bgColor = value; }
    }

    public string FontColor
    {
        get { return _fontColor; }
        set { _fontColor = value; }
    }

    public string BgImage
    {
        get { return _bgImage; }
        set { _bgImage = value; }
    }

    public bool Autoplay
    {
        get { return _autoplay; }
        set { _autoplay = value; }
    }
}
public class MbMenuRangePicRepo : MbMenuRangeRepo
{
    #region 初始化数据表
    protected override void Init_()
    {
        base.Init_();
        this.AddSubTable("ES_MbMenuRangePic", "ES_MbMenuRangePic");
        this.AddFldInSub("ES_MbMenuRangePic", "MRId", ESDataTypes.Double, "", "", 0, true, CESEnum_SysId.none);
        this.AddFldInSub("ES_MbMenuRangePic", "SubTitle", ESDataTypes.Text);
        this.AddFldInSub("ES_MbMenuRangePic", "Height", ESDataTypes.Double);
        this.AddFldInSub("ES_MbMenuRangePic", "BgColor", ESDataTypes.Text);
        this.AddFldInSub("ES_MbMenuRangePic", "FontColor", ESDataTypes.Text);
        this.AddFldInSub("ES_MbMenuRangePic", "BgImage", ESDataTypes.Blob);
        // Autoplay is kept as a number. _SetBO writes 1 or 0, and _GetBO treats only 1 as true, so
        // any other stored value reads as false.
        this.AddFldInSub("ES_MbMenuRangePic", "Autoplay", ESDataTypes.Double);
    }
    public MbMenuRangePicRepo()
        : base()
    {
        Init_();
    }
    public MbMenuRangePicRepo(CESTypeConnState connState)
        : this()
    {
        this.Connect(connState);
    }
    #endregion

    #region 单条取值
    private MbMenuRangePic _GetBO(int recIdx = 0)
    {
        MbMenuRangePic menu = new MbMenuRangePic();
        MbMenuRange baseMenu = menu;
        base._GetBO(ref baseMenu, recIdx);

        BOTable subTable = this.SubTable("ES_MbMenuRangePic");
        menu.ExistsInDB = true;
        menu.MRId = baseMenu.MRId;
        menu.Title = baseMenu.Title;
        menu.MenuId = baseMenu.MenuId;
        menu.SubTitle = subTable.GetFldValue<string>("SubTitle", recIdx);
        menu.Height = subTable.GetFldValue<int>("Height", recIdx);
        menu.BgColor = subTable.GetFldValue<string>("BgColor", recIdx);
        menu.FontColor = subTable.GetFldValue<string>("FontColor", recIdx);
        // GetFldSource gives a path for the blob. A null, empty or blank result skips the rename
        // below.
        menu.BgImage = subTable.GetFldSource("BgImage", recIdx);
        if (!string.IsNullOrWhiteSpace(menu.BgImage))
        {
            // File.Move throws if the source file is missing or a file with the ".jpg" name
            // already exists, and GetOne does not catch it. For example, "x\tmp123" becomes
            // "x\tmp123.jpg", and BgImage follows the new name.
            File.Move(menu.BgImage, menu.BgImage + ".jpg");
            menu.BgImage += ".jpg";
        }

        menu.Autoplay = subTable.GetFldValue<int>("Autoplay", recIdx) == 1;

        return menu;
    }

    private void _SetBO(MbMenuRangePic menu, string recId = "", int recIdx = 0)
    {
        MbMenuRange baseMenu = menu;
        base._SetBO(ref baseMenu);
        BOTable subTable = this.SubTable("ES_MbMenuRangePic");
        subTable.SetFldValue("MRId", menu.MRId, menu.bakMRId, recIdx);
        subTable.SetFldValue("SubTitle", menu.SubTitle, recIdx);
        subTable.SetFldValue("Height", menu.Height, recIdx);
        subTable.SetFldValue("BgColor", menu.BgColor, recIdx);
        subTable.SetFldValue("FontColor", menu.FontColor, recIdx);
        // When recId is given, it is used as the blob path as is. The path is derived from BgImage
        // only when recId is blank.
        if (string.IsNullOrWhiteSpace(recId) && !string.IsNullOrWhiteSpace(menu.BgImage))
        {
            if (menu.BgImage.StartsWith("chart/"))
            {
                recId = st.loginInfo.workDir.Substring(0, st.loginInfo.workDir.IndexOf(Path.DirectorySeparatorChar + "chart" + Path.DirectorySeparatorChar))
                    + Path.DirectorySeparatorChar + menu.BgImage.Replace('/', Path.DirectorySeparatorChar);
            }
            else
            {
                // Any other value is taken as a path already, with forward slashes switched to the
                // platform separator.
                recId = menu.BgImage.Replace('/', Path.DirectorySeparatorChar);
            }
        }
        subTable.SetFldBlob("BgImage", recId, recIdx);
        subTable.SetFldValue("Autoplay", menu.Autoplay ? 1 : 0, recIdx);
    }
    #endregion

    #region GetOne 根据MRId取出一条
    /// <summary>
    /// Returns null without setting an error when the joined load fails.
    /// </summary>
    public MbMenuRangePic GetOne(int mRId)
    {
        MbMenuRangePic menu = new MbMenuRangePic();
        //清除值和过滤
        this.ClearValuesAndFilter();
        BOTable subTable = SubTable("ES_MbMenuRangePic");
        subTable.SetFilter("MRId", mRId, "=");
        MainTable.SetFilter("MRId", mRId, "=");
        if (!GetOne())
        {
            return null;
        }
        menu = this._GetBO();
        return menu;
    }

    #endregion


    #region 保存
    public bool Save(MbMenuRangePic menu)
    {
        bool bl_trans = false;
        try
        {
            this.ClearValuesAndFilter();
            //开启事务
            this.BeginTrans(ref bl_trans);
            //添加新的
            if (!menu.ExistsInDB)
            {
                Add(menu);
            }
            else
            {
                Upd(menu);
            }
            //提交事务
            return this.CommitTrans(ref bl_trans);
        }
        catch (Exception ex)
        {

            this.SetErr("Error in MbMenuRangePicRepo.Save:" + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            //结束事务
            this.EndTrans(bl_trans);
        }
    }
    private void Add(MbMenuRangePic menu)
    {
        // The new MRId is assigned before _SetBO so the main and sub rows share it. ExistsInDB
        // turns true only after Add succeeds.
        menu.MRId = DBHelper.GetSysId(this.m_oConnState, CESEnum_SysId.SysIdMenuRangeId);
        _SetBO(menu, "", 0);
        //添加数据源
        if (!this.Add(true, "", true))
        {
            ThrowError(this.ErrInfo);
        }
        //清除BO值
        menu.ExistsInDB = true;
    }
    private void Upd(MbMenuRangePic menu)
    {
        _SetBO(menu, "", 0);
        if (!Update())
        {
            ThrowError(this.ErrInfo);
        }
    }
    #endregion
}
