/*
 * Adds a PathCombine extension that appends a sub path, using the separator the base path already
 * contains.
 */
using System;

internal static class NfsEX
{

    public static string PathCombine(this string path,string sub)
    {
        if (string.IsNullOrEmpty(sub))
        {
            return path;
        } 
        
        string dirSplit = path.IndexOf("/") != -1 ? "/" : "\\";
        // Only backslashes are split, so forward slashes in sub are kept. Example: path "a/b" and
        // sub "\x\\y\" give "a/b/x/y".
        sub = string.Join(dirSplit, sub.Split(new char[] { '\\' }, StringSplitOptions.RemoveEmptyEntries));
        if (string.IsNullOrEmpty(sub))
        {
            return path;
        }
        return path + dirSplit + sub;
    }



}
