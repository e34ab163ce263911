using System;
using System.Collections.Generic;
using System.Xml;

/// <summary>
/// The depth of a template's formulas (fs/fm/rcs/rc, their parameters' cells in rc/pc): 1 for a formula that
/// reads no other formula's cell, else one more than the deepest it reads (each circular reference adds one),
/// written as the rc's "deep" so that the client calculates them in that order. The web site's and the add-in's
/// template → web XML (ModGetWebContent) both call it.
/// </summary>
public static class modCalFormulaDeep
{
    public static void f_calculateFsDeepth(ref XmlElement fsNode, string errMsg)
    {
        var rcs = new List<XmlElement>();
        foreach (XmlElement rc in fsNode.SelectNodes("fm/rcs/rc")) rcs.Add(rc);
        var deeps = new Dictionary<XmlElement, int>();
        foreach (var rc in rcs) Deep(rc, rcs, deeps, new List<XmlElement>());
    }

    static int Deep(XmlElement rc, List<XmlElement> rcs, Dictionary<XmlElement, int> deeps, List<XmlElement> chain)
    {
        int deep;
        if (deeps.TryGetValue(rc, out deep)) return deep;
        chain.Add(rc);
        int loops = 0;
        foreach (XmlElement pc in rc.SelectNodes("pc"))
        {
            foreach (var src in rcs)
            {
                if (src == rc || !Overlap(pc, src)) continue;
                if (chain.Contains(src)) loops++;
                else deep = Math.Max(deep, Deep(src, rcs, deeps, chain));
            }
        }
        chain.Remove(rc);
        deep += loops + 1;
        deeps[rc] = deep;
        rc.SetAttribute("deep", deep.ToString());
        return deep;
    }

    static bool Overlap(XmlElement a, XmlElement b)
    {
        return Pubfunc.getNodeAttr(a, "sh", 0) == Pubfunc.getNodeAttr(b, "sh", 0)
            && Pubfunc.getNodeAttr(a, "r1", 0) <= Pubfunc.getNodeAttr(b, "r2", 0) && Pubfunc.getNodeAttr(b, "r1", 0) <= Pubfunc.getNodeAttr(a, "r2", 0)
            && Pubfunc.getNodeAttr(a, "c1", 0) <= Pubfunc.getNodeAttr(b, "c2", 0) && Pubfunc.getNodeAttr(b, "c1", 0) <= Pubfunc.getNodeAttr(a, "c2", 0);
    }
}
