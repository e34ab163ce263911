/*
 * Holds a union view's definition: a list of tables, each with a name, a filter and its field
 * expressions, which ESDBView turns into one query per table joined by union all.
 */
using System.Collections.Generic;
using System.Data.OleDb;


public class UnionDefine
{
    public List<UnionDefineTab> Tables = new List<UnionDefineTab>();    
    /// <summary>
    /// Table names joined with commas through Pubfunc.f_appItemToList; a null list gives an empty
    /// string.
    /// </summary>
    public string TableNames
    {
        get
        {
            if (Tables == null)
            {
                return "";
            }
            string s = "";
            for (int i = 0; i < Tables.Count; i++)
            {
                Pubfunc.f_appItemToList(Tables[i].Name, ref s, ",");
            }
            return s;
        }
    }

    /// <summary>
    /// Returns the first table whose name matches exactly, case included, or null when none matches
    /// or the list is null or empty.
    /// </summary>
    public UnionDefineTab GetTab(string name)
    {
        if (Tables == null || Tables.Count == 0)
        {
            return null;
        }
        for (int i = 0; i < Tables.Count; i++)
        {
            if (Tables[i].Name == name)
            {
                return Tables[i];
            }
        }
        return null;
    }
}

public class UnionDefineTab
{
    private string p_Name=null;
    public string Name
    {
        get
        {
            return p_Name;
        }
        set
        {
            p_Name=value;
        }
    }
    private string p_Filter = null;
    public string Filter
    {
        get
        {
            return p_Filter;
        }
        set
        {
            p_Filter=value;
        }
    }
    /// <summary>
    /// Field i supplies the expression for view field i in the union query, so order matters.
    /// </summary>
    public List<UnionDefineFld> Flds = new List<UnionDefineFld>();
}

public class UnionDefineFld
{
    private string p_Exp = null;
    public string Exp
    {
        get
        {
            return p_Exp;
        }
        set
        {
            p_Exp = value;
        }
    }
    private string p_Alias = null;
    public string Alias
    {
        get
        {
            return p_Alias;
        }
        set
        {
            p_Alias=value;
        }
    }
    private CESEnum_BaseType p_BaseType;
    public CESEnum_BaseType BaseType
    {
        get
        {
            return p_BaseType;
        }
        set
        {
            p_BaseType = value;
        }
    }
}
