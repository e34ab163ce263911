/*
 * Treats a string as a list of items joined by a separator and supports membership tests,
 * appending with a duplicate check, and merging one list into another. Lookups wrap both the list
 * and the item in separators before searching, so only whole items match: in the list "ab,c", the
 * item "b" is not found. MergeItems splits its input and passes each piece to AddItemUnique, which
 * performs both the membership test and the append.
 */
using System;

internal static class StringListHelper
{

    /// <summary>
    /// 判断数据(value)是否包含在分割符(separator)分割的字符串(list)中
    /// </summary>
    /// <param name="value">要判断的数据</param>
    /// <param name="list">判断条件</param>
    /// <param name="separator">分割字符</param>
    /// <returns></returns>
    internal static bool ContainsItem(string value, string list, string separator = ",")
    {
        if (string.IsNullOrEmpty(list))
        {
            return false;
        }
        // Wrapping lets the first and last items match as well: the list "a,b" becomes ",a,b," and
        // contains ",b,".
        string wrapped = separator + list + separator;
        return wrapped.IndexOf(separator + value + separator) >= 0;
    }

    /// <summary>
    ///  将分割符(separator)分割的字符串(value)添加到另一个字符串(list)中
    /// </summary>
    /// <param name="value"></param>
    /// <param name="list"></param>
    /// <param name="separator"></param>
    internal static void MergeItems(string value, ref string list, char separator = ',')
    {
        //修改分割符为“，”
        if (string.IsNullOrEmpty(value) && string.IsNullOrEmpty(list))
        {
            return;
        }
        if (string.IsNullOrEmpty(value))
        {
            return;
        }
        if (string.IsNullOrEmpty(list))
        {
            // An empty list takes the whole value as it is, without splitting it or removing
            // duplicates within it.
            list = value;
            return;
        }
        char[] separators = new char[] { separator };
        string[] items = value.Split(separators);
        foreach (string item in items)
        {
            // Pieces are joined with a comma whatever separator was used for splitting, and empty
            // pieces are dropped by AddItemUnique.
            StringListHelper.AddItemUnique(item, ref list, ",", false);
        }
    }

    /// <summary>
    /// 将数据value插入到分割符分割的list字符串中
    /// </summary>
    /// <param name="value"></param>
    /// <param name="list"></param>
    /// <param name="separator"></param>
    /// <param name="allowDuplicate"></param>
    internal static void AddItemUnique(string value, ref string list, string separator = ",", bool allowDuplicate = false)
    {
        if (string.IsNullOrEmpty(value))
        {
            return;
        }
        if (string.IsNullOrEmpty(list))
        {
            list = value;
            return;
        }
        int position = -1;
        position = (separator + list + separator).IndexOf(separator + value + separator);
        // For example, list "a,b" with value "c" gives "a,b,c", while value "b" leaves the list
        // unchanged unless allowDuplicate is true.
        if (position < 0 || allowDuplicate)
        {
            list += separator;
            list += value;
        }
    }

    /// <summary>
    /// 判断字符串是否可以转换为数字
    /// </summary>
    /// <param name="value"></param>
    /// <returns></returns>
    internal static bool IsNumeric(string value)
    {
        double n;
        return double.TryParse(value, out n);
    }
}
