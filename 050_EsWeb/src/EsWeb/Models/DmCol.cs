namespace EsWeb.Models
{
    /// <summary>One column of the document list as the page saves it (DMController.SaveDispCols).</summary>
    public class DmCol
    {
        public string ColKey { get; set; }
        public bool ShowCol { get; set; }
        public int Sorting { get; set; }
    }
}
