/*
 * Registers one script bundle at ~/bundles/jquery, which a view can render as a single script
 * reference.
 */
using System.Web;
using System.Web.Optimization;

namespace ObmeNix
{
    public class BundleConfig
    {
        // 有关 Bundling 的详细信息，请访问 http://go.microsoft.com/fwlink/?LinkId=254725
        public static void RegisterBundles(BundleCollection bundles)
        {
            // Files load in the listed order, so jQuery comes before its mobile plugin and
            // Knockout before its mapping plugin; {version} matches the version number in the
            // jQuery file name.
            bundles.Add(new ScriptBundle("~/bundles/jquery").Include(
                        "~/Scripts/jquery-{version}.js",
                        "~/Scripts/jquery.mobile-1.4.5.min.js", 
                        "~/scripts/placeholders.min.js",

                        "~/Scripts/knockout-3.3.0.debug.js",
                        "~/Scripts/knockout.mapping-2.4.1.js",
                        "~/Scripts/Vue.js",
                        "~/Scripts/vue-resource.min.js",
                        "~/scripts/mint-ui.min.js",
                        "~/Scripts/esApp.js"

                        ));

        }
    }
}
