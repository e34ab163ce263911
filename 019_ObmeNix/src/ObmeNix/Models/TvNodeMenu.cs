using System.Collections.Generic;

namespace ObmeNix.Models
{
    /// <summary>A node of the WeChat menu tree view: its caption, its tag (the menu id, or "edit") and its children.</summary>
    public class TvNodeMenu
    {
        public string text { get; set; }
        public string tags { get; set; }
        public List<TvNodeMenu> nodes { get; set; } = new List<TvNodeMenu>();
    }
}
