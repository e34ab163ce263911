// Stand-in for the HTML-preview library the web forms' export calls (outside code, not served): a workbook as an HTML
// page (NPOI's ExcelToHtmlConverter), handed back zipped as the export's htmlExport.zip.
using System.IO;
using ICSharpCode.SharpZipLib.Zip;
using NPOI.SS.Converter;
using NPOI.SS.UserModel;

public class HtmlPreview
{
    /// <summary>Writes to output a zip holding the workbook read from input as index.html.</summary>
    public void Export(Stream input, Stream output)
    {
        input.Position = 0;
        var converter = new ExcelToHtmlConverter();
        converter.ProcessWorkbook(WorkbookFactory.Create(input));
        var html = new MemoryStream();
        converter.Document.Save(html);
        using (var zip = new ZipOutputStream(output) { IsStreamOwner = false })
        {
            zip.PutNextEntry(new ZipEntry("index.html"));
            html.Position = 0;
            html.CopyTo(zip);
            zip.CloseEntry();
        }
    }
}
