// Stand-in for ChineseChar of the ChnCharInfo pinyin library, which is not served: only the members that
// ESCal3 (FSet.ESF_pinyin) calls. Pinyins holds one reading, given as its initial letter, which is all that
// the caller keeps; it is worked out from the character's GB2312 code, since GB2312 orders its first-level
// characters by reading. Other characters are not supported, as with the library.
using System;
using System.Collections.ObjectModel;
using System.Text;

namespace Microsoft.International.Converters.PinYinConverter
{
    public class ChineseChar
    {
        // First GB2312 code (row * 256 + cell) of each initial letter, in reading order; the first level ends at 0xD7F9.
        private static readonly int[] Starts = { 0xB0A1, 0xB0C5, 0xB2C1, 0xB4EE, 0xB6EA, 0xB7A2, 0xB8C1, 0xB9FE, 0xBBF7, 0xBFA6, 0xC0AC, 0xC2E8, 0xC4C3, 0xC5B6, 0xC5BE, 0xC6DA, 0xC8BB, 0xC8F6, 0xCBFA, 0xCDDA, 0xCEF4, 0xD1B9, 0xD4D1, 0xD7FA };
        private const string Letters = "ABCDEFGHJKLMNOPQRSTWXYZ";

        public ChineseChar(char ch)
        {
            byte[] b = Encoding.GetEncoding(936).GetBytes(new[] { ch });
            int code = b.Length == 2 ? b[0] * 256 + b[1] : 0;
            for (int i = 0; i < Letters.Length; i++)
                if (code >= Starts[i] && code < Starts[i + 1])
                {
                    Pinyins = new ReadOnlyCollection<string>(new[] { Letters[i].ToString() });
                    return;
                }
            throw new NotSupportedException("No reading for '" + ch + "'.");
        }

        public ReadOnlyCollection<string> Pinyins { get; }
    }
}
