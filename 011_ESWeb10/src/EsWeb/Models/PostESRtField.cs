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
    }
}
