/*
 * Plain data holder for a menu entry whose one computed property maps MenuType to a label.
 */
using System;

namespace BriroDor.ValueObject
{
    public class EsWxMenu
    {
        public int Id { get; set; }
        public int WxMpId { get; set; }
        public String Name { get; set; }
        public int SuperId { get; set; }
        public int MenuType { get; set; }
        public int LinkObjId { get; set; }
        public String LinkObjName { get; set; }
        public String LinkUrl { get; set; }
        public int OrderNo { get; set; }
        public int Level { get; set; }

        /// <summary>
        /// Only 1 and 2 have their own labels; any other value, including the default 0, falls
        /// through to the last label.
        /// </summary>
        public String MenuTypeName { get {
            if (this.MenuType == 1)
                return "子菜单";
            if (this.MenuType == 2)
                return "素材";
            return "指向WebView";
        } }
    }
}
