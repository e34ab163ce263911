using System.IO;
using ESCalCln10;
using NPOI.SS.UserModel;
using NPOI.XSSF.UserModel;
using Xunit;

/// <summary>
/// Workbooks are written and read the way 011 calls this library: ESWebCln.ExcelOption fills a
/// template from the layout (tp) and data (rc) XML, SaveByXl.GetXmls reads a filled workbook back.
/// </summary>
public class ESWebClnTests
{
    private const string Layout =
        "<ts>" +
        "<t i='1' s='1' sh='1' r1='1' c1='1' r2='1' c2='2'>" +
        "<f i='11' r1='1' c1='2' r2='1' c2='2' bt='2' isUrl='0' hm='0' merge='0' mergeDependFld='0' nn='0' n='Name'/></t>" +
        "<t i='2' s='2' sh='1' r1='3' c1='1' r2='3' c2='2'>" +
        "<f i='21' r1='3' c1='1' r2='3' c2='1' bt='2' isUrl='0' hm='0' merge='0' mergeDependFld='0' nn='1' n='Item'/>" +
        "<f i='22' r1='3' c1='2' r2='3' c2='2' bt='1' isUrl='0' hm='0' merge='0' mergeDependFld='0' nn='0' n='Qty'/></t>" +
        "</ts>";

    private static string NewDir()
    {
        string dir = Path.Combine(Path.GetTempPath(), "escalcln10-" + Path.GetRandomFileName());
        Directory.CreateDirectory(dir);
        return dir;
    }

    private static string SaveBook(IWorkbook book, string file)
    {
        using (var fs = new FileStream(file, FileMode.Create)) book.Write(fs);
        return file;
    }

    private static IWorkbook Open(string file)
    {
        using (var fs = new FileStream(file, FileMode.Open, FileAccess.Read)) return new XSSFWorkbook(fs);
    }

    [Fact]
    public void ExcelOption_FillsTheTemplateAndGrowsTheRowList()
    {
        string dir = NewDir();
        var tmp = new XSSFWorkbook();
        ISheet sh = tmp.CreateSheet("s1");
        sh.CreateRow(0).CreateCell(0).SetCellValue("Name:");
        sh.CreateRow(2).CreateCell(0);
        sh.CreateRow(3).CreateCell(0).SetCellValue("Total");
        string tmpFile = SaveBook(tmp, Path.Combine(dir, "tmp.xlsx"));
        string rc = "<rc><d>" +
            "<t i='1' rn='1'><r n='1'><f i='11' v='Alice' txt='Alice'/></r></t>" +
            "<t i='2' rn='3'><r n='1'><f i='21' v='a'/><f i='22' v='1.5'/></r>" +
            "<r n='2'><f i='21' v='b'/><f i='22' v='2'/></r><r n='3'><f i='21' v='c'/><f i='22' v='3'/></r></t>" +
            "</d></rc>";

        var cln = new ESWebCln();
        cln.ExcelOption(tmpFile, dir, "out", "<tp>" + Layout + "</tp>", rc);

        Assert.Equal("", cln.ErrDesc);
        Assert.Equal(0, cln.ErrNumber);
        ISheet outSh = Open(Path.Combine(dir, "out.xlsx")).GetSheetAt(0);
        Assert.Equal("Alice", outSh.GetRow(0).GetCell(1).StringCellValue);
        Assert.Equal("c", outSh.GetRow(4).GetCell(0).StringCellValue);
        Assert.Equal(1.5, outSh.GetRow(2).GetCell(1).NumericCellValue);
        Assert.Equal("Total", outSh.GetRow(5).GetCell(0).StringCellValue);
    }

    [Fact]
    public void ExcelOption_WithoutLayoutTellsWhy()
    {
        var cln = new ESWebCln();
        cln.ExcelOption("none.xlsx", NewDir(), "out", "", "<rc><d/></rc>");
        Assert.Equal(1, cln.ErrNumber);
    }

    [Fact]
    public void GetXmls_ReadsTheWorkbookIntoRecords()
    {
        var book = new XSSFWorkbook();
        ISheet sh = book.CreateSheet("s1");
        sh.CreateRow(0).CreateCell(1).SetCellValue("Alice");
        IRow r = sh.CreateRow(2);
        r.CreateCell(0).SetCellValue("a");
        r.CreateCell(1).SetCellValue(4);
        string file = SaveBook(book, Path.Combine(NewDir(), "in.xlsx"));

        string xml = new SaveByXl().GetXmls(Layout, file);

        Assert.Equal("<rc><d><t i=\"1\" rn=\"1\"><r n=\"1\"><f i=\"11\" v=\"Alice\" bt=\"2\" s=\"0\" /></r></t>" +
            "<t i=\"2\" rn=\"1\"><r n=\"1\" nu=\"0\"><f i=\"21\" v=\"a\" bt=\"2\" s=\"0\" /><f i=\"22\" v=\"4\" bt=\"1\" s=\"0\" /></r></t></d></rc>", xml);
    }

    [Fact]
    public void GetXmls_MissingRequiredFieldNamesIt()
    {
        var book = new XSSFWorkbook();
        ISheet sh = book.CreateSheet("s1");
        sh.CreateRow(2).CreateCell(1).SetCellValue(4);
        string file = SaveBook(book, Path.Combine(NewDir(), "in.xlsx"));

        var save = new SaveByXl();
        Assert.Equal("", save.GetXmls(Layout, file));
        Assert.Equal(3, save.ErrNumber);
        Assert.Equal("字段 [Item] 必填。", save.ErrDesc);
    }

    [Fact]
    public void GetXmls_CrossTableBlankCellDoesNotFailTheNextOne()
    {
        const string cross =
            "<ts><t i='3' s='4' sh='1' r1='1' c1='2' r2='2' c2='3'>" +
            "<f i='31' r1='2' c1='2' r2='2' c2='3' bt='1' isUrl='0' hm='0' merge='0' mergeDependFld='0' nn='0' n='Qty'/>" +
            "<f i='32' r1='1' c1='2' r2='1' c2='3' bt='2' isUrl='0' hm='2' merge='0' mergeDependFld='0' nn='1' n='Month'/></t></ts>";
        var book = new XSSFWorkbook();
        ISheet sh = book.CreateSheet("s1");
        sh.CreateRow(0).CreateCell(2).SetCellValue("Feb");
        sh.CreateRow(1).CreateCell(2).SetCellValue(5);
        string file = SaveBook(book, Path.Combine(NewDir(), "in.xlsx"));

        var save = new SaveByXl();
        string xml = save.GetXmls(cross, file);

        Assert.Equal("", save.ErrDesc);
        Assert.Contains("<r n=\"2\" x=\"2\" y=\"3\" nu=\"0\"><f i=\"32\" v=\"Feb\" bt=\"2\" s=\"0\" /><f i=\"31\" v=\"5\"", xml);
    }
}
