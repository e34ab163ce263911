/*
 * Maps MbInventoryList objects to the ES_MbInventoryList table and keeps their item and
 * advanced-item child rows in step through two child repositories. Init_ declares the table
 * columns. LinkOne_ turns a fetched row into an object, and ApplyUpdate_ copies an object back
 * into row fields; GetOne, GetAll, Save and both Delete overloads are built from these. Save and
 * Delete open a transaction, make the child repositories join it, and reach CommitTrans only when
 * every step succeeds; on error they return false with the error text set. Objects read back are
 * marked as existing, so a later Save updates rather than inserts.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json;
using CLDBCommon;
using System.Data.OleDb;
using Newtonsoft.Json.Linq;

/// <summary>
/// Repository of MbInventoryList
/// </summary>
public partial class MbInventoryListRepository : BOSet  
{
	//初始化
	public MbInventoryListRepository() {  Init_(); }
	//构造函数
	public MbInventoryListRepository(
		CESTypeConnState     oConnState,
		bool                 bUseOraTimeField_ = false //oracle数据库下的日期字段转换为string时，是否带有13:59:59这种格式,true-带有,false-不带有，默认为false
		) : this()
	{ 
		// this() has already run Init_, so the table layout exists before connecting; both child
		// repositories get the same connection state and Oracle date flag.
		this.Connect(oConnState, "", ""); 
		this.fpi      = new  MbInventoryItemRepository (oConnState, bUseOraTimeField_); 
		this.fpj      = new  MbInventoryItemAdvRepository (oConnState, bUseOraTimeField_); 
	}
	
	/// <summary>
	/// 创建一个描述数据库表的类  
	/// </summary>
	protected override  void  Init_()
	{
		//开始定义所需表结构      
		MainTable.SetTableName("ES_MbInventoryList", "","", "", "");
		// ListId is the key and is tied to the SysIdMbInventoryId system ID that ApplyInsert_
		// draws from.
		MainTable.AddField("ListId", ESDataTypes.Int, "", "", 0, true, CESEnum_SysId.SysIdMbInventoryId, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false); //列表ID【自增ID】
		MainTable.AddField("ShowType", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false); //展示方式【枚举型-Enum_MbInventoryShowType】
		MainTable.AddField("TitleFldId", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false); //主标题字段ID【短整型，字段外键，不检测完整性】
		MainTable.AddField("IconFldId", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false); //主图标字段ID【短整型，字段外键，不检测完整性】
		MainTable.AddField("LocFldId", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false); //渐变背景字段ID【短整型，值为数值或临时变量类型字段ID】
		MainTable.AddField("FldTitlePos", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false); //复合列表字段标签值布局【枚举型-Enum_RangeFldTitlePos】
		MainTable.AddField("ColNumEachRow", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false); //复合列表每行列数【短整型，字段外键，不检测完整性】
		MainTable.AddField("MultiFldArrange", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false); //多值字段处理方式【枚举型-Enum_MbInventoryMultiFldArrange】
		MainTable.AddField("ContainTitle", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false); //是否包含标题行【短整型】
		MainTable.AddField("SysVar", ESDataTypes.VarChar, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, true, true, "", false, false, false); //SysVar【长文本型，保存任何系统需要的数据】
	}

	/// <summary>
	/// 根据当前记录生成一个MbInventoryList对象 
	/// </summary>
	private MbInventoryList LinkOne_(int iMbInventoryListRow = 0)
	{ 
		MbInventoryList data_ = new MbInventoryList();//生成一个数据对象 
		data_.ListId = MainTable.GetFldValue<int>("ListId", iMbInventoryListRow);		//MbInventoryList_bo.ListId=ES_MbInventoryList/ListId 列表ID
		// The ID read from the database is kept as ListId_0, which ApplyUpdate_ passes along with
		// the current ListId.
		data_.ListId_0 = data_.ListId;		//记录当前ID. 
		// Marks the object as stored so Save takes the update path.
		data_.ExistsInDB = true;
		data_.ShowType = MainTable.GetFldValue<Enum_MbInventoryShowType>("ShowType", iMbInventoryListRow);		//MbInventoryList_bo.ShowType=ES_MbInventoryList/ShowType 展示方式
		data_.TitleFldId = MainTable.GetFldValue<int>("TitleFldId", iMbInventoryListRow);		//MbInventoryList_bo.TitleFldId=ES_MbInventoryList/TitleFldId 主标题字段ID
		data_.IconFldId = MainTable.GetFldValue<int>("IconFldId", iMbInventoryListRow);		//MbInventoryList_bo.IconFldId=ES_MbInventoryList/IconFldId 主图标字段ID
		data_.LocFldId = MainTable.GetFldValue<int>("LocFldId", iMbInventoryListRow);		//MbInventoryList_bo.LocFldId=ES_MbInventoryList/LocFldId 渐变背景字段ID
		data_.FldTitlePos = (Enum_RangeFldTitlePos)MainTable.GetFldValue<int>("FldTitlePos", iMbInventoryListRow);		//MbInventoryList_bo.FldTitlePos=ES_MbInventoryList/FldTitlePos 复合列表字段标签值布局
		data_.ColNumEachRow = MainTable.GetFldValue<int>("ColNumEachRow", iMbInventoryListRow);		//MbInventoryList_bo.ColNumEachRow=ES_MbInventoryList/ColNumEachRow 复合列表每行列数
		data_.SysVar = MainTable.GetFldValue<string>("SysVar", iMbInventoryListRow);		//MbInventoryList_bo.SysVar=ES_MbInventoryList/SysVar SysVar
		data_.MultiFldArrange = (Enum_MbInventoryMultiFldArrange)MainTable.GetFldValue<int>("MultiFldArrange", iMbInventoryListRow);		//MbInventoryList_bo.MultiFldArrange=ES_MbInventoryList/MultiFldArrange 多值字段处理方式
		// Stored as an integer; only 1 becomes true.
		data_.ContainTitle = MainTable.GetFldValue<int>("ContainTitle", iMbInventoryListRow) == 1;		//MbInventoryList_bo.ContainTitle=ES_MbInventoryList/ContainTitle 是否包含标题行

		return data_;
	}
	
	/// <summary>
	/// 根据列表ID获取MbInventoryList对象  
	/// PStr_Repository_GetOne方法中调用的函数,不可删除
	/// </summary>
	public MbInventoryList GetOne(int listId, ESRtTables rtts = null)
	{
		// An ID of 0 means no list and returns null without a query.
		if (listId == 0) {
			return null;
		}
		MbInventoryList data_ = new MbInventoryList();
		// Clears earlier values and filters so only the ListId filter below applies.
		ClearValuesAndFilter();
		MainTable.SetFilter("ListId",listId, "=", null, false);

		if (!MainTable.GetOne()  ) {
			SetErr(MainTable.ErrInfo);
			return null;
		}
		data_ = LinkOne_();//根据当前记录生成一个MbInventoryList对象 

		// A null child list counts as a failure, and the whole result is discarded.
		data_.Items = fpi.GetAll(data_.ListId); //得到当前条记录的Items对象 
		if(data_.Items == null){
			SetErr(fpi.ErrInfo);
			return null;
		}
		//删除无效的项目
		if ((data_.Items.Count > 0) && (rtts != null)) {
			// Walks backwards so RemoveAt does not shift the items still to be checked.
			for (int i = data_.Items.Count - 1; i >= 0; i--) {
				MbInventoryItem item = data_.Items[i];
				// An item is dropped only when its FldId is positive and matches neither a base
				// field nor an attached field, so items with FldId 0 or less are kept. The removal
				// changes only the returned object, not the stored rows.
				if ((item.FldId > 0) && (!rtts.ExitsFld(item.FldId))//基本字段不能存在
				    && (rtts.FindAttchFld(item.FldId) == null) //附加字段不能存在
				    ) {
					//项目中select的字段不存在了，删除这个项目
					data_.Items.RemoveAt(i);
				}
			}
		}

		// Advanced items are neither checked for null nor pruned against the runtime tables.
		data_.ItemAdvs = fpj.GetAll(data_.ListId); //得到当前条记录的ItemAdvs对象 


		return data_;
	}


	/// <summary>
	/// 查询所有的MbInventoryList
	/// PStr_Repository_GetAll方法中调用的函数,不可删除
	/// </summary>
	public List<MbInventoryList> GetAll()
	{
		List<MbInventoryList> datalist = new List<MbInventoryList>(); 
		ClearValuesAndFilter();
		// Returns null when the query fails; only main rows are read, so the returned objects
		// carry no loaded child items.
		if(!MainTable.GetList(false, "" , "", false,0, false)){
			return null;
		}
		   
		for (int i = 0; i < MainTable.RecordNum; i++) {
			MbInventoryList data_ = LinkOne_(i);
			datalist.Add(data_);
		}
		return datalist;
	}

	/// <summary>
	/// 给MbInventoryList的表字段赋值    
	/// </summary>
	private void ApplyUpdate_(
		ref MbInventoryList     data_,
	int iMbInventoryListRow = 0   //表中的第几条记录，一般为0，当批量存储时，大于0
	)
	{    
		MainTable.SetFldValue("ListId", data_.ListId, data_.ListId_0, iMbInventoryListRow);		//MbInventoryList_bo.ListId=ES_MbInventoryList/ListId 列表ID
		MainTable.SetFldValue("ShowType", data_.ShowType, iMbInventoryListRow);		//MbInventoryList_bo.ShowType=ES_MbInventoryList/ShowType 展示方式
		MainTable.SetFldValue("TitleFldId", data_.TitleFldId, iMbInventoryListRow);		//MbInventoryList_bo.TitleFldId=ES_MbInventoryList/TitleFldId 主标题字段ID
		MainTable.SetFldValue("IconFldId", data_.IconFldId, iMbInventoryListRow);		//MbInventoryList_bo.IconFldId=ES_MbInventoryList/IconFldId 主图标字段ID
		MainTable.SetFldValue("LocFldId", data_.LocFldId, iMbInventoryListRow);		//MbInventoryList_bo.LocFldId=ES_MbInventoryList/LocFldId 渐变背景字段ID
		// Enums are stored as their integer values and ContainTitle as 1 or 0, the reverse of the
		// conversions in LinkOne_.
		MainTable.SetFldValue("FldTitlePos", (int)data_.FldTitlePos, iMbInventoryListRow);		//MbInventoryList_bo.FldTitlePos=ES_MbInventoryList/FldTitlePos 复合列表字段标签值布局
		MainTable.SetFldValue("ColNumEachRow", data_.ColNumEachRow, iMbInventoryListRow);		//MbInventoryList_bo.ColNumEachRow=ES_MbInventoryList/ColNumEachRow 复合列表每行列数
		MainTable.SetFldValue("SysVar", data_.SysVar, iMbInventoryListRow);		//MbInventoryList_bo.SysVar=ES_MbInventoryList/SysVar SysVar
		MainTable.SetFldValue("MultiFldArrange", (int)data_.MultiFldArrange, iMbInventoryListRow);		//MbInventoryList_bo.MultiFldArrange=ES_MbInventoryList/MultiFldArrange 多值字段处理方式
		MainTable.SetFldValue("ContainTitle", data_.ContainTitle ? 1 : 0, iMbInventoryListRow);		//MbInventoryList_bo.ContainTitle=ES_MbInventoryList/ContainTitle 是否包含标题行

	}


	/// <summary>
	/// 将MbInventoryList中的数据删除     
	/// PStr_Repository_Delete方法中调用的函数,不可删除
	/// </summary>
	public bool Delete(MbInventoryList x)
	{
		// The flag is passed by reference to BeginTrans, CommitTrans and EndTrans so all three
		// calls share it.
		bool bTrans_ = false;//由本身申明的事务 
		try
		{
			BeginTrans(ref bTrans_);//开启事务处理   
			ClearValuesAndFilter();
			
			// The main row is deleted first; a failure here returns before any child row is
			// touched.
			MainTable.SetFilter("ListId",x.ListId, "=", null, false);
			if (!MainTable.Delete()) {
				SetErr(MainTable.ErrInfo);
				return false;
			}
		    // Only the items held in x.Items and x.ItemAdvs are removed.
		    fpi.JoinTrans(dba);
		    fpj.JoinTrans(dba);
		    // ItemAdvs may be null and is then skipped, but Items must be non-null; an exception
		    // from a null list is caught and turned into false.
		    if (x.ItemAdvs != null && !DeleteListLayoutItems(x.ItemAdvs)) { return false; }
		    if (!DeleteListLayoutItems(x.Items)) { return false; }  
			// Reached only when every delete succeeded; an early return skips the commit and
			// leaves EndTrans in finally to close the transaction.
			return CommitTrans(ref bTrans_);
		}
		catch (Exception ex)
		{
			SetErr("Error in MbInventoryList.Delete: " + ex.Message, CESEnum_ErrType.Customed);
			return false;
		}
		finally
		{
			EndTrans(bTrans_);//结束事务处理 
		} 
	}  


	///
	/// 根据data_中的从表，删除所有以前的从表对象 
	///  
	///
	public bool DeleteListLayoutItems(List<MbInventoryItem> items) 
	{ 
		// Stops at the first failed delete and copies the child repository's error; an empty list
		// returns true.
		foreach(var x in items)
		{
			if(!fpi.Delete(x))
			{
				SetErr(fpi.ErrInfo);
				return false;
			}
		}
		return true;
	}

	///
	/// 根据data_中的从表，删除所有以前的从表对象 
	///  
	///
	public bool DeleteListLayoutItems(List<MbInventoryItemAdv> items) 
	{ 
		foreach(var x in items)
		{
			if(!fpj.Delete(x))
			{
				SetErr(fpj.ErrInfo);
				return false;
			}
		}
		return true;
	}


	///
	/// 根据主键key删除数据  
	/// 
	public bool Delete(int ListId)
	{
		bool bTrans_ = false;//由本身申明的事务 
		try
		{
			BeginTrans(ref bTrans_);//开启事务处理 
			ClearValuesAndFilter();
		
			MainTable.SetFilter("ListId", ListId, "=", null, false);
			if(!MainTable.Delete())
			{
				SetErr(MainTable.ErrInfo);
				return false;
			}
			fpi.JoinTrans(dba);
			// Unlike the object overload, this reads the child rows from the database by ListId,
			// so all stored children are deleted; a null result is skipped rather than treated as
			// an error.
			List<MbInventoryItem> items = fpi.GetAll(ListId);
			if (items != null) {
				foreach (MbInventoryItem x in items) {
					if (!fpi.Delete(x)) {
						SetErr(fpi.ErrInfo);
						return false;
					}
				}
			}
			fpj.JoinTrans(dba);
			List<MbInventoryItemAdv> itemAdvs = fpj.GetAll(ListId);
			if (itemAdvs != null) {
				foreach (MbInventoryItemAdv x in itemAdvs) {
					if (!fpj.Delete(x)) {
						SetErr(fpj.ErrInfo);
						return false;
					}
				}
			}

			return CommitTrans(ref bTrans_);
		}
		catch(Exception ex)
		{
			SetErr("Error in MbInventoryList.Delete: " + ex.Message, CESEnum_ErrType.Customed);
			return false;
		}
		finally
		{
			EndTrans(bTrans_);//结束事务处理 
		} 
	}

    /// <summary>
	/// 有列表ID时：用data_的值修改表中的一条记录 
	/// </summary> 
	private void ApplyUpdateByListId_(MbInventoryList data_)
	{
		// Copies the object into row 0 before Update writes it.
		ApplyUpdate_(ref data_);
		if (!Update(true, "", false, ""))
		{
			// Failure is passed to ThrowError with the object's own error text.
			ThrowError(data_.ErrInfo);
		} 
	}


	/// <summary>
	/// 没有列表ID时：用data_的值添加一条记录 
	/// </summary>
	private void ApplyInsert_(MbInventoryList data_)
	{
		// The new ID is drawn before the fields are copied, so ApplyUpdate_ writes it into the
		// row; one ID is requested per insert.
		data_.ListId = DBHelper.GetSysId(m_oConnState, CESEnum_SysId.SysIdMbInventoryId, 1, ""); //先自动生成需要保存的ID 

		ApplyUpdate_(ref data_);

		if (!Add(true, "", true))
		{
			ThrowError(ErrInfo);
		}  
		// Called only after Add has succeeded.
		data_.RefreshByDB_();//事后事件
	}
 

	/// <summary>
	/// 智能保存一条记录  
	/// 钩子函数PStr_Repository_Save方法中调用的函数,不可删除
	/// </summary>
	public bool Save(MbInventoryList x)
	{
		// The child repositories join before the transaction starts, so their saves below run
		// inside it.
		fpi.JoinTrans(this);
		fpj.JoinTrans(this);
		bool bTrans_ = false;//由本身申明的事务
		try
		{
			ClearValuesAndFilter(); 
			BeginTrans(ref bTrans_);//开启事务处理

			if (!x.ExistsInDB) //增加记录
			{
				ApplyInsert_(x);
			}
			else
			{
			    ApplyUpdateByListId_(x);

			}
			// Each child set goes through the same steps in order: ResetOrdNum, save every item
			// with a fresh number, then Clear with the list ID. This runs after the list row is
			// written, because the items need x.ListId, which an insert sets only in ApplyInsert_.
			if(!fpi.ResetOrdNum(x.ListId)){
				SetErr(fpi.ErrInfo);
				return false;
			}
			// Items and ItemAdvs must be non-null here; a null list throws, and the catch returns
			// false.
			if (x.Items.Count > 0) {
				// Numbering restarts at 1 and follows list order: three items get OrdNum 1, 2 and
				// 3 whatever values they held, and each is tied to x.ListId.
				int ordNum = 1;
				foreach (var item in x.Items) {
					item.OrdNum = ordNum;
					item.ListId = x.ListId;
					if (!fpi.Save(item)) {
						SetErr(fpi.ErrInfo);
						return false;
					}
					++ordNum;
				}
			}
			if (!fpi.Clear(x.ListId)) {
				SetErr(fpi.ErrInfo);
				return false;
			}
			if(!fpj.ResetOrdNum(x.ListId)){
				SetErr(fpj.ErrInfo);
				return false;
			}
			if (x.ItemAdvs.Count > 0) {
				int ordNum = 1;
				foreach (var item in x.ItemAdvs) {
					item.OrdNum = ordNum;
					item.ListId = x.ListId;
					if (!fpj.Save(item)) {
						SetErr(fpj.ErrInfo);
						return false;
					}
					++ordNum;
				}
			}
			if (!fpj.Clear(x.ListId)) {
				SetErr(fpj.ErrInfo);
				return false;
			}
			//提交事务处理
			return CommitTrans(ref bTrans_);
		}
		catch (Exception ex)
		{
			// Any exception, including those from child saves, is recorded with a custom error
			// type and gives false; EndTrans in finally runs on every path.
			SetErr("Error in MbInventoryList.Save:" + ex.Message, CESEnum_ErrType.Customed);
			return false;
		} 
		finally
		{
			EndTrans(bTrans_);//结束事务处理
		} 
	} 
}
