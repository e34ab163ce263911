namespace EsWeb.Models
{
    public enum SameSiteMode
    {
        /// <summary>
        /// None is 0 and the default. The order is None, Lax, Strict.
        /// </summary>
        None = 0,
        Lax = 1,
        Strict = 2
    }
}
