/*
 * Pairs a wiId string with a db string.
 */
using ESWeb10;

namespace EsWeb.Models
{
    public class submitInfo
    {
        public string wiId { get; set; }
        public string db { get; set; }


    }
}
