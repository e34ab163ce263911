namespace EsWeb.Models
{
    /// <summary>What the user may do with one document, from its state and the folder's rights (DMController.GetDocAuth).</summary>
    public class DocAuth
    {
        public bool CanCheckOut { get; set; }
        public bool CanCheckIn { get; set; }
        public bool CanCancelCheckOut { get; set; }
        public bool CanMove { get; set; }
        public bool CanDelete { get; set; }
        public bool CanRename { get; set; }
        public bool CanSaveAs { get; set; }

        /// <summary>One letter for each allowed action: o check out, i check in, c cancel check-out, m move, d delete, r rename (as the WebForms dm page gives it).</summary>
        public string ToAuthString()
        {
            return (CanCheckOut ? "o" : "") + (CanCheckIn ? "i" : "") + (CanCancelCheckOut ? "c" : "")
                + (CanMove ? "m" : "") + (CanDelete ? "d" : "") + (CanRename ? "r" : "");
        }
    }
}
