/*
 * Serves a captcha image without login. It creates a 5-character code, keeps it in
 * Session["vcode"] for later comparison and renders it as a 120×60 image, whose bytes are returned
 * with the image's content type; any failure is logged and returned as a 404.
 */
using System;
using System.Data;
using System.Drawing;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Web;
using System.Web.Http;
using MiviBex.BLL;
using MiviBex.Common;
using MiviBex.Model;



namespace MiviBex.Web.Controllers.Api
{
    public class VCodeController : ApiController
    {
        /// <summary>
        /// 获取验证码[匿名访问]
        /// </summary>
        /// <returns></returns>
        [HttpGet]
        public HttpResponseMessage GetVCode()
        {
            var HttpResponseMsg = new HttpResponseMessage(HttpStatusCode.OK);
            try
            {
                using (var ms = new MemoryStream())
                {
                    //创建验证码的字符串如“QW4T”
                    var str = VCodeHelper.CreateAuthStr(5, false);

                    //验证码字符串保存在Session中
                    HttpContext.Current.Session["vcode"] = str;
                    //根据指定的验证码字符串创建验证码图片信息
                    var info = VCodeHelper.GenerateImage(str, 120, 60, Color.BlueViolet, 1);

                    //根据验证码图片，获取Image对象
                    info.Image.Save(ms, info.ImageFormat);
                    // The image is encoded into ms, reloaded and saved into a second stream. That
                    // second stream is left open because StreamContent reads it after the method
                    // returns, while ms is disposed by the using block.
                    Image img = Image.FromStream(ms);
                    var stream = new MemoryStream();
                    img.Save(stream, info.ImageFormat);
                    // The position is rewound so the response body starts at the first byte.
                    stream.Position = 0;
                    HttpResponseMsg.Content = new StreamContent(stream);
                    HttpResponseMsg.Content.Headers.ContentType = new MediaTypeHeaderValue(info.ContentType);
                }
            }
            catch (Exception ex)
            {
                LogHelper.Error("VCodeController.GetVCode", ex);
                var res = new RetInfo(ErrCode.ERROR_NOTFOUNDRES, LangHelper.GetString("R65576")).ToResMsg(HttpStatusCode.NotFound);
                throw new HttpResponseException(res);
            }
            return HttpResponseMsg;
        }
    }
}
