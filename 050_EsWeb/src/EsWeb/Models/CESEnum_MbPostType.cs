namespace EsWeb.Models
{
    /// <summary>How a mobile form is posted: saved by the user, or posted at once (direct fill).</summary>
    public enum CESEnum_MbPostType
    {
        Manual = 0,
        DirectPost = 1
    }
}
