/*
 * Shapes for posted Mb menu ranges. PostMbMenuRangeMode describes one block, with its column
 * count, icon position and untyped sub entries. The Func, Kpi and List classes carry the fields of
 * single entries, such as a function's action, icon and link, or a list's layout, row limit and
 * condition.
 */
using EsWeb.Models;
using ESWeb10;
using System;
using System.Collections.Generic;

namespace EsWeb.Models
{
    public class PostMbMenuRangeMode
    {
        public string id;
        public string name;
        public string typ;
        public object prop;
        public List<object> sub;
        public int coln;
        public string icoPos;
        /// <summary>
        /// Starts true, so a new instance shows its title until this is cleared.
        /// </summary>
        public bool showTitle = true;
    }

    public class PostMbMenuRangeFunc
    {
        public string name;
        public string id;
        public int act;
        public string rtId;
        public int n;
        public string icon;
        public Object iconProp;
        public string iconUrl;
        public string style;
        public string link;
    }

    public class PostMbMenuRangeKpi
    {
        public string id;
        public string name;
    }

    public class PostMbMenuRangeList
    {
        public string id;
        public string objId;
        public string name;
        public int layout;
        public int maxN;
        public string cond;
        public int funcId;
    }
}
