namespace EsWeb.Models
{
    /// <summary>Whom a right (cBOAci.AuthBy) is given to: a role (0) or a user (also named CESEnum_AuthBy.AebyUser).</summary>
    public enum ESEnumAciAuthBy
    {
        role = 0,
        user = 1,
        AebyUser = user
    }
}
