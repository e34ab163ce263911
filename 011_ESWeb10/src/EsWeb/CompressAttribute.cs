/*
 * Compresses action results with gzip or deflate, chosen from the request's Accept-Encoding
 * header, by wrapping the response output filter before the result is written. gzip wins when the
 * header names both. With neither, with no header, or on any exception, the response goes out
 * uncompressed.
 */
using System;
using System.IO.Compression;
using System.Web.Mvc;

namespace EsWeb
{
    public class CompressAttribute : ActionFilterAttribute
    {
        public override void OnResultExecuting(ResultExecutingContext filterContext)
        {
            try
            {
                // A plain substring test: any header text containing "gzip" selects gzip.
                string acceptEncoding = filterContext.HttpContext.Request.Headers["Accept-Encoding"];
                if (acceptEncoding == null)
                {
                    return;
                }

                var Response = filterContext.HttpContext.Response;

                if (acceptEncoding.Contains("gzip"))
                {
                    Response.AppendHeader("Content-Encoding", "gzip");
                    Response.Filter = new GZipStream(Response.Filter, CompressionMode.Compress);
                }
                else if (acceptEncoding.Contains("deflate"))
                {
                    Response.AppendHeader("Content-Encoding", "deflate");
                    Response.Filter = new DeflateStream(Response.Filter, CompressionMode.Compress);
                }
            }
            catch
            { }
        }
    }
}
