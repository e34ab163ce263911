namespace EsWeb.Models
{
    /// <summary>An added property as a page shows or posts it: its shown name, its column (APF01 …) and value.</summary>
    public class AddPropModel
    {
        public string Name { get; set; }
        public string RealName { get; set; }
        public string Value { get; set; }
    }
}
