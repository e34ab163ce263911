namespace EsWeb.Models
{
    /// <summary>A right in a form's ACL (TmpWriteReadAcl's W, R, C): 1 when granted.</summary>
    public enum CESEnum_QivPermission
    {
        NO = 0,
        YES = 1
    }
}
