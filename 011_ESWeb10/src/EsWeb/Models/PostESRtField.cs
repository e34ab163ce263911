using ESCore;
using System.ComponentModel.DataAnnotations;

namespace EsWeb.Models
{
    /// <summary>
    /// Adds an Id so a posted field can carry its id with the ESRtField values.
    /// </summary>
    public class PostESRtField : ESRtField
    {
        public int Id;
        /// <summary>The data domain (ESDataDomain.Id) chosen for the field.</summary>
        public int DataDmId;
    }
}
