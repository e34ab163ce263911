using System.Collections;
using Xunit;

namespace EsWeb.Tests
{
    /// <summary>A cell's custom number format as the form lists show it (CellCustomStyle.TransForm).</summary>
    public class FormatTests
    {
        static string Show(string value, string format)
        {
            Hashtable style = null;
            string msg = "";
            return new CellCustomStyle().TransForm(value, format, ref style, ref msg);
        }

        [Fact]
        public void ZeroTakesThePositiveSectionAndChineseNumeralsKeepTheTenThousands()
        {
            Assert.Equal("0.00", Show("0", "0.00;-0.00"));
            Assert.Equal("一十万", Show("100000", "[DBnum1]0"));
            Assert.Equal("壹拾万", Show("100000", "[DBnum2]0"));
        }
    }
}
