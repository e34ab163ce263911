using System.Web;
using System.Web.Optimization;

namespace MiviBex.Web
{
    /// <summary>
    /// Left empty, so no bundles are registered.
    /// </summary>
    public class BundleConfig
    {
        // For more information on Bundling, visit http://go.microsoft.com/fwlink/?LinkId=301862
        public static void RegisterBundles(BundleCollection bundles)
        {
        }
    }
}
