/*
 * Persists a single "current" data-grid style in the ES_WebStyle table of the ESSystem database,
 * and declares an outer-link entity with its list type. The table may hold a built-in row (builtIn
 * = 1) and user rows. Flag = 1 marks the one row that ReturnValue reads and Save edits. Save
 * either inserts a user copy, when the current row is built-in, or overwrites the current user
 * row. ToResume deletes the user rows and makes the built-in row current again. Each public call
 * clears the repo's filter and values first, because one instance keeps table state between calls,
 * and reports failure through SetErr plus a false or null return.
 */
using System;
using CLDBCommon;

/// <summary>
/// Maps DataGridStyle entities to and from row 0 of its main table. Reads and writes always select
/// the row by Flag = 1, not by the caller's id.
/// </summary>
public class  DataGridStyleRepo:BOSet
{
    #region 构造方法
    /// <summary>
    /// Init_ runs here so the table schema is registered before Connect or any query uses
    /// MainTable.
    /// </summary>
    public DataGridStyleRepo()
    {
        Init_();
    }
    #endregion 构造方法
    /// <summary>
    ///连接数据库
    /// </summary>
    /// <param name="st"></param>
    /// <param name="otherDB"></param>
    /// <param name="localDbKey"></param>
    public void Connect(CESTypeConnState st, String otherDB = "", string localDbKey = "")
    {            
        // Overwrites the db on the caller's connection-state object, so whatever database the
        // caller set is replaced and stays replaced after this returns.
        st.db = "ESSystem";
        base.Connect(st, otherDB, localDbKey);
    }

