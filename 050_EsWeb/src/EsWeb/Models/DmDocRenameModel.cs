namespace EsWeb.Models
{
    /// <summary>A document's new name and file name (DMController.RenameDoc).</summary>
    public class DmDocRenameModel
    {
        public int DocId { get; set; }
        public string DocName { get; set; }
        public string FilenameUser { get; set; }
    }
}
