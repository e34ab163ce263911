/*
 * Carries one field-link setting on the web side and converts it into the core ESRtFldLink type.
 */
using ESCore;

namespace EsWeb.Models
{
    public class LinkItemModel
    {
        public string LinkRtId { get; set; }
        public string LinkRtName { get; set; }
        public string LinkToUrl { get; set; }
        public string LinkToUrlDesc { get; set; }
        public string LinkPara { get; set; }
        public CESEnum_linkOpenType LinkEditMode { get; set; }
        public bool LinkIgnoreFill { get; set; }

        public bool CheckAuth { get; set; }

        public string OpCond { get; set; }

        public bool CloseOriCase { get; set; } //关闭原案卷

        public bool SaveOriCase { get; set; } //保存原案卷

        /// <summary>
        /// Builds a new ESRtFldLink on each call and copies all eleven properties one-to-one with
        /// no conversion, so nulls and defaults pass straight through and later changes to this
        /// model do not reach an object already returned.
        /// </summary>
        public ESRtFldLink ToESRtFldLink()
        {
            ESRtFldLink esRtFldLink = new ESRtFldLink();
            esRtFldLink.LinkRtId = LinkRtId;
            esRtFldLink.LinkRtName = LinkRtName;
            esRtFldLink.LinkToUrl = LinkToUrl;
            esRtFldLink.LinkToUrlDesc = LinkToUrlDesc;
            esRtFldLink.LinkPara = LinkPara;
            esRtFldLink.LinkEditMode = LinkEditMode;
            esRtFldLink.LinkIgnoreFill = LinkIgnoreFill;
            esRtFldLink.CheckAuth = CheckAuth;
            esRtFldLink.OpCond = OpCond;
            esRtFldLink.CloseOriCase = CloseOriCase;
            esRtFldLink.SaveOriCase = SaveOriCase;
            return esRtFldLink;
        }
    }
}
