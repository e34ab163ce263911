/*
 * Maps the ES_MbListItemGrid table to MbListItemGrid objects, which are the grid columns of one
 * list item, keyed together by ListItemId, TabId and FldId. Init_ declares the columns at
 * construction, and GetAll can swap in the query-mode view before reading. Reads filter on
 * ListItemId and turn each fetched record into an object through GetCurDBOne. Save and Delete
 * bracket their work with BeginTrans and CommitTrans, and EndTrans runs in finally on every exit
 * path.
 */
#region Using

using System;
using System.Collections.Generic;
using CLDBCommon;

#endregion

public class MbListItemGridRepository : BOSet
{
	protected override void Init_()
	{
		MainTable.SetTableName("ES_MbListItemGrid", "ES_v_MbListItemGrid");

		// Three fields carry isPk, so the key is composite: one list item can hold one row per
		// table and field pair.
		MainTable.AddField("ListItemId", ESDataTypes.Int, isPk: true, sysIdName: CESEnum_SysId.none);
		MainTable.AddField("FldIndex", ESDataTypes.Int, sysIdName: CESEnum_SysId.none );
        MainTable.AddField("TabId", ESDataTypes.Int, isPk: true, sysIdName: CESEnum_SysId.none);
        MainTable.AddField("FldId", ESDataTypes.Int, isPk: true, sysIdName: CESEnum_SysId.none);
        MainTable.AddField("FldName", ESDataTypes.String, strLen: 256, sysIdName: CESEnum_SysId.none, dftWhenNull: false);
        MainTable.AddField("UpdTime", ESDataTypes.DateTime, sysIdName: CESEnum_SysId.none, isIdentity: false);
    }

    //  备用于查询模式的表达式定义
    private void forqry_Init_()
    {
        // This is the query-mode variant of Init_, with the same columns but the ForQry view name.
        // GetAll calls it only when LinkType is 1, after the constructor has already run Init_.
        MainTable.SetTableName("ES_MbListItemGrid", "ES_v_MbListItemGridForQry");

        MainTable.AddField("ListItemId", ESDataTypes.Int, isPk: true, sysIdName: CESEnum_SysId.none);
        MainTable.AddField("FldIndex", ESDataTypes.Int, sysIdName: CESEnum_SysId.none);
        MainTable.AddField("TabId", ESDataTypes.Int, isPk: true, sysIdName: CESEnum_SysId.none);
        MainTable.AddField("FldId", ESDataTypes.Int, isPk: true, sysIdName: CESEnum_SysId.none);
        MainTable.AddField("FldName", ESDataTypes.String, strLen: 256, sysIdName: CESEnum_SysId.none, dftWhenNull: false);
        MainTable.AddField("UpdTime", ESDataTypes.DateTime, sysIdName: CESEnum_SysId.none, isIdentity: false);
    }

    /// <summary>
    /// This sets up only the schema, with no connection; the overload below also connects.
    /// </summary>
    public MbListItemGridRepository()
	{
		Init_();
	}

	/// <summary>
	/// Chaining to this() makes Init_ run before Connect.
	/// </summary>
	public MbListItemGridRepository( CESTypeConnState dConn)
		: this()
	{
		Connect(dConn);
	}

	/// <summary>
	/// curDBOne 即业务对象
	/// </summary>
	/// <param name="nPos">当前记录位置</param>
	/// <returns></returns>
	private MbListItemGrid GetCurDBOne( int nPos = 0)
	{
        // Builds one object from record nPos of the last fetched result; GetAll calls it for
        // positions 0 to RecordNum-1.
        MbListItemGrid x = new MbListItemGrid();

		x.ListItemId = MainTable.GetFldValue<int >("ListItemId", nPos);
		x.FldIndex = MainTable.GetFldValue<int >("FldIndex", nPos);
		x.TabId = MainTable.GetFldValue<int >("TabId", nPos);
		x.FldId = MainTable.GetFldValue<int >("FldId", nPos);
        x.FldName = MainTable.GetFldValue<string>("FldName", nPos);

        return x;
	}

	/// <summary>
	/// Writes the key and order columns into record nPos so that Add2DB can insert them; Save
	/// always uses position 0 after clearing values.
	/// </summary>
	private void SetFldValues( MbListItemGrid x, int nPos = 0)
	{
		MainTable.SetFldValue("ListItemId", x.ListItemId,nPos);
		MainTable.SetFldValue("FldIndex", x.FldIndex,nPos);
		MainTable.SetFldValue("TabId", x.TabId,nPos);
		MainTable.SetFldValue("FldId", x.FldId,nPos);
	}

    /// <summary>
    /// Returns the grid columns of one list item ordered by FldIndex. If the read fails it returns
    /// null and records the error, while a successful read with RecordNum 0 gives an empty list.
    /// </summary>
    public List<MbListItemGrid> GetAll(int listItemId, int LinkType=0)
	{
        if (LinkType == 1)
        {
            forqry_Init_();
        }

        List<MbListItemGrid> backValue = new List<MbListItemGrid>();
		// Clearing first drops values and filters left by an earlier call, so only the ListItemId
		// filter applies.
		ClearValuesAndFilter();
        MainTable.SetFilter("ListItemId", listItemId);

        //  在编辑器模式，查询每个字段可选择运算符，前端要显示内容提示，这里需要字段名称
        if (!MainTable.GetList(orderBy:"FldIndex" ))
		{
            SetErr(MainTable.ErrInfo);
			return null;
		}

		for (int n = 0; n < MainTable.RecordNum; n++)
		{
			backValue.Add(GetCurDBOne(n));
		}

		return backValue;
	}
    
    /// <summary>
    /// There is no update branch: every call goes through Add2DB, including one for a key that
    /// already exists.
    /// </summary>
    public bool Save(MbListItemGrid x)
    {
        // bLocalDbTrans is passed by ref so BeginTrans can set it, and EndTrans in finally
        // receives that flag on every exit, including the early return false.
        bool bLocalDbTrans = false;
        try
        {
            BeginTrans(ref bLocalDbTrans);

            ClearValuesAndFilter();
            SetFldValues(x, 0);

            if (!MainTable.Add2DB())
            {
                SetErr(MainTable.ErrInfo);
                return false;
            }
            
            return CommitTrans(ref bLocalDbTrans);
        }
        catch (Exception error)
        {
            // Exceptions are turned into a Customed error carrying the message, and the method
            // returns false instead of throwing.
            SetErr(string.Format("Error in MbListItemGridRepository.Save: {0}", error.Message),
                errType: CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(bLocalDbTrans);
        }
    }

    /// <summary>
    /// The filter holds only ListItemId, so the item's TabId and FldId play no part in which rows
    /// match.
    /// </summary>
    public bool Delete(MbListItemGrid item)
    {
        bool bLocalDbTrans = false;
        try
        {
            BeginTrans(ref bLocalDbTrans);

            ClearValuesAndFilter();
            MainTable.SetFilter("ListItemId", item.ListItemId);

            if (!MainTable.Delete())
            {
                SetErr(MainTable.ErrInfo);
                return false;
            }

            return CommitTrans(ref bLocalDbTrans);
        }
        catch (Exception error)
        {
            SetErr(string.Format("Error in MbListItemGridRepository.Delete: {0}", error.Message),
                errType: CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(bLocalDbTrans);
        }
    }
 
    /// <summary>
    /// These BOSet hooks are empty; rows are mapped by hand in GetCurDBOne and SetFldValues.
    /// </summary>
    protected override void GetBO_()
    {
    }

    protected override void SetBO_()
    {
    }
}
