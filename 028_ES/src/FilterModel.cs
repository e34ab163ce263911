/*
 * Holds filter conditions as plain string fields, each empty by default, grouped by FiltersModel.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

public class FilterModel
{
    public FilterModel()
    {
    }

    public string fid = "";
    public string fname = "";
    public string op = "";
    public string v = "";
    public string leftBracket = "";
    public string rightBracket = "";
    public string logic = "";
}

public class FiltersModel
{
    public FiltersModel()
    {
    }

    /// <summary>
    /// Not initialized here, so it is null until assigned.
    /// </summary>
    public System.Collections.Generic.List<FilterModel> list;
}
