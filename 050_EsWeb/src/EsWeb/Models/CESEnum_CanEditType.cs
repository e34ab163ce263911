namespace EsWeb.Models
{
    /// <summary>How a book's field may be used (the numbers of its edit style): edited, locked, hidden, hidden and not sent.</summary>
    public enum CESEnum_CanEditType
    {
        edit = 0,
        notEdit = editStyle.cantEdit,
        hidden = editStyle.hiddenV,
        hideAndNtsend = editStyle.DisplayNone,
    }
}
