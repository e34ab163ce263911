using EsWeb.Models;
using EsWeb.Utility;

namespace EsWeb.Models
{
    /// <summary>
    /// Members are 0, 1 and 2 in the declared order.
    /// </summary>
    public enum esPrintProp { eCopies, eRange, eTarget}
}
