/*
 * Holds one page's settings: title, ordering and visibility, plus the ranges and charts placed on
 * it; the constructor readies the two list fields, while Charts stays null until assigned.
 */
using System.Collections.Generic;
using System.Web;
using ESCore3;

namespace ObmeNix.Models
{
    public class PageControl
    {
        public System.Collections.Generic.List<RangeControl> RangeList;
        public string PageTitle { set; get; }
        public System.Collections.Generic.List<MbChart> Charts { set; get; }
        public System.Collections.Generic.List<ChartControl> ChartList;
        public bool Hidden { set; get; }

        public int PageOrder { set; get; }

        public PageControl()
        {
            RangeList = new List<RangeControl>();
            ChartList = new List<ChartControl>();
        }
    }
}
