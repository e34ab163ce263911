using System.Collections.Generic;

/// <summary>
/// Result of one OCR read (VatInvoiceOCRHelper.ReadVatInvoiceOCR): the named values of the
/// document in Infos, its item lines in Items, and Error when the read failed.
/// </summary>
public class OCRInfo
{
    public string Error { get; set; }

    public string RequestId { get; set; }

    public Dictionary<string, string> Infos { get; } = new Dictionary<string, string>();

    public List<VatInvoiceItem> Items { get; } = new List<VatInvoiceItem>();
}
