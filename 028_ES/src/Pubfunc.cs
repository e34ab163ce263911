/*
 * Static helpers used across the program: random text and digits drawn from a cryptographic
 * generator, time-based identifiers, MD5 and HMAC-SHA256 hex digests, delimited-list set
 * operations, XML attribute reads, path and file-name handling, version comparison, base64 file
 * conversion, bracket checking and running external processes. The static constructor fills the
 * 62-character seed array that RandomString and RandomNumberStr read, and every random helper here
 * goes through NextRandom for its unbiased draws. GetHint keeps the last millisecond it issued in
 * a static field behind a lock, so its keys keep increasing across threads. The list helpers treat
 * a string as items joined by a separator and wrap both the list and the item in separators, so
 * matches cover whole items and ignore case. The four version predicates all rest on Compare_Ver's
 * numeric codes.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Text.RegularExpressions;
using System.Xml;
using System.Reflection;
using NPOI.HSSF.UserModel;
using NPOI.SS.UserModel;
using System.IO;
using NPOI.SS.Util;
using System.Text;
using System.Diagnostics;
using System.Security.Cryptography;

/// <summary>
/// Declared as a static class, which is what allows GetKeyIgnoreCase, GetAttrInt and EndsWith below
/// to be called as extension methods.
/// </summary>
public static class Pubfunc
{
    /// <summary>Writes the calling function's name to the debug trace (CesDebug).</summary>
    public static void LogTraceFunc([System.Runtime.CompilerServices.CallerMemberName] string func = "")
    {
        // When the caller passes nothing, the compiler fills func with the calling member's name,
        // so a bare LogTraceFunc() traces whoever called it.
        ESCore3.Public.CesDebug.Trace(func);
    }

    /// <summary>
    /// Pipe-separated CAD extensions in both cases. ProFileNameNoVer and ProFileName_2_Real take a
    /// name's last four characters and run a plain substring Contains against this list; a match
    /// means the name carries no numeric version suffix. For example, "a.prt" yields ".prt", which
    /// is found.
    /// </summary>
    public const String cstProFileTypeExts = ".prt|.asm|.drw|.frm|.lay|.sec|.dgm|.rep|.mrk|.igs|.des|.stl|.wrl|.set|.vda|.stp|.stl|.obj|.PRT|.ASM|.DRW|.FRM|.LAY|.SEC|.DGM|.REP|.MRK|.IGS|.DES|.STL|.WRL|.SET|.VDA|.STP|.STL|.OBJ";

    /// <summary>
    /// Lowercase only, each with its leading dot. FileIsImage lowercases the file's extension
    /// before looking it up, so this one casing is enough.
    /// </summary>
    private const String cstImageFileExts = ".png|.jpg|.jpeg|.bmp|.gif|.tiff|.tga|.exif|.fpx|.ico";

    //可选字符库
    private static char[] rRandSeedArr;
    /// <summary>
    /// The millisecond value GetHint returned most recently. It is read and written only inside the
    /// lock on gLastRandomNoLocker, which is what keeps successive hints strictly increasing within
    /// the process.
    /// </summary>
    private static long RandomNo_LastNo = 0;
    private static readonly object gLastRandomNoLocker = new object();
    /// <summary>
    /// One generator shared by the whole class. NextRandom is the only reader.
    /// </summary>
    private static readonly RandomNumberGenerator gRng = new RNGCryptoServiceProvider();

    //用以进行文件名的检查
    private static Regex InvalidNameChars = new Regex("[\\/\\*\\?<>\\|'\"]+");

    /// <summary>The request a thread works for (HttpContext.Current), which a worker thread is handed.</summary>
    public static System.Web.HttpContext HttpContext
    {
        // Reads and sets the calling thread's HttpContext.Current. Assigning it on a worker thread
        // lets code there that reads HttpContext.Current see the request.
        get { return System.Web.HttpContext.Current; }
        set { System.Web.HttpContext.Current = value; }
    }

    /// <summary>
    /// Fills rRandSeedArr before any member runs. Indices 0–25 hold lowercase letters, 26–51
    /// uppercase and 52–61 digits, because j carries on across the three loops.
    /// </summary>
    static Pubfunc()
    {
        //生成seed数据
        rRandSeedArr = new char[62];//62个字符
        //小写字母  
        String chars = "abcdefghijklmnopqrstuvwxyz";
        int j = 0;
        foreach (Char c in chars)
        {
            rRandSeedArr[j] = c;
            j++;
        }

        //大写字母 
        chars = chars.ToUpper();
        // ToUpper on the lowercase alphabet gives the 26 capitals in the same order, continuing
        // the array at index 26.
        foreach (Char c in chars)
        {
            rRandSeedArr[j] = c;
            j++;
        }

        //数字 
        chars = "0123456789";
        foreach (Char c in chars)
        {
            rRandSeedArr[j] = c;
            j++;
        }
    }


    /// <summary>
    /// Returns a uniform value in [0, maxValue) by rejection sampling, redrawing any 32-bit value
    /// at or above limit so that every remainder is equally likely. maxValue must be positive: zero
    /// would make the modulo below divide by zero.
    /// </summary>
    private static int NextRandom(int maxValue)
    {
        byte[] buf = new byte[4];
        uint range = (uint)maxValue;
        // limit is the largest multiple of range that fits in a uint. For range 62, uint.MaxValue
        // is 4294967295 = 62 × 69273666 + 3, so limit is 4294967292 and only the four values from
        // there up to the maximum are redrawn.
        uint limit = uint.MaxValue - (uint.MaxValue % range);
        uint v;
        do
        {
            gRng.GetBytes(buf);
            v = BitConverter.ToUInt32(buf, 0);
        }
        while (v >= limit);

        return (int)(v % range);
    }

    /// <summary>
    /// 随机生成字母数字
    /// </summary>
    /// <param name="len">返回字符长度</param>
    /// <returns></returns>
    public static string RandomString(int len = 10)
    {
        String rs = "";

        int n = 0;
        int seedLength = rRandSeedArr.Length;

        // Each of the len characters is drawn independently from the 62-entry seed, with the
        // string grown one character at a time. A len of 0 or below returns "".
        for (int i = 0; i < len; i++)
        {
            n = NextRandom(seedLength);
            rs += rRandSeedArr[n];
        }

        return rs;
    }

    /// <summary>
    /// 生成随机数字
    /// </summary>
    /// <param name="len">长度</param>
    public static string RandomNumber(int len = 10)
    {
        char[] randSeedArr = new char[] { '0', '1', '2', '3', '4', '5', '6', '7', '8', '9' };
        String rs = "";

        int n = 0;
        int seedLength = randSeedArr.Length;

        // Only digits, so the result can begin with '0'. It keeps its full length only while it is
        // handled as a string.
        for (int i = 0; i < len; i++)
        {
            n = NextRandom(seedLength);
            rs += randSeedArr[n];
        }

        return rs;
    }

    public static string RandomNo()
    {
        // The result is the seconds count from InnerGetTimestampNo followed by the first four
        // digits of a random int drawn from [0, int.MaxValue).
        String rs = InnerGetTimestampNo();
        rs += NextRandom(int.MaxValue).ToString().Substring(0, 4);
        return rs;
    }

    private static String InnerGetTimestampNo()
    {
        DateTime baul = new DateTime(2001, 03, 27);  //定个起始啥的时间
        // Counts the whole seconds elapsed in local time since a fixed base date and returns them
        // as decimal text. The int cast drops the fractional second.
        return ((int)(DateTime.Now - baul).TotalSeconds).ToString();
    }

    /// <summary>
    /// 生成一个时间戳
    /// </summary>
    /// <returns></returns>
    public static String GetTimestamp(int flag = 0)
    {
        // Flag 0 gives local time as 18 digits: year, month, day, hour, minute and second, then
        // four fractional-second digits. These sort in time order. Any other flag returns the
        // plain seconds count from InnerGetTimestampNo.
        if (flag == 0)
        {
            /*生成的文件名需要天衣无缝，所以增加精确到ms的时间*/
            return DateTime.Now.ToString("yyyyMMddHHmmssffff");
        }
        else
        {
            return InnerGetTimestampNo();
        }
    }

    public static String GetPathNotRepeat(String oldPath, ref String fileName)
    {
        String newPath = "";
        // Returns oldPath unchanged when no file is there. Otherwise it probes numbered variants
        // until one is free and rewrites fileName to match. Only files are checked, so a directory
        // with the same name does not count as taken.
        if (!File.Exists(oldPath))
        {
            //文件名没问题，可用
            return oldPath;
        }

        // With no extension, the counter is appended directly and starts at 0. If "report" is
        // taken, it tries "report0", then "report1", and so on, and fileName gets the same digits
        // appended.
        if (System.IO.Path.HasExtension(oldPath) == false)
        {
            //无扩展名
            int i = 0;
            while (File.Exists(oldPath + i.ToString()))
            {
                i++;
            }

            newPath = oldPath + i.ToString();
            fileName = fileName + i.ToString();
        }
        else
        {
            //带扩展名
            int i = 0;
            // With an extension, the counter starts at 1 and is placed before the last dot: a
            // taken "a.txt" leads to "a_1.txt", then "a_2.txt". fileName is replaced by the
            // file-name part of the new path, so the value passed in is discarded.
            String ext = Path.GetExtension(oldPath);

            do
            {
                i++;
                newPath = oldPath.Substring(0, oldPath.LastIndexOf(".")) + "_" + i.ToString() + ext;
            }
            while (File.Exists(newPath));

            fileName = Path.GetFileName(newPath);
        }

        return newPath;
    }

    /// <summary>
    /// 获取一个文件夹用的随机名
    /// </summary>
    /// <returns></returns>
    public static String GetRndName()
    {
        // Takes the OLE Automation date of now with its "." removed and cuts or right-pads it with
        // '0' to 11 characters. It then adds a space and a random value from 0 to 9998,
        // left-padded to four digits (37 becomes "0037").
        String s = System.DateTime.Now.ToOADate().ToString();
        s = s.Replace(".", "");
        if (s.Length > 11)
        {
            s = s.Substring(0, 11);
        }
        else
        {
            s = s.PadRight(11, '0');
        }

        int i = NextRandom(9999);
        s = s + " " + i.ToString().PadLeft(4, '0');

        return s;
    }

    /// <summary>
    /// 取指定字符串的MD5
    /// </summary>
    /// <param name="str"></param>
    /// <returns></returns>
    public static String MD5_Str(String s)
    {
        String rs = "";
        Byte[] p = Encoding.GetEncoding("UTF-8").GetBytes(s);
        MD5 md5 = new MD5CryptoServiceProvider();

        //加密后是一个字节类型的数组
        byte[] data = md5.ComputeHash(p);

        // Hashes the UTF-8 bytes of s and turns each of the 16 digest bytes into two lowercase hex
        // digits. The 32-character result is then uppercased.
        for (int i = 0; i < data.Length; i++)
        {
            rs += data[i].ToString("x2");
        }

        return rs.ToUpper();
    }

    /// <summary>
    /// 计算文件的MD5的值
    /// </summary>
    /// <param name="path"></param>
    /// <returns></returns>
    public static String MD5_File(String path, bool toUpper = true)
    {
        String rs = "";

        MD5 md5 = new MD5CryptoServiceProvider();
        // FileShare.ReadWrite lets the method hash a file that another process holds open for
        // writing. ComputeHash reads the stream in pieces rather than loading the whole file. A
        // missing file raises the FileStream exception to the caller.
        using (FileStream file = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
        {
            //加密后是一个字节类型的数组
            byte[] data = md5.ComputeHash(file);
            for (int i = 0; i < data.Length; i++)
            {
                rs += data[i].ToString("x2");
            }

            file.Close();
        }

        // Passing toUpper as false gives the lowercase form, which matches MD5_Str1 for the same
        // bytes.
        if (!toUpper)
        {
            return rs;
        }

        return rs.ToUpper();
    }

    /// <summary>
    /// 取指定字符串的MD5（文件夹里的都用小写的）
    /// </summary>
    /// <param name="str"></param>
    /// <returns></returns>
    public static String MD5_Str1(String s)
    {
        // Computes the same digest as MD5_Str but leaves it lowercase. The two results differ only
        // in case, so compare them without regard to case when mixing them.
        String rs = "";
        Byte[] p = Encoding.GetEncoding("UTF-8").GetBytes(s);
        MD5 md5 = new MD5CryptoServiceProvider();

        //加密后是一个字节类型的数组
        byte[] data = md5.ComputeHash(p);

        for (int i = 0; i < data.Length; i++)
        {
            rs += data[i].ToString("x2");
        }

        return rs;
    }

    //取得请求的key
    public static String GetHint()
    {
        // The key is the milliseconds since the Unix epoch in UTC, followed by three random
        // digits. The lock together with RandomNo_LastNo makes the millisecond part strictly
        // increase from call to call.
        DateTime dtNow = DateTime.UtcNow;
        DateTime dtStart = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);
        TimeSpan tsNum = dtNow - dtStart;

        lock (gLastRandomNoLocker)
        {
            Int64 lLastRandom = (Int64)tsNum.TotalMilliseconds;

            // If the clock has not moved past the last value handed out, the code spins re-reading
            // the clock until it has. For two calls in the same millisecond 1000, the first stores
            // 1000 and the second loops until it reads 1001.
            if (lLastRandom <= RandomNo_LastNo)
            {
                while (lLastRandom <= RandomNo_LastNo)
                {
                    lLastRandom = (Int64)(DateTime.UtcNow - dtStart).TotalMilliseconds;
                }
            }

            RandomNo_LastNo = lLastRandom;
            // The digits are joined as text, so the key is three characters longer than the count:
            // 1000 with "042" gives "1000042".
            return RandomNo_LastNo + Pubfunc.RandomNumber(3);
        }
    }

    public static String Hmac256(String key, String s)
    {
        byte[] message;

        // The HMAC key is the UTF-8 bytes of key, and s is signed as UTF-8 bytes. The 32-byte MAC
        // becomes 64 lowercase hex characters once the dashes that BitConverter.ToString puts
        // between bytes are removed ("AB-01" becomes "ab01").
        using (HMACSHA256 hmac = new HMACSHA256(new UTF8Encoding().GetBytes(key)))
        {
            message = hmac.ComputeHash(new UTF8Encoding().GetBytes(s));
        }

        String hash = BitConverter.ToString(message).ToLower().Replace("-", "");

        return hash;
    }

    /// <summary>
    /// 取得时间戳字符串，timestampString，取得是秒级。
    /// </summary>
    /// <returns></returns>
    public static String GetTimeStamp()
    {
        // The epoch is converted to local time and subtracted from local now, so both operands
        // carry the local offset; the long cast truncates the fraction. This base is not the one
        // GetTimestamp uses for flag 1.
        DateTime beginTime = TimeZone.CurrentTimeZone.ToLocalTime(new System.DateTime(1970, 1, 1));
        long timestamp = (long)(DateTime.Now - beginTime).TotalSeconds;
        return Convert.ToInt64(timestamp).ToString();
    }

    /// <summary>
    /// 添加字符串到限定格式字符串
    /// </summary>
    /// <param name="item"></param>
    /// <param name="itemList"></param>
    public static void f_appItemToList(String item, ref String itemList, String splitChar = ",", bool ignoreCheckRepeat = false)
    {
        // Appends item to a list joined by splitChar unless it is already present. An empty item
        // leaves the list alone, and an empty list simply becomes item.
        if (String.IsNullOrEmpty(item))
        {
            return;
        }

        if (String.IsNullOrEmpty(itemList))
        {
            itemList = item;
            return;
        }

        int rp = -1;
        if (ignoreCheckRepeat == false)
        {
            // The separator wrapping limits matches to whole items and ignores case. For the list
            // "ab,c", "b" is not found, because ",b," is not in ",ab,c,", while "AB" is found and
            // not added. With ignoreCheckRepeat set, rp stays -1 and the item is appended even if
            // present.
            rp = (splitChar + itemList + splitChar).IndexOf(splitChar + item + splitChar, StringComparison.OrdinalIgnoreCase);
        }

        if (rp < 0)
        {
            itemList += splitChar + item;
        }
    }

    /// <summary>
    /// 从字符串列表中去掉一个
    /// </summary>
    /// <param name="item"></param>
    /// <param name="itemList"></param>
    public static void f_removeItemFromList(String item, ref String itemList, String splitChar = ",")
    {
        if (String.IsNullOrEmpty(item))
        {
            return;
        }

        if (String.IsNullOrEmpty(itemList))
        {
            return;
        }

        // The list and the item are both wrapped in separators, the item is replaced with a single
        // separator, and the outer wrapper is cut off again. Removing "b" from "a,b,c" turns
        // ",a,b,c," into ",a,c," and then "a,c".
        String il = splitChar + itemList + splitChar;
        String itemKey = splitChar + item + splitChar;
        if (il.IndexOf(itemKey, StringComparison.OrdinalIgnoreCase) >= 0)
        {
            // Regex.Escape makes separators or items that contain regex metacharacters, such as
            // "|" or ".", match literally. IgnoreCase matches the IndexOf check above.
            var reg = new Regex(Regex.Escape(itemKey), RegexOptions.IgnoreCase);
            il = reg.Replace(il, splitChar);
            // A list that held only this item collapses to a lone separator. That case becomes ""
            // here, because the Substring below would need the length of two separators.
            if (il == splitChar)
            {
                itemList = "";
                return;
            }

            itemList = il.Substring(splitChar.Length, il.Length - splitChar.Length * 2);
        }
    }

    /// <summary>
    /// 在itemList中替换掉项目
    /// </summary>
    /// <param name="item"></param>
    /// <param name="itemList"></param>
    public static void f_replaceItemInList(String item, string newItem, ref String itemList, String splitChar = ",")
    {
        if (String.IsNullOrEmpty(item))
        {
            return;
        }

        if (String.IsNullOrEmpty(itemList))
        {
            return;
        }

        String il = splitChar + itemList + splitChar;
        String itemKey = splitChar + item + splitChar;
        // An empty newItem makes the replacement a lone separator, so the matched item is dropped
        // just as in f_removeItemFromList. Otherwise "a,b,c" with "b" replaced by "x" becomes
        // "a,x,c".
        String newItemKey = String.IsNullOrEmpty(newItem) ? splitChar : splitChar + newItem + splitChar;

        if (il.IndexOf(itemKey, StringComparison.OrdinalIgnoreCase) >= 0)
        {
            var reg = new Regex(Regex.Escape(itemKey), RegexOptions.IgnoreCase);
            il = reg.Replace(il, newItemKey);

            if (il == splitChar)
            {
                itemList = "";
                return;
            }
            itemList = il.Substring(splitChar.Length, il.Length - splitChar.Length * 2);
        }
    }

    /// <summary>
    /// Tests membership of whole items, ignoring case, with the same separator wrapping as
    /// ItemExists. An empty list is false.
    /// </summary>
    public static bool f_itemExists(String item, String itemList, String splitChar = ",")
    {
        if (String.IsNullOrEmpty(itemList))
        {
            return false;
        }

        String il = splitChar + itemList + splitChar;
        return il.IndexOf(splitChar + item + splitChar, StringComparison.OrdinalIgnoreCase) >= 0;
    }

    public static String getNodeAttr(XmlElement node, String attrName, String dftValue)
    {
        // dftValue is returned only when the attribute is absent. An attribute that is present but
        // empty returns "", not the default.
        String rs = dftValue;
        if (node.Attributes.GetNamedItem(attrName) != null)
        {
            rs = node.GetAttribute(attrName);
        }
        return rs;
    }

    public static void f_mergeSet(String addSet, ref String resultSet, char splitChar = ',')
    {
        if (String.IsNullOrEmpty(addSet) && String.IsNullOrEmpty(resultSet))
        {
            return;
        }

        if (String.IsNullOrEmpty(addSet))
        {
            return;
        }

        if (String.IsNullOrEmpty(resultSet))
        {
            resultSet = addSet;
            return;
        }

        // Each item of addSet goes through f_appItemToList, so items already in resultSet
        // (ignoring case) are skipped. The earlier branch for an empty resultSet instead copies
        // addSet verbatim. Empty pieces from doubled separators are dropped by f_appItemToList's
        // early return.
        foreach (String s1 in addSet.Split(splitChar))
        {
            f_appItemToList(s1, ref resultSet, splitChar.ToString(), false);
        }
    }

    //resultSetByIn=set1 and set2，即交集。
    public static String f_setMixed(String set1, String set2, char spliChar = ',')
    {
        if (String.IsNullOrEmpty(set1) || String.IsNullOrEmpty(set2))
        {
            return "";
        }

        String[] divAppSetArr = set1.Split(spliChar);

        String key = spliChar + set2 + spliChar;
        String resultSet = "";

        // Keeps each item of set1 that appears as a whole item in set2, ignoring case, in set1's
        // order and without repeats. The result is joined with "," whatever spliChar is: "a,b,c"
        // against "C,a" gives "a,c".
        for (int i = 0; i < divAppSetArr.Length; i++)
        {
            if (key.IndexOf(spliChar + divAppSetArr[i] + spliChar, StringComparison.OrdinalIgnoreCase) != -1)
            {
                Pubfunc.f_appItemToList(divAppSetArr[i], ref resultSet, ",", false);
            }
        }

        return resultSet;
    }

    public static void f_setMinus(ref String fromSet, String minusSet, char splitChar = ',')
    {
        if (String.IsNullOrEmpty(minusSet))
        {
            return;
        }

        // minusSet is split on splitChar, but each removal treats fromSet as comma-joined.
        foreach (String s1 in minusSet.Split(splitChar))
        {
            f_removeItemFromList(s1, ref fromSet, ",");
        }
    }

    public static String getNodeAttr(String xml, String attrName, String dftValue = "")
    {
        if (String.IsNullOrEmpty(xml))
        {
            return "";
        }

        // The attribute is read from the root element. An empty xml string returns "" rather than
        // dftValue, and malformed xml makes LoadXml throw.
        XmlDocument xDoc = new XmlDocument();
        xDoc.LoadXml(xml);

        XmlElement root = xDoc.DocumentElement;
        return getNodeAttr(root, attrName, dftValue);
    }

    /// <summary>
    /// 取得标签属性值，这里只是包装了一下。主要是因为XmlNode和XmlElement都有这个方法，但是不同的方法。
    /// </summary>
    /// <param name="node"></param>
    /// <param name="attrName"></param>
    /// <param name="dftValue"></param>
    /// <returns></returns>
    public static String getNodeAttr(System.Xml.XmlNode node, String attrName, String dftValue = "")
    {
        // The cast means that a node which is not an element, such as a text or comment node,
        // throws InvalidCastException.
        return getNodeAttr((System.Xml.XmlElement)node, attrName, dftValue);
    }

    /// <summary>
    /// 取得标签属性值(整数)
    /// </summary>
    /// <param name="node"></param>
    /// <param name="attrName"></param>
    /// <param name="dftValue"></param>
    /// <returns></returns>
    public static int getNodeAttr(XmlElement node, String attrName, int dftValue)
    {
        // The default is passed through as text, so an absent attribute comes back as
        // dftValue.ToString() and is parsed back. An empty attribute also yields dftValue, while
        // non-numeric text makes int.Parse throw; GetAttrInt falls back to its default in that
        // case instead.
        String rs = getNodeAttr(node, attrName, dftValue.ToString());
        if (String.IsNullOrEmpty(rs))
        {
            return dftValue;
        }

        return int.Parse(rs);
    }

    public static int getNodeAttr(System.Xml.XmlNode node, String attrName, int dftValue)
    {
        return getNodeAttr((System.Xml.XmlElement)node, attrName, dftValue);
    }

    public static System.Xml.XmlElement getNode(System.Xml.XmlElement root, String cond)
    {

        // cond is an XPath evaluated relative to root. The method returns null when nothing
        // matches, and otherwise casts the first match to XmlElement, which throws if that match
        // is an attribute or text node.
        if (root.SelectSingleNode(cond) == null)
        {
            return null;
        }
        else
        {
            XmlElement relid = (XmlElement)(XmlNode)root.SelectSingleNode(cond);
            return relid;
        }
    }

    public static void debug_log(String msg, String logfile = "")
    {
    }

    public static bool IsValidName(String name)
    {
        // Returns false when name contains any of / * ? < > | ' or a double quote.
        return !InvalidNameChars.IsMatch(name);
    }

    public static int ToInt(string v)
    {
        // Null, empty, non-integer and out-of-range text all return 0, so a result of 0 does not
        // tell "0" apart from bad input; IsInt does.
        if (String.IsNullOrEmpty(v))
        {
            return 0;
        }

        int rs = 0;
        Int32.TryParse(v, out rs);
        return rs;
    }

    public static bool IsInt(String val)
    {
        if (string.IsNullOrEmpty(val))
        {
            return false;
        }

        int rs = 0;
        return Int32.TryParse(val, out rs);
    }

    /// <summary>
    /// 判断是否为数值
    /// </summary>
    /// <param name="val"></param>
    /// <returns></returns>
    public static bool IsNumeric(String val)
    {
        if (string.IsNullOrEmpty(val))
        {
            return false;
        }

        double rs = 0;
        // double.TryParse follows the current culture and accepts exponents and thousands
        // separators, so this test is looser than IsInt or IsDecimal.
        return double.TryParse(val, out rs);
    }

    public static bool IsDate(String val)
    {
        if (string.IsNullOrEmpty(val))
        {
            return false;
        }

        DateTime dt;
        bool rs = DateTime.TryParse(val, out dt);
        if (rs)
        {
            //避免将不是时间的数据识别为时间
            DateTime dt1 = DateTime.MinValue;
            // A parse that lands on the day of DateTime.MinValue counts as a date straight away.
            // Any other parsed value must fall strictly after the lower bound below, so a value
            // exactly on that bound is rejected.
            if (dt1.Date == dt.Date)
            {
                return true;
            }

            //1753-1-1是数据库的时间基点，小于这个基点的日期数据库就显示越界错误了
            rs = (dt.CompareTo(new DateTime(1753, 1, 1)) > 0);
        }

        return rs;
    }

    public static decimal PercentageToDecimal(System.String perc)
    {
        try
        {
            // Only whole digits with an optional trailing % match: "25%" gives 0.25 and "150"
            // gives 1.5. Input such as "12.5%" leaves the group empty, decimal.Parse throws, and
            // the catch returns 1; null ends up in the same catch.
            System.String pat = "^(?<num>[\\d]{1,})(%?)$";
            decimal cnum = decimal.Parse(System.Text.RegularExpressions.Regex.Match(perc, pat).Groups["num"].Value);
            return cnum / 100;
        }
        catch
        {
            return 1;
        }
    }

    /// <summary>
    /// 通过path参数，返回fileSpec里的纯文件名（无路径的那种）。e.g., "c:\root\aa.txt" ==> "aa.txt"。
    /// 如果只有文件名那么返回文件名，如果只有路径那么返回空
    /// </summary>
    /// <param name="fileSpec"></param>
    /// <param name="path"></param>
    /// <returns></returns>
    public static String GetPureFileName(String fileSpec, ref String path)
    {
        String rs = "";
        // The platform's separator and "\\", which the programs join their paths with (on Windows
        // the same); a "/" path is a bare file name on Windows.
        int pos = fileSpec.LastIndexOfAny(new[] { System.IO.Path.DirectorySeparatorChar, '\\' });
        // The path excludes the separator itself: "c:\root\aa.txt" gives path "c:\root". With no
        // separator, path is set to "".
        if (pos >= 0)
        {
            path = fileSpec.Substring(0, pos);
            rs = fileSpec.Substring(pos + 1);
        }
        else
        {
            path = "";
            rs = fileSpec;
        }
        return rs;
    }

    /// <summary>
    /// 取文件的路径
    /// </summary>
    /// <param name="fileSpec">文件全路径</param>
    /// <param name="iswindows">是否为windows</param>
    /// <returns></returns>
    public static String GetPureFilePath(String fileSpec, bool isWindows)
    {
        if (fileSpec == "")
        {
            return "";
        }

        String path = "";
        // Only the separator chosen by isWindows is searched for, so ("/a/b/c.txt", false) gives
        // "/a/b", while the same text with isWindows true gives "".
        int pos = fileSpec.LastIndexOf(DirectorySeparatorChar(isWindows));
        if (pos >= 0)
        {
            path = fileSpec.Substring(0, pos);
        }
        else
        {
            path = "";
        }
        return path;
    }

    /// <summary>
    /// 取得fileSpec里的扩展名部分，如果没有扩展名，返回defaultV
    /// </summary>
    /// <param name="fileSpec"></param>
    /// <param name="contantPoint">结果中是否要包含.号</param>
    /// <returns></returns>
    public static String GetFileExtend(String fileSpec, bool contantPoint = false, String defaultV = "")
    {
        String rs = defaultV;
        int spoint = fileSpec.LastIndexOf('.');
        // A dot at index 0 counts as no extension, so ".gitignore" returns defaultV. "a.txt" gives
        // "txt", or ".txt" with contantPoint set. "a." gives "" rather than defaultV, because the
        // Substring starts at the end of the string.
        if ((spoint <= 0) || (spoint > fileSpec.Length - 1))
        {
            return rs;
        }
        else
        {
            if (!contantPoint)
            {
                spoint++;
            }
            rs = fileSpec.Substring(spoint);
        }

        return rs;
    }

    /// <summary>
    /// 去掉sysVarCstName的收尾指定的字符(通常是去头尾的<>和'）
    /// </summary>
    /// <param name="sysVarCstName"></param>
    /// <param name="leftChar"></param>
    /// <param name="rightChar"></param>
    /// <returns></returns>
    public static String RemoveWrapper(String sysVarCstName, String leftChar, String rightChar)
    {
        if (string.IsNullOrEmpty(sysVarCstName))
        {
            return "";
        }

        String rs = sysVarCstName;
        // One character is stripped from each end, and only when both ends match. Because single
        // characters are compared, a multi-character leftChar or rightChar never matches. "<Name>"
        // with "<" and ">" gives "Name", while "<Name" is returned unchanged.
        if ((rs.Substring(0, 1) == leftChar) && (rs.Substring(rs.Length - 1) == rightChar))
        {
            rs = rs.Substring(1, rs.Length - 2);
        }
        return rs;
    }

    /// <summary>
    /// 返回File spec
    /// </summary>
    /// <param name="path"></param>
    /// <param name="fileName"></param>
    /// <returns></returns>
    public static String FileSpec(String path, String fileName)
    {
        String rs = path;
        if (!String.IsNullOrEmpty(path))
        {
            // The platform separator is inserted only when path does not already end with it. An
            // empty path returns fileName on its own.
            if (rs.Substring(rs.Length - 1, 1) != System.IO.Path.DirectorySeparatorChar.ToString())
            {
                rs = rs + System.IO.Path.DirectorySeparatorChar;//add \
            }
        }
        rs += fileName;
        return rs;
    }

    //返回File spec，这里带windows/unix的区分
    public static String FileSpec(String path, String fileName, bool isWindows)
    {
        // Joins path and name as the overload above does, but with "\\" or "/" taken from
        // isWindows instead of the running platform's separator, so paths can be built for another
        // system.
        String dsep = Pubfunc.DirectorySeparatorChar(isWindows);
        String rs = path;
        if (!String.IsNullOrEmpty(path) && (rs.Substring(rs.Length - 1, 1) != dsep))
        {
            rs = rs + dsep;
        }
        rs += fileName;
        return rs;
    }

    /// <summary>
    /// 针对不同的系统返回其目录分隔符（\/）
    /// </summary>
    /// <param name="isWindows"></param>
    /// <returns></returns>
    public static String DirectorySeparatorChar(bool isWindows)
    {
        if (!isWindows)
        {
            return "/";
        }
        else
        {
            return "\\";
        }
    }

    /// <summary>
    /// 拆分字符为左右侧两份，以指定间隔字符分隔。
    /// </summary>
    /// <param name="str">e.g. Name->ReadOnly</param>
    /// <param name="splitChar">e.g. ->（分隔符）</param>
    /// <param name="leftPart">e.g. Name</param>
    /// <param name="rightPart">e.g. ReadOnly</param>
    public static bool SplitStr(String str, String splitChar, ref String leftPart, ref String rightPart)
    {
        leftPart = "";
        rightPart = "";

        int pos = -1;
        // The split happens at the first occurrence, so "a->b->c" with "->" gives "a" and "b->c".
        // IndexOf(string) compares using the current culture. When the separator is absent, both
        // parts stay "" and the method returns false.
        pos = str.IndexOf(splitChar);

        if (pos < 0)
        {
            return false;
        }

        leftPart = str.Substring(0, pos);
        rightPart = str.Substring(pos + splitChar.Length);

        return true;
    }

    public static bool SplitStr(String str, char splitChar, ref String leftPart, ref String rightPart)
    {
        leftPart = "";
        rightPart = "";

        int pos = -1;
        // The char overload searches ordinally and always skips exactly one separator character.
        pos = str.IndexOf(splitChar);

        if (pos < 0)
        {
            return false;
        }

        leftPart = str.Substring(0, pos);
        rightPart = str.Substring(pos + 1);
        return true;
    }

    public static string Set2String_(Dictionary<string, String> set, string split = ",", bool includeKeyInItem = true, string linkKeyAndValueWith = "", bool putKeyFirst = false)
    {
        String rs = "";
        String item = "";
        string v = "";

        // Values are joined in the dictionary's enumeration order. A separator is added only once
        // rs is non-empty, so empty items at the start disappear without leaving a separator.
        foreach (String key in set.Keys)
        {
            if (!string.IsNullOrEmpty(rs))
            {
                rs += split;
            }

            v = set[key];
            // The key is attached only when includeKeyInItem is set, a link string is given and
            // the value differs from the key. For {"id":"5"} with "=", putKeyFirst gives "id=5"
            // and otherwise "5=id"; a value equal to its key appears once.
            if (includeKeyInItem && linkKeyAndValueWith != "" && v != key)
            {
                if (putKeyFirst)
                {
                    //currParam
                    item = key + linkKeyAndValueWith + set[key];
                }
                else
                {
                    //RequestTicket
                    item = set[key] + linkKeyAndValueWith + key;
                }
            }
            else
            {
                item = set[key];
            }

            rs += item;
        }

        return rs;
    }

    public static string HashKey2String(Dictionary<string, String> set, string split = ",")
    {
        String rs = "";
        // Keys are joined in enumeration order, using the same rule that a separator is added only
        // once rs is non-empty.
        foreach (String key in set.Keys)
        {
            if (!string.IsNullOrEmpty(rs))
            {
                rs += split;
            }
            rs += key;
        }

        return rs;
    }

    /// <summary>
    /// 将set各项以split拼接起来构成字符串，各个项的头部尾部无空格
    /// </summary>
    /// <param name="set"></param>
    /// <param name="split"></param>
    /// <returns></returns>
    public static String Set2String_(List<String> set, string split = ",")
    {
        String rs = "";
        // Items are appended exactly as given, without trimming. An empty first item is absorbed,
        // because a separator is added only after rs becomes non-empty.
        foreach (String item in set)
        {
            if (!string.IsNullOrEmpty(rs))
            {
                rs += split;
            }
            rs += item;
        }

        return rs;
    }

    public static int[] ToIntArray(String s, char seperator = ',')
    {
        // Produces one entry per piece of the split, and ToInt turns empty or non-numeric pieces
        // into 0: "1,,x,4" becomes [1,0,0,4].
        String[] sArr = s.Split(seperator);
        int[] iArr = new int[sArr.Length];
        for (int i = 0; i < sArr.Length; i++)
        {
            iArr[i] = ToInt(sArr[i]);
        }

        return iArr;
    }

    /// <summary>
    /// 在资料库中一定存在特殊字符的情况下，需要把字符串中的单引号转换为双单引号，
    /// 防止sql无法检索到结果返回的情况。k:1自身替换，2采用专门字符
    /// </summary>
    /// <param name="str"></param>
    /// <returns></returns>
    /// 
    public static string Instead(string str, int k)
    {
        if (string.IsNullOrEmpty(str))
        {
            return "";
        }

        string rs = str;
        // Trailing whitespace is trimmed first. Then k set to 1 doubles ', k set to 2 doubles ",
        // and any other k doubles both, so "it's " with k 1 becomes "it''s".
        rs = rs.TrimEnd();
        if (k == 1)
        {
            rs = rs.Replace("'", "''");
        }
        else if (k == 2)
        {
            rs = rs.Replace("\"", "\"\"");
        }
        else
        {
            rs = rs.Replace("'", "''");
            rs = rs.Replace("\"", "\"\"");
        }

        return rs;
    }

    public static bool ItemExists(String itemName, String itemList, String splitChar = ",")
    {
        if (String.IsNullOrEmpty(itemList))
        {
            return false;
        }

        // Gives the same result as f_itemExists. AreBracketMatched relies on it to classify single
        // characters.
        String il = splitChar + itemList + splitChar;
        return il.IndexOf(splitChar + itemName + splitChar, StringComparison.OrdinalIgnoreCase) >= 0;
    }

    /// <summary>
    /// 版本号比对 v1<v2
    /// </summary>
    /// <param name="v1"></param>
    /// <param name="v2"></param>
    /// <returns></returns>
    public static bool verlt(String v1, String v2)
    {
        // True only when Compare_Ver reports 1 (v1 lower). A malformed version (-1) makes this and
        // the other three predicates false.
        int v = Compare_Ver(v1, v2);

        return v == 1;
    }

    /// <summary>
    /// 版本号比对 v1<=v2
    /// </summary>
    /// <param name="v1"></param>
    /// <param name="v2"></param>
    /// <returns></returns>
    public static bool verle(String v1, String v2)
    {
        int v = Compare_Ver(v1, v2);

        return v == 1 || v == 0;
    }

    /// <summary>
    /// 版本号比对 v1>v2
    /// </summary>
    /// <param name="v1"></param>
    /// <param name="v2"></param>
    /// <returns></returns>
    public static bool vergt(String v1, String v2)
    {
        int v = Compare_Ver(v1, v2);

        return v == 2;
    }

    /// <summary>
    /// 版本号比对 v1>=v2
    /// </summary>
    /// <param name="v1"></param>
    /// <param name="v2"></param>
    /// <returns></returns>
    public static bool verge(String v1, String v2)
    {
        int v = Compare_Ver(v1, v2);

        return v == 0 || v == 2;
    }

    private static int Compare_Ver(String b, String a)
    {
        //i:1 b<a
        //i:0 b=a
        //i:-1 版本号格式错误
        //i:2 b>a

        if (b == "" || a == "")
        {
            // Compare_Ver's first parameter b receives v1 and its second a receives v2, so the
            // codes read from v1's side.
            return -1;
        }
        String[] asIp = b.Split('.');
        String[] asNewIp = a.Split('.');

        // Each side needs at least one dot: "5" alone is malformed, while "5.0" is valid.
        if (asIp.Length < 2 || asNewIp.Length < 2)
        {
            return -1;
        }

        // Identical text returns equal straight away. Texts that differ can still come out equal
        // in the loop, since "1.02" and "1.2" both read as 2 in the second field.
        if (a == b)
        {
            return 0;
        }

        int i = 0;

        if (asIp.Length > asNewIp.Length)
        {
            i = asIp.Length;
        }
        else
        {
            i = asNewIp.Length;
        }

        // Fields are compared as integers up to the longer length, with non-numeric fields
        // counting as 0. The side that runs out of fields first counts as lower: "1.2" against
        // "1.2.0" returns 1, and "1.10" against "1.9" returns 2 because 10 > 9.
        for (int j = 0; j < i; j++)
        {
            if (asIp.Length < j + 1)
            {
                return 1;
            }

            if (asNewIp.Length < j + 1)
            {
                return 2;
            }

            if (ToInt(asIp[j]) < ToInt(asNewIp[j]))
            {
                return 1;
            }
            else if (ToInt(asIp[j]) > ToInt(asNewIp[j]))
            {
                return 2;
            }
        }
        // Reached only when both versions have the same number of fields and every field compares
        // equal numerically.
        return 0;
    }

    /// <summary>
    /// 当前Assembly所在的文件夹
    /// </summary>
    public static String AssemblyDirectory
    {
        get
        {
            // CodeBase is the URI the assembly was loaded from, which can differ from Location
            // under shadow copying. UnescapeDataString turns %-encoded characters such as spaces
            // back into themselves before the directory is taken.
            String codeBase = Assembly.GetExecutingAssembly().CodeBase;
            UriBuilder uri = new UriBuilder(codeBase);
            String path = Uri.UnescapeDataString(uri.Path);
            return Path.GetDirectoryName(path);
        }
    }

    public static bool IsMail(String mail)
    {
        var reg = new Regex(@"([a-zA-Z0-9_\.\-])+\@(([a-zA-Z0-9\-])+\.)+([a-zA-Z0-9]{2,5})+");
        return reg.IsMatch(mail);
    }

    public static String RandomNumberStr(int len = 10)
    {
        // The pool is the 62-character seed plus a second copy of the ten digits, 72 entries in
        // all. Each digit therefore comes up with probability 2/72 per character, against 1/72 for
        // each letter.
        List<char> ls = new List<char>(rRandSeedArr);
        char[] chars = new char[] { '0', '1', '2', '3', '4', '5', '6', '7', '8', '9' };
        ls.AddRange(chars);

        String rs = "";

        int n = 0;
        int seedLength = ls.Count;

        for (int i = 0; i < len; i++)
        {
            n = NextRandom(seedLength);
            rs += ls[n];
        }

        return rs;
    }

    public static bool IsLong(String val)
    {
        if (string.IsNullOrEmpty(val))
        {
            return false;
        }

        long rs = 0;
        return Int64.TryParse(val, out rs);
    }

    public static bool IsDecimal(String val)
    {
        if (string.IsNullOrEmpty(val))
        {
            return false;
        }

        decimal rs = new decimal(0);
        // decimal.TryParse follows the current culture, which decides the accepted decimal
        // separator.
        return decimal.TryParse(val, out rs);
    }

    /// <summary>
    /// 清除非法的文件名
    /// </summary>
    /// <returns></returns>
    public static string PureFileName(String fileName)
    {
        if (String.IsNullOrEmpty(fileName))
        {
            return "";
        }

        // Removes runs of \ / * ? < > | ', double quotes and line breaks, so "a/b?.txt" becomes
        // "ab.txt".
        return Regex.Replace(fileName, @"[\\/\*\?<>\|'""\n\r]+", "");
    }

    /// <summary>
    /// 将文件内容读为base64编码的字符串
    /// </summary>
    /// <param name="path"></param>
    public static string File2Base64(string path)
    {
        if (string.IsNullOrEmpty(path))
        {
            return "";
        }

        if (!File.Exists(path))
        {
            return "";
        }

        // An empty path, a missing file, an empty file and any read error all return "", so
        // callers cannot tell an empty file from a failure.
        try
        {
            using (FileStream file = new FileStream(path, FileMode.Open, FileAccess.Read))
            {
                if (file.Length == 0)
                {
                    return "";
                }

                byte[] bFile = new byte[file.Length];
                file.Read(bFile, 0, bFile.Length);
                return Convert.ToBase64String(bFile);
            }
        }
        catch
        {
            return "";
        }
    }

    /// <summary>
    /// 将base64编码的base64写文件
    /// </summary>
    /// <param name="path"></param>
    /// <returns></returns>
    public static bool Base642File(string base64, string savePath)
    {
        if (string.IsNullOrEmpty(base64))
        {
            return false;
        }

        // Invalid base64 makes FromBase64String throw before anything touches the disk. The parent
        // directory is then created if needed, and any existing file is deleted so that the result
        // holds exactly the decoded bytes. The method returns false only for empty input.
        byte[] bytes = Convert.FromBase64String(base64);
        if (!System.IO.Directory.Exists(Path.GetDirectoryName(savePath)))
        {
            System.IO.Directory.CreateDirectory(Path.GetDirectoryName(savePath));
        }

        if (File.Exists(savePath))
        {
            File.Delete(savePath);
        }

        using (System.IO.FileStream fs = new System.IO.FileStream(savePath, System.IO.FileMode.OpenOrCreate))
        {
            fs.Write(bytes, 0, bytes.Length);
            fs.Flush();
            fs.Close();
        }

        return true;
    }

    /// <summary>
    /// 过滿规则字符串xml是否括号匹配
    /// </summary>
    /// <param name="input"></param>
    /// <returns></returns>
    public static bool AreBracketMatched(string input)
    {
        if (string.IsNullOrEmpty(input))
        {
            return true;
        }

        // The input must be XML: malformed text makes LoadXml throw, while empty input counts as
        // matched. The v1 attribute is dropped from every cond element under a filter root first,
        // so brackets inside v1 values are not counted.
        XmlDocument xDoc = new XmlDocument();
        xDoc.LoadXml(input);

        foreach (XmlElement f in xDoc.SelectNodes("filter/cond"))
        {
            f.RemoveAttribute("v1");
        }

        input = xDoc.OuterXml;

        Stack<string> stack = new Stack<string>();
        String lPair = "(,[,{";
        String rPair = "),],}";
        // Each character that opens a bracket is pushed, and each closing one must match the most
        // recent opener. "(a[b])" passes, "(]" fails at the ], and "((" fails because the stack is
        // left non-empty.
        for (int i = 0; i < input.Length; i++)
        {
            string e = input.Substring(i, 1);

            if (Pubfunc.ItemExists(e, lPair))
            {
                stack.Push(e);
            }
            else if (Pubfunc.ItemExists(e, rPair))
            {
                if (stack.Count == 0)
                {
                    return false;
                }

                if (!verifyPair(stack.Pop().ToString(), e))//出栈
                {
                    return false;
                }
            }
        }

        return (stack.Count == 0);
    }

    private static bool verifyPair(String lBracket, String rBracket)
    {
        // Pairs are matched only by kind; any other combination, such as "(" with "]", is a
        // mismatch.
        if ((lBracket == "(" && rBracket == ")")
            || (lBracket == "[" && rBracket == "]")
            || (lBracket == "{" && rBracket == "}"))
        {
            return true;
        }

        return false;
    }

    /// <summary>
    /// 在服务器执行一个命令cmd
    /// </summary>
    /// <param name="cmd">dos命令</param>
    public static bool runCmd(string cmd, ref String result, bool hide = true)
    {
        try
        {
            Process MyProcess = new Process();
            // Runs the command through cmd.exe by writing it to standard input, then collects
            // everything printed to standard output into result. The method returns true whenever
            // no exception escapes; the command's exit code is not examined.
            MyProcess.StartInfo.FileName = "cmd.exe";
            MyProcess.StartInfo.UseShellExecute = false;
            MyProcess.StartInfo.RedirectStandardInput = true;
            MyProcess.StartInfo.RedirectStandardOutput = true;
            MyProcess.StartInfo.RedirectStandardError = true;
            MyProcess.StartInfo.CreateNoWindow = hide;
            MyProcess.Start();
            // "&exit" ends the cmd session after the command, so ReadToEnd can return.
            MyProcess.StandardInput.WriteLine(cmd + "&exit");
            MyProcess.StandardInput.AutoFlush = true;
            // Standard error is redirected and drained in the background, so its pipe keeps being
            // read while standard output is read to the end. No handler is attached, so error
            // lines never reach result.
            MyProcess.BeginErrorReadLine();
            result = MyProcess.StandardOutput.ReadToEnd();
            MyProcess.WaitForExit();
            MyProcess.Close();
        }
        catch (Exception e)
        {
            throw e;
        }

        return true;
    }

    /// <summary>
    /// 在服务器执行一个命令fileName参数args
    /// </summary>
    /// <param name="fileName">命令行</param>
    /// <param name="args">参数</param>
    public static bool runCmd(string fileName, string args, ref String result, bool hide = true)
    {
        try
        {
            Process MyProcess = new Process();
            // Starts fileName directly with args rather than through cmd.exe, so no "&exit" is
            // needed. ReadToEnd returns once the program closes its output, and errors and the
            // return value behave as in the other overload.
            MyProcess.StartInfo.FileName = fileName;
            MyProcess.StartInfo.Arguments = args;
            MyProcess.StartInfo.UseShellExecute = false;
            MyProcess.StartInfo.RedirectStandardInput = true;
            MyProcess.StartInfo.RedirectStandardOutput = true;
            MyProcess.StartInfo.RedirectStandardError = true;
            MyProcess.StartInfo.CreateNoWindow = hide;
            MyProcess.Start();
            MyProcess.BeginErrorReadLine();
            result = MyProcess.StandardOutput.ReadToEnd();
            MyProcess.WaitForExit();
            MyProcess.Close();
        }
        catch (Exception e)
        {
            throw e;
        }

        return true;
    }

    /// <summary>
    /// 取字典里的key，忽略掉大小写
    /// </summary>
    /// <param name="dic"></param>
    /// <param name="key"></param>
    /// <returns></returns>
    public static string GetKeyIgnoreCase(this Dictionary<string, string> dic, String key)
    {
        // Returns the dictionary's own spelling of the key, so the result can index dic directly.
        // An exact match is returned first; otherwise the first key equal ignoring case wins in
        // enumeration order ({"Name"} with "NAME" gives "Name"). With no match the input key comes
        // back.
        if (dic.Count == 0)
        {
            return key;
        }

        if (dic.ContainsKey(key))
        {
            return key;
        }

        foreach (string k in dic.Keys)
        {
            if (string.Equals(key, k, StringComparison.OrdinalIgnoreCase))
            {
                return k;
            }
        }

        return key;
    }

    public static string GetExtFromContentType(string contentType, string defaultExt = "")
    {
        if (String.IsNullOrEmpty(contentType))
        {
            return defaultExt;
        }

        String ext = "";
        /* ref:
        ● Text: text/plain, text/html, text/css, text/javascript
        ● Image: image/gif, image/png, image/jpeg, image/bmp, image/webp
        ● Audio: audio/midi, audio/mpeg, audio/webm, audio/ogg, audio/wav
        ● Video: video/webm, video/ogg
        ● Application: application/octet-stream, application/pkcs12, application/vnd.mspowerpoint,
           application/xhtml+xml, application/xml, application/pdf
        */

        try
        {
            // The type is lowercased, the parameters after ';' are dropped and the rest is
            // trimmed, so "Image/PNG; charset=x" maps to ".png". Types outside the six images
            // listed return defaultExt.
            switch (contentType.ToLower().Split(';')[0].Trim())
            {
                case "image/jpeg":
                    ext = ".jpg";
                    break;

                case "image/png":
                    ext = ".png";
                    break;

                case "image/gif":
                    ext = ".gif";
                    break;

                case "image/bmp":
                    ext = ".bmp";
                    break;

                case "image/x-icon":
                    ext = ".ico";
                    break;

                case "image/tiff":
                    ext = ".tiff";
                    break;

                default://保持原后缀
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

    /// <summary>
    /// 取得文件在硬盘的大小
    /// </summary>
    /// <param name="filePath"></param>
    /// <param name="sizeG"></param>
    /// <param name="sizeM"></param>
    /// <param name="sizeKB"></param>
    public static void GetFileSpace(String filePath, ref long sizeG, ref long sizeM, ref long sizeKB)
    {
        try
        {
            // Splits the file length into whole GB, the MB left over after those, and KB rounded
            // up and then taken modulo 1024. For 1,572,865 bytes that gives sizeG 0, sizeM 1 and
            // sizeKB ceil(1536.00098) % 1024 = 513. Any failure, such as a missing file, sets all
            // three to 0.
            FileInfo Fi = new FileInfo(filePath);
            long Size = Fi.Length;
            sizeG = Size / 1024 / 1024 / 1024;
            sizeM = Size / 1024 / 1024 % 1024;
            sizeKB = (long)Math.Ceiling((double)Size / 1024) % 1024;
        }
        catch
        {
            sizeG = 0;
            sizeM = 0;
            sizeKB = 0;
        }
    }

    /// <summary>
    /// 获取文件显示格式
    /// </summary>
    /// <param name="g"></param>
    /// <param name="m"></param>
    /// <param name="b"></param>
    /// <returns></returns>
    public static String GetFileSizeSpec(int g, int m, int b)
    {
        //fileSizeKDeci是一个小数
        //显示G不显示M的规则:是g>0 则 %0.00g,否则，%0.00M,(不能显示%0.00K)
        //显示M不显示KB的规则，是m>0 则 %0.00m,否则%0.00k
        long fileSize = (g * 1024 * 1024) + (m * 1024) + b;
        // g, m and b are recombined into KB, then divided by 1024 while above 1024, at most twice.
        // g 0, m 1 and b 513 give 1537 KB, printed as "1.50 MB". KB values print without decimals,
        // and exactly 1024 stays "1024 KB" because the test is strictly greater.
        String unit = "KB";
        double fileSizeKDeci = fileSize * 1.0;

        if (fileSizeKDeci > 1024)
        {
            fileSizeKDeci = fileSizeKDeci / 1024;
            unit = "MB";
        }

        if (fileSizeKDeci > 1024)
        {
            fileSizeKDeci = fileSizeKDeci / 1024;
            unit = "GB";
        }

        return fileSizeKDeci.ToString(unit == "KB" ? "0" : "0.00") + " " + unit;
    }

    private static void CarryData(ref int des, ref int src)
    {
        // Moves whole multiples of 1024 from src into des and leaves the remainder in src: des 1
        // with src 2050 becomes des 3 with src 2.
        des = des + src / 1024;
        src = src % 1024;
    }

    /// <summary>
    /// 对于工程（prt,drw,asm）文件去除版本号，减脏数据（20180711：需要保留带版本号，数据连接时对应上；去掉版本号，导入是根据去掉版本号的自动加版本号。）
    /// </summary>
    /// <param name="fileNmae"></param>
    /// <returns></returns>
    public static String ProFileNameNoVer(String fileName)
    {
        // Strips a trailing numeric version, so "part.prt.3" becomes "part.prt". Names with no
        // dot, names shorter than five characters and names whose last four characters appear in
        // cstProFileTypeExts are returned as they are.
        if (!fileName.Contains("."))
        {
            return fileName;
        }

        if (fileName.Length < 5)
        {
            return fileName;
        }

        if (cstProFileTypeExts.Contains(fileName.Substring(fileName.Length - 4, 4)))
        {
            return fileName;
        }

        // The text after the last dot must pass IsNumeric, so "a.prt.v2" is kept whole.
        if (!IsNumeric(fileName.Substring(fileName.LastIndexOf(".") + 1)))
        {
            return fileName;
        }

        return fileName.Substring(0, fileName.LastIndexOf("."));//去掉版本
    }

    /// <summary>
    /// 文件名转实际文件名：代理图纸带.0版本
    /// </summary>
    /// <returns></returns>
    public static String RealFileName(int caxDocType, String path, String fileName)
    {
        // Only caxDocType 2 is resolved against the directory's files; every other type returns
        // fileName unchanged.
        switch (caxDocType)
        {
            case 2://代理图纸无版本号
                return ProFileName_2_Real(path, fileName);
            default:
                break;
        }

        return fileName;
    }

    private static String ProFileName_2_Real(String path, String fileName)
    {
        int lastVersion = 0;

        String ext = "";

        String fNo = "";

        // fNo is fileName itself when it ends in a listed extension, and otherwise fileName
        // without its last dotted part. The method returns fNo with the highest numeric version
        // found in path, or fNo alone when none is above 0.
        if (cstProFileTypeExts.Contains(fileName.Substring(fileName.Length - 4, 4)))
        {
            fNo = fileName;
        }
        else if (fileName.Contains("."))
        {
            fNo = fileName.Substring(0, fileName.LastIndexOf("."));
        }

        // Matching is done on lowercased full paths. Directory.GetFiles returns names that begin
        // with path as passed, so s1 is built from the same prefix.
        String s1 = path.ToLower() + Path.DirectorySeparatorChar + fNo.ToLower();
        try
        {
            String[] fs = Directory.GetFiles(path);
            foreach (String f in fs)
            {
                //文件名长度小于无版本名，则必然不是
                if (f.Length < s1.Length)
                {
                    continue;
                }

                if (f.ToLower().Substring(0, s1.Length) != s1)
                {
                    continue;
                }
                else
                {
                    //无版本号对应的文件，.0,.1
                    if (f.ToLower() == s1)
                    {
                        lastVersion = 0;//实际文件的版本号
                    }
                    else
                    {
                        // The character right after s1 is skipped as the dot. With s1 ending in
                        // "a.prt", the files "a.prt.1" and "a.prt.7" leave lastVersion at 7 and
                        // the result "a.prt.7". Non-numeric tails are ignored.
                        ext = f.ToLower().Substring(s1.Length + 1);
                        if (IsNumeric(ext))
                        {
                            //如果版本更新
                            lastVersion = lastVersion < int.Parse(ext) ? int.Parse(ext) : lastVersion;
                        }
                    }
                }
            }

            //无匹配版本
            if (lastVersion == 0)
            {
                return fNo;
            }

            return fNo + "." + lastVersion;
        }
        catch
        {
            return fileName;//不存在这个文件夹则原样返回
        }
    }

    /// <summary>
    /// 取值，优先Element属性中取，否则返回默认值
    /// </summary>
    /// <param name="node"></param>
    /// <param name="name"></param>
    /// <param name="defaultVal"></param>
    /// <returns></returns>
    public static int GetAttrInt(this XmlElement node, String name, int defaultVal = 0)
    {
        // A missing, empty or non-integer attribute yields defaultVal, whereas the int getNodeAttr
        // overload throws on non-numeric text.
        var v = node.GetAttribute(name);

        if (string.IsNullOrEmpty(v))
        {
            return defaultVal;
        }

        int res = defaultVal;
        if (int.TryParse(v, out res))
        {
            return res;
        }

        return defaultVal;
    }

    public static bool FileIsImage(String fileName)
    {
        // The extension is taken with its dot, lowercased and looked up as a whole item in the
        // pipe list, so "Photo.JPG" becomes ".jpg" and returns true. A name with no extension, or
        // one that only starts with a dot, returns false.
        String ext = Pubfunc.GetFileExtend(fileName, true);
        if (String.IsNullOrEmpty(ext))
        {
            return false;
        }

        return f_itemExists(ext.ToLower(), cstImageFileExts, "|");
    }

    public static bool CheckImTargetEnable(int tar, CESEnum_ImQTargetEnable itm)
    {
        // tar is a bit mask. -1 disables everything, 0 enables everything, and otherwise every bit
        // of itm must be set in tar: tar 5 enables a flag of 4 but not one of 2.
        if (tar == -1)
        {
            return false;
        }

        if (tar == 0)
        {
            return true;
        }

        return (tar & (int)itm) == (int)itm;
    }

    public static bool EndsWith(this string text, char chr)
    {
        // Lets a char be passed by turning it into a one-character string for string.EndsWith.
        return text.EndsWith($"{chr}");
    }

    /// <summary>
    /// 获取ES版本号
    /// </summary>
    /// <returns></returns>
    public static string GetESVersion()
    {
        // Reads the version value from the native registry path first. If that comes back null or
        // empty, it falls back to the Wow6432Node path, where 64-bit Windows keeps the 32-bit view
        // of the software key.
        string ver = Reg.GetRegKeyValue(Reg.HKEY_LOCAL_MACHINE, @"Software\Cynoren\ES2016", "version");

        if (string.IsNullOrEmpty(ver))
        {
            ver = Reg.GetRegKeyValue(Reg.HKEY_LOCAL_MACHINE, @"Software\Wow6432Node\Cynoren\ES2016", "version");
        }

        return ver;
    }
	
	public static string GetESAppPath()
    {
        // Uses the same two-step registry lookup as GetESVersion, but for the appPath value; ver
        // here holds that path.
        string ver = Reg.GetRegKeyValue(Reg.HKEY_LOCAL_MACHINE, @"Software\Cynoren\ES2016", "appPath");

        if (string.IsNullOrEmpty(ver))
        {
            ver = Reg.GetRegKeyValue(Reg.HKEY_LOCAL_MACHINE, @"Software\Wow6432Node\Cynoren\ES2016", "appPath");
        }

        return ver;
    }
}
