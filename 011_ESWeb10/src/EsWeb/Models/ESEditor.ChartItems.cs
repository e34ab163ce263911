/*
 * Plain data holders for editor chart and menu content: a Blk groups a list of SubItem entries
 * under an id, name and type, with an untyped prop and an expand flag that starts true. ChartItem
 * pairs a name and type with an RtfId that defaults to 0.
 */
using System;
using System.Collections.Generic;

namespace EsWeb.Models
{
    public class SubItem
    {
        public string icon = "";
        public string name = "";
        public string id;
        public string rtId = "";
        public string qryId = "";
        public int act;
        public int n;
        public bool folded;
        public bool rtQryOnly;
        public int classId;
        public string className = "";
        public string link = "";
        public string style = "";
        public IconColorProp iconProp;
    }
    public class Blk
    {
        public string id = "";
        public string name = "";
        public List<SubItem> sub = new List<SubItem>();
        public string typ = "";
        public bool expand = true;
        public Object prop;
    }

    public class ChartItem
    {
        public string Name;
        public string Type = "";
        public int RtfId = 0;
    }
}
