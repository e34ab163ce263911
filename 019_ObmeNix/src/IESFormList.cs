 /// <summary>
 /// Declares a paged list of forms for one RtId: page counters (TotalCount, PageCount, PageNo,
 /// PageSize), per-row accessors by index i for ids, descriptions, permissions and field values,
 /// GetPage to load a page with a filter, and layout members (Layout, HasLayout, GetLayout).
 /// </summary>
 public interface  IESFormList
 {
     CESError ErrInfo { get; }
	string RtId { get; set;}
	string Title { get; set;}
	string filter { get; set; }
	int TotalCount { get;} //总条数
	int ItemCount { get;}
	int PageCount { get;} //总页数
	int PageNo { get;} //当前页
	int PageSize { get; set;}

	string RcId(int i);
	string WiId(int i);
	string RcDesc(int i);
	bool CanUpdate(int i);
	bool CanDelete(int i);
	bool CanUndo(int i);
	bool CanWatchWfProc(int i);
	
	string FldValue(string fldName, int i);
	string FldSource(string fldName, int i);
	string FldFormat(string fldName, string value);

	bool GetPage(int pageNo = 0, string filter = "");

	 bool CanNew { get; }

     MbList Layout { get; set; }
     bool HasLayout { get; }
     void GetLayout();

     string GetPicFldPath(string picNo);
     string GetCustomContent(string contentInnerSpec, int r);
 }
