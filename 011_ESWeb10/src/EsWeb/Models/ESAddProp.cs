namespace EsWeb.Models
{
    /// <summary>An added user property as the property editor posts it (Id 0 for a new one).</summary>
    public class ESAddProp
    {
        public int Id { get; set; }
        public string Name { get; set; }
        public string DataType { get; set; }
        public string RealName { get; set; }
        public string DefaultVal { get; set; }
        public int StdId { get; set; }
        public bool PersonalCanUpd { get; set; }
        public bool ShowInList { get; set; }
    }
}
