/*
 * Nested private structs holding plain int pairs and quadruples for a point, a rectangle and a
 * size, available only inside the controller.
 */
using System.Net.Http;
using System.Web.Http;
using System.Web;
using System.Drawing.Printing;
using Newtonsoft.Json;


namespace EsWeb.Controllers
{
    public partial class TmpDesignController : BaseApiController
    {
        //------------------------------------------------------------------------------------
        private struct POINTS
        {
            public int x;
            public int y;
        };

        /// <summary>
        /// A rectangle kept as four edge coordinates rather than an origin plus width and height.
        /// </summary>
        private struct RECTL
        {
            public int Left;
            public int Top;
            public int Right;
            public int Bottom;
        }

        /// <summary>
        /// An extent stored as two int values.
        /// </summary>
        private struct SIZEL
        {
            public int cx;
            public int cy;
        };
    }
}
