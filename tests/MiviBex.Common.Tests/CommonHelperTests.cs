using System;
using System.IO;
using System.Linq;
using MiviBex.Common;
using Xunit;

namespace MiviBex.Common.Tests
{
    public class CommonHelperTests
    {
        /// <summary>
        /// An amount's ten-thousands group gets 万 only when one of its digits is not zero.
        /// </summary>
        [Fact]
        public void AmountInWordsPutsWanOnlyAfterANonZeroGroup()
        {
            Assert.Equal("壹亿", CommonHelper.LowercaseGetCap("100000000", true));
            Assert.Equal("壹亿贰仟叁佰肆拾万", CommonHelper.LowercaseGetCap("123400000", true));
        }

        /// <summary>
        /// Weeks run Monday to Sunday: in a year that begins on a Sunday, week one is that day alone.
        /// </summary>
        [Fact]
        public void WeeksOfAYearThatBeginsOnASundayStartOnMonday()
        {
            DateTime first, last;
            Assert.True(CommonHelper.GetDaysOfWeeks(2017, 1, out first, out last));
            Assert.Equal(new DateTime(2017, 1, 1), first);
            Assert.Equal(new DateTime(2017, 1, 1), last);
            Assert.True(CommonHelper.GetDaysOfWeeks(2017, 2, out first, out last));
            Assert.Equal(new DateTime(2017, 1, 2), first);
            Assert.Equal(new DateTime(2017, 1, 8), last);
        }

        /// <summary>
        /// A field's display name keeps its ordinary words: only whole keywords are filtered out.
        /// </summary>
        [Fact]
        public void SqlFilterKeepsWordsThatHoldAKeyword()
        {
            Assert.Equal("Order Score by Country", CommonHelper.SqlFilter("Order Score by Country"));
        }

        /// <summary>
        /// A folder zipped and unzipped again gives back every file, an empty one among them.
        /// </summary>
        [Fact]
        public void UnzipExtractsTheFilesAfterAnEmptyOne()
        {
            string root = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            string src = Path.Combine(root, "src"), dst = Path.Combine(root, "dst");
            Directory.CreateDirectory(Path.Combine(src, "a"));
            // Files of a subfolder are zipped first, so the empty file comes before the other.
            File.WriteAllBytes(Path.Combine(src, "a", "empty.txt"), new byte[0]);
            File.WriteAllText(Path.Combine(src, "data.txt"), "data");
            try
            {
                new ZipHelper().ZipFileFromDirectory(src, Path.Combine(root, "pack.zip"), 0);
                var files = new ZipHelper().UnZip(Path.Combine(root, "pack.zip"), dst);

                Assert.Equal(2, files.Count);
                Assert.Equal("data", File.ReadAllText(files.Single(f => f.EndsWith("data.txt"))));
                Assert.Equal(0, new FileInfo(files.Single(f => f.EndsWith("empty.txt"))).Length);
            }
            finally
            {
                Directory.Delete(root, true);
            }
        }
    }
}
