/*
 * Collects static helpers for strings, files, XML, hashing, timestamps and child processes, plus
 * extension methods on Dictionary and XmlElement. The list helpers share one convention: a set is
 * a single string of items joined by a separator, and membership is tested by wrapping both the
 * list and the item in that separator, so only whole items match, without regard to case.
 * f_mergeSet, f_setMixed and f_setMinus are built on f_appItemToList and f_removeItemFromList. The
 * static constructor fills randomChars and builds oReg before any member runs, and GetHint keeps
 * the last timestamp it handed out under a lock. The four version comparisons all route through
 * checkVersion.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.IO;
using System.Collections;
using System.Diagnostics;
using System.Reflection;
using System.Security.Cryptography;
using System.Threading;
using System.Xml;

public static partial class Pubfunc
{
    //----------------------------------------
    // 产品文件类型后缀
    public const string cstProFileTypeExts = ".prt|.asm|.drw|.frm|.lay|.sec|.dgm|.rep|.mrk|.igs|.des|.stl|.wrl|.set|.vda|.stp|.stl|.obj|.PRT|.ASM|.DRW|.FRM|.LAY|.SEC|.DGM|.REP|.MRK|.IGS|.DES|.STL|.WRL|.SET|.VDA|.STP|.STL|.OBJ";
    // 图片文件后缀
    private const string cstImageFileTypeExts = ".png|.jpg|.jpeg|.bmp|.gif|.tiff|.tga|.exif|.fpx|.ico";
    /// <summary>
    /// Alphabet for RandomString. The static constructor fills it with 26 lowercase letters, then
    /// 26 uppercase letters, then 10 digits, writing each of the 62 slots exactly once.
    /// </summary>
    private static char[] randomChars;
    /// <summary>
    /// Pattern used by IsValidName. It is built once in the static constructor and reused on every
    /// call.
    /// </summary>
    private static Regex oReg;
    
    //----------------------------------------
    // 以 0-9, A-Z, a-z 产生 n 个随机字符串
    static Pubfunc() {
        // num1 is the write position shared by the three loops, so the uppercase run starts at
        // index 26 and the digits at 52. The source strings must total no more than 62 characters
        // or the write goes out of range; fewer would leave '\0' slots that RandomString could
        // pick.
        randomChars = new char[62];
        int num1 = 0;
        string text1 = "abcdefghijklmnopqrstuvwxyz";
        string text2 = text1;
        int num2 = 0;
        while (num2 < text2.Length) {
            randomChars[num1] = text2[num2];
            num1++;
            num2++;
        }
        // Uppercasing the same lowercase source gives the second run of 26 letters in the same
        // order as the first.
        text1 = text1.ToUpper();
        string text3 = text1;
        int num3 = 0;
        while (num3 < text3.Length) {
            randomChars[num1] = text3[num3];
            num1++;
            num3++;
        }
        string text4 = "0123456789";
        int num4 = 0;
        while (num4 < text4.Length) {
            randomChars[num1] = text4[num4];
            num1++;
            num4++;
        }
        // The character class matches one backslash, pipe, caret, asterisk, question mark, plus
        // sign, parenthesis, square bracket, brace or forward slash.
        oReg = new Regex(@"[\\|\^\*\?\+\(\)\[\]\{\}\/]");
    }
    public static string RandomString(int len = 10) {
        int num1;
        Random random1 = new Random();
        string text1 = "";
        // Each position draws an index in 0..61 from randomChars; a len of zero or less returns
        // "".
        for (num1 = 0; num1 < len; num1++) {
                int num2 = random1.Next(randomChars.Length);
                text1 = text1 + randomChars[num2];
        }
        return text1;
    }

    //----------------------------------------
    // 以日期算起的秒数加4位随机数
    public static string RandomNo() {
        int num1;
        // The result is the whole-second count from _GetTimestamp followed by the first four
        // characters of a non-negative random integer. For example, seconds "700000000" and a
        // random value of 1834567 give "7000000001834".
        string text1 = Pubfunc._GetTimestamp();
        Random random1 = new Random();
        num1 = random1.Next();
        text1 = text1 + num1.ToString().Substring(0, 4);
        return text1;
    }

    //----------------------------------------
    // 获取时间戳
    private static string _GetTimestamp() {
        DateTime time1 = new System.DateTime(2001, 0x3, 0x1b);
        // The int cast drops the fractional seconds, so the text is the whole-second count since a
        // fixed local reference moment.
        return ((int)(DateTime.Now - time1).TotalSeconds).ToString();
    }
    
    // 获取格式化的时间戳
    public static string GetTimestamp(int flag = 0) {
        // The seconds count is only returned when flag is non-zero. For flag 0, the default, it is
        // replaced by the local time as "yyyyMMdd-HHmmss", which contains no colons and can serve
        // as a file name.
        string text1 = Pubfunc._GetTimestamp();
        // 取得以时间为名的文件名
        if (flag == 0) {
            DateTime time1 = DateTime.Now;
            text1 = time1.ToString("yyyyMMdd-HHmmss");
        }
        return text1;
    }

    //----------------------------------------
    // oldPath 已存在时，在文件名后加后缀，若 oldPath
    // 不存在，直接返回
    public static string GetPathNotRepeat(string oldPath, ref string fileName) {
        int iNum = 0;
        string ext = "";
        string newPath = "";
        
        // A path that does not exist yet is returned unchanged, and fileName is left as the caller
        // passed it.
        if (!File.Exists(oldPath)) {
            return oldPath;
        }
        // Without an extension, the counter goes straight onto the end. For an existing "out/data"
        // with "out/data0" also taken, the result is "out/data1", and "1" is appended to fileName
        // rather than replacing it.
        if (!Path.HasExtension(oldPath)) {
            iNum = 0;
            while (File.Exists(oldPath + iNum.ToString())) {
                iNum++;
            }
            newPath = oldPath + iNum.ToString();
            fileName += iNum.ToString();
            return newPath;
        }
        // With an extension, the counter starts at 0 and goes after an underscore before the
        // extension. An existing "out/b.txt" gives "out/b_0.txt", or "out/b_1.txt" if that is
        // taken too. Because HasExtension was true, LastIndexOf(".") finds the extension dot.
        ext = Path.GetExtension(oldPath);
        iNum = 0;
        newPath = oldPath.Substring(0, oldPath.LastIndexOf(".")) + "_" + iNum.ToString() + ext;
        while (File.Exists(newPath)) {
            iNum++;
            newPath = oldPath.Substring(0, oldPath.LastIndexOf(".")) + "_" + iNum.ToString() + ext;
        }
        // In this branch fileName is overwritten with the whole new file name, unlike the branch
        // above.
        fileName = Path.GetFileName(newPath);
        return newPath;
    }

    //----------------------------------------
    // 获取唯一的名称字符串
    public static string GetRndName() {
        DateTime time1 = DateTime.Now;
        // The OLE Automation date is a day count with a fractional day. Dropping the dot and
        // fixing the length at 11 digits makes a time-based number: "45000.5" becomes "450005",
        // which is right-padded to "45000500000".
        double num1 = time1.ToOADate();
        string text1 = num1.ToString();
        text1 = text1.Replace(".", "");
        if (text1.Length > 11) { // 以时间编号：长度 11 位
            text1 = text1.Substring(0, 11);
        }
        else {
            text1 = text1.PadRight(11, '0');
        }
        // Seeding Random from a new Guid's hash gives each call its own seed. The 0..9998 draw is
        // left-padded to four digits, so the result is always 15 characters.
        text1 = text1 + new Random(Guid.NewGuid().GetHashCode()).Next(0, 9999).ToString().PadLeft(4, '0');
        return text1;
    }
    
    //----------------------------------------
    // 32位MD5加密
    public static string MD5_Str(string s) {
        int num1;
        string text1 = "";
        // The UTF-8 bytes of s are hashed, each byte is formatted with the "x" hex format, and the
        // joined text is upper-cased.
        MD5 md1 = new MD5CryptoServiceProvider();
        byte[] buffer1 = Encoding.GetEncoding("UTF-8").GetBytes(s);
        byte[] buffer2 = md1.ComputeHash(buffer1);
        for (num1 = 0; num1 < buffer2.Length; num1++) {
            text1 = text1 + buffer2[num1].ToString("x");
        }
        return text1.ToUpper();
    }

    //----------------------------------------
    // 获取文件的MD5，不加密！
    public static string MD5_File(string path, bool toUpper = true) {
        int num1;
        string text1 = "";
        MD5 md1 = new MD5CryptoServiceProvider();
        // FileShare.ReadWrite lets the hash be taken while another process holds the file open for
        // writing. ComputeHash reads the stream to its end.
        FileStream stream1 = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
        try {
            byte[] buffer1 = md1.ComputeHash(stream1);
            num1 = 0;
            while (num1 < buffer1.Length) {
                int num2 = num1;
                // "x2" pads each of the 16 hash bytes to two hex digits, giving 32 characters.
                // These are upper-cased unless toUpper is false.
                text1 = text1 + buffer1[num2].ToString("x2");
                num1++;
            }
            stream1.Close();
            // Nulling the variable after Close stops the finally block from disposing the stream
            // again. The finally still disposes it if ComputeHash throws.
            stream1 = null;
        }
        finally {
            if (stream1 != null)
                stream1.Dispose();
        }
        return toUpper ? text1.ToUpper() : text1;
        
    }
    
    //----------------------------------------
    // 32位MD5加密
    public static string MD5_Str1(string s) {
        int num1;
        string text1 = "";
        Encoding encoding1 = Encoding.GetEncoding("UTF-8");
        byte[] buffer1 = encoding1.GetBytes(s);
        MD5 md1 = new MD5CryptoServiceProvider();
        byte[] buffer2 = md1.ComputeHash(buffer1);
        for (num1 = 0; num1 < buffer2.Length; num1++) {
            int num2 = num1;
            // Hashes the same input as MD5_Str, but pads each byte to two lowercase digits and
            // changes no case. The result is always 32 lowercase hex characters.
            text1 = text1 + buffer2[num2].ToString("x2");
        }
        return text1;
    }
    
    //========================================
    
    private static long m_lLastTimestamp = 0L;
    /// <summary>
    /// Lock that guards m_lLastTimestamp, so concurrent GetHint calls cannot hand out the same
    /// millisecond.
    /// </summary>
    private static readonly object m_oLockObj = new object();
    /// <summary>
    /// Returns UTC milliseconds since the Unix epoch, strictly increasing across calls within this
    /// process, followed by the text that RandomNumber(3) returns.
    /// </summary>
    public static string GetHint() {
        // 获取时间戳
        DateTime now = DateTime.UtcNow;
        DateTime epocStart = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);
        TimeSpan nowTime = now - epocStart;
        object oLockObj1 = m_oLockObj;
        bool flag1 = false;
        string hint;
        try {
            // Monitor.Enter with the ref flag is the expanded form of a lock statement. flag1
            // becomes true only once the lock is held, so the finally block releases only a lock
            // that was actually taken.
            Monitor.Enter(oLockObj1, ref flag1);
            
            long timestamp = (long)nowTime.TotalMilliseconds;
            // Spins until the clock passes the last value handed out. Two calls in the same
            // millisecond get, for example, 1000 and then at least 1001, so the prefix never
            // repeats or goes backwards in this process. If the clock is set back, the loop waits
            // for it to catch up.
            while (timestamp <= m_lLastTimestamp) {
                nowTime = DateTime.UtcNow - epocStart;
                timestamp = (long)nowTime.TotalMilliseconds;
            }
            m_lLastTimestamp = timestamp;

            // The field is updated before the suffix is appended, while still inside the lock.
            hint = m_lLastTimestamp.ToString() + RandomNumber(3);
        }
        finally {
            if (flag1)
                Monitor.Exit(oLockObj1);
        }
        return hint;
    }
    
    //-------------------------------
    // SHA256加密 key HmacSHA256
    public static string Hmac256(string key, string s) {
        byte[] buffer1;
        // Key and message are both UTF-8 encoded. The HMAC object is disposed in the finally block
        // whether or not hashing succeeds.
        HMACSHA256 hs1 = new HMACSHA256(new UTF8Encoding().GetBytes(key));
        try {
            buffer1 = hs1.ComputeHash(new UTF8Encoding().GetBytes(s));
        }
        finally {
            if (hs1 != null)
                hs1.Dispose();
        }
        // BitConverter produces "AB-CD-…", so the dashes are removed and the text lowered. This
        // gives 64 lowercase hex characters for the 32-byte HMAC-SHA256.
        return BitConverter.ToString(buffer1).Replace("-", "").ToLower();
    }
    
    // 获取时间戳
    public static string GetTimeStamp() {
        // The epoch is converted to local time, so subtracting it from local DateTime.Now gives
        // the seconds since the Unix epoch, truncated by the long cast.
        DateTime time1 = TimeZone.CurrentTimeZone.ToLocalTime(new DateTime(1970, 0x1, 0x1));
        TimeSpan span1 = DateTime.Now - time1;
        long num1 = (long)span1.TotalSeconds;
        return Convert.ToInt64(num1).ToString();
    }

    //==========================================
    // 将item添加到数组中
    // [in]item 用于添加的项
    // [in,out]itemList 添加到的数组
    // [in]splitChar 用于分割字符的分割符
    // [in]ignoreCheckRepeat 用于表示判断重复的方式
    public static void f_appItemToList(string item, ref string itemList, string splitChar = ",", bool ignoreCheckRepeat = false) {
        int index = -1;
        // A null or empty item is ignored, and an empty list simply becomes the item.
        if (!string.IsNullOrEmpty(item)) {
            if (string.IsNullOrEmpty(itemList)) {
                itemList = item;
                return;
            }
            if (!ignoreCheckRepeat) {
                // Wrapping the list and the item in the separator makes only whole items match.
                // For itemList "a,bc" and item "b", ",a,bc," does not contain ",b,", so the list
                // becomes "a,bc,b". An item differing only in case, such as "A" against "a",
                // counts as present and nothing is appended.
                index = (splitChar + itemList + splitChar).IndexOf(splitChar + item + splitChar, StringComparison.OrdinalIgnoreCase);
                if (index >= 0) {
                    return;
                }
            }
            // When ignoreCheckRepeat is true, the item is appended even if it is already present.
            itemList = itemList + splitChar + item;
        }
    }
    
    //==========================================
    // 从某个项目中移除
    // [in]item 用于移除的项
    // [in,out]itemList 被移除的数组
    // [in]splitChar 用于分割字符的分割符
    public static void f_removeItemFromList(string item, ref string itemList, string splitChar = ",") {
        if (!string.IsNullOrEmpty(item)) {
            if (string.IsNullOrEmpty(itemList)) {
                return;
            }
            // pattern holds the separator-wrapped list being edited, and input holds the
            // separator-wrapped item to remove.
            string pattern = splitChar + itemList + splitChar;
            string input = splitChar + item + splitChar;
            if (pattern.IndexOf(input, StringComparison.OrdinalIgnoreCase) < 0) {
                return;
            }
            // Each non-overlapping case-insensitive occurrence of the wrapped item collapses to
            // one separator, so removing "a" turns ",a,b,a," into ",b,". Regex.Escape lets items
            // contain regex metacharacters.
            pattern = new Regex(Regex.Escape(input), RegexOptions.IgnoreCase).Replace(pattern, splitChar);
            // Removing the only item leaves a lone separator, which maps to an empty list.
            if (pattern == splitChar) {
                itemList = "";
                return;
            }
            // Otherwise the added outer separators are stripped, so the example above yields "b".
            itemList = pattern.Substring(splitChar.Length, pattern.Length - splitChar.Length * 2);
        }
    }

    //==========================================
    // 替换集合中的项目
    // [in]item 用于更换的项
    // [in]newItem 待更换为的项
    // [in,out]itemList 被替换的项
    // [in]splitChar 用于分割字符的分割符
    public static void f_replaceItemInList(string item, string newItem, ref string itemList, string splitChar = ",") {
        if (!string.IsNullOrEmpty(item)) {
            if (string.IsNullOrEmpty(itemList)) {
                return;
            }
            string searchString = splitChar + itemList + splitChar;
            string strOld = splitChar + item + splitChar;
            // An empty newItem maps to a single separator, which turns the replacement into a
            // removal.
            string strNew = string.IsNullOrEmpty(newItem) ? splitChar : splitChar + newItem + splitChar;
            if (searchString.IndexOf(strOld, StringComparison.OrdinalIgnoreCase) < 0) {
                return;
            }
            // Every case-insensitive whole-item match is replaced. For example, "a,b,c" with item
            // "B" and newItem "x" becomes ",a,x,c," before trimming.
            searchString = new Regex(Regex.Escape(strOld), RegexOptions.IgnoreCase).Replace(searchString, strNew);
            if (searchString == splitChar) {
                itemList = "";
                return;
            }
            // The trim removes one character from each end, giving "a,x,c" in the example.
            itemList = searchString.Substring(1, searchString.Length - 2);
        }
    }

    //==========================================
    // item在itemList是否存在
    // [in]item 用于判断的项
    // [in]itemList 保存项的集合
    // [in]splitChar 用于分割字符的分割符
    public static bool f_itemExists(string item, string itemList, string splitChar = ",") {
        string pattern;
        if (string.IsNullOrEmpty(itemList)) {
            return false;
        }
        // Uses the same whole-item, case-insensitive test as f_appItemToList. An empty list never
        // matches, and an empty item matches only an empty slot such as the gap in "a,,b".
        pattern = splitChar + itemList + splitChar;
        return pattern.IndexOf(splitChar + item + splitChar, StringComparison.OrdinalIgnoreCase) >= 0;
    }
    
    //--------------------------------
    // 获取 xml 文件中结点属性
    public static string getNodeAttr(XmlElement node, string attrName, string dftValue) {
        string value = dftValue;
        // An attribute that is present but empty yields "" rather than dftValue; only an absent
        // attribute falls back to the default.
        if (node.Attributes.GetNamedItem(attrName) != null)
            value = node.GetAttribute(attrName);
        return value;
    }

    //==========================================
    // 将 addSet 中的项合并到 resultSet 中
    // [in]addSet 用于合并的集合
    // [in,out]resultSet 合并到的集合
    // [in]splitChar 用于分割字符的分割符
    public static void f_mergeSet(string addSet, ref string resultSet, char splitChar = ',') {
        // An empty addSet leaves resultSet untouched. An empty resultSet takes addSet verbatim,
        // including any duplicates inside it.
        if (string.IsNullOrEmpty(addSet)) {
            return;
        }
        if (string.IsNullOrEmpty(resultSet)) {
            resultSet = addSet;
            return;
        }
        string[] items = addSet.Split(new char[] { splitChar });
        for (int i = 0; i < items.Length; i++) {
            // Each piece goes through the duplicate check, so merging "a,b" into "B,c" gives
            // "B,c,a".
            f_appItemToList(items[i], ref resultSet, splitChar.ToString(), false);
        }
    }

    //==========================================
    // 取两个集合的交集
    // [in]set1 集合1
    // [in]set2 集合2
    // [in]spliChar 用于分割字符的分割符
    public static string f_setMixed(string set1, string set2, char spliChar = ',') {
        if (string.IsNullOrEmpty(set1) || string.IsNullOrEmpty(set2)) {
            return "";
        }
        string[] items = set1.Split(new char[] { spliChar });
        string list2 = spliChar + set2 + spliChar;
        string result = "";
        for (int i = 0; i < items.Length; i++) {
            // The intersection keeps set1's order and spelling, so "a,b,c" with "C,d" gives "c".
            // Duplicates in set1 appear once, and the result is joined with "," whatever spliChar
            // is.
            if (list2.IndexOf(spliChar + items[i] + spliChar, StringComparison.OrdinalIgnoreCase) != -1) {
                f_appItemToList(items[i], ref result, ",", false);
            }
        }
        return result;
    }

    //==========================================
    // 从 fromSet 中移除 minusSet 中的项
    // [in,out]fromSet 被移除的集合
    // [in]minusSet 用于移除的集合
    // [in]splitChar 用于分割字符的分割符
    public static void f_setMinus(ref string fromSet, string minusSet, char splitChar = ',') {
        if (string.IsNullOrEmpty(minusSet)) {
            return;
        }
        // minusSet is split on splitChar, but each piece is removed from fromSet with "," as the
        // separator, so fromSet is treated as comma-separated here.
        string[] items = minusSet.Split(new char[] { splitChar });
        for (int i = 0; i < items.Length; i++) {
            f_removeItemFromList(items[i], ref fromSet, ",");
        }
    }

    //--------------------------------
    // 获取 xml 字符串根结点属性
    public static string getNodeAttr(string xml, string attrName, string dftValue) {
        // Empty xml returns "" rather than dftValue.
        if (string.IsNullOrEmpty(xml)) {
            return "";
        }
        XmlDocument doc = new XmlDocument();
        // With no resolver, the parser does not fetch external DTDs or entities. Malformed xml
        // makes LoadXml throw.
        doc.XmlResolver = null;
        doc.LoadXml(xml);
        // Only the document's root element is examined.
        return Pubfunc.getNodeAttr(doc.DocumentElement, attrName, dftValue);
    }
    
    // Xml 节点获取属性值 ========================================================
    public static string getNodeAttr(System.Xml.XmlNode node, string attrName, string dftValue) {
        // The cast throws InvalidCastException for a node that is not an element, such as a text
        // node.
        return Pubfunc.getNodeAttr((XmlElement)node, attrName, dftValue);
    }
    
    //--------------------------------
    // 获取 xml 文件中结点属性
    public static int getNodeAttr(XmlElement node, string attrName, int dftValue) {
        // The default is passed down as text, so a missing attribute returns it unchanged, and an
        // attribute that is present but empty also yields dftValue. Non-integer text makes
        // int.Parse throw FormatException.
        string value = getNodeAttr(node, attrName, dftValue.ToString());
        if (!string.IsNullOrEmpty(value)) {
            return int.Parse(value);
        }
        return dftValue;
    }

    // Xml 节点获取属性值 ========================================================
    public static int getNodeAttr(System.Xml.XmlNode node, string attrName, int dftValue) {
        // Same cast as the string overload; non-element nodes throw before any lookup.
        return Pubfunc.getNodeAttr((XmlElement)node, attrName, dftValue);
    }
    
    //----------------------------------------
    // 指定条件 cond 获取 root 子结点
    public static XmlElement getNode(XmlElement root, string cond) {
        // cond is an XPath expression evaluated relative to root. The first match is returned as
        // an XmlElement, or null when nothing matches.
        XmlElement node = null;
        if (root.SelectSingleNode(cond) != null)
            node = (XmlElement)root.SelectSingleNode(cond);
        return node;
    }
    

    //==========================================
    // Desc: 调试打印
    public static void debug_log(string msg, string logfile="") {
    }
    
    // 检查名称的有效性
    public static bool IsValidName(string name) {
        // A name is valid when it contains none of the characters in oReg's class, so "part_01"
        // passes and "a/b" fails.
        return !oReg.IsMatch(name);
    }

    /**************************
     * 和VB一样的取Int的方法 *
     **************************/
    public static int ToInt(string v)
    {
        // Null or empty input gives 0. So does any text TryParse rejects, since it sets r to 0 on
        // failure: "12" gives 12, while "3.5" and "abc" give 0.
        if (string.IsNullOrEmpty(v))
        {
            return 0;
        }
        int r;
        int.TryParse(v, out r);
        return r;
    }

    /// <summary>
    /// 整数
    /// </summary>
    public static bool IsInt(string val)
    {
        if (string.IsNullOrEmpty(val))
        {
            return false;
        }
        int r;
        // The parse uses the current culture and the default integer style, which accepts a
        // leading sign and surrounding whitespace.
        return int.TryParse(val, out r);
    }

    /// <summary>
    /// 数字
    /// </summary>
    public static bool IsNumeric(string val)
    {
        if (string.IsNullOrEmpty(val))
        {
            return false;
        }
        double r;
        // Decimal and group separators are read with the current culture, so which spellings pass
        // depends on it.
        return double.TryParse(val, out r);
    }

    /// <summary>
    /// 日期
    /// </summary>
    public static bool IsDate(string val)
    {
        if (string.IsNullOrEmpty(val))
        {
            return false;
        }
        // d2 is DateTime.MinValue, so a parse that lands on that date is rejected.
        DateTime d1, d2 = DateTime.MinValue;
        bool flag;
        flag = DateTime.TryParse(val,out d1);
        if (!flag)
        {
            return flag;
        }
        if (d2.Date == d1.Date)
        {
            return false;
        }
        // Parsed values must also fall strictly after a fixed early cutoff; anything on or before
        // it counts as not a date.
        flag = d1.CompareTo(new DateTime(1753, 1, 1)) > 0;
        return flag;
    }

    /// <summary>
    /// 百分数转数字，如35%变为0.35
    /// </summary>
    /// <param name="perc"></param>
    /// <returns></returns>
    public static decimal PercentageToDecimal(string perc)
    {
        decimal d = 0, val = 0;
        try
        {
            // The pattern takes the first run of digits, dots and apostrophes. "35%" yields 35 and
            // returns 0.35, and "-20%" yields 0.2 because the sign is not captured.
            val = decimal.Parse(Regex.Match(perc, "[0-9\'\\.']+").Groups["0"].Value);
            d = val / 100;
        }
        catch
        {
            // Any failure, including input with no digits at all, returns 1 rather than 0.
            d = 1;
        }
        return d;
    }

    // 再看没有路径的
    public static string GetPureFileName(string fileSpec, ref string path) {
        string text1;
        
        text1 = "";
        // The split uses the running platform's separator. On Unix, "a/b/c.prt" gives path "a/b"
        // and returns "c.prt". With no separator, path becomes "" and the whole input is the name.
        int num1 = fileSpec.LastIndexOf(Path.DirectorySeparatorChar);
        if (num1 >= 0) {
                path = fileSpec.Substring(0, num1);
                text1 = fileSpec.Substring(num1 + 1);
        }
        else {
                path = "";
                text1 = fileSpec;
        }
        return text1;
    }

    // 取文件全路径去除文件名
    public static string GetPureFilePath(string fileSpec, bool isWindows) {
        string str1;
        str1 = "";
        if (fileSpec == "") {
            return "";
        }
        str1 = "";
        // The separator is chosen by isWindows rather than by the running platform, so Windows
        // paths can be split elsewhere. Input with no separator gives "".
        int num1 = fileSpec.LastIndexOf(Pubfunc.DirectorySeparatorChar(isWindows));
        if (num1 >= 0) {
            str1 = fileSpec.Substring(0, num1);
        }
        return str1;
    }
    
    // 获取文件扩展名
    public static string GetFileExtend(string fileSpec, bool contantPoint = false, string defaultV = "") {
        string str1 = defaultV;
        int num1 = fileSpec.LastIndexOf('.');
        // Requiring num1 > 0 means a lone leading dot, as in ".profile", is not treated as an
        // extension, and defaultV is returned.
        if (num1 > 0) {
            if (num1 > (fileSpec.Length - 1)) {
                return str1;
            }
            // The dot is skipped unless contantPoint is true, so "x.tar.gz" gives "gz" or ".gz". A
            // trailing dot gives "" or ".".
            num1 += (!contantPoint ? 1 : 0);
            str1 = fileSpec.Substring(num1);
        }
        return str1;
    }
    
    //----------------------------------------
    // 去掉包裹符号
    public static string RemoveWrapper(string sysVarCstName, string leftChar, string rightChar) {
        string str1;
        if (string.IsNullOrEmpty(sysVarCstName)) {
            return "";
        }
        str1 = sysVarCstName;
        // Both ends must match the single-character wrappers. "[abc]" with "[" and "]" gives
        // "abc", while "[abc" is returned unchanged.
        if (str1.Substring(0, 1) == leftChar && str1.Substring(str1.Length - 1) == rightChar) {
            str1 = str1.Substring(1, str1.Length - 2);
        }
        return str1;
    }

    //========================================
    // 文件路径的分割和构成
    //----------------------------------------
    // 构造文件路径，在使用文件全路径时
    public static string FileSpec(string path, string fileName) {
        string text1;

        text1 = path;
        // A separator is added only when path does not already end with one, so "dir" and "a.prt"
        // give "dir/a.prt" on Unix. An empty path returns fileName alone.
        if (!string.IsNullOrEmpty(text1)) {
            if (text1.Substring(text1.Length - 1, 1) != Path.DirectorySeparatorChar.ToString()) {
                text1 = text1 + Path.DirectorySeparatorChar;
            }
        }
        text1 = text1 + fileName;
        return text1;
    }
    // 根据操作系统类型构造文件路径
    public static string FileSpec(string path, string fileName, bool isWindows) {
        string separatorStr = Pubfunc.DirectorySeparatorChar(isWindows);
        string result     = path;
        if (!string.IsNullOrEmpty(path)) {
            // Same join as the two-argument overload, but the separator is picked by isWindows.
            if (result.Substring(result.Length - 1, 1) != separatorStr) {
                result = result + separatorStr;
            }
        }
        result = result + fileName;
        return result;
    }
    
    //----------------------------------
    // VB vbPathSeparator
    public static string DirectorySeparatorChar(bool isWindows) {
        if(isWindows) {
            return "\\";
        }
        return "/";
    }
    
    //-----------------------------------------------
    // 分割数据
    // [in]str 用于分割的原始字符
    // [in]splitChar 用于分割的字符
    // [in,out]leftPart 分割的左边部分
    // [in,out]rightPart 分割的右边部分
    public static bool SplitStr(string str, string splitChar, ref string leftPart, ref string rightPart) {
        int splitIndex = -1;
        leftPart = "";
        rightPart = "";
        // Splits at the first occurrence, so "k=v=w" with "=" gives "k" and "v=w". Both parts are
        // reset to "" first, so they stay empty when the separator is missing and false is
        // returned.
        splitIndex = str.IndexOf(splitChar);
        if(splitIndex < 0) return false;
        leftPart = str.Substring(0, splitIndex);
        rightPart = str.Substring(splitIndex + splitChar.Length);
        return true;
    }
    
    // 按指定字符分割
    public static bool SplitStr(string str, char splitChar, ref string leftPart, ref string rightPart) {
        int splitIndex = -1;
        leftPart = "";
        rightPart = "";
        splitIndex = str.IndexOf(splitChar);
        if(splitIndex < 0) return false;
        leftPart = str.Substring(0, splitIndex);
        // Character overload with the same first-occurrence split; the right part starts one
        // character past the separator.
        rightPart = str.Substring(splitIndex + 1);
        return true;
    }
    
    //----------------------------------------
    // 哈希表转为字符串
    // [in]set 用于转换的集合
    // [in]split 分割字符
    // [in]includeKeyInItem 是否在项中包含键
    // [in]linkKeyAndValueWith 哈希键值对用其字符连接，若为空，则只取值
    // [in]putKeyFirst 键是否放在值的前面
    public static string Set2String_(Dictionary<string, string> set, string split=",", 
        bool includeKeyInItem=true, string linkKeyAndValueWith="", bool putKeyFirst=false) {
        string key   = "";
        string text1 = "";
        string text2 = "";
        string text3 = "";
        // Items follow the dictionary's enumeration order.
        System.Collections.Generic.Dictionary<string, string>.KeyCollection.Enumerator enumerator1 = set.Keys.GetEnumerator();
        while (enumerator1.MoveNext()) {
            key = enumerator1.Current;
            // A separator is added only after non-empty accumulated text, so an item that produces
            // "" at the start is not followed by a separator.
            if (!string.IsNullOrEmpty(text1)) {
                text1 = text1 + split;
            }
            text3 = set[key];
            // A key joins its value only when includeKeyInItem is true and linkKeyAndValueWith is
            // non-empty, and a value equal to its key is written once. For {"a":"1"} with ":", the
            // item is "1:a", or "a:1" with putKeyFirst.
            if (includeKeyInItem && linkKeyAndValueWith != "" && text3 != key) {
                if (!putKeyFirst) {
                    text2 = set[key] + linkKeyAndValueWith + key;
                }
                else {
                    text2 = key + linkKeyAndValueWith + set[key];
                }
            }
            else {
                text2 = set[key];
            }
            text1 = text1 + text2;
        }
        return text1;
    }
    
    //----------------------------------------
    // 只保留 hashtable 的键，并转换为字符串
    // [in]set 用于转换的集合
    // [in]split 分割字符
    public static string HashKey2String(Dictionary<string, string> set, string split=",") {
        string text1 = "";
        string text2 = "";
        // Only the keys are joined, in enumeration order, with the same separator rule as
        // Set2String_.
        System.Collections.Generic.Dictionary<string, string>.KeyCollection.Enumerator enumerator1 = set.Keys.GetEnumerator();
        while (enumerator1.MoveNext()) {
            text2 = enumerator1.Current;
            if (!string.IsNullOrEmpty(text1)) {
                text1 = (text1 + split);
            }
            text1 = (text1 + text2);
        }
        return text1;
    }

    public static string Set2String_(List<string> set, string split=",") {
        string text3 = "";
        string text1 = "";
        System.Collections.Generic.List<string>.Enumerator enumerator1 = set.GetEnumerator();
        // Joins list items in order. As in the other joins, a leading empty item is not followed
        // by a separator.
        while (enumerator1.MoveNext()) {
            text1 = enumerator1.Current;
            if (!string.IsNullOrEmpty(text3)) {
                text3 = text3 + split;
            }
            text3 = text3 + text1;
        }
        return text3;
    }

    //----------------------------------------
    // 用分隔符分割的字符串转数字
    public static int[] ToIntArray(string s, char seperator=',') {
        int[] arr = null;
        int len = 0;
        string text1 = s;
        // Split always returns at least one element, so a non-null s always yields an array. Each
        // piece goes through ToInt, so "1,,x,3" gives [1,0,0,3].
        string[] strArray1 = text1.Split(new char[] { seperator });
        if (strArray1.Length > 0) {
            arr = new int[strArray1.Length];
            len = 0;
            while (len < strArray1.Length) {
                arr[len] = ToInt(strArray1[len]);
                len++;
            }
        }
        return arr;
    }
    
    //----------------------------------------
    // xml 中特殊字符替代
    // [in]str 需要替代的字符
    // [in]k 1 为替换 str 中的字符，2 为将 str 中的替换字符恢复
    public static string Instead(string str, int k) {
        string text1;
        if (string.IsNullOrEmpty(str))
        {
            return "";
        }
        text1 = str;
        // TrimEnd with an empty array removes trailing whitespace.
        text1 = text1.TrimEnd(new char[0]);
        // k 1 escapes apostrophes only, and k 2 turns &apos; back into apostrophes. Any other k
        // escapes both apostrophes and double quotes; &quot; is never turned back.
        if (k == 1)
        {
            text1 = text1.Replace("'", "&apos;");
        }
        else if (k == 2)
        {
            text1 = text1.Replace("&apos;", "'");
        }
        else {
            text1 = text1.Replace("'", "&apos;");
            text1 = text1.Replace("\"", "&quot;");
        }
        return text1;
    }
    
    //-----------------------------------------------
    // VB compatible function - check if item in itemList.  Return true of false.
    //
    // [in]itemName
    // [in]itemList
    // [in]splitChar   default char used to seperate items in item list
    // 返回此项在集合是否存在
    public static bool ItemExists(string itemName, string itemList, string splitChar = ",") {
        if (string.IsNullOrEmpty(itemList))
            return false;
        // Uses the same whole-item, case-insensitive check as f_itemExists. A null splitChar
        // concatenates as empty, which makes this a plain substring search; AreBracketMatched
        // relies on that.
        return ((splitChar + itemList + splitChar).IndexOf(splitChar + itemName + splitChar, StringComparison.OrdinalIgnoreCase) >= 0);
    }

    public static bool verlt(string v1, string v2) {
        // True only when checkVersion finds v1 lower. An invalid version (-1) makes this and the
        // other three comparisons false.
        int r = checkVersion(v1, v2);
        return r == 1;
    }
    
    public static bool verle(string v1, string v2) {
        int r = checkVersion(v1, v2);
        // The non-short-circuit | is equivalent to || here, since both operands are plain
        // comparisons.
        return (r == 0 | r == 1? true: false);
    }
    
    public static bool vergt(string v1, string v2) {
        int r = checkVersion(v1, v2);
        return r == 2;
    }
    
    public static bool verge(string v1, string v2) {
        int r = checkVersion(v1, v2);
        return (r == 0 | r == 2? true: false);
    }

    //1-> v1<v2 0-> v1=v2 2-> v1>v2 -1-> 版本无效
    private static int checkVersion(string v1, string v2) {
        // Both versions need at least two dot-separated parts, so "1" or "" is invalid. Identical
        // strings short-circuit to 0.
        if(v1 == "" || v2 == "")
            return -1;
        string[] v1Arr = v1.Split('.');
        string[] v2Arr = v2.Split('.');
        if(v1Arr.Length < 2)
            return -1;
        if(v2Arr.Length < 2)
            return -1;
        if(v1 == v2)
            return 0;
        // Compares part by part up to the longer length, and the shorter version is lower once its
        // parts run out, so "1.0" is below "1.0.0". Parts compare numerically, so "1.10" is above
        // "1.9", and non-numeric parts count as 0.
        int len = v1Arr.Length <= v2Arr.Length ? v2Arr.Length : v1Arr.Length;
        for(int i=0;i<len;i++)
        {
            if(v1Arr.Length < i+1)
                return 1;
            if(v2Arr.Length < i+1)
                return 2;
            if(ToInt(v1Arr[i])<ToInt(v2Arr[i]))
                return 1;
            if(ToInt(v1Arr[i])>ToInt(v2Arr[i]))
                return 2;
        }
        return 0;
    }

    //----------------------------------------
    // 获取应用程序所在路径
    public static string AssemblyDirectory
    {
        get
        {
            // CodeBase is a file URI. UriBuilder extracts its path, and UnescapeDataString
            // restores characters such as %20-encoded spaces before the directory is taken.
            string codeBase = Assembly.GetExecutingAssembly().CodeBase;
            UriBuilder uri = new UriBuilder(codeBase);
            string path = Uri.UnescapeDataString(uri.Path);
            return Path.GetDirectoryName(path);
        }
    }
    
    //----------------------------------------
    // 判断邮箱格式是否正确
    public static bool IsMail(string mail) {
        // The local part and each domain label must start and end with a letter or digit, so every
        // domain label is at least two characters. The last label must be 2 to 9 letters.
        Regex rx = new Regex(@"^([0-9a-zA-Z]([-.\w]*[0-9a-zA-Z])*@([0-9a-zA-Z][-\w]*[0-9a-zA-Z]\.)+[a-zA-Z]{2,9})$");
        return rx.IsMatch(mail);
    }

    public static bool IsLong(string val) {
        if (string.IsNullOrEmpty(val)) {
            return false;
        }
        long num;
        // Accepts any text that fits a 64-bit signed integer under the current culture; null or
        // empty input is false.
        return long.TryParse(val, out num);
    }

    /// <summary>
    /// 数值
    /// </summary>
    public static bool IsDecimal(string val) {
        if (string.IsNullOrEmpty(val)) {
            return false;
        }
        Decimal f = 0;
        // Parses with the current culture; values beyond decimal's range fail.
        return Decimal.TryParse(val, out f);
    }
    
    //-----------------------------
    // 清理文件名
    public static string PureFileName(string fileName) {
        if (string.IsNullOrEmpty(fileName)) {
            return "";
        }
        // Only leading and trailing tab characters are removed; spaces and other whitespace are
        // kept.
        return Regex.Replace(fileName, @"^\t*|\t*$", "");
    }
    
    //----------------------------------
    // 将文件转为base64编码所表示的字符串
    // [in]path 文件路径
    public static string File2Base64(string path) {
        byte[] buffer1;
        string text1 = "";
        // A missing file gives "", as does any I/O failure caught below. A null or empty path also
        // returns "".
        if (!string.IsNullOrEmpty(path)) {
            if (!File.Exists(path)) {
                return "";
            }
            try {
                FileStream stream1 = new FileStream(path, FileMode.Open, FileAccess.Read);
                try {
                    if (stream1.Length != 0) {
                        buffer1 = new byte[(int)stream1.Length];
                        // One Read call fills a buffer sized from the stream length, and an empty
                        // file yields "".
                        stream1.Read(buffer1, 0, buffer1.Length);
                        text1 = Convert.ToBase64String(buffer1);
                    } else {
                        text1 = "";
                    }
                }
                finally {
                    if (stream1 != null)
                        stream1.Dispose();
                }
            }
            catch {
                return "";
            }
        }
        return text1;
    }
    
    //-----------------------------
    // 将 base64 编码表示的字符串转换为文件
    // [in]string base64 base64 编码表示的字符串
    // [in]string savePath 文件的保存路径
    public static bool Base642File(string base64, string savePath) {
        byte[] buffer1;
        if (!string.IsNullOrEmpty(base64)) {
            // Decoding happens before any file is touched, so invalid base64 throws
            // FormatException and leaves an existing file in place.
            buffer1 = Convert.FromBase64String(base64);
            // 删除 savePath 所表示的文件
            if (File.Exists(savePath)) {
                // Any existing file is deleted first, and its directory is created if missing; the
                // bytes are then written from offset 0. An empty base64 returns false with nothing
                // written.
                File.Delete(savePath);
            }
            // 创建 savePath 所表示的目录
            if (!Directory.Exists(Path.GetDirectoryName(savePath))) {
                Directory.CreateDirectory(Path.GetDirectoryName(savePath));
            }
            FileStream stream1 = new FileStream(savePath, FileMode.OpenOrCreate);
            try {
                stream1.Write(buffer1, 0, buffer1.Length);
                stream1.Flush();
                stream1.Close();
            }
            finally {
                if (stream1 != null)
                    stream1.Dispose();
            }
            return true;
        }
        return false;
    }

    //-----------------------------
    // 判断括号匹配
    // 格式化后的 xml 中可能会带有换行，调用此方法前，先去除换行
    public static bool AreBracketMatched(string input) {
        XmlElement el = null;
        string text2;
        string text3;
        int index = 0;
        if(string.IsNullOrEmpty(input)) {
            return true;
        }
        XmlDocument doc = new XmlDocument();
        doc.XmlResolver = null;
        // Parsing first means malformed input throws XmlException rather than returning false.
        doc.LoadXml(input);
        foreach (XmlNode node in doc.SelectNodes("//*")) {
            el = (XmlElement)node;
            // Removing xmlns attributes before re-serializing keeps namespace declarations out of
            // OuterXml. The tags' own angle brackets then take part in the count.
            el.RemoveAttribute("xmlns");
        }
        input = doc.OuterXml;
        Stack<string> stack1 = new Stack<string>();
        string str5 = "([{<";
        string str6 = ")]}>";
        index = 0;
        while (index < input.Length) {
            text2 = input.Substring(index, 1);
            // With a null separator, ItemExists does a plain substring test, so text2 is checked
            // against the four opening characters.
            if (Pubfunc.ItemExists(text2, str5, null)) {
                stack1.Push(text2);
            } else if (Pubfunc.ItemExists(text2, str6, null)) {
                // A closer with nothing open, or one that does not pair with the latest opener,
                // fails at once. For example, "<a>(]</a>" fails at "]".
                if (stack1.Count == 0) {
                    return false;
                }
                text3 = stack1.Pop().ToString();
                if (!Pubfunc.IsMatchingBracket(text3, text2)) {
                    return false;
                }
            }
            index++;
        }
        // Openers still unclosed at the end also fail.
        return stack1.Count == 0;
    }
    
    //-------------------------------
    // 判断左右括号是否匹配
    private static bool IsMatchingBracket(string left, string right) {
        if (left == "(") {
            if (right == ")") {
                return true;
            }
            return false;
        }
        if (left == "{") {
            if (right == "}") {
                return true;
            }
            return false;
        }
        if (left == "<") {
            return right == ">";
        }
        // Only "[" reaches this line from AreBracketMatched, so it must close with "]".
        return right == "]";
    }

    //-------------------------------
    // 执行批处理命令
    //[in]cmd 批处理命令字符
    //[in,out]Out 输出字符
    public static bool runCmd(string cmd, ref string result, bool hide = true)
    {

        try
        {
            Process process1 = new Process();
            process1.StartInfo.FileName = "cmd.exe";
            // Redirecting the standard streams requires UseShellExecute to be false.
            process1.StartInfo.UseShellExecute = false;
            process1.StartInfo.RedirectStandardInput = true;
            process1.StartInfo.RedirectStandardOutput = true;
            process1.StartInfo.RedirectStandardError = true;
            process1.StartInfo.CreateNoWindow = hide;
            process1.Start();
            // Standard error is read asynchronously, so the child cannot stall on a full error
            // pipe while this thread reads standard output. No handler stores those lines.
            process1.BeginErrorReadLine();
            StreamWriter writer1 = process1.StandardInput;
            writer1.AutoFlush = true;
            // Appending "&exit" makes cmd.exe leave after the command. That closes its output, so
            // ReadToEnd below returns.
            writer1.WriteLine(cmd + "&exit");
            StreamReader reader1 = process1.StandardOutput;
            // result receives everything the shell session writes to standard output, not only the
            // command's own output.
            result = reader1.ReadToEnd();
            // Output is drained before WaitForExit, so the child cannot block on a full output
            // pipe.
            process1.WaitForExit();
            process1.Close();
        }
        catch (Exception exception1)
        {
            throw exception1;
        }
        return true;
    }

    //-------------------------------
    // 执行指定程序命令
    //[in]fileName 程序名
    //[in]args 参数信息
    //[in,out]Out 输出字符
    public static bool runCmd(string fileName, string args, ref string result, bool hide = true)
    {
        try
        {
            Process process1 = new Process();
            process1.StartInfo.FileName = fileName;
            process1.StartInfo.UseShellExecute = false;
            process1.StartInfo.RedirectStandardInput = true;
            process1.StartInfo.RedirectStandardOutput = true;
            process1.StartInfo.RedirectStandardError = true;
            process1.StartInfo.CreateNoWindow = hide;
            // Runs fileName directly with args rather than through cmd.exe. Standard input is
            // redirected, but nothing is written to it.
            process1.StartInfo.Arguments = args;
            process1.Start();
            process1.BeginErrorReadLine();
            result = process1.StandardOutput.ReadToEnd();
            process1.WaitForExit();
            process1.Close();
        }
        catch (Exception exception1)
        {
            throw exception1;
        }
        return true;
    }
    
    public static string GetKeyIgnoreCase(this Dictionary<string, string> dic, string key)
    {
        string newkey = null;
        // Empty dictionaries and exact matches return key as given. Otherwise the first stored key
        // equal to it ignoring case is returned, so "Name" with a stored "NAME" gives "NAME". With
        // no match, key comes back unchanged.
        if (dic.Count == 0)
            return key;

        if (dic.ContainsKey(key))
            return key;

        foreach (var item in dic.Keys)
        {
            if (key.Equals(item, StringComparison.OrdinalIgnoreCase))
            {
                newkey = item;
                break;
            }

        }
        if (newkey == null)
            return key;
        return newkey;
    }

    /// <summary>
    /// 获取文件类型
    /// </summary>
    /// <param name="contentType"></param>
    /// <returns></returns>
    public static string GetExtFromContentType(string contentType, string defaultExt = "")
    {
        string ext = defaultExt;

        if (string.IsNullOrEmpty(contentType))
        {
            return defaultExt;
        }
        try
        {
            // Only the media type before any ";" parameter is compared, lowercased and trimmed, so
            // "Image/PNG; q=1" gives "png". Results have no leading dot, and any unlisted type
            // gives defaultExt.
            switch (contentType.ToLower().Split(';')[0].Trim())
            {
                case "text/plain": ext = "txt"; break;
                case "image/jpeg": ext = "jpeg"; break;
                case "image/jpg": ext = "jpg"; break;
                case "image/png": ext = "png"; break;
                case "image/gif": ext = "gif"; break;
                case "image/bmp": ext = "bmp"; break;
                default:
                    ext = defaultExt;
                    break;
            }

        }
        catch (Exception)
        {
            ext = defaultExt;
        }
        return ext;
    }
    //计算文件大小
    public static void GetFileSpace(string filePath, ref long sizeG, ref long sizeM, ref long sizeKB)
    {
        long sizeByte = 0;
        try
        {
            //获取文件对象

            FileInfo file = new FileInfo(filePath);
            //获取文件的字节大小
            sizeByte = file.Length;
            //转换为KB

            sizeKB = (long)Math.Ceiling(sizeByte / 1024.0) % 1024;

            // Kilobytes round up, and kilobytes and megabytes are reduced modulo 1024 while
            // gigabytes are not. For 1,500,000 bytes, sizeKB is 1465 % 1024 = 441, sizeM is 1 and
            // sizeG is 0.
            sizeM = sizeByte / 1048576 % 1024;

            sizeG = sizeByte / 1073741824;
        }
        catch
        {
            // A missing or unreadable file sets all three outputs to 0.
            sizeG = 0;
            sizeKB = 0;
            sizeM = 0;
        }
    }
    /// <summary>
    /// 获取带文本的大小
    /// </summary>
    /// <param name="g"></param>
    /// <param name="m"></param>
    /// <param name="b"></param>
    /// <returns></returns>
    public static string GetFileSizeSpec(int g, int m, int b)
    {
        string unit = null;
        // The inputs are read as gigabytes, megabytes and kilobytes, so total is in KB. For
        // example, (0, 1, 441) gives 1465 KB, which passes 1024 and prints as "1.43MB".
        long total = g * 1024 * 1024 + m * 1024 + b;
        unit = "KB";
        double size = total * 1.0;
        if (size > 1024)
        {
            size = size / 1024;
            unit = "MB";
            if (size > 1024)
            {
                size = size / 1024;
                unit = "GB";
            }
        }

        // MB shows up to two decimals with none forced, while KB and GB always show at least one,
        // so 500 KB prints as "500.0KB".
        return size.ToString(unit == "MB" ? "0.##" : "0.0#") + unit;
    }

    //文件大小注解
    private static void FileSizeMod1024(ref int large, ref int small)
    {
        // Carries whole multiples of 1024 from small into large, so large 2 and small 2100 become
        // 4 and 52.
        large = large + (small / 0x400);
        small = small % 0x400;
    }

    //去产品文件名最后的版本号
    public static string ProFileNameNoVer(string fileName)
    {
        if (fileName.Contains("."))
        {
            // Names shorter than five characters are returned as they are, as are names whose last
            // four characters occur anywhere in the list text.
            if (fileName.Length < 5)
                return fileName;
            if (".prt|.asm|.DRW".Contains(fileName.Substring(fileName.Length - 4, 4)))
                return fileName;
            // A numeric last segment is treated as a version and dropped, so "part.prt.3" gives
            // "part.prt" while "part.txt" is unchanged.
            if (IsNumeric(fileName.Substring(fileName.LastIndexOf(".") + 1)))
                return fileName.Substring(0, fileName.LastIndexOf("."));
            else return fileName;
        }
        else return fileName;
    }

    //获取真正的文件
    //[in]caxDocType doc类型 1.tc 2.creo
    //[in]path 文件路径
    //[in]fileName 文件名称（文件名系统设置为unknown的情况）
    public static string RealFileName(int caxDocType, string path, string fileName)
    {
        
        switch(caxDocType)
        {
            // Only type 2 applies the versioned lookup; every other value returns fileName
            // unchanged.
            case 2 : return ProeFileName(path, fileName);
        }
       

        return fileName;
    }


    //获取proe文件名称的真正规则
    private static string ProeFileName(string path, string fileName)
    {
        string oldFileName = "";
        string chkFileName = "";
        string pFileName = "";
        string verStr = "";
        string result = "";
        int filenum = 0;
        //判断名称后的拓展名是否为指定类型，是则名称不带版本号
        if (".prt|.asm|.DRW|.drw".Contains(fileName.Substring(fileName.Length - 4, 4)))
            chkFileName = fileName;
        else if (fileName.Contains("."))
            chkFileName = fileName.Substring(0, fileName.LastIndexOf("."));

        // chkFileName is the name without a trailing version. Names ending in a listed extension
        // keep their text, and others lose everything after the last dot, so "a.prt.5" becomes
        // "a.prt". The prefix is lowercased so matching ignores case.
        pFileName = path.ToLower() + Path.DirectorySeparatorChar + chkFileName.ToLower();
        try
        {
            string[] serach = Directory.GetFiles(path);
            for (int i = 0; i < serach.Length; i++)
            {
                oldFileName = serach[i];
                // A directory entry matches when it starts with the prefix and is longer than it.
                // The text after the prefix and one more character is read as the version, so
                // "a.prt.3" and "a.prt.7" in path give 7 as the highest.
                if (oldFileName.Length >= pFileName.Length
                    && oldFileName.ToLower().Substring(0, pFileName.Length) == pFileName
                    && oldFileName.ToLower() != pFileName)
                {
                    //取文件名后的版本号
                    verStr = oldFileName.ToLower().Substring(pFileName.Length + 1);
                    if (IsNumeric(verStr))
                        filenum = filenum >= int.Parse(verStr) ? filenum : int.Parse(verStr);
                }
            }

            // When no numeric version above 0 is found, the bare name is returned; otherwise the
            // name with its highest number appended, as "a.prt.7".
            if (filenum != 0)
                result = chkFileName + "." + filenum;
            else
                result = chkFileName;
        }
        catch
        {
            // Any failure returns the input name, such as a missing directory or a numeric suffix
            // like "3.5" that int.Parse cannot read.
            return fileName;
        }
        return result;
    }

    public static int GetAttrInt(this XmlElement node, string name, int defaultVal = 0)
    {
        int res = defaultVal;
        string strV = node.GetAttribute(name);
        // Absent, empty or non-integer attributes give defaultVal. TryParse overwrites res on
        // failure, but that does not matter because defaultVal is returned directly.
        if (!string.IsNullOrEmpty(strV) && int.TryParse(strV, out res))
        {
            return res;
        }
        return defaultVal;
    }

    /// <summary>
    /// 是否为图片
    /// </summary>
    /// <param name="fileName"></param>
    /// <returns></returns>
    public static bool FileIsImage(string fileName)
    {
        // The extension is taken with its dot, lowercased, and looked up as a whole item in the
        // "|" list, so "photo.JPG" matches ".jpg". A name without an extension is never an image.
        string ext = GetFileExtend(fileName, true, "");
        if (string.IsNullOrEmpty(ext)) 
            return false;
        return Pubfunc.f_itemExists(ext.ToLower(), cstImageFileTypeExts, "|");
    }

    /// <summary>
    /// 检查目标是否支持
    /// </summary>
    /// <param name="tar"></param>
    /// <param name="itm"></param>
    /// <returns></returns>
    public static bool CheckImTargetEnable(int tar, CESEnum_ImQTargetEnable itm)
    {
        // -1 enables every target and 0 enables none. Any other value is a bit mask in which all
        // bits of itm must be set, so tar 6 gives true for itm 2 and false for itm 1.
        return tar == -1 ? true : tar == 0 ? false : ((tar &(int)itm) == (int)itm);
    }
}
