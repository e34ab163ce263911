namespace EsWeb.Models
{
    public enum ImgOpType
    {
        /// <summary>
        /// Barcode is 0, so it is what an unset value means.
        /// </summary>
        Barcode = 0,
        IdCard = 1,
        VatInvoice = 2
    }
}
