using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using ESBasePrint;
using Xunit;

namespace ESBasePrint.Tests
{
    public class ESCasePrintTests
    {
        // A form of one sheet: a title cell over a table repeated by rows (item, quantity).
        private const string Template =
            "<rt><ts><t i='1' n='Lines' s='2' sh='1' r1='2' c1='1' r2='3' c2='2'>" +
            "<f i='11' n='Item' hm='0' r1='2' c1='1' r2='3' c2='1' bt='2' merge='0' mergeDependFld='0'/>" +
            "<f i='12' n='Qty' hm='0' r1='2' c1='2' r2='3' c2='2' bt='1' merge='0' mergeDependFld='0'/></t></ts>" +
            "<WebContent><bk><sh i='1' r1='1' c1='1' rn='3' cn='2'>" +
            "<att><standard zero='1' fontname='DejaVu Sans' fontsize='10' height='20' width='60'/></att>" +
            "<colwidth width='120'><c c1='1' c2='2'/></colwidth></sh></bk>" +
            "<css><borders><b id='1' style='1' weight='2'/></borders>" +
            "<fonts><font id='1' name='DejaVu Sans' size='14' style='bold'/></fonts>" +
            "<xl id='xl1' fontid='1' border='1 1 1 1' flds='11,12'/></css>" +
            "<cs><sh i='1'><r r1='1' c1='1' c2='2' v='Order 42' txt='Order 42' xl='xl1'/></sh></cs></WebContent></rt>";

        private const string Values =
            "<rc><t i='1'><r n='1'><f i='11' bt='2' v='Pen' txt='Pen'/><f i='12' bt='1' v='2' txt='2'/></r>" +
            "<r n='2'><f i='11' bt='2' v='Ink' txt='Ink'/><f i='12' bt='1' v='5' txt='5'/></r></t></rc>";

        private const string Props =
            "<p><RT><Sheet sh='1'><Prop PropName='Margin' PropType='0' PropValue1='1|1|1|1' PropValue2=''/></Sheet></RT></p>";

        [Fact]
        public void PrintPageRendersTheFormOnAPage()
        {
            ESCasePrint print = new ESCasePrint();
            string key = "_ESPrintTest" + Guid.NewGuid().ToString("N");
            print.ConnectLocal(key);
            print.App = 2;
            print.TpXml = Template;
            print.RcXml = Values;
            print.PropXml = Props;
            print.ShapeXml = "<shapes/>";
            print.Options = "1,0|1";
            Assert.True(print.KickOff());
            List<Bitmap> pages = print.PrintPage();

            // One page of A4 at 96 dpi; cell edges are in points (4/3 pixel). Mono's libgdiplus
            // clips text drawn in point units away from the origin, so the rows show by their borders.
            Bitmap page = Assert.Single(pages);
            Assert.Equal(new Size(793, 1122), page.Size);
            Assert.True(Ink(page, 2, 2, 320, 26) > 20, "the title");
            Assert.True(Ink(page, 159, 35, 164, 75) > 30, "the border between the two columns");
            Assert.Equal(0, Ink(page, 0, 120, page.Width, page.Height));
            File.Delete(Path.Combine(Path.GetTempPath(), key + ".db"));
        }

        [Fact]
        public void ASheetWithAPageFooterPrints()
        {
            // The footer is the table's last row; the sheet sets no other page option.
            ESCasePrint print = new ESCasePrint();
            string key = "_ESPrintTest" + Guid.NewGuid().ToString("N");
            print.ConnectLocal(key);
            print.App = 2;
            print.TpXml = Template;
            print.RcXml = Values;
            print.PropXml = Props.Replace("</Sheet>", "<Prop PropName='PageFooter' PropType='0' PropValue1='3' PropValue2='' r1='3' r2='3'/></Sheet>");
            print.ShapeXml = "<shapes/>";
            print.Options = "1,0|1";
            Assert.True(print.KickOff());
            Assert.True(Ink(Assert.Single(print.PrintPage()), 2, 2, 320, 26) > 20, "the title");
            File.Delete(Path.Combine(Path.GetTempPath(), key + ".db"));
        }

        private static int Ink(Bitmap page, int x1, int y1, int x2, int y2)
        {
            int dark = 0;
            for (int x = x1; x < x2; x++)
                for (int y = y1; y < y2; y++)
                    if (page.GetPixel(x, y).GetBrightness() < 0.5f) dark++;
            return dark;
        }
    }
}
