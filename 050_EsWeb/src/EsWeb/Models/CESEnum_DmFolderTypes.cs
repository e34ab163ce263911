namespace EsWeb.Models
{
    /// <summary>Which document folders a banner lists (ESDmFolderRepo.GetAll's repository): a document query searches them all.</summary>
    public enum CESEnum_DmFolderTypes
    {
        Search = 0
    }
}
