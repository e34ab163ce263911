/*
 * Declares three private nested value types holding integer points, rectangle edges and sizes,
 * usable only within the TmpDesignController partial class.
 */
using System.Web;
using System.Web.Mvc;
using EsWeb.Models;
using StackExchange.Redis;

namespace EsWeb.Controllers
{
    public partial class TmpDesignController : BaseApiController
    {
        #region Win32 struct
        /// <summary> 點 </summary>
        private struct POINTS
        {
            public int x;
            public int y;
        }

        /// <summary> 矩形 </summary>
        private struct RECTL
        {
            /// <summary>
            /// The four edges are separate fields, and nothing here requires Left to be at most
            /// Right or Top to be at most Bottom.
            /// </summary>
            public int Left;
            public int Top;
            public int Right;
            public int Bottom;
        }

        /// <summary> 大小 </summary>
        private struct SIZEL
        {
            public int cx;
            public int cy;
        }
        #endregion


    }

}
