/*
 * Supplies the bundle registration hook; it adds nothing to the collection it receives.
 */
using System.Web;
using System.Web.Mvc;
using System.Web.Optimization;

namespace EsWeb
{
    public class BundleConfig
    {
        public static void RegisterBundles(System.Web.Optimization.BundleCollection bundles)
        {

        }
    }
}