    #region BO子类重载
    /// <summary>
    /// Registers the table and its columns. Names given here are the ones SetFldValue and
    /// GetFldValue use later. Colours and TitHeight are Varchar(20), the name is Varchar(50), and
    /// flags and sizes are Number. Every column reuses the same display-name entry.
    /// </summary>
    protected override void Init_()
    {
        SetMainTable("ES_WebStyle", "", "", "", "", "ESSystem");
        // sId is the only field registered with the sixth argument true; the others pass false.
        AddFldInMain("sId", CLDBCommon.ESDataTypes.Number, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",0,true,CESEnum_SysId.none,false,"","",0,false,true);   
        AddFldInMain("sName", CLDBCommon.ESDataTypes.Varchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",50,false,CESEnum_SysId.none,false,"","",0,false,true);   //样式名称
        AddFldInMain("builtIn", CLDBCommon.ESDataTypes.Number, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",0,false,CESEnum_SysId.none,false,"","",0,false,true);   //内建
        
        AddFldInMain("TitBackColor", CLDBCommon.ESDataTypes.Varchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",20,false,CESEnum_SysId.none,false,"","",0,false,true);   //标题背景色
        AddFldInMain("TitFontColor", CLDBCommon.ESDataTypes.Varchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",20,false,CESEnum_SysId.none,false,"","",0,false,true);   //标题字体色
        AddFldInMain("TitFontName", CLDBCommon.ESDataTypes.Varchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",20,false,CESEnum_SysId.none,false,"","",0,false,true);   //标题字体名称
        AddFldInMain("TitFontSize", CLDBCommon.ESDataTypes.Number, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",0,false,CESEnum_SysId.none,false,"","",0,false,true);   //标题字体大小
        AddFldInMain("TitBold", CLDBCommon.ESDataTypes.Number, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",0,false,CESEnum_SysId.none,false,"","",0,false,true);   //标题粗体
        AddFldInMain("TitItalic", CLDBCommon.ESDataTypes.Number, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",0,false,CESEnum_SysId.none,false,"","",0,false,true);   //标题斜体
        AddFldInMain("TitOverLine", CLDBCommon.ESDataTypes.Number, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",0,false,CESEnum_SysId.none,false,"","",0,false,true);   //标题上划线
        AddFldInMain("TitUnderLine", CLDBCommon.ESDataTypes.Number, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",0,false,CESEnum_SysId.none,false,"","",0,false,true);   //标题下划线
        AddFldInMain("TitStrikeout", CLDBCommon.ESDataTypes.Number, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",0,false,CESEnum_SysId.none,false,"","",0,false,true);   //标题删除线
        // TitHeight is stored as text, unlike ClnHeight, so GetEntityFromTable has to parse it
        // back to an int.
        AddFldInMain("TitHeight", CLDBCommon.ESDataTypes.Varchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, false, CESEnum_SysId.none, false, "", "", 0, false, true); //标题宽度
        AddFldInMain("TitClrj", CLDBCommon.ESDataTypes.Number, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",0,false,CESEnum_SysId.none,false,"","",0,false,true);   //标题对齐[2010-08-17编辑] 
        
        AddFldInMain("ClnBackColor", CLDBCommon.ESDataTypes.Varchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",20,false,CESEnum_SysId.none,false,"","",0,false,true);   //列背景色
        AddFldInMain("ClnFontColor", CLDBCommon.ESDataTypes.Varchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",20,false,CESEnum_SysId.none,false,"","",0,false,true);   //列字体色
        AddFldInMain("ClnFontName", CLDBCommon.ESDataTypes.Varchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",20,false,CESEnum_SysId.none,false,"","",0,false,true);   //列字体名称
        AddFldInMain("ClnFontSize", CLDBCommon.ESDataTypes.Number, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",0,false,CESEnum_SysId.none,false,"","",0,false,true);   //列字体大小
        AddFldInMain("ClnBold", CLDBCommon.ESDataTypes.Number, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",0,false,CESEnum_SysId.none,false,"","",0,false,true);   //列粗体
        AddFldInMain("ClnItalic", CLDBCommon.ESDataTypes.Number, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",0,false,CESEnum_SysId.none,false,"","",0,false,true);   //列斜体
        AddFldInMain("ClnOverline", CLDBCommon.ESDataTypes.Number, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",0,false,CESEnum_SysId.none,false,"","",0,false,true);   //列上划线
        AddFldInMain("ClnUnderline", CLDBCommon.ESDataTypes.Number, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",0,false,CESEnum_SysId.none,false,"","",0,false,true);   //列下划线
        AddFldInMain("ClnStrikeout", CLDBCommon.ESDataTypes.Number, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",0,false,CESEnum_SysId.none,false,"","",0,false,true);   //列删除线
        AddFldInMain("ClnHeight", CLDBCommon.ESDataTypes.Number, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",0,false,CESEnum_SysId.none,false,"","",0,false,true);   //列宽度
        AddFldInMain("ClnClrj", CLDBCommon.ESDataTypes.Number, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",0,false,CESEnum_SysId.none,false,"","",0,false,true);   //列对齐[2010-08-17编辑]
        AddFldInMain("ClnStyleFlag", CLDBCommon.ESDataTypes.Number, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",0,false,CESEnum_SysId.none,false,"","",0,false,true);   //列样式标志

        AddFldInMain("GridWidthFlag", CLDBCommon.ESDataTypes.Number, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",0,false,CESEnum_SysId.none,false,"","",0,false,true);   //列宽度标志
        AddFldInMain("GridRowNum", CLDBCommon.ESDataTypes.Number, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",0,false,CESEnum_SysId.none,false,"","",0,false,true);   //列显示行数

        // Flag = 1 marks the current style row. Save, ReturnValue and ToResume all filter or
        // update on this column.
        AddFldInMain("Flag", CLDBCommon.ESDataTypes.Number, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",0,false,CESEnum_SysId.none,false,"","",0,false,true);   //标识
        
        AddFldInMain("ClnTurnOne", CLDBCommon.ESDataTypes.Varchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",20,false,CESEnum_SysId.none,false,"","",0,false,true);   //列交替背一 [2011-04-25编辑]
        AddFldInMain("ClnTurnTwo", CLDBCommon.ESDataTypes.Varchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",20,false,CESEnum_SysId.none,false,"","",0,false,true);   //列交替背二
        AddFldInMain("ClnSelect", CLDBCommon.ESDataTypes.Varchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",20,false,CESEnum_SysId.none,false,"","",0,false,true);   //列选中背景色
        AddFldInMain("ClnOver", CLDBCommon.ESDataTypes.Varchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",20,false,CESEnum_SysId.none,false,"","",0,false,true);   //列经过背景色
        
        // UpdTime is registered but never set or read by this class.
        AddFldInMain("UpdTime", CLDBCommon.ESDataTypes.Date, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "",0,false,CESEnum_SysId.none,false,"","",0,false,true);
    }
    /// <summary>
    /// Intentionally empty. Entity conversion is done by SetEntityToTable and GetEntityFromTable
    /// instead of the GetBO_/SetBO_ hooks.
    /// </summary>
    protected override void GetBO_()
    {
    }

    protected override void SetBO_()
    {
    }
    #endregion

    #region　成员函数
    /// <summary>
    /// 将实体赋给表
    /// </summary>
    /// <param name="style">样式实体</param>
    /// <param name="rowNo">行指针</param>
    private void SetEntityToTable(DataGridStyle style, int rowNo = 0)
    {
        // Uses the three-argument form with OriginalId as the second value, unlike most fields
        // here. For an update, this pairs the new id with the id the row was loaded under.
        MainTable.SetFldValue("sId", style.Id, style.OriginalId, rowNo);//样式ID
        MainTable.SetFldValue("sName", style.Name, rowNo);//样式名称
        // Every row written from an entity is forced to user-defined (builtIn 0) with an original
        // of 0, whatever the entity holds.
        MainTable.SetFldValue("builtIn", 0, 0, rowNo);//内建

        MainTable.SetFldValue("TitBackColor", style.TitBackColor, rowNo);//标题背景色
        MainTable.SetFldValue("TitFontColor", style.TitFontColor, rowNo);//标题字体色
        MainTable.SetFldValue("TitFontName", style.TitFontName, rowNo);//标题字体名称
        MainTable.SetFldValue("TitFontSize", style.TitFontSize, rowNo);//标题字体大小
        // Booleans are stored as 1 or 0. For example, TitBold = true writes 1, and
        // GetEntityFromTable reads any non-zero value back as true.
        MainTable.SetFldValue("TitBold", style.TitBold ? 1 : 0, rowNo);//标题粗体
        MainTable.SetFldValue("TitItalic", style.TitItalic ? 1 : 0, rowNo);//标题斜体
        MainTable.SetFldValue("TitOverLine", style.TitOverLine ? 1 : 0, rowNo);//标题上划线
        MainTable.SetFldValue("TitUnderLine", style.TitUnderLine ? 1 : 0, rowNo);//标题下划线
        MainTable.SetFldValue("TitStrikeout", style.TitStrikeout ? 1 : 0, rowNo);//标题删除线
        MainTable.SetFldValue("TitHeight", style.TitHeight, rowNo);//标题宽度
        MainTable.SetFldValue("TitClrj", style.TitClrj, rowNo);//标题对齐[2010-08-17编辑]        

        MainTable.SetFldValue("ClnBackColor", style.CInBackColor, rowNo);//列背景色
        MainTable.SetFldValue("ClnFontColor", style.CInFontColor, rowNo);//列字体色
        MainTable.SetFldValue("ClnFontName", style.CInFontName, rowNo);//列字体名称
        MainTable.SetFldValue("ClnFontSize", style.CInFontSize, rowNo);//列字体大小
        MainTable.SetFldValue("ClnBold", style.CInBold ? 1 : 0, rowNo);//列粗体
        MainTable.SetFldValue("ClnItalic", style.CInItalic ? 1 : 0, rowNo);//列斜体
        MainTable.SetFldValue("ClnOverline", style.CInOverline ? 1 : 0, rowNo);//列上划线
        MainTable.SetFldValue("ClnUnderline", style.CInUnderline ? 1 : 0, rowNo);//列下划线
        MainTable.SetFldValue("ClnStrikeout", style.CInStrikeout ? 1 : 0, rowNo);//列删除线
        MainTable.SetFldValue("ClnHeight", style.CInHeight, rowNo);//列宽度
        MainTable.SetFldValue("ClnClrj", style.CInClrj, rowNo);//列对齐[2010-08-17编辑]
        MainTable.SetFldValue("ClnStyleFlag", style.CInStyleFlag, rowNo);//列样式标志

        MainTable.SetFldValue("GridWidthFlag", style.CInWidthFlag, rowNo);//列宽度标志
        MainTable.SetFldValue("GridRowNum", style.CInRowNum, rowNo);//列显示行数
        // Every saved entity becomes the current row, because Flag is always written as 1 here.
        MainTable.SetFldValue("Flag", 1, rowNo);//User标识
        MainTable.SetFldValue("ClnTurnOne", style.CInTurnOne, rowNo);//列交替背一
        MainTable.SetFldValue("ClnTurnTwo", style.CInTurnTwo, rowNo);//列交替背二
        MainTable.SetFldValue("ClnSelect", style.CInSelect, rowNo);//列选中背景色
        MainTable.SetFldValue("ClnOver", style.CInOver, rowNo);//列经过背景色        
        
    }

    /// <summary>
    /// 将表数据转为实体
    /// </summary>
    /// <param name="rowNo"></param>
    /// <returns></returns>
    private DataGridStyle GetEntityFromTable(int rowNo = 0)
    {
        DataGridStyle item = new DataGridStyle();

        item.Id = MainTable.GetFldValue<int>("sId", rowNo);
        item.ExistsInDB = true;
        item.OriginalId = item.Id;
        item.Name = MainTable.GetFldValue<string>("sName", rowNo);//样式名称

        item.TitBackColor = MainTable.GetFldValue<string>("TitBackColor", rowNo);//标题背景色
        item.TitFontColor = MainTable.GetFldValue<string>("TitFontColor", rowNo);//标题字体色
        item.TitFontSize = MainTable.GetFldValue<int>("TitFontSize", rowNo);//标题字体大小
        item.TitFontName = MainTable.GetFldValue<string>("TitFontName", rowNo);//标题字体名称
        item.TitBold = MainTable.GetFldValue<int>("TitBold", rowNo) != 0;//标题粗体
        item.TitItalic = MainTable.GetFldValue<int>("TitItalic", rowNo) != 0;//标题斜体
        item.TitOverLine = MainTable.GetFldValue<int>("TitOverLine", rowNo) != 0;//标题上划线
        item.TitUnderLine = MainTable.GetFldValue<int>("TitUnderLine", rowNo) != 0;//标题下划线
        item.TitStrikeout = MainTable.GetFldValue<int>("TitStrikeout", rowNo) != 0;//标题删除线
        // An empty or null TitHeight becomes 0. Any other text goes through int.Parse, so "12"
        // gives 12, while non-numeric text throws FormatException to the caller's catch.
        item.TitHeight = string.IsNullOrEmpty(MainTable.GetFldValue<string>("TitHeight", rowNo)) == true ? 0 : int.Parse(MainTable.GetFldValue<string>("TitHeight", rowNo));//标题宽度
        item.TitClrj = MainTable.GetFldValue<int>("TitClrj", rowNo);//标题对齐[2010-08-17编辑]        

        item.CInBackColor = MainTable.GetFldValue<string>("ClnBackColor", rowNo);//列背景色
        item.CInFontColor = MainTable.GetFldValue<string>("ClnFontColor", rowNo);//列字体色
        item.CInFontSize = MainTable.GetFldValue<int>("ClnFontSize", rowNo);//列字体大小
        item.CInFontName = MainTable.GetFldValue<string>("ClnFontName", rowNo);//列字体名称
        item.CInBold = MainTable.GetFldValue<int>("ClnBold", rowNo) != 0;//列粗体
        item.CInItalic = MainTable.GetFldValue<int>("ClnItalic", rowNo) != 0;//列斜体
        item.CInOverline = MainTable.GetFldValue<int>("ClnOverline", rowNo) != 0;//列上划线
        item.CInUnderline = MainTable.GetFldValue<int>("ClnUnderline", rowNo) != 0;//列下划线
        item.CInStrikeout = MainTable.GetFldValue<int>("ClnStrikeout", rowNo) != 0;//列删除线
        item.CInHeight = MainTable.GetFldValue<int>("ClnHeight", rowNo);//列宽度
        item.CInClrj = MainTable.GetFldValue<int>("ClnClrj", rowNo);//列对齐[2010-08-17编辑]
        item.CInStyleFlag = MainTable.GetFldValue<int>("ClnStyleFlag", rowNo);//列样式标志

        item.CInWidthFlag = MainTable.GetFldValue<int>("GridWidthFlag", rowNo);//列宽度标志
        item.CInRowNum = MainTable.GetFldValue<int>("GridRowNum", rowNo);//列显示行数
        item.CInTurnOne = MainTable.GetFldValue<string>("ClnTurnOne", rowNo);//列交替背一
        item.CInTurnTwo = MainTable.GetFldValue<string>("ClnTurnTwo", rowNo);//列交替背二
        item.CInSelect = MainTable.GetFldValue<string>("ClnSelect", rowNo);//列选中背景色
        item.CInOver = MainTable.GetFldValue<string>("ClnOver", rowNo);//列经过背景色        

        return item;

    }    

    /// <summary>
    /// 保存样式
    /// </summary>
    /// <param name="style"></param>
    /// <returns></returns>
    public bool Save(DataGridStyle style)
    {
        // Passed by ref to BeginTrans and later to CommitTrans and EndTrans. NewStyleSave and
        // UpdateStyleSave call BeginTrans again with their own flags while this transaction is
        // open.
        bool TransactionSign = false;
        try
        {            
            // Resets leftover filter and values from earlier calls, so only the Flag filter below
            // applies.
            ClearFilter();
            ClearValues();
            BeginTrans(ref TransactionSign);

            //获取当前样式实体
            MainTable.SetFilter("Flag", 1);
            if (!MainTable.GetOne())
                ThrowError(MainTable.ErrInfo);

            // A successful query that finds no current row is still an error (resource code
            // 33400). Without a Flag = 1 row there is nothing to branch on.
            if (MainTable.RecordNum == 0)//没有数据                
                ThrowError(33400);

            //判定是否为内建
            if (MainTable.GetFldValue<int>("builtIn", 0) == 1)
            {
                // The built-in row is never edited. Its settings are kept, and the user's style is
                // inserted as a separate row instead.
                style.Name = "defineSelf";
                if (!NewStyleSave(style))
                    ThrowError(ErrInfo);
            }
            else
            {
                // Replaces whatever id the caller passed with the id of the stored current row, so
                // the update always targets that row. The column is read as "SId" here but
                // registered as "sId".
                style.Id = MainTable.GetFldValue<int>("SId", 0);
                style.OriginalId = style.Id;
                style.Name = "defineSelf";//编辑一定为用户自定义
                if (!UpdateStyleSave(style))
                    ThrowError(ErrInfo);
            }

            // The log repo joins this repo's transaction, so the log row is written in the same
            // transaction as the style change. A failed log insert throws and so fails the whole
            // save.
            ESSysLogRepo logBo = new ESSysLogRepo();
            logBo.Connect(m_oDba);
            logBo.JoinTrans(this);
            ESLogItem logItem = new ESLogItem(ResourceExternal.Name(33401), ResourceExternal.Name(33401), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "");
            //保存日志
            if (!logBo.Add(logItem))
                ThrowError(logBo.ErrInfo);


            // Only reached when every step succeeded. Any ThrowError jumps to the catch, which
            // records the error and returns false; EndTrans then runs in finally with the flag.
            return CommitTrans(ref TransactionSign);
        }
        catch (Exception ex)
        {
            SetErr(ex);
            return false;
        }
        finally
        {
            EndTrans(TransactionSign);
        }
    }

    /// <summary>
    /// 返回数据
    /// </summary>
    /// <returns></returns>
    public DataGridStyle ReturnValue()
    {
        try
        {
            ClearValues();
            ClearFilter();
            MainTable.SetFilter("Flag", 1);
            if (!MainTable.GetOne())
                ThrowError(MainTable.ErrInfo);
            var style = GetEntityFromTable();

            return style;
        }
        catch (Exception ex)
        {
            SetErr(ex);
            return null;
        }
    }

    /// <summary>
    /// 新的样式保存
    /// </summary>
    /// <param name="style"></param>
    private bool NewStyleSave(DataGridStyle style)
    {
        bool TransactionSign = false;
        try
        {
            
            ClearFilter();
            ClearValues();
            BeginTrans(ref TransactionSign);
            //现在的记录为内建
            MainTable.SetFldValue("Flag", 0, 1, 0);

            if (!MainTable.Update2DB(-1, "Flag", "Flag"))
                ThrowError(MainTable.ErrInfo);
            
            // Cleared again so the Flag change just written does not carry into the insert that
            // follows.
            ClearFilter();
            ClearValues();

            //添加新的样式
            style.Id = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdWebStyle);            

            SetEntityToTable(style);

            // The inserted row gets builtIn 0 and Flag 1 from SetEntityToTable.
            if (!MainTable.Add2DB())
                ThrowError(MainTable.ErrInfo);

            //清除变化
            style.RefreshByDB_();

            return CommitTrans(ref TransactionSign);
        }
        catch (Exception ex)
        {
            SetErr(ex);
            return false;
        }
        finally
        {
            EndTrans(TransactionSign);
        }
    }

    /// <summary>
    /// 更新样式保存
    /// </summary>
    /// <param name="style"></param>
    private bool UpdateStyleSave(DataGridStyle style)
    {
        bool TransactionSign = false;
        try
        {                         
            ClearFilter();
            ClearValues();
            BeginTrans(ref TransactionSign);

            SetEntityToTable(style);
            // SetEntityToTable has just written builtIn 0 with original 0, and "builtIn" is passed
            // as the second argument here.
            if (!MainTable.Update2DB(-1, "builtIn", ""))
                ThrowError(MainTable.ErrInfo);

            return CommitTrans(ref TransactionSign);
        }
        catch (Exception ex)
        {
            SetErr(ex);
            return false;
        }

    }

    /// <summary>
    /// 转为内建
    /// </summary>
    /// <returns></returns>
    public bool ToResume()
    {
        bool TransactionSign = false;
        try
        {
            
            ClearFilter();
            ClearValues();
            BeginTrans(ref TransactionSign);

            //删除所有旧记录
            MainTable.SetFilter("builtIn", 0);
            if (!MainTable.Delete())
                ThrowError(MainTable.ErrInfo);

            // Clears the delete filter so it does not affect the update below.
            ClearValues();
            ClearFilter();

            //新记录生成
            MainTable.SetFldValue("builtIn", 1, 1, 0);
            MainTable.SetFldValue("Flag", 1, 0);
            if (!MainTable.Update2DB(-1, "builtIn", "Flag"))
                ThrowError(MainTable.ErrInfo);

            // Same logging pattern as Save, with message resource 33405. A failed log insert rolls
            // back the restore as well.
            ESSysLogRepo logBo = new ESSysLogRepo();
            logBo.Connect(m_oDba);
            logBo.JoinTrans(this);
            ESLogItem logItem = new ESLogItem(ResourceExternal.Name(33405), ResourceExternal.Name(33405), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "");
            //保存日志
            if (!logBo.Add(logItem))
                ThrowError(logBo.ErrInfo);

            return CommitTrans(ref TransactionSign);
        }
        catch (Exception ex)
        {
            SetErr(ex);
            return false;
        }
        finally
        {
            EndTrans(TransactionSign);
        }
    }
    #endregion 成员函数
}

/// <summary>
/// Outer-link entity made of plain property/backing-field pairs plus an access-control record. Id
/// and the internal _id have separate backing fields, so setting one does not change the other.
/// </summary>
public class ESOuterLink : BOItem
{
    private int Id_;    
    /// <summary>
    /// 主ID
    /// </summary>
    public int Id { set { this.Id_ = value; } get { return this.Id_; } }

    internal int _id { set { this._id_ = value; } get { return this._id_; } }
    private int _id_;

    private string Name_;
    /// <summary>
    /// 名称
    /// </summary>
    public string Name { set { this.Name_ = value; } get { return this.Name_; } }

    private string Desc_;
    /// <summary>
    /// 链接描述
    /// </summary>
    public string Desc { set { this.Desc_ = value; } get { return this.Desc_; } }

    private string Url_;
    /// <summary>
    /// 链接地址
    /// </summary>
    public string Url { set { this.Url_ = value; } get { return this.Url_; } }   

    /// <summary>
    /// IfShow starts false and ClassId starts 0. The other fields take the type defaults: null
    /// strings and a false IfOpen.
    /// </summary>
    private bool IfShow_ = false;
    /// <summary>
    /// 是否显示
    /// </summary>
    public bool IfShow { set { this.IfShow_ = value; } get { return this.IfShow_; } }

    private bool IfOpen_;
    /// <summary>
    /// 是否打开
    /// </summary>
    public bool IfOpen { set { this.IfOpen_ = value; } get { return this.IfOpen_; } }

    private string Paras_;
    /// <summary>
    /// 扩展参数
    /// </summary>
    public string Paras { set { this.Paras_ = value; } get { return this.Paras_; } }

    private int ClassId_ = 0;
    /// <summary>
    /// 分类ID
    /// </summary>
    public int ClassId { set { this.ClassId_ = value; } get { return this.ClassId_; } }

    private string ClassName_;
    /// <summary>
    /// 分类名称
    /// </summary>
    public string ClassName { set { this.ClassName_ = value; } get { return this.ClassName_; } }
    private string ClassFullName_;
    /// <summary>
    /// 分类全称
    /// </summary>
    public string ClassFullName { set { this.ClassFullName_ = value; } get { return this.ClassFullName_; } }
    private string Path_;
    /// <summary>
    /// 路径
    /// </summary>
    public string Path { set { this.Path_ = value; } get { return this.Path_; }}

    /// <summary>
    /// Empty override. Nothing here resets change tracking when this entity is refreshed from the
    /// database.
    /// </summary>
    internal override void RefreshByDB_()
    {

    }
    /// <summary>
    /// 权限记录实体
    /// </summary>
    public ESOuterLinkAcl Acl = new ESOuterLinkAcl();
    /// <summary>
    /// 外部链接实体
    /// </summary>
    public ESOuterLink()
    {
    }
}

/// <summary>
/// ESOuterLinks实体集
/// </summary>
public class ESOuterLinks : BOList<ESOuterLink>
{
    /// <summary>
    /// ESOuterLink集
    /// </summary>
    public ESOuterLinks()
    {

    }
}
