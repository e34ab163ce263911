// Stand-in for System.Web.Optimization (ASP.NET bundling, not served and not in Mono): bundles are
// named lists of the site's script files, and Scripts.Render writes one <script> tag for each file of
// a bundle (or for a path that names no bundle), as the real library does with optimizations off.
// EnableOptimizations is kept but combines nothing: the files are served one by one.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Web;
using System.Web.Hosting;

namespace System.Web.Optimization
{
    public static class BundleTable
    {
        public static BundleCollection Bundles { get; } = new BundleCollection();

        public static bool EnableOptimizations { get; set; }
    }

    public class BundleCollection
    {
        private readonly List<Bundle> bundles = new List<Bundle>();

        public IgnoreList IgnoreList { get; } = new IgnoreList();

        public void Add(Bundle bundle)
        {
            bundles.RemoveAll(b => string.Equals(b.Path, bundle.Path, StringComparison.OrdinalIgnoreCase));
            bundles.Add(bundle);
        }

        public void Clear()
        {
            bundles.Clear();
        }

        public void ResetAll()
        {
            bundles.Clear();
            IgnoreList.Clear();
        }

        internal Bundle GetBundleFor(string virtualPath)
        {
            return bundles.FirstOrDefault(b => string.Equals(b.Path, virtualPath, StringComparison.OrdinalIgnoreCase));
        }
    }

    public class IgnoreList
    {
        private readonly List<string> patterns = new List<string>();

        public void Clear()
        {
            patterns.Clear();
        }
    }

    public class Bundle
    {
        private readonly List<string> includes = new List<string>();

        public Bundle(string virtualPath)
        {
            Path = virtualPath;
        }

        internal string Path { get; }

        public Bundle Include(params string[] virtualPaths)
        {
            includes.AddRange(virtualPaths);
            return this;
        }

        // The bundle's files in include order; "{version}" stands for a version number such as 3.3.1,
        // matched against the files in the folder.
        internal IEnumerable<string> GetFiles()
        {
            foreach (string include in includes)
            {
                if (include.IndexOf("{version}", StringComparison.OrdinalIgnoreCase) < 0)
                {
                    yield return include;
                    continue;
                }
                int slash = include.LastIndexOf('/');
                string folder = include.Substring(0, slash + 1);
                string physical = HostingEnvironment.MapPath(folder);
                if (physical == null || !Directory.Exists(physical))
                {
                    continue;
                }
                Regex name = new Regex("^" + Regex.Escape(include.Substring(slash + 1)).Replace(@"\{version}", @"\d+(?:\.\d+)*") + "$",
                    RegexOptions.IgnoreCase);
                foreach (string file in Directory.GetFiles(physical).Select(System.IO.Path.GetFileName).OrderBy(f => f, StringComparer.Ordinal))
                {
                    if (name.IsMatch(file))
                    {
                        yield return folder + file;
                    }
                }
            }
        }
    }

    public class ScriptBundle : Bundle
    {
        public ScriptBundle(string virtualPath) : base(virtualPath)
        {
        }
    }

    public static class Scripts
    {
        public static IHtmlString Render(params string[] paths)
        {
            StringBuilder html = new StringBuilder();
            foreach (string path in paths)
            {
                Bundle bundle = BundleTable.Bundles.GetBundleFor(path);
                foreach (string file in bundle != null ? bundle.GetFiles() : new[] { path })
                {
                    html.Append("<script src=\"").Append(HttpUtility.HtmlAttributeEncode(VirtualPathUtility.ToAbsolute(file)))
                        .Append("\"></script>").Append("\r\n");
                }
            }
            return new HtmlString(html.ToString());
        }
    }
}
