/*
 * Plain data holder for a field link's settings: target form, URL, parameters, open mode, flags
 * and condition, with no behavior.
 */
using CLDBCommon;

public class ESRtFldLink
{
    public CESEnum_linkOpenType LinkEditMode;
    public bool LinkIgnoreFill;
    public bool CheckAuth;
    public bool CloseOriCase;
    public bool SaveOriCase;
    public string LinkRtId = "";
    public string LinkRtName = "";
    public string LinkToUrl = "";
    public string LinkToUrlDesc = "";
    public string LinkPara = "";
    internal string LinkParaRaw = "";
    public string OpCond = "";
}
