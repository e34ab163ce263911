namespace EsWeb.Models
{
    /// <summary>A link of a query field as the query designer edits it (the fields of the core's cQryFldLink).</summary>
    public class QryFldLinkParam
    {
        public string LinkRtId { get; set; }
        public string LinkRtName { get; set; }
        public string LinkToUrl { get; set; }
        public CESEnum_linkOpenType LinkEditMode { get; set; }
        public bool LinkIgnoreFill { get; set; }
        public bool CheckAuth { get; set; }
        public string LinkPara { get; set; }
        public string OpCond { get; set; }

        public static QryFldLinkParam FromQryFldLink(cQryFldLink x)
        {
            return new QryFldLinkParam
            {
                LinkRtId = x.LinkRtId,
                LinkRtName = x.LinkRtName,
                LinkToUrl = x.LinkToUrl,
                LinkEditMode = x.LinkEditMode,
                LinkIgnoreFill = x.LinkIgnoreFill,
                CheckAuth = x.CheckAuth,
                LinkPara = x.LinkPara,
                OpCond = x.OpCond
            };
        }

        public cQryFldLink ToQryFldLink()
        {
            return new cQryFldLink
            {
                LinkRtId = LinkRtId ?? "",
                LinkRtName = LinkRtName ?? "",
                LinkToUrl = LinkToUrl ?? "",
                LinkEditMode = LinkEditMode,
                LinkIgnoreFill = LinkIgnoreFill,
                CheckAuth = CheckAuth,
                LinkPara = LinkPara ?? "",
                OpCond = OpCond ?? ""
            };
        }
    }
}
