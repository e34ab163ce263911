/*
 * Registers one script bundle, ~/Scripts/mainjs, that joins the site's shared client scripts in
 * the listed order. Optimization is forced on, so the scripts are served bundled and minified even
 * in debug builds.
 */
using System.Web;
using System.Web.Optimization;

namespace ObmeNix
{
    public class BundleConfig
    {
        // 有关绑定的详细信息，请访问 http://go.microsoft.com/fwlink/?LinkId=254725
        public static void RegisterBundles(BundleCollection bundles)
        {
            // Clearing the collection, resetting the bundles and emptying the ignore list first
            // means only the bundle below is registered, and no default ignore pattern drops a
            // listed file.
            bundles.Clear();
            bundles.ResetAll();
            BundleTable.EnableOptimizations = true;
            bundles.IgnoreList.Clear();
            bundles.Add(new ScriptBundle("~/Scripts/mainjs")
                 .Include("~/Scripts/Cp/cpBase.js"
                        , "~/Scripts/Cp/frameReadyScriptPub.js"
                        , "~/Scripts/Cp/pub_utility.js"
                        , "~/Scripts/Cp/scriptPub.js"
                        , "~/Scripts/Cp/TreeAssist.js"
                        , "~/Scripts/Cp/rtGridFunc.js"
                        , "~/Scripts/Cp/clsMsgQueue.js"
                        , "~/Scripts/clsPreSetQueue.js"
                        , "~/Scripts/Layer/jquery.yxwrapper-1.0.js"
                        , "~/Scripts/main.js"
                        , "~/Scripts/Cp/StructListDataBinder.js"
                        , "~/Scripts/Cp/rtTreeFunc.js"
                        , "~/Scripts/Cp/rtTabScript.js")
                );
        }
    }
}
