namespace EsWeb.Models
{
    /// <summary>How the mobile site opens a function's form: filled at once (Designer) or as a record list first.</summary>
    public enum FormMode
    {
        Runtime,
        Designer,
    }
}
