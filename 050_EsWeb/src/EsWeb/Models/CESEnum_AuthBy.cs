namespace EsWeb.Models
{
    /// <summary>Whom a right is granted to (cBOAci.AuthBy): a nonzero value is a user, zero a role.</summary>
    public enum CESEnum_AuthBy
    {
        AebyUser = 1
    }
}
