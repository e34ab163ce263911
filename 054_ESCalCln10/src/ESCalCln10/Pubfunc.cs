/*
 * Static string and path helpers used by the Excel extraction code. They strip punctuation, join a
 * directory and a file name, test whether text parses as a number or a date, read a file
 * extension, and append an item to a separator-joined list only when it is not already a whole
 * item of that list.
 */
using System;
using System.IO;

namespace ESCalCln10
{
    public static class Pubfunc
    {
        /// <summary>
        /// 去掉无效符号、标点
        /// </summary>
        /// <param name="oldString"></param>
        /// <param name="invalidChars"></param>
        /// <returns></returns>
        public static string pureString(string oldString, string invalidChars="")
        {
            //清除字符
            if (String.IsNullOrEmpty(invalidChars))
            {
                // A null or empty invalidChars falls back to this built-in set of ASCII and
                // full-width punctuation, so passing an empty string cannot turn filtering off.
                invalidChars = "~!@#$%^&*()+|\\=-`:'<>?;[]/.,{}：！，。（）？“”《》\"\"　";
            }
            int lng_Length = oldString.Length;
            string letter;
            string restString = "";
            for (int i = 0; i < lng_Length; i++)
            {
                // A character is kept only if it does not occur in invalidChars, so with the
                // default set "a,b。c" becomes "abc". A null oldString throws at the Length read
                // above.
                letter = oldString.Substring(i, 1);
                if (invalidChars.IndexOf(letter) == -1)
                {
                    restString += letter;
                }
            }
            return restString;
        }

        /// <summary>
        /// 取得文件合并路径名。
        /// </summary>
        /// <param name="path">路径</param>
        /// <param name="fileName">文件名</param>
        /// <returns>文件合并路径名。</returns>
        public static string FileSpec(string path, string fileName)
        {
            string fullName;
            fullName = path;
            // A path that already ends in the separator is concatenated as is. Otherwise
            // Path.Combine inserts one, so on Windows "C:\data" and "a.xls" give "C:\data\a.xls".
            if (fullName.EndsWith(Path.DirectorySeparatorChar.ToString()))
            {
                return path + fileName;
            }
            else
            {
                return Path.Combine(path, fileName);
            }
        }

        /// <summary>
        /// 判断字符串是否为数值
        /// </summary>
        /// <param name="val">字符串</param>
        /// <returns>是否为数值</returns>
        public static bool IsNumeric(string val)
        {
            if (string.IsNullOrEmpty(val)) return false;
            double res = 0;
            // Parsing follows the current culture's number format. Null and empty input are
            // rejected before any parse is attempted.
            return double.TryParse(val, out res);
        }

        /// <summary>
        /// 判断字符串是否满足日期格式
        /// </summary>
        /// <param name="val">字符串</param>
        /// <returns>是否满足日期格式</returns>
        public static bool IsDate(string val)
        {
            if (string.IsNullOrEmpty(val)) return false;
            DateTime res;
            return DateTime.TryParse(val, out res);
        }

        /// <summary>
        /// 判断是否Excel2003格式文档
        /// </summary>
        /// <param name="ext"></param>
        /// <returns></returns>
        public static bool IsExcel2003(string ext)
        {
            if (string.IsNullOrEmpty(ext)) return false;
            // ToLower makes the match case-insensitive, so ".XLS" matches while ".xlsx" does not,
            // and neither does "xls" without its dot.
            return ext.ToLower().Equals(".xls");
        }

        /// <summary>
        /// 获取文件扩展名
        /// </summary>
        /// <param name="fileName"></param>
        /// <returns></returns>
        public static string GetFileExt(string fileName)
        {
            if (string.IsNullOrEmpty(fileName)) return "";
            int pidx = -1;
            // The extension starts at the last dot and keeps that dot, so "a.b.xlsx" gives ".xlsx"
            // and a name with no dot gives an empty string.
            pidx = fileName.LastIndexOf('.');
            if (pidx < 0) return "";
            return fileName.Substring(pidx);
        }

        /// <summary>
        /// 往字符串列表存放的字符串中增加一个子字符串
        /// </summary>
        /// <param name="item">子字符串</param>
        /// <param name="itemList">原字符串列表</param>
        /// <param name="splitChar">字符串列表分隔符</param>
        /// <param name="ignoreCheckRepeat">是否随意增加重复项目</param>
        public static void f_appItemToList(string item, ref string itemList, string splitChar = ",", bool ignoreCheckRepeat = false)
        {
            // An empty item is ignored. An empty list becomes the item itself, with no leading
            // separator.
            if (string.IsNullOrEmpty(item)) return;
            if (string.IsNullOrEmpty(itemList))
            {
                itemList = item;
                return;
            }
            int idx = -1;
            // Wrapping both sides in the separator makes only whole items match. With list "ab,c",
            // item "a" is searched as ",a," in ",ab,c,", is not found, and gives "ab,c,a". Item
            // "c" is found, so the list stays unchanged unless ignoreCheckRepeat is set.
            idx = (splitChar + itemList + splitChar).IndexOf(splitChar + item + splitChar);
            if (idx < 0 || ignoreCheckRepeat)
            {
                itemList = itemList + splitChar + item;
            }
        }
    }
}
