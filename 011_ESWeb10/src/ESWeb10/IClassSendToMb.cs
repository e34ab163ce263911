using EsWeb.Models;
using EsWeb.Utility;

namespace ESWeb10
{
    /// <summary>
    /// Implementers expose their content as a Hashtable through ToJson.
    /// </summary>
    public interface IClassSendToMb
    {
        System.Collections.Hashtable ToJson();
    }

    
}
