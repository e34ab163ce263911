namespace EsWeb.Models
{
    /// <summary>Error numbers the site reports beside the core's: a general error of the core (a user's input).</summary>
    public enum ESEnumOtherVal
    {
        EM_ESCORE_GENERAL = CESEnum_ErrType.UserError
    }
}
