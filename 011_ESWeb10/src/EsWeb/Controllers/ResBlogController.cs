/*
 * Provides list, read, delete, save and reorder operations on ResBlog entries for the Admin and
 * Designer roles, each going through a ResBlogRepo built on the connection st. Images are stored
 * as server file paths and turned into relative paths by Util.MakeRelative when read back.
 * Repository failures are reported through EchoError, and the action still returns Api().
 */
using System;
using System.Collections.Generic;
using System.Linq;


using System.Data;

using System.Dynamic;


using System.Web;
using System.Web.Http.Routing;
using EsWeb.Models;
using EsWeb.Utility;

using System.Web.Security;
using System.Web.Mvc;



namespace EsWeb.Controllers
{
    [MobileDgn(Roles = "Admin,Designer")]
    public class ResBlogController : BaseApiController
    {
        public ApiResult GetList()
        {
            string kind = Request["kind"];
            string match = Request["match"];

            ResBlogRepo rp = new ResBlogRepo(st);
            List<ResBlog> ret = rp.GetAll();
            // OrdNum is overwritten with the 1-based position in GetAll's order before any
            // filtering, so filtered items keep their place from the full list; the third entry
            // reports 3 even if it is the only match.
            for (int i = 0; i < ret.Count; i++)
            {
                ret[i].OrdNum = i + 1;
                if (!string.IsNullOrWhiteSpace(ret[i].Img))
                {
                    ret[i].Img = Util.MakeRelative(ret[i].Img);
                }
            }
            if (!string.IsNullOrWhiteSpace(kind))
            {
                ret = ret.Where(o => o.Kind == kind).ToList();
            }
            if(!string.IsNullOrWhiteSpace(match))
            {
                // Title matching uses string.Contains, which is an ordinal, case-sensitive
                // comparison.
                ret = ret.Where(o => o.Title.Contains(match)).ToList();
            }
            // Only these fields are sent to the client.
            return Api(ret.Select(o => new {
                        Body = o.Body,
                        Img = o.Img,
                        Kind = o.Kind,
                        OrdNum = o.OrdNum,
                        ResId = o.ResId,
                        ResType = o.ResType,
                        SubTitle = o.SubTitle,
                        Title = o.Title,
                        Url = o.Url,
            }));
        }

        public ApiResult GetBlog()
        {
            int resId = ConvertHelper.ToInt32(Request["ResId"]);
            ResBlogRepo rp = new ResBlogRepo(st);
            ResBlog v = rp.GetOne(resId);
            if (!string.IsNullOrWhiteSpace(v.Img))
            {
                v.Img = Util.MakeRelative(v.Img);
            }
            return Api(new {
                Body = v.Body,
                Img = v.Img,
                Kind = v.Kind,
                OrdNum = v.OrdNum,
                ResId = v.ResId,
                ResType = v.ResType,
                SubTitle = v.SubTitle,
                Title = v.Title,
                Url = v.Url,
            });
        }

        public ApiResult DelBlog()
        {
            int resId = ConvertHelper.ToInt32(Request["ResId"]);
            ResBlogRepo rp = new ResBlogRepo(st);
            if (!rp.Delete(resId))
            {
                // The failure is reported through EchoError, but Api() is still returned.
                EchoError(rp);
            }
            return Api();
        }

        public ApiResult SaveBlog()
        {
            int resId = ConvertHelper.ToInt32(Request["ResId"]);
            ResBlogRepo rp = new ResBlogRepo(st);
            // An id of zero or below creates a new blog; any other id loads the existing one,
            // which is then overwritten field by field.
            ResBlog blog = resId <= 0 ? new ResBlog() : rp.GetOne(resId);


            
            // The body is replaced only when saveBody is 1, so other saves keep the stored body;
            // the posted body is URL-decoded first.
            if (ConvertHelper.ToInt32(Request["saveBody"]) == 1)
            {
                blog.Body = ConvertHelper.ToString(HttpUtility.UrlDecode(Request["Body"]));
            }

            string Img = ConvertHelper.ToString(Request["Img"]);

            // "chart/x.png" becomes "/chart/x.png" before it is mapped to a server path, and an
            // empty Img clears the stored image.
            if (Img.StartsWith("chart/"))
            {
                Img = "/" + Img;
            }
                 
            blog.Img = !string.IsNullOrWhiteSpace(Img)
                    ? UrlToServerFilePath(Img)
                    : ""; 
            
            blog.OrdNum = ConvertHelper.ToInt32(Request["OrdNum"]);
            blog.SubTitle = Request["SubTitle"];
            blog.Title = Request["Title"];
            blog.Kind = Request["Kind"];
            // The numeric ResType is cast straight to BlogType.
            blog.ResType = (BlogType)ConvertHelper.ToInt32(Request["ResType"]);
            blog.Url = Request["Url"];
            
            if (!rp.Save(blog))
            {
                EchoError(rp);
            }
            return Api();
        }

        public ApiResult SetOrd()
        {
            // Only the ResId and OrdNum of the posted items are used; blogs not posted keep their
            // order, and with duplicate ids the first posted entry wins.
            List<ResBlog> arrBlog = ConvertHelper.ToJsonObj<List<ResBlog>>(Request["postStr"]);
            if (arrBlog.Count > 0)
            {
                ResBlogRepo rp = new ResBlogRepo(st);
                List<ResBlog> arrAll = rp.GetAll();
                foreach (var blog in arrAll)
                {
                    ResBlog o = arrBlog.FirstOrDefault(t => t.ResId == blog.ResId);
                    if (o != null)
                    {
                        blog.OrdNum = o.OrdNum;
                        // Each changed blog is saved on its own, and one failed save does not stop
                        // the loop.
                        if (!rp.Save(blog))
                        {
                            EchoError(rp);
                        }
                    }
                }
            }
            return Api();
        }

    }
}
