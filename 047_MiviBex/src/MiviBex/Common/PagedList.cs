/*
 * Holds one page of a queryable source plus paging figures that the constructor computes once.
 * Pages count from 0. The total can be passed in when the source holds fewer items than the full
 * result, and To projects the current page into a new PagedList with the same figures.
 */
using System;
using System.Collections.Generic;
using System.Linq;
namespace MiviBex.Common
{
    /// <summary>
    /// 分页数据源
    /// </summary>
    /// <typeparam name="T"></typeparam>
    [Serializable]
    public partial class PagedList<T> : IPagedList<T>, IPagedList
    {      /// <summary>
           /// 构造
           /// </summary>
           /// <param name="source">源序列</param>
           /// <param name="index">当前页码</param>
           /// <param name="pageSize">页尺寸</param>
           /// <param name="totalCount">总条数</param>
        public PagedList(IQueryable<T> source, int index, int pageSize, int? totalCount = null)
        {

            // Only a negative index or a page size below 1 throws. An index past the last page is
            // accepted and yields empty data or the source's last page.
            if (index < 0)
            {
                throw new ArgumentOutOfRangeException("pageIndex", "PageIndex cannot be below 0.");
            }

            if (pageSize < 1)
            {
                throw new ArgumentOutOfRangeException("pageSize", "PageSize cannot be less than 1.");
            }

            Data = new List<T>();
            if (source == null)
            {
                source = new List<T>().AsQueryable();
            }

            // The source is counted even when totalCount is supplied, because the data branch
            // below needs its size.
            var sourcecount = source.Count();

            PageSize = pageSize;
            PageIndex = index;
            TotalItemCount = totalCount ?? sourcecount;
            // Example: 25 items at 10 per page with index 2 give PageCount 3, ItemStart 21,
            // ItemEnd 25 and IsLastPage true. With 0 items, IsLastPage is true and ItemEnd is 0.
            PageCount = TotalItemCount > 0
                            ? (int)Math.Ceiling(TotalItemCount / (double)PageSize)
                            : 0;

            HasPreviousPage = PageIndex > 0;
            HasNextPage = PageIndex < PageCount - 1;
            IsFirstPage = PageIndex <= 0;
            IsLastPage = PageIndex >= PageCount - 1;
            ItemStart = (PageIndex * PageSize) + 1;
            ItemEnd = Math.Min(PageIndex * PageSize + PageSize, TotalItemCount);

            if (TotalItemCount <= 0)
                return;
       
            var pagecount = (int)Math.Ceiling(sourcecount / (double)PageSize);
            // When the source is shorter than the total and the index lies past its pages, the
            // source's last page is used. With 15 source items, total 100, size 10 and index 5,
            // this takes items 11 to 15.
            if(  sourcecount< TotalItemCount && pagecount <= PageIndex)
            {
                Data = source.Skip((pagecount-1) * PageSize).Take(PageSize).ToList();
            }
            else
            {
                Data = source.Skip(PageIndex * PageSize).Take(PageSize).ToList();
            }
            
        }


        /// <summary>
        /// 数据
        /// </summary>
        public List<T> Data { get; set; }

        /// <summary>
        /// 总页数
        /// </summary>
        public int PageCount { get; private set; }

        /// <summary>
        /// 总数据条数
        /// </summary>
        public int TotalItemCount { get; set; }
        /// <summary>
        /// 第几页起始0
        /// </summary>
        public int PageIndex { get; private set; }

        /// <summary>
        /// 起始从1
        /// </summary>
        public int PageNumber { get { return PageIndex + 1; } }

        /// <summary>
        /// 页大小
        /// </summary>
        public int PageSize { get; private set; }
        /// <summary>
        /// 有前一页
        /// </summary>
        public bool HasPreviousPage { get; private set; }

        public bool HasNextPage { get; private set; }

        public bool IsFirstPage { get; private set; }

        public bool IsLastPage { get; private set; }

        public int ItemStart { get; private set; }

        public int ItemEnd { get; private set; }

        /// <summary>
        /// 调转URL
        /// </summary>
        public string JumpUrl { get; set; }

        /// <summary>
        /// 通过 Selector 呈现 PagedSource数据源
        /// </summary>
        /// <param name="selectExpr">Selector</param>
        /// <returns></returns>
        public IPagedList<TResult> To<TResult>(Func<T, TResult> selectExpr)
        {
            if (selectExpr == null)
                return null;

            // The new source holds only this page. For index 2 with 5 items, the constructor's
            // fallback branch keeps all 5. A null selector returns null.
            var data = this.Data.Select(selectExpr);
            return new PagedList<TResult>(data.AsQueryable(), this.PageIndex, this.PageSize, this.TotalItemCount);
        }

        /// <summary>
        /// 返回空数据
        /// </summary>
        /// <returns></returns>
        public static PagedList<T> EmptyInstance()
        {
            return new PagedList<T>(null, 0, 10, 0);
        }
    }
}
