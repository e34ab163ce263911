/*
 * A designer entry with design, query, rewrite and map flags, and a list keyed by designer name.
 */
using System;
using System.Xml.Serialization;

[Serializable]
public class cBODesignAci
{
    public int DesignerId;
    public string DesignerName = "";
    public bool Dgn = true;

    public bool Qry = false;
    public bool Rewrite = false;
    public bool Map = false;
    /// <summary>A designer with every right: design, query, rewrite and map.</summary>
    public bool fullAdmin { get { return Dgn && Qry && Rewrite && Map; } }
}

[Serializable]
public class cBODesignAcl: BOList<cBODesignAci>
{
    public new void Add(cBODesignAci itm)
    {
        // Keyed by name, not id, so two designers with the same name share one key.
        Add(itm.DesignerName, itm, itm.DesignerId);
    }
}
