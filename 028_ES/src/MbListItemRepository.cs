/*
 * Maps rows of the ES_MbListItem table to MbListItem objects and back, and keeps each item's
 * grid-column rows in step through a second repository that shares this one's connection. GetAll
 * filters rows by list id, builds each item with readListItem and attaches its grid columns. Save
 * inserts a row and then its grid columns, ItemSaveOnlyListItem updates an existing row alone, and
 * Delete removes a row and then its grid rows. Save and Delete pass this repository's transaction
 * to the grid repository. Constant picture items resolve their image file inside the table's
 * source directory through chartFilePath, which turns down names that lead outside it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using CLDBCommon;

public class MbListItemRepository : BOSet
{
    /// <summary>
    /// Values are read and written by field name, so each name here must match the strings used in
    /// readListItem and writeListItem.
    /// </summary>
    protected override void Init_()
    {
        MainTable.SetTableName("ES_MbListItem");

        MainTable.AddField("ListItemId", ESDataTypes.Int, "", "", 0, true, CESEnum_SysId.SysIdMbListItemId);
        MainTable.AddField("ListId", ESDataTypes.Int);
        MainTable.AddField("FldIndex", ESDataTypes.Int);
        MainTable.AddField("Mode", ESDataTypes.Int);
        MainTable.AddField("TabId", ESDataTypes.Int);
        MainTable.AddField("FldId", ESDataTypes.Int);
        MainTable.AddField("SysVar", ESDataTypes.String);
        MainTable.AddField("ConstContent", ESDataTypes.String);
        MainTable.AddField("PreviewContent", ESDataTypes.String);
        MainTable.AddField("CustomContent", ESDataTypes.String);
        MainTable.AddField("CustomContentInnerSpec", ESDataTypes.String);
        MainTable.AddField("X", ESDataTypes.Int);
        MainTable.AddField("Y", ESDataTypes.Int);
        MainTable.AddField("W", ESDataTypes.Int);
        MainTable.AddField("H", ESDataTypes.Int);
        MainTable.AddField("Color", ESDataTypes.String);
        MainTable.AddField("FontSize", ESDataTypes.Int);
        MainTable.AddField("ShowTitle", ESDataTypes.Int);
        MainTable.AddField("Title", ESDataTypes.String);
        MainTable.AddField("ItemType", ESDataTypes.Int);
        MainTable.AddField("Img", ESDataTypes.PicPath);
        MainTable.AddField("GridTitleBold", ESDataTypes.Int);
        MainTable.AddField("GridTitleColor", ESDataTypes.String);
        MainTable.AddField("GridTitleBgColor", ESDataTypes.String);
        MainTable.AddField("GridContentColor", ESDataTypes.String);
        MainTable.AddField("GridContentBgColor", ESDataTypes.String);
        MainTable.AddField("GridColsW", ESDataTypes.String);
        MainTable.AddField("AutoHeight", ESDataTypes.Int);
        MainTable.AddField("UpdTime", ESDataTypes.DateTime);

    }
    /// <summary>
    /// Connected in the connection constructor and joined to this transaction in Save and Delete,
    /// but not in ItemSaveOnlyListItem, which never uses it.
    /// </summary>
    MbListItemGridRepository _mbListItemGridRepository = new MbListItemGridRepository();
    /// <summary>
    /// Only declares the fields; no connection is made, so the repository cannot query until
    /// Connect is called.
    /// </summary>
    public MbListItemRepository() { Init_(); }
    public MbListItemRepository(CESTypeConnState connState_) : this()
    {
        Connect(connState_);
        _mbListItemGridRepository.Connect(connState_);

        // Adds a chart subfolder to the source path once. For example, "data/" becomes
        // "data/chart/". No separator is added before "chart", so the path is expected to end with
        // one already.
        string chartDir = System.IO.Path.DirectorySeparatorChar + "chart" + System.IO.Path.DirectorySeparatorChar;
        if (!MainTable.SourceFilePath.Contains(chartDir))
            MainTable.SourceFilePath += "chart" + System.IO.Path.DirectorySeparatorChar;
    }

    /// <summary>
    /// Booleans are stored as ints, where 1 means true and any other value false. Img is not read
    /// into the object, so readers see only ConstContent for pictures.
    /// </summary>
    private MbListItem readListItem(int index = 0) {
        var l = new MbListItem();
        l.ListItemId = MainTable.GetFldValue<int>("ListItemId", index);
        l.ListId = MainTable.GetFldValue<int>("ListId", index);
        l.FldIndex = MainTable.GetFldValue<int>("FldIndex", index);
        l.Mode = MainTable.GetFldValue<Enum_MbListItemMode>("Mode", index);
        l.TabId = MainTable.GetFldValue<int>("TabId", index);
        l.FldId = MainTable.GetFldValue<int>("FldId", index);
        l.SysVar = MainTable.GetFldValue<string>("SysVar", index);
        l.ConstContent = MainTable.GetFldValue<string>("ConstContent", index);
        l.PreviewContent = MainTable.GetFldValue<string>("PreviewContent", index);
        l.CustomContent = MainTable.GetFldValue<string>("CustomContent", index);
        l.CustomContentInnerSpec = MainTable.GetFldValue<string>("CustomContentInnerSpec", index);
        l.X = MainTable.GetFldValue<int>("X", index);
        l.Y = MainTable.GetFldValue<int>("Y", index);
        l.W = MainTable.GetFldValue<int>("W", index);
        l.H = MainTable.GetFldValue<int>("H", index);
        l.Color = MainTable.GetFldValue<string>("Color", index);
        l.FontSize = MainTable.GetFldValue<int>("FontSize", index);
        l.ShowTitle = MainTable.GetFldValue<int>("ShowTitle", index) == 1;
        l.Title = MainTable.GetFldValue<string>("Title", index);
        l.ShowType = MainTable.GetFldValue<Enum_ListItemType>("ItemType", index);
        // Reading a constant picture also moves the file named by the Img field's source onto the
        // chart path named by ConstContent, overwriting any file there. Nothing moves if
        // ConstContent is empty, resolves outside the directory, or the source file does not
        // exist.
        if (l.ShowType == Enum_ListItemType.pic && l.Mode == Enum_MbListItemMode.Const)
        {
            string picPath = MainTable.GetFldSource("Img", index);
            string targetPath = chartFilePath(l.ConstContent);
            if (targetPath != null && System.IO.File.Exists(picPath))
            {
                System.IO.File.Copy(picPath, targetPath, true);
                System.IO.File.Delete(picPath);
            }
        }
        l.GridTitleBold = MainTable.GetFldValue<int>("GridTitleBold", index) == 1;
        l.GridTitleColor = MainTable.GetFldValue<string>("GridTitleColor", index);
        l.GridTitleBgColor = MainTable.GetFldValue<string>("GridTitleBgColor", index);
        l.GridContentColor = MainTable.GetFldValue<string>("GridContentColor", index);
        l.GridContentBgColor = MainTable.GetFldValue<string>("GridContentBgColor", index);
        l.GridColsW = MainTable.GetFldValue<string>("GridColsW", index);
        l.AutoHeight = MainTable.GetFldValue<int>("AutoHeight", index) == 1;
        return l;
    }
    /// <summary>
    /// Returns null for an empty name or one that resolves outside the source directory. With base
    /// "/data/chart/", "a.png" gives "/data/chart/a.png", while "../x.png" gives "/data/x.png",
    /// which fails the prefix test and yields null. A rooted name replaces the base in Path.Combine
    /// and is then checked the same way.
    /// </summary>
    private string chartFilePath(string fileName)
    {
        if (string.IsNullOrEmpty(fileName)) return null;
        string dir = MainTable.SourceFilePath;
        string sep = System.IO.Path.DirectorySeparatorChar.ToString();
        // An empty source path falls back to the current directory.
        string baseDir = System.IO.Path.GetFullPath(string.IsNullOrEmpty(dir) ? "." : dir);
        // The trailing separator stops a sibling such as "/data/chartX/" from matching the prefix
        // "/data/chart".
        if (!baseDir.EndsWith(sep)) baseDir += sep;
        string full = System.IO.Path.GetFullPath(System.IO.Path.Combine(baseDir, fileName));
        return full.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase) ? full : null;
    }
    /// <summary>
    /// Mirrors readListItem field by field, writing booleans back as 1 or 0.
    /// </summary>
    private void writeListItem(MbListItem l, int index = 0)
    {
        MainTable.SetFldValue("ListItemId", l.ListItemId,index);
        MainTable.SetFldValue("ListId", l.ListId,index);
        MainTable.SetFldValue("FldIndex", l.FldIndex,index);
        MainTable.SetFldValue("Mode", l.Mode,index);
        MainTable.SetFldValue("TabId", l.TabId,index);
        MainTable.SetFldValue("FldId", l.FldId,index);
        MainTable.SetFldValue("SysVar", l.SysVar,index);
        MainTable.SetFldValue("ConstContent", l.ConstContent,index);
        MainTable.SetFldValue("PreviewContent", l.PreviewContent,index);
        MainTable.SetFldValue("CustomContent", l.CustomContent,index);
        MainTable.SetFldValue("CustomContentInnerSpec", l.CustomContentInnerSpec,index);
        MainTable.SetFldValue("X", l.X,index);
        MainTable.SetFldValue("Y", l.Y,index);
        MainTable.SetFldValue("W", l.W,index);
        MainTable.SetFldValue("H", l.H,index);
        MainTable.SetFldValue("Color", l.Color,index);
        MainTable.SetFldValue("FontSize", l.FontSize,index);
        MainTable.SetFldValue("ShowTitle", l.ShowTitle ? 1 : 0,index);
        MainTable.SetFldValue("Title", l.Title,index);
        MainTable.SetFldValue("ItemType", l.ShowType,index);        
        MainTable.SetFldValue("GridTitleBold", l.GridTitleBold ? 1 : 0, index);
        MainTable.SetFldValue("GridTitleColor", l.GridTitleColor, index);
        MainTable.SetFldValue("GridTitleBgColor", l.GridTitleBgColor, index);
        MainTable.SetFldValue("GridContentColor", l.GridContentColor, index);
        MainTable.SetFldValue("GridContentBgColor", l.GridContentBgColor, index);
        MainTable.SetFldValue("GridColsW", l.GridColsW, index);
        MainTable.SetFldValue("AutoHeight", l.AutoHeight ? 1 : 0, index);
        // The Img field value is always written empty. Only constant pictures pass a path, the
        // resolved location of l.Img, as the last argument; other items, or names that resolve
        // outside the directory, pass an empty string.
        string picPath = "";
        if (l.ShowType == Enum_ListItemType.pic && l.Mode == Enum_MbListItemMode.Const)
        {
            picPath = chartFilePath(l.Img) ?? "";
        }
        MainTable.SetFldValue("Img", "",index,false,picPath);
    }
    /// <summary>
    /// Returns null and records the table error if the query fails, and an empty list if no rows
    /// match. LinkType is only handed on to the grid query, and each item runs one grid query of
    /// its own.
    /// </summary>
    public List<MbListItem> GetAll(int listId,int LinkType=0)
    {
        List<MbListItem> _res = new List<MbListItem>();
        // Clears earlier values and filters, so a previous call cannot narrow this query.
        ClearValuesAndFilter();
        MainTable.SetFilter("ListId", listId);
        if (!MainTable.GetList()) { SetErr(MainTable.ErrInfo); return null; }
        for (int i = 0; i < MainTable.RecordNum; i++)
        {
            MbListItem x = new MbListItem();
            x = readListItem(i);
            var grids = _mbListItemGridRepository.GetAll(x.ListItemId,LinkType);
            x.GridCols = grids;
                _res.Add(x);
        }
        return _res;
    }
    /// <summary>
    /// Rewrites an existing row keyed by ListItemId and leaves its grid columns untouched.
    /// </summary>
    internal bool ItemSaveOnlyListItem(MbListItem x) {
        bool ownBegin = false;
        try
        {
            // ownBegin is passed by reference to BeginTrans and later to CommitTrans and EndTrans,
            // so all three see the same flag for this call.
            BeginTrans(ref ownBegin);
            ClearValuesAndFilter();
            writeListItem(x);
            MainTable.SetFldValue("ListItemId", x.ListItemId, (object)x.ListItemId);
            // On failure the table's error is kept and false is returned, and the finally block
            // still ends the transaction.
            if (!MainTable.Update2DB(-1, "", "PreviewContent,CustomContent"))
            { SetErr(MainTable.ErrInfo); return false; }
            return CommitTrans(ref ownBegin);
        }
        catch (Exception ex)
        {
            SetErr("Error in MbListItemRepository.Save: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(ownBegin);
        }
    }
    /// <summary>
    /// Always inserts a new row, even if ListItemId is already set, so this is not an update path.
    /// </summary>
    public bool Save(MbListItem x)
    {
        bool ownBegin = false;
        try
        {
            BeginTrans(ref ownBegin);

            ClearValuesAndFilter();
            writeListItem(x);
            if (!MainTable.Add2DB())
            { SetErr(MainTable.ErrInfo);return false; }
            // Grid columns are saved only for Grid items. The id of the new row is read back after
            // the insert and stamped on each column before it is saved. A null GridCols throws
            // here, and the catch turns that into an error result.
            if (x.ShowType == Enum_ListItemType.Grid)
            {
                x.ListItemId = MainTable.GetFldValue<int>("ListItemId");
                _mbListItemGridRepository.JoinTrans(this.dba);
                foreach (var g in x.GridCols)
                {
                    g.ListItemId = x.ListItemId;
                    // The first failing column returns false before the commit, so nothing saved
                    // in this call is committed.
                    if (!_mbListItemGridRepository.Save(g))
                    {
                        SetErr(_mbListItemGridRepository.ErrInfo);
                        return false;
                    }
                }
            }

            return CommitTrans(ref ownBegin);
        }
        catch (Exception ex)
        {
            SetErr("Error in MbListItemRepository.Save: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(ownBegin);
        }
    }
    /// <summary>
    /// The item row is deleted before its grid rows, inside the same transaction, so a failure in
    /// either step leaves both uncommitted.
    /// </summary>
    public bool Delete(MbListItem item)
    {
        bool ownBegin = false;
        try
        {
            BeginTrans(ref ownBegin);

            ClearValuesAndFilter();
            MainTable.SetFilter("ListItemId", item.ListItemId);
            if (!MainTable.Delete())
            { SetErr(MainTable.ErrInfo); return false; }
            _mbListItemGridRepository.JoinTrans(this.dba);
            // The grid query uses the default LinkType. If it returns null, grid deletion is
            // skipped and the transaction is still committed.
            var grids = _mbListItemGridRepository.GetAll(item.ListItemId);
            if (grids!=null)
                foreach (var g in grids)
                {
                    if (!_mbListItemGridRepository.Delete(g))
                    {
                        SetErr(_mbListItemGridRepository.ErrInfo);
                        return false;
                    }
                }

            return CommitTrans(ref ownBegin);
        }
        catch (Exception ex)
        {
            SetErr("Error in MbListItemRepository.Delete: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(ownBegin);
        }
    }
    
    /// <summary>
    /// Left empty; the object mapping is done by readListItem and writeListItem instead.
    /// </summary>
    protected override void GetBO_()
    {
    }

    protected override void SetBO_()
    {
    }
}
