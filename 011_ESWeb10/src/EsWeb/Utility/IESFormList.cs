using System.Collections.Generic;
using System.Web;

using EsWeb.Utility;

namespace EsWeb.Utility
{
    public interface IESFormList
    {
        CESError ErrInfo { get; }
        string RtId { get; set;}

        int TotalCount { get; }
        int ItemCount { get; }
        int PageCount { get; }
        int PageNo { get; }
        int PageSize {get;set;}

        string RcId(int i);
        string WiId(int i);
        string RcDesc(int i);
        bool CanUpdate(int i);
        bool CanDelete(int i);
        bool CanUndo(int i);
        bool CanWatchWfProc(int i);

        string FldValue(string fldName, int i);
        string FldSource(string fldName, int i);

        /// <summary>
        /// pageNo defaults to 0, pageSize to 20 and filterList to null.
        /// </summary>
        bool GetPage(MbInventoryList oFormList, ESRtTables rttabs, int pageNo = 0, string filter = "", int pageSize = 20, List<FilterModel> filterList = null);
        MbInventoryList InventoryList { get; }
        string GetPicFldPath(string picNo);
        string GetCustomContent(string contentInnerSpec, int r); // 功能函数
    }
}
