namespace EsWeb.Models
{
    /// <summary>One condition on a form's field, as the page posts it (DMController.CreateDataCond makes a filter's cond of it).</summary>
    public class DataCond
    {
        public string DtName { get; set; }
        public int RttId { get; set; }
        public int rtfid { get; set; }
        public string op1 { get; set; }
        public string v1 { get; set; }
        public string v2 { get; set; }
        public CESEnum_BaseType BaseType { get; set; }
    }
}
