using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace EsWeb.Models
{
    /// <summary>A department row of an import sheet as the page posts it; the added properties' columns (APF01 …) in Props.</summary>
    public class ImportDept
    {
        public int Id { get; set; }
        public string No { get; set; }
        public string Name { get; set; }
        public string SuperNo { get; set; }

        [JsonExtensionData]
        public IDictionary<string, JToken> Props { get; set; } = new Dictionary<string, JToken>(System.StringComparer.OrdinalIgnoreCase);
    }
}
