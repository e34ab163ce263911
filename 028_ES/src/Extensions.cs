/*
 * Extension helpers that copy a directory tree, URL-encode a string, and join or split path
 * strings as plain text. The copy works through a private recursive helper. The path helpers take
 * their separator from the string itself and never touch the file system.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading.Tasks;

public static class Extensions {

    /// <summary>
    /// Returns quietly when the source is missing. Subdirectories are copied in parallel, each one
    /// recursing, and then this level's files are copied.
    /// </summary>
    static void copyTo(this DirectoryInfo source, DirectoryInfo target, bool overwiteFiles = true) {
        if (!source.Exists)
            return;

        if (!target.Exists)
            target.Create();

        Parallel.ForEach(source.GetDirectories(),
            dir => dir.copyTo(new DirectoryInfo(Path.Combine(target.FullName, dir.Name)), overwiteFiles))
        ;

        foreach (var file in source.GetFiles())
            file.CopyTo(Path.Combine(target.FullName, file.Name), overwiteFiles);
    }


    public static void CopyTo(this DirectoryInfo source, string target, bool overwiteFiles = true) {
        source.copyTo(new DirectoryInfo(target), overwiteFiles);
    }

    public static string UrlEncode (this string url)
    {
        return System.Web.HttpUtility.UrlEncode(url);
    }

    public static string PathCombine(this string path, params string[] subs)
    {
        // Uses '/' if the path contains one, otherwise '\'. For example, "a/b/" with "c" and "d"
        // gives "a/b/c/d".
        var dirC = path.IndexOf("/") != -1 ? "/" : "\\";
        var subpath = string.Join(dirC, subs);
        if (subpath.StartsWith(dirC))
            subpath = subpath.Substring(1);
        if (path.EndsWith(dirC))
            path = path.Substring(0, path.Length - 1);
        return path + dirC + subpath;
    }

    public static string ParentPath(this string path)
    {
        var dirC = path.IndexOf("/") != -1 ? "/" : "\\";
        // "a/b/c" gives "a/b". When there is no separator past index 0, as in "/a" or "abc", only
        // the separator itself is returned.
        if (path.LastIndexOf(dirC) > 0)
            return path.Substring(0, path.LastIndexOf(dirC));
        return dirC;
    }

}
