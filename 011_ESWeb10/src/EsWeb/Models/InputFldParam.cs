namespace EsWeb.Models
{
    /// <summary>A field a work item's task lets the user fill in the list (its standard, type and current value).</summary>
    public class InputFldParam
    {
        public int Id { get; set; }
        public string Name { get; set; }
        public bool NotNull { get; set; }
        public bool Mia { get; set; }
        public CESEnum_StdType StdType { get; set; }
        public int StdId { get; set; }
        public CESEnum_BaseType BaseType { get; set; }
        public string Val { get; set; }
    }
}
