/*
 * Turns a form's stored range definitions into Range view objects for the page, and adds two
 * helpers: one turns a form table into a chart option string, the other maps link numbers to local
 * file paths. InitRanges walks each shown range and takes one of three paths. A range whose
 * visible items are bound to no field becomes a simple item range. Otherwise the range's table is
 * found and its rows are read through InitRangeItems and GetListItems. Saved locations are loaded
 * once per call unless a new case is being entered, and are handed on to the row-level builds;
 * InitRanges also writes a derived table id back into each range it reads.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.Mvc;
using EsWeb.Models;
using CLDBCommon;
using System.Data;
using ESBasic;
using System.Globalization;
using Newtonsoft.Json;
using Spire.Xls;
using System.Data.OleDb;
using System.Collections.Concurrent;
using NPOI.SS.Util;
using NPOI.SS.UserModel;
using NPOI.HSSF.UserModel;
using NPOI.XSSF.UserModel;
using Spire.Xls.Core;
using ESBasePrint;

namespace EsWeb.Controllers
{
    public partial class MbFormController : MbFormBaseController
    {
        /// <summary>
        /// 2016-06-18
        /// 初始化范围信息
        /// </summary>
        private List<Range> InitRanges(List<MbRange> rngs, ESRtTables tableList, MbForm fm, List<EsWeb.Models.Trigger> triggers, MbChartRepository chartRepo, bool newCase = false)
        {
            // locs stays null for a new case; otherwise it holds the locations of the current
            // book, loaded once here and passed to the row-level InitRangeItems calls below.
            List<ESLocation> locs = null;
            if (!newCase)
            {
                ESLocationRepo rp = new ESLocationRepo();
                rp.Connect(this.st, "", "");
                locs = rp.GetLocations(fm.WebBook.thisBook.RcId);
            }

            List<Range> rtn = new List<Range>();
            // Ranges whose Hide is not 0 produce no Range at all. Each pass starts with fresh
            // empty lists, so anything not filled below reaches the page as an empty array rather
            // than null.
            foreach (MbRange rng in rngs.Where(_p => _p.Hide == 0))
            {
                // detailItems, gridItems and listItems are the candidates for the range's items;
                // the table-bound Range further down sends only one of them.
                List<RangeItem> detailItems = new List<RangeItem>();
                List<List<RangeItem>> gridItems = new List<List<RangeItem>>();
                List<RangeItem> listItems = new List<RangeItem>();
                List<List<LabelV>> listItemsInList = new List<List<LabelV>>();
                List<List<LabelV>> itemsInGrid = new List<List<LabelV>>();
                List<RangeItem> itemsInEmptyDetail = new List<RangeItem>();
                if (rng.TabId <= 0 && rng.Items.Exists(_p => _p.Hidden == 0))//不因tab显示掉的范围，把范围内不隐藏的项目加入到RangeItem对象
                {
                    listItems = InitRangeItems(rng.Items, null, null, fm, triggers, chartRepo, newCase);//不因tab显示掉的范围里的项必然没有隐藏掉的，所以没有null的实体表T_RT_List   
                    rtn.Add(new Range
                    {
                        coln = rng.ColNumEachNum,
                        dftState = rng.DftState,
                        fldNamesInGrid = new string[] { },
                        fldsInGrid = new string[] { },
                        fldNamesInList = new string[] { },
                        fldsInList = new string[] { },
                        fstRowLabel = rng.FstRowLabel == 1,
                        hideLabel = rng.HideLabel == 1,//是否隐藏页面中的标签
                        title = rng.RangeShowTitle == 1,
                        id = "p_" + rng.RangeId,
                        listTitleFld = rng.ListTitleFldId.ToString(),
                        listTitleFldName = "",
                        name = string.IsNullOrWhiteSpace(rng.RangeTitle) ? "" : rng.RangeTitle,
                        partLayout = FromLayoutUtils.GetPartLayout(rng.FldTitlePos),
                        recLayout = rng.RecLayout,
                        rttId = 0,
                        sty = 1,
                        items = listItems,
                        itemsInGrid = itemsInGrid,
                        itemsInList = listItemsInList,
                        emptyDetailItem = itemsInEmptyDetail,
                        showType = (int)rng.ShowType,
                        tabId = rng.TabId,
                        leftFixColNum = rng.LeftFixColNum,
                        tabExt = 0,
                        mark = rng.CrossMark,
                        countRn = 0,
                        countCn = 0,
                        totalFlds = new string[] { },
                        style = rng.Style,
                        multiFldArrange = 0,
                        containTitle = false
                    });
                }
                //计算tab，为了显示掉不属于表单显示的范围的tab项
                if (rng.TabId == 0)
                {
                    // A range with no tab takes the table of its first visible field item. This
                    // writes back into rng, so the tests below and the tabId sent to the page use
                    // the derived value. If no such item exists, FirstOrDefault yields 0 and the
                    // tab stays 0.
                    rng.TabId = rng.Items.Where(_i => _i.ShowType == Enum_MbInventoryItemAdvShowType.isField && _i.Hidden == 0).Select(_i => _i.RttId).FirstOrDefault();
                }

                // Reached only when the range still has no table and none of its visible items is
                // bound to a field, for example a range holding only charts or labels.
                if (rng.TabId == 0 && !rng.Items.Exists(_p => _p.Hidden == 0 && _p.ShowType == Enum_MbInventoryItemAdvShowType.isField))
                {
                    // A range with no items at all is dropped here and adds nothing to the result.
                    if (rng.Items.Count == 0) continue;
                    // This path is taken only when no visible item is bound to a field.
                    // Items are built with no table, no chart repository and newCase false, and
                    // the loop moves to the next range.
                    if (!rng.Items.Exists(_p => _p.Hidden == 0 && _p.ShowType == Enum_MbInventoryItemAdvShowType.isField))
                    {
                        detailItems = InitRangeItems(rng.Items, null, null, fm, triggers, null, false, 0, false);
                        rtn.Add(new Range
                        {
                            coln = rng.ColNumEachNum,
                            dftState = rng.DftState,
                            fldNamesInGrid = new string[] { },
                            fldsInGrid = new string[] { },
                            fldNamesInList = new string[] { },
                            fldsInList = new string[] { },
                            fstRowLabel = rng.FstRowLabel == 1,
                            hideLabel = rng.HideLabel == 1,//是否隐藏页面中的标签
                            title = rng.RangeShowTitle == 1,
                            id = "p_" + rng.RangeId,
                            listTitleFld = rng.ListTitleFldId.ToString(),
                            listTitleFldName = "",
                            name = string.IsNullOrWhiteSpace(rng.RangeTitle) ? "" : rng.RangeTitle,
                            partLayout = FromLayoutUtils.GetPartLayout(rng.FldTitlePos),
                            recLayout = rng.RecLayout,
                            rttId = 0,
                            sty = 1,
                            items = detailItems,
                            itemsInGrid = itemsInGrid,
                            itemsInList = listItemsInList,
                            emptyDetailItem = itemsInEmptyDetail,
                            showType = (int)rng.ShowType,
                            tabId = rng.TabId,
                            leftFixColNum = rng.LeftFixColNum,
                            tabExt = 0,
                            mark = rng.CrossMark,
                            countRn = 0,
                            countCn = 0,
                            totalFlds = new string[] { },
                            style = rng.Style,
                            multiFldArrange = 0,
                            containTitle = false
                        });
                        continue;
                    }
                }
                // A tab id that matches no table in tableList adds nothing for this range.
                var tab = tableList.FirstOrDefault(_t => _t.Id == rng.TabId);
                if (tab != null)
                {
                    MbFormTable ft = null;
                    string tableName = "";
                    tableName = fm.MbFormData.GetTableNameByRttId(tab.Id);
                    // ft comes from the form data's table map, under the name tied to this table
                    // id; the whole table-bound branch is skipped when it is null.
                    ft = fm.MbFormData.FormTables[tableName];
                    if (ft != null)
                    {
                        string table_name = "";
                        //一定要返回字段名称，其他字段不返回
                        FldIdNames fis;
                        // FldsInGrid and FldsInList hold JSON for FldIdNames; an empty string
                        // gives an empty object, whose blank lists become empty lists below.
                        if (string.IsNullOrEmpty(rng.FldsInGrid))
                        {
                            fis = new FldIdNames();
                        }
                        else
                        {
                            fis = ConvertHelper.ToJsonObj<FldIdNames>(rng.FldsInGrid);
                        }
                        FldIdNames listStyle;
                        if (string.IsNullOrEmpty(rng.FldsInList))
                        {
                            listStyle = new FldIdNames();
                        }
                        else
                        {
                            listStyle = ConvertHelper.ToJsonObj<FldIdNames>(rng.FldsInList);
                        }
                        // Each comma list is trimmed of leading and trailing commas before
                        // splitting, so ",3,5," gives ["3","5"]; an empty part between two inner
                        // commas would stay as an empty string.
                        List<string> fieldIdsInList = string.IsNullOrWhiteSpace(listStyle.FldIds) ? new List<string>() : listStyle.FldIds.Trim(new char[] { ',' }).Split(',').ToList();//列表样式下字段id的字符串
                        List<string> fieldIdsInGrid = string.IsNullOrWhiteSpace(fis.FldIds) ? new List<string>() : fis.FldIds.Trim(new char[] { ',' }).Split(',').ToList();
                        List<string> fieldWidthsInGrid = string.IsNullOrWhiteSpace(fis.Widths) ? new List<string>() : fis.Widths.Trim(new char[] { ',' }).Split(',').ToList();
                        List<string> totalFlds = string.IsNullOrWhiteSpace(fis.Totals) ? new List<string>() : fis.Totals.Trim(new char[] { ',' }).Split(',').ToList();

                        // In the all-column style the range is a single detail record, built from
                        // row 0 with the locations.
                        if (tab.Style == CESEnum_TabStyle.byCol)//视图模式是全列视图
                        {
                            detailItems = InitRangeItems(rng.Items, ft, tab, fm, triggers, chartRepo, newCase, 0, false, tableList, locs);//结果中有元素
                        }
                        if (tab.Style != CESEnum_TabStyle.byCol) //非全列详细式视图模式，没有详细编辑，但仍检查是否有嵌入图
                        {
                            if (rng.Items.FirstOrDefault(_i => _i.ShowType == Enum_MbInventoryItemAdvShowType.isChart) != null)//处理嵌入图项目
                            {
                                // The true last argument builds the items for the empty-detail
                                // area; this call is the only place itemsInEmptyDetail is filled.
                                itemsInEmptyDetail = InitRangeItems(rng.Items, ft, tab, fm, triggers, chartRepo, newCase, 0, true);
                            }
                            // Rows are listed for an existing case, or for a new case when the
                            // table is row style or already has rows; otherwise only the list
                            // title name and the embedded chart items are prepared.
                            if (!newCase || (newCase && (tab.Style == CESEnum_TabStyle.byRow || ft.MaxRn > 0)))//新录案时，不管有多少条，都不列出详细记录
                            {
                                //横式表格下，如果是交叉表格，<div id="divGrid_c" style="clear: both;"></div> initGrid里会加巨多空格。清空后就没有事了
                                if (newCase && tab.Style == CESEnum_TabStyle.byRow && rng.CrossMark == 2 && ft.CountCn > 0)
                                {
                                    // For a new cross table in row style, every cell in every
                                    // sheet of the book data whose field id matches a visible
                                    // embedded chart item, compared as an invariant-culture
                                    // string, has its value and text blanked before the grid is
                                    // built. Cells with an empty field id are left alone.
                                    var arrV = fm.WebBook.m_oXlBookData.cells;
                                    var embedCharItems = rng.Items.Where(r => r.Hidden == 0 && r.ShowType == Enum_MbInventoryItemAdvShowType.isChart);
                                    for (var sh = 0; sh < arrV.Count; sh++)
                                    {
                                        for (var r = 0;  r < arrV[sh].Count; r++)
                                        {
                                            for (var c = 0; c < arrV[sh][r].Count; c++)
                                            {
                                                if(arrV[sh][r][c].fid != "" && embedCharItems.FirstOrDefault(i => arrV[sh][r][c].fid == i.RtfId.ToString(CultureInfo.InvariantCulture)) != null)
                                                {
                                                    arrV[sh][r][c].v = "";
                                                    arrV[sh][r][c].txt = "";
                                                }
                                            }
                                        }
                                    }
                                }
                                
                                // The list title field is appended to the list ids with a leading
                                // dot. Its id is also passed to GetListItems for each list row,
                                // and table_name, passed by reference, is what is later sent as
                                // listTitleFldName.
                                if (rng.ListTitleFldId > 0)
                                {
                                    fieldIdsInList.Add("." + rng.ListTitleFldId.ToString());//列表下第一个字段的完整id "."+cfld.RtfId
                                }
                                // gridItems gets one entry per row up to MaxRn. The list and grid
                                // value lists get one per row only when their field lists are not
                                // empty, so a filled list lines up with gridItems by row index.
                                // With MaxRn 0 all three stay empty.
                                for (int i = 0; i < ft.MaxRn; i++)
                                {
                                    gridItems.Add(InitRangeItems(rng.Items, ft, tab, fm, triggers, chartRepo, newCase, i, false, null, locs));//所谓空单元格。对应行里的每个字段值

                                    if (fieldIdsInList.Count > 0) listItemsInList.Add(GetListItems(fm, ft, fieldIdsInList.ToArray(), rng.ListTitleFldId, i, ref table_name));//获取列表显示信息。
                                    if (fieldIdsInGrid.Count > 0) itemsInGrid.Add(GetListItems(fm, ft, fieldIdsInGrid.ToArray(), 0, i, ref table_name));//获取表格值信息
                                }
                            }
                            else
                            {
                                // With no rows listed, the title field name is looked up straight
                                // from tableList and stays empty when the field is not found.
                                if (rng.ListTitleFldId > 0)
                                {
                                    var ttf = tableList.FindFld(rng.ListTitleFldId);
                                    table_name = ttf != null ? ttf.Name : ""; //T_RT_List
                                }
                                if (rng.Items.FirstOrDefault(_i => _i.ShowType == Enum_MbInventoryItemAdvShowType.isChart) != null)//处理嵌入图项目
                                {
                                    listItems = InitRangeItems(rng.Items, ft, tab, fm, triggers, chartRepo, newCase, 0, false, null, locs);
                                }
                            }
                        }
                        var showDelete = !fm.WebBook.thisBook.IsReadOnly && fm.WebBook.thisBook.CanDeleteDetails;
                        // This is true when the empty-detail items contain nothing except charts,
                        // including when the list is empty. In that case
                        // there is no editable detail, so delete is hidden and extension is turned
                        // off.
                        var itemsInEmptyDetailCount = itemsInEmptyDetail.Where(r => r.typ != Enum_MbInventoryItemAdvShowType.isChart).Count() == 0;//详细式视图下，如果里面有 没有内容的时候
                        // itemsInEmptyDetail is filled only by the chart branch for non-column
                        // styles. An all-column table, or a table with no chart items, therefore
                        // always ends with delete hidden and tabExt 0, even when the book is
                        // editable.
                        if (showDelete)
                        {
                            showDelete = !itemsInEmptyDetailCount;
                        }

                        // tabExt packs both directions into one number: downward adds 10 and
                        // rightward adds 1. Both directions give 11, only rightward gives 1, and
                        // neither gives 0; a read-only book forces 0.
                        int first = tab.ExtDownward ? 10 : 0;//向下扩展
                        int second = tab.ExtRightward ? 1 : 0;  //向右扩展
                        var tabExt = first + second;
                        if (fm.WebBook.thisBook.IsReadOnly || itemsInEmptyDetailCount) tabExt = 0;
                        // items takes the chart items when the no-row branch built any, otherwise
                        // the per-row list for non-column styles, otherwise the single detail
                        // record. rttId is the table of the first visible item with a field id, or
                        // 0. The name falls back to the table name when the range title is blank.
                        rtn.Add(new Range
                        {
                            coln = rng.ColNumEachNum,
                            dftState = rng.DftState,
                            fldNamesInGrid = string.IsNullOrWhiteSpace(fis.FldNames) ? new string[] { } : fis.FldNames.Trim(new char[] { ',' }).Split(','),
                            fldsInGrid = fieldIdsInGrid.ToArray(),
                            colWidthsInGrid = fieldWidthsInGrid.ToArray(),
                            totalFlds = totalFlds.ToArray(),
                            fldNamesInList = string.IsNullOrWhiteSpace(listStyle.FldNames) ? new string[] { } : listStyle.FldNames.Trim(new char[] { ',' }).Split(','),
                            fldsInList = fieldIdsInList.ToArray(),
                            fstRowLabel = rng.FstRowLabel == 1,
                            hideLabel = rng.HideLabel == 1,//是否隐藏页面中的标签
                            title = rng.RangeShowTitle == 1,
                            id = "p_" + rng.RangeId,
                            listTitleFld = rng.ListTitleFldId.ToString(),
                            listTitleFldName = rng.ListTitleFldId > 0 ? table_name : "",
                            name = (string.IsNullOrWhiteSpace(rng.RangeTitle) ? (tab == null ? "" : tab.Name) : rng.RangeTitle),
                            partLayout = FromLayoutUtils.GetPartLayout(rng.FldTitlePos),
                            recLayout = rng.RecLayout,
                            rttId = rng.Items.Where(r => r.RtfId > 0 && r.Hidden == 0).Select(r => r.RttId).FirstOrDefault(),
                            sty = (int)tab.Style,
                            items = listItems.Count > 0 ? (object)listItems : tab.Style != CESEnum_TabStyle.byCol ? (object)gridItems : detailItems,
                            itemsInGrid = itemsInGrid,
                            itemsInList = listItemsInList,
                            emptyDetailItem = itemsInEmptyDetail,
                            showType = (int)rng.ShowType,
                            tabId = rng.TabId,
                            leftFixColNum = rng.LeftFixColNum,
                            tabExt = tabExt,
                            showDelete = showDelete,
                            mark = rng.CrossMark,
                            countRn = ft.CountRn,
                            countCn = ft.CountCn,
                            maxRn = ft.MaxRn,
                            rowCount = ft.RowsCount,
                            style = rng.Style,
                            multiFldArrange = (int)rng.MultiFldArrange,
                            containTitle = rng.ContainTitle
                        });
                    }
                }
            }
            return rtn;
        }

        /// <summary>
        /// 2016-07-05
        /// 获取图表的选项
        /// </summary>
        /// <param name="dt">表单类</param>
        /// <param name="chart">图表类</param>
        /// <returns></returns>
        private string GetChartOption(IESFormTable dt, MbChart chart)
        {
            // Copies the form table into a DataTable with one string column per field, named by
            // field name, and keeps a map from field id to name for MakeChartOption. A repeated
            // field id makes Dictionary.Add throw, and a repeated field name makes Columns.Add
            // throw.
            var tmp = new DataTable();
            var rtfids = new Dictionary<int, string>();
            foreach (var rf in dt.Flds())
            {
                tmp.Columns.Add(rf.FldName);
                rtfids.Add(rf.RtfId, rf.FldName);
            }
            var arr = new List<string>();
            // Each record becomes one row, with values read by field name in the map's value
            // order. arr is cleared after each row so values do not carry into the next one. With
            // RecordNum 0 the table has columns but no rows.
            for (var i = 0; i < dt.RecordNum; i++)
            {
                foreach (var fld in rtfids.Values)
                {
                    arr.Add(dt.FldValue(fld, i));
                }
                tmp.Rows.Add(arr.ToArray());
                arr.Clear();
            }
            return MbFormViewModel.MakeChartOption(chart, tmp, rtfids);
        }


      /// <summary>
      /// Returns a map filled by ESCasePic from the given link numbers, passing the login's work
      /// directory; null or empty input returns an empty map without connecting.
      /// </summary>
      public Dictionary<string,string> GetLinkFldPath(string linkNos)
        {
            Dictionary<string, string> rtn = new Dictionary<string, string>();
            if (string.IsNullOrEmpty(linkNos)) return rtn;
            ESCasePic pic = new ESCasePic();
            pic.Connect(this.st, "", "");
            // GetLinksToLocal writes its results into rtn, so the returned map is the same
            // instance that was passed in.
            pic.GetLinksToLocal(linkNos, this.st.loginInfo.workDir, rtn);
            return rtn;
        }


    }
}
