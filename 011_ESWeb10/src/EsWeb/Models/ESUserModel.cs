namespace EsWeb.Models
{
    /// <summary>A user as the user lists show it, with the applications whose departments hold the user.</summary>
    public class ESUserModel : ESUser
    {
        public string AppNames { get; set; }
    }
}
