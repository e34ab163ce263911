/// <summary>
/// One item line of a VAT invoice as the OCR service returns it; the OCR parts of a standard
/// name these properties (VatInvoiceOCRHelper.VatDetialTrans).
/// </summary>
public class VatInvoiceItem
{
    public string LineNo { get; set; }

    public string Name { get; set; }

    public string Spec { get; set; }

    public string Unit { get; set; }

    public string Quantity { get; set; }

    public string UnitPrice { get; set; }

    public string AmountWithoutTax { get; set; }

    public string TaxRate { get; set; }

    public string TaxAmount { get; set; }
}
