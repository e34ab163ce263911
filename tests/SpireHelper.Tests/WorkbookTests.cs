using System.Drawing;
using System.IO;
using NPOI.SS.UserModel;
using NPOI.XSSF.UserModel;
using Xunit;

namespace SpireHelper.Tests
{
    public class WorkbookTests
    {
        static string NewBook(string dir, int sheets, int active)
        {
            var wb = new XSSFWorkbook();
            for (int i = 0; i < sheets; i++)
            {
                var sh = wb.CreateSheet("S" + i);
                sh.SetColumnWidth(0, (i + 1) * 10 * 256);
                sh.CreateRow(0).CreateCell(0).SetCellValue("sheet " + i);
            }
            wb.SetActiveSheet(active);
            string path = Path.Combine(dir, "book.xlsx");
            using (var fs = File.Create(path)) wb.Write(fs, false);
            return path;
        }

        static string NewDir()
        {
            string dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            Directory.CreateDirectory(dir);
            return dir;
        }

        [Fact]
        public void WorkbookConvertsToPdfAndLeavesSourceFree()
        {
            string dir = NewDir();
            string source = NewBook(dir, 2, 0), target = Path.Combine(dir, "book.pdf");

            Assert.True(SpireHelper.Excel2PDF(source, target));
            Assert.StartsWith("%PDF", File.ReadAllText(target).Substring(0, 4));
            File.Delete(source);
            Assert.False(File.Exists(source));
        }

        [Fact]
        public void UnreadableWorkbookGivesFalseAndNoPdf()
        {
            string dir = NewDir();
            string source = Path.Combine(dir, "bad.xlsx"), target = Path.Combine(dir, "bad.pdf");
            File.WriteAllText(source, "not a workbook");

            Assert.False(SpireHelper.Excel2PDF(source, target));
            Assert.False(File.Exists(target));
        }

        [Fact]
        public void WorkbookImageIsTheActiveSheet()
        {
            string dir = NewDir();
            string source = NewBook(dir, 6, 2);
            MemoryStream ms = null;

            Assert.True(SpireHelper.ExcelToImage(source, ref ms));
            ms.Position = 0;
            using (var img = Image.FromStream(ms))
            {
                var book = new XSSFWorkbook(source);
                int expected = (int)book.GetSheetAt(2).GetColumnWidthInPixels(0) + 1;
                Assert.Equal(expected, img.Width);
            }
        }
    }
}
