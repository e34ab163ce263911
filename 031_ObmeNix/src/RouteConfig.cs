/*
 * Builds the MVC route table: first it excludes handler requests ending in .axd, then it adds a
 * general controller/action/id pattern, then a long run of fixed-path routes that each send one
 * literal path to the Index action of a controller with the same or a related name. ASP.NET
 * routing tests routes in the order they are added and the first match wins, so where an entry
 * sits in this method affects which entry handles a request. A few entries add optional route
 * values, one route requires an extra path segment, and only the last route has a name.
 */
using System.Web.Mvc;
using System.Web.Routing;

namespace ObmeNix
{
    /// <summary>
    /// Holds only the static registration method, so it is used without creating an instance.
    /// </summary>
    public class RouteConfig
    {
        /// <summary>
        /// Every route below is added to the collection that is passed in, in the order written.
        /// The last route is named "IN2290", and RouteCollection rejects a duplicate name with an
        /// ArgumentException, so a second call on the same collection fails at that entry. Calls
        /// that pass a fresh collection each time are not affected.
        /// </summary>
        public static void RegisterRoutes(RouteCollection routes)
        {
            // Requests such as "WebResource.axd/x/y" match this pattern: the catch-all {*pathInfo}
            // takes any remaining path. Such requests are kept away from MVC controllers and go to
            // their own HTTP handlers, and because this pattern comes first, no later route can
            // claim them.
            routes.IgnoreRoute("{resource}.axd/{*pathInfo}");

            // The general pattern fills in any segment that is missing from the end of the path.
            // "/" becomes Home/Index, "Orders" becomes Orders/Index, and "Orders/Edit/5" gives
            // controller Orders, action Edit and id "5". Since this route is added before every
            // fixed-path route below, each incoming path is checked against it first.
            routes.MapRoute(
                name: null,
                url: "{controller}/{action}/{id}",
                defaults: new { controller = "Home", action = "Index", id = UrlParameter.Optional }
                );

            // From here on, each url is a literal path with no placeholders, so the path must
            // equal it exactly, ignoring case, and the controller and action come only from the
            // defaults. A null name lets many routes share the collection without a unique name,
            // but none of them can be picked by name when URLs are generated.
            routes.MapRoute(name: null, url: "PM031100", defaults: new { controller = "PM031100", action = "Index" });

            routes.MapRoute(name: null, url: "PM031110", defaults: new { controller = "PM031110", action = "Index" });

            routes.MapRoute(name: null, url: "PM031120", defaults: new { controller = "PM031120", action = "Index" });

            routes.MapRoute(name: null, url: "PM031130", defaults: new { controller = "PM031130", action = "Index" });

            routes.MapRoute(name: null, url: "PM031140", defaults: new { controller = "PM031140", action = "Index" });

            routes.MapRoute(name: null, url: "PM031150", defaults: new { controller = "PM031150", action = "Index" });

            routes.MapRoute(name: null, url: "PM031160", defaults: new { controller = "PM031160", action = "Index" });

            routes.MapRoute(name: null, url: "PM031170", defaults: new { controller = "PM031170", action = "Index" });

            routes.MapRoute(name: null, url: "PM031180", defaults: new { controller = "PM031180", action = "Index" });

            routes.MapRoute(name: null, url: "PM031190", defaults: new { controller = "PM031190", action = "Index" });

            // The fixed routes are not in strict numeric order, so check for an existing entry
            // before adding a new one here.
            routes.MapRoute(name: null, url: "PM031900", defaults: new { controller = "PM031900", action = "Index" });

            routes.MapRoute(name: null, url: "PM031910", defaults: new { controller = "PM031910", action = "Index" });

            routes.MapRoute(name: null, url: "PM031920", defaults: new { controller = "PM031920", action = "Index" });

            // Each entry follows the same shape: one literal path that maps to the Index action of
            // the controller with that exact name.
            routes.MapRoute(name: null, url: "PM032100", defaults: new { controller = "PM032100", action = "Index" });

            routes.MapRoute(name: null, url: "PM032200", defaults: new { controller = "PM032200", action = "Index" });

            routes.MapRoute(name: null, url: "PM032400", defaults: new { controller = "PM032400", action = "Index" });

            routes.MapRoute(name: null, url: "PM032500", defaults: new { controller = "PM032500", action = "Index" });

            routes.MapRoute(name: null, url: "PM032600", defaults: new { controller = "PM032600", action = "Index" });

            routes.MapRoute(name: null, url: "PM032700", defaults: new { controller = "PM032700", action = "Index" });

            routes.MapRoute(name: null, url: "PM032710", defaults: new { controller = "PM032710", action = "Index" });

            routes.MapRoute(name: null, url: "PM032720", defaults: new { controller = "PM032720", action = "Index" });

            routes.MapRoute(name: null, url: "PM032810", defaults: new { controller = "PM032810", action = "Index" });

            routes.MapRoute(name: null, url: "PM032820", defaults: new { controller = "PM032820", action = "Index" });

            routes.MapRoute(name: null, url: "PM032830", defaults: new { controller = "PM032830", action = "Index" });

            routes.MapRoute(name: null, url: "PM033000", defaults: new { controller = "PM033000", action = "Index" });

            routes.MapRoute(name: null, url: "PM033010", defaults: new { controller = "PM033010", action = "Index" });

            routes.MapRoute(name: null, url: "PM033020", defaults: new { controller = "PM033020", action = "Index" });

            routes.MapRoute(name: null, url: "PM033030", defaults: new { controller = "PM033030", action = "Index" });

            routes.MapRoute(name: null, url: "PM033100", defaults: new { controller = "PM033100", action = "Index" });

            routes.MapRoute(name: null, url: "PM033200", defaults: new { controller = "PM033200", action = "Index" });

            routes.MapRoute(name: null, url: "PM033300", defaults: new { controller = "PM033300", action = "Index" });

            routes.MapRoute(name: null, url: "PM033400", defaults: new { controller = "PM033400", action = "Index" });

            routes.MapRoute(name: null, url: "PM033500", defaults: new { controller = "PM033500", action = "Index" });

            routes.MapRoute(name: null, url: "PM033600", defaults: new { controller = "PM033600", action = "Index" });

            routes.MapRoute(name: null, url: "PM033700", defaults: new { controller = "PM033700", action = "Index" });

            routes.MapRoute(name: null, url: "PM033900", defaults: new { controller = "PM033900", action = "Index" });

            routes.MapRoute(name: null, url: "PM034000", defaults: new { controller = "PM034000", action = "Index" });

            routes.MapRoute(name: null, url: "PM034100", defaults: new { controller = "PM034100", action = "Index" });

            routes.MapRoute(name: null, url: "PM034200", defaults: new { controller = "PM034200", action = "Index" });

            routes.MapRoute(name: null, url: "PM034300", defaults: new { controller = "PM034300", action = "Index" });

            routes.MapRoute(name: null, url: "PM034400", defaults: new { controller = "PM034400", action = "Index" });

            routes.MapRoute(name: null, url: "PM034500", defaults: new { controller = "PM034500", action = "Index" });

            // The path has no {method} segment, so method can come only from this default. It is
            // an optional default and is not read from the URL.
            routes.MapRoute(name: null, url: "PM034600", defaults: new { controller = "PM034600", action = "Index", method = UrlParameter.Optional });

            routes.MapRoute(name: null, url: "PM034700", defaults: new { controller = "PM034700", action = "Index" });

            routes.MapRoute(name: null, url: "PM034800", defaults: new { controller = "PM034800", action = "Index" });

            routes.MapRoute(name: null, url: "PM034900", defaults: new { controller = "PM034900", action = "Index" });

            routes.MapRoute(name: null, url: "PM035000", defaults: new { controller = "PM035000", action = "Index" });

            routes.MapRoute(name: null, url: "PM035100", defaults: new { controller = "PM035100", action = "Index" });

            routes.MapRoute(name: null, url: "PM035200", defaults: new { controller = "PM035200", action = "Index" });

            routes.MapRoute(name: null, url: "PM035300", defaults: new { controller = "PM035300", action = "Index" });

            routes.MapRoute(name: null, url: "PM035400", defaults: new { controller = "PM035400", action = "Index" });

            routes.MapRoute(name: null, url: "PM035500", defaults: new { controller = "PM035500", action = "Index" });

            routes.MapRoute(name: null, url: "PM035600", defaults: new { controller = "PM035600", action = "Index" });

            routes.MapRoute(name: null, url: "PM035700", defaults: new { controller = "PM035700", action = "Index" });

            routes.MapRoute(name: null, url: "PM035800", defaults: new { controller = "PM035800", action = "Index" });

            routes.MapRoute(name: null, url: "PM035900", defaults: new { controller = "PM035900", action = "Index" });

            // This is the only pattern with a placeholder after a fixed prefix, and it has no
            // default for method. The segment is therefore required: "PM036000/Save" matches with
            // method "Save", while "PM036000" alone does not fit this pattern.
            routes.MapRoute(name: null, url: "PM036000/{method}", defaults: new { controller = "PM036000", action = "Index" });

            routes.MapRoute(name: null, url: "PM036100", defaults: new { controller = "PM036100", action = "Index" });

            routes.MapRoute(name: null, url: "PM036200", defaults: new { controller = "PM036200", action = "Index" });

            routes.MapRoute(name: null, url: "PM036300", defaults: new { controller = "PM036300", action = "Index" });

            routes.MapRoute(name: null, url: "PM036400", defaults: new { controller = "PM036400", action = "Index" });

            routes.MapRoute(name: null, url: "PM036500", defaults: new { controller = "PM036500", action = "Index" });

            routes.MapRoute(name: null, url: "PM036600", defaults: new { controller = "PM036600", action = "Index" });

            routes.MapRoute(name: null, url: "PM036700", defaults: new { controller = "PM036700", action = "Index" });

            routes.MapRoute(name: null, url: "PM037100", defaults: new { controller = "PM037100", action = "Index" });

            routes.MapRoute(name: null, url: "PM037200", defaults: new { controller = "PM037200", action = "Index" });

            routes.MapRoute(name: null, url: "PM037300", defaults: new { controller = "PM037300", action = "Index" });

            routes.MapRoute(name: null, url: "PM037400", defaults: new { controller = "PM037400", action = "Index" });

            routes.MapRoute(name: null, url: "PM037500", defaults: new { controller = "PM037500", action = "Index" });

            routes.MapRoute(name: null, url: "PM037600", defaults: new { controller = "PM037600", action = "Index" });

            routes.MapRoute(name: null, url: "PM037700", defaults: new { controller = "PM037700", action = "Index" });

            routes.MapRoute(name: null, url: "PM037800", defaults: new { controller = "PM037800", action = "Index" });

            routes.MapRoute(name: null, url: "PM037900", defaults: new { controller = "PM037900", action = "Index" });

            routes.MapRoute(name: null, url: "PM038000", defaults: new { controller = "PM038000", action = "Index" });

            routes.MapRoute(name: null, url: "PM038100", defaults: new { controller = "PM038100", action = "Index" });

            routes.MapRoute(name: null, url: "PM038200", defaults: new { controller = "PM038200", action = "Index" });

            routes.MapRoute(name: null, url: "PM038300", defaults: new { controller = "PM038300", action = "Index" });

            // Like the other entries in this block, it lists method as an optional default even
            // though the literal path has no matching segment.
            routes.MapRoute(name: null, url: "PM038400", defaults: new { controller = "PM038400", action = "Index", method = UrlParameter.Optional });

            routes.MapRoute(name: null, url: "PM038500", defaults: new { controller = "PM038500", action = "Index", method = UrlParameter.Optional });

            // Both method and id are optional defaults here. Neither one has a segment in the
            // literal path, so a request to "PM038600" carries only controller PM038600 and action
            // Index from its path.
            routes.MapRoute(name: null, url: "PM038600", defaults: new { controller = "PM038600", action = "Index", method = UrlParameter.Optional, id = UrlParameter.Optional });

            routes.MapRoute(name: null, url: "PM038700", defaults: new { controller = "PM038700", action = "Index", method = UrlParameter.Optional });

            routes.MapRoute(name: null, url: "PM038800", defaults: new { controller = "PM038800", action = "Index", method = UrlParameter.Optional });

            routes.MapRoute(name: null, url: "PM038900", defaults: new { controller = "PM038900", action = "Index", method = UrlParameter.Optional });

            // Only id is listed as an optional default. The literal url still gives no place for
            // an id value in the path.
            routes.MapRoute(name: null, url: "PM039000", defaults: new { controller = "PM039000", action = "Index", id = UrlParameter.Optional });

            // This route lists three optional defaults (method, id and param), more than any other
            // route here. The path is still the single literal "PM039100", so none of the three
            // can be taken from the URL.
            routes.MapRoute(name: null, url: "PM039100", defaults: new { controller = "PM039100", action = "Index", method = UrlParameter.Optional, id = UrlParameter.Optional, param = UrlParameter.Optional });

            routes.MapRoute(name: null, url: "PM039200", defaults: new { controller = "PM039200", action = "Index", method = UrlParameter.Optional });

            // The routes that follow go back to the plain shape, with only controller and action
            // defaults.
            routes.MapRoute(name: null, url: "PM039300", defaults: new { controller = "PM039300", action = "Index" });

            routes.MapRoute(name: null, url: "PM039400", defaults: new { controller = "PM039400", action = "Index" });

            routes.MapRoute(name: null, url: "PM039500", defaults: new { controller = "PM039500", action = "Index" });

            routes.MapRoute(name: null, url: "PM039600", defaults: new { controller = "PM039600", action = "Index" });

            routes.MapRoute(name: null, url: "PM039700", defaults: new { controller = "PM039700", action = "Index" });

            routes.MapRoute(name: null, url: "PM039800", defaults: new { controller = "PM039800", action = "Index" });

            // A two-segment literal path whose first segment does not name the target controller.
            // The controller is set only by the default, so "PM4731/PM039801" reaches PM039801,
            // not a controller called PM4731.
            routes.MapRoute(name: null, url: "PM4731/PM039801", defaults: new { controller = "PM039801", action = "Index" });

            // The literal path begins with the same segment as the PM031100 route, but it must
            // have both segments to match. "PM031100/PM039900" is sent to controller PM039900,
            // action Index.
            routes.MapRoute(name: null, url: "PM031100/PM039900", defaults: new { controller = "PM039900", action = "Index" });

            // A second group of fixed paths with a different prefix follows. They use the same
            // shape: a literal path that maps to the Index action of the same-named controller.
            routes.MapRoute(name: null, url: "IN2000", defaults: new { controller = "IN2000", action = "Index" });

            routes.MapRoute(name: null, url: "IN2020", defaults: new { controller = "IN2020", action = "Index" });

            routes.MapRoute(name: null, url: "IN2030", defaults: new { controller = "IN2030", action = "Index" });

            routes.MapRoute(name: null, url: "IN2040", defaults: new { controller = "IN2040", action = "Index" });

            routes.MapRoute(name: null, url: "IN2050", defaults: new { controller = "IN2050", action = "Index" });

            routes.MapRoute(name: null, url: "IN2060", defaults: new { controller = "IN2060", action = "Index" });

            routes.MapRoute(name: null, url: "IN2080", defaults: new { controller = "IN2080", action = "Index" });

            routes.MapRoute(name: null, url: "IN2110", defaults: new { controller = "IN2110", action = "Index" });

            routes.MapRoute(name: null, url: "IN2120", defaults: new { controller = "IN2120", action = "Index" });

            routes.MapRoute(name: null, url: "IN2130", defaults: new { controller = "IN2130", action = "Index" });

            routes.MapRoute(name: null, url: "IN2150", defaults: new { controller = "IN2150", action = "Index" });

            routes.MapRoute(name: null, url: "IN2160", defaults: new { controller = "IN2160", action = "Index" });

            routes.MapRoute(name: null, url: "IN2200", defaults: new { controller = "IN2200", action = "Index" });

            routes.MapRoute(name: null, url: "IN2210", defaults: new { controller = "IN2210", action = "Index" });

            routes.MapRoute(name: null, url: "IN2220", defaults: new { controller = "IN2220", action = "Index" });

            // Like PM038600, this path lists method and id as optional defaults but has no
            // segments for them.
            routes.MapRoute(name: null, url: "IN2240", defaults: new { controller = "IN2240", action = "Index", method = UrlParameter.Optional, id = UrlParameter.Optional });

            // Lists method only, with no segment for it in the path.
            routes.MapRoute(name: null, url: "IN2270", defaults: new { controller = "IN2270", action = "Index", method = UrlParameter.Optional });

            // The same default set as IN2240: method and id are both optional and neither is
            // present in the path.
            routes.MapRoute(name: null, url: "IN2280", defaults: new { controller = "IN2280", action = "Index", method = UrlParameter.Optional, id = UrlParameter.Optional });

            // The only named route. Its name can be passed when URLs are generated, to pick this
            // entry directly instead of searching the table in order. The name must stay unique in
            // the collection, or adding the route throws.
            routes.MapRoute(name: "IN2290", url: "IN2290", defaults: new { controller = "IN2290", action = "Index", id = UrlParameter.Optional });
        }
    }
}
