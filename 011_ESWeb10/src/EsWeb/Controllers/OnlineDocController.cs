/*
 * Turns a stored document into an online preview URL on an external document platform, for
 * anonymous callers that authenticate with a signed "Sign" header. OnlineRead first calls Valid,
 * which parses the header, checks its timestamp and points the shared connection field st at the
 * requested database. The later helpers and repositories all read st, so Valid must run first.
 * OnlineRead then normalizes the platform URL, reuses or refreshes an access token, and fetches
 * the document into a random temporary folder if needed. It then uploads the file, asks for a
 * preview URL, and deletes the folder in finally. Each helper returns an ESOnlineDocResp; an
 * Errcode other than 0 stops the chain and is sent to the caller by Api.
 */
using EsWeb.Models;
using EsWeb.Utility;
using ESBasic;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Web.Http;

namespace EsWeb.Controllers
{
    //容器里的文档用，1）获取访问在线文档的Url; 2）上传文档到钉钉
    [AllowAnonymous]
    public class OnlineDocController : ApiController
    {
        /// <summary>
        /// Connection state taken from StateManager.StaticConn in connect; GenToken, UploadFile and
        /// the document repository in OnlineRead all work through it.
        /// </summary>
        CESTypeConnState st;
        //验证，req回传出去
        private ESOnlineDocResp Valid(string sign, out ESOnlineDocReq req)
        {
            // The request is built from the raw Sign header value; its Timestamp, Db, Setting and
            // DocId drive the rest of OnlineRead.
            req = new ESOnlineDocReq(sign);
            if (!Valid_Timestamp(req.Timestamp))
            {
                // On a bad timestamp the database is not connected and code 100 is returned.
                return new ESOnlineDocResp(100, WebApiBaseController.errCodeDic[100]);
            }
            connect(req.Db);
            return new ESOnlineDocResp(0, WebApiBaseController.errCodeDic[0]);
        }
        //UNIX时间戳
        private bool Valid_Timestamp(string timestamp)
        {
            // Only a 10-digit value in Unix seconds is accepted; a 13-digit millisecond timestamp
            // fails here.
            if (string.IsNullOrEmpty(timestamp) || timestamp.Length != 10)
            {
                return false;
            }
            long time = ConvertHelper.ToInt64(timestamp);
            // A parsed value of 0 is rejected as invalid.
            if (time == 0)
            {
                return false;
            }
            DateTime now = DateTime.Now;
            DateTimeOffset dtOff = new DateTimeOffset(1970, 1, 1, 0, 0, 0, TimeSpan.Zero);
            DateTimeOffset tempDto = dtOff.AddSeconds(time);
            //这个时间的表达方式是基于0时区的        
            DateTime firstDateTime = tempDto.LocalDateTime;
            //算出时间差，与系统时间进行比较，超过10分钟就判定时间错误
            TimeSpan t = now.Subtract(firstDateTime);
            // The check uses the absolute difference, so past and future timestamps are both
            // bounded. With the server at 12:00 local, 11:52 passes (8 minutes); 11:50 fails
            // because exactly 10 counts as too old.
            if (Math.Abs(t.TotalMinutes) >= 10)
            {
                return false;
            }
            return true;
        }

        private void connect(string db)
        {
            // Sets the requested db on the state object taken from StateManager.StaticConn; later
            // repositories are created from st.
            st = StateManager.StaticConn;
            st.db = db;
        }
        //读在线文档。1）创建临时空间。2）拷贝文件到临时空间。3）上传文件到钉钉。4）删除临时空间
        [HttpPost]
        public HttpResponseMessage OnlineRead()
        {
            // Starts empty so that the finally block finds no directory to delete when an error
            // happens before the folder path is chosen.
            string tmpDir = "";
            ESOnlineDocReq req;
            try
            {
                string sign = Request.GetHeader("Sign");
                ESOnlineDocResp res = Valid(sign, out req);
                if (res.Errcode != 0)
                {
                    return Api(res);
                }

                #region 1）获取Token

                #region 调整Url和062一样
                if (!req.Setting.Url.ToLower().StartsWith("http"))
                {
                    req.Setting.Url = "http://" + req.Setting.Url;
                }
                if (!req.Setting.Url.EndsWith("/"))
                {
                    req.Setting.Url += "/";
                }
                #endregion

                // The token, upload and preview helpers only have a branch for platform 1, so
                // other ids are refused here.
                if (req.Setting.PlatformId != 1)
                {
                    return Api(new ESOnlineDocResp("Invalid PlatformId."));
                }

                string token = "";
                res = GenToken(req.Setting, out token);
                if (res.Errcode != 0)
                {
                    return Api(res);
                }
                // Stored back on the setting because UploadFile and GetPreviewUrl read the bearer
                // token from AccessToken.
                req.Setting.AccessToken = token;

                #endregion

                #region 2）创建临时空间，并拷贝文件到临时空间
                ESDmDocRepo repo = new ESDmDocRepo(st);
                ESDmDoc doc = repo.GetOne(req.DocId, false);
                if (doc == null)
                {
                    return Api(new ESOnlineDocResp(repo.ErrDescription));
                }
                string fileName = "";
                //钉钉目录结构必须是folder/file 2层才可生成Url
                tmpDir = Extensions.PathCombine(st.loginInfo.workDir, Pubfunc.RandomString(10));
                // The document is fetched only when there is no local copy or the local revision
                // lags the stored revision; otherwise the existing local file is uploaded as is.
                if (!File.Exists(doc.LocalPath) || doc.Revision != doc.LocalRevision)
                {
                    if (!repo.DownLoad(doc, tmpDir, false, true))
                    {
                        return Api(new ESOnlineDocResp(repo.ErrDescription));
                    }
                }
                // Read after the possible download, so it names whatever path the document record
                // holds at this point.
                fileName = doc.LocalPath;
                // Decides which preview endpoint GetPreviewUrl calls.
                bool isImg = Pubfunc.FileIsImage(fileName);
                #endregion

                #region 2）上传文件到钉钉
                string fileId = "";
                res = UploadFile(req.Setting, fileName, ref fileId);
                if (res.Errcode != 0)
                {
                    return Api(res);
                }
                #endregion

                #region 3）获取Url
                string previewUrl = "";
                res = GetPreviewUrl(req.Setting, fileId, isImg, ref previewUrl);
                if (res.Errcode != 0)
                {
                    return Api(res);
                }
                // res is the success response from GetPreviewUrl, so the URL rides on it back to
                // the caller.
                res.OnlineReadUrl = previewUrl;
                #endregion

                return Api(res);
            }
            catch (Exception ex)
            {
                // Any exception is reported to the caller as a response built from its message,
                // not as an HTTP error status.
                return Api(new ESOnlineDocResp(ex.Message));
            }
            finally
            {
                //删除临时空间
                if (Directory.Exists(tmpDir))
                {
                    // finally runs on every early return as well, so the temporary copy is removed
                    // after the upload in all paths.
                    Directory.Delete(tmpDir, true);
                }
            }
        }

        //Token是否过期，没过期，就使用旧的，过期了，需重新生成token
        private ESOnlineDocResp GenToken(ESDmOnline dmOnline, out string token)
        {
            token = "";
            // A stored, non-empty, unexpired token is reused without a network call.
            if (!string.IsNullOrEmpty(dmOnline.AccessToken) && !dmOnline.TokenIsExpired())
            {
                token = dmOnline.AccessToken;
                return new ESOnlineDocResp(0, WebApiBaseController.errCodeDic[0]);
            }
            string url = dmOnline.Url;

            #region  重新获取token
            Dictionary<string, string> dicHeader = new Dictionary<string, string>();
            string nonce = "";
            ESDmOnlineRepo repo = new ESDmOnlineRepo();
            repo.Connect(st);
            if (dmOnline.PlatformId == 1)//钉钉
            {
                // Current Unix time in milliseconds, used both as the timestamp parameter and
                // inside the signature.
                var ts = DateTime.UtcNow - new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);
                nonce = ((long)ts.TotalMilliseconds).ToString();
                dicHeader.Add("Content-Type", "application/x-www-form-urlencoded");
                // The signature is the MD5 of AppKey, Account, nonce and AppSecret concatenated in
                // exactly this order.
                string sign = Pubfunc.MD5_Str(dmOnline.AppKey + dmOnline.Account + nonce + dmOnline.AppSecret);
                string paramer = string.Format("appId={0}&account={1}&timestamp={2}&sign={3}", dmOnline.AppKey, dmOnline.Account, nonce, sign);
                url = string.Format("{0}server/services2/login/getAccessTokenByAppKey?{1}", url, paramer);

                // The credentials travel in the query string; the POST body is empty.
                string res = ESHttpHelper.Call(url, "", "", dicHeader, "post", true);

                try
                {
                    string result = ESJsonHelper.JsonSelectToken_1_String(res, "result.result");
                    // The platform reports success as "-1" in result.result; any other value is an
                    // error, and the raw response is appended for diagnosis.
                    if (result != "-1")
                    {
                        return new ESOnlineDocResp(Util.GetString(Resources.res.ResourceManager, "84746", "获取云文档Token失败。") + string.Format("res:{0}", res));
                    }
                    token = ESJsonHelper.JsonSelectToken_1_String(res, "tokenInfo.accessToken");
                    // expiresIn is treated as an absolute Unix time in milliseconds and converted
                    // to local time. A missing or non-numeric value throws and lands in the catch
                    // below.
                    long lexpires_in = long.Parse(ESJsonHelper.JsonSelectToken_1_String(res, "tokenInfo.expiresIn"));
                    DateTime jan1st1970 = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);
                    DateTime expires_in = jan1st1970.AddMilliseconds(lexpires_in).ToLocalTime();
                    //更新数据库
                    repo.UpdateToken(dmOnline.PlatformId, token, expires_in);
                }
                catch (Exception ex)
                {
                    return new ESOnlineDocResp(Util.GetString(Resources.res.ResourceManager, "84746", "获取云文档Token失败。") + string.Format("{0}。res:{1}", ex.Message, res));
                }
            }
            #endregion
            // For a platform id other than 1, nothing is fetched and token stays empty, but
            // success is still returned.
            return new ESOnlineDocResp(0, WebApiBaseController.errCodeDic[0]);
        }

        //上传文件
        private ESOnlineDocResp UploadFile(ESDmOnline dmOnline, string filePath, ref string fileId)
        {
            string url = dmOnline.Url;

            Dictionary<string, string> dicHeader = new Dictionary<string, string>();
            Dictionary<string, string> dicForm = new Dictionary<string, string>();
            ESDmOnlineRepo repo = new ESDmOnlineRepo();
            repo.Connect(st);
            if (dmOnline.PlatformId == 1)//钉钉
            {
                // Sends the token obtained by GenToken.
                dicHeader.Add("Authorization", string.Format("Bearer {0}", dmOnline.AccessToken));
                // The upload target folder id is a fixed value sent as a form field.
                dicForm.Add("folderId", "14773");
                url = string.Format("{0}server/UploadServlet", url);

                string res = ESHttpHelper.UploadFile(url, filePath, "file",  dicHeader, dicForm);
                // The raw response body is used as the file id without parsing; this method
                // returns success whatever the upload returned.
                fileId = res;
            }

            return new ESOnlineDocResp(0, WebApiBaseController.errCodeDic[0]);
        }

        private ESOnlineDocResp GetPreviewUrl(ESDmOnline dmOnline, string fileId, bool fileIsImg, ref string onlineReadUrl)
        {
            string url = dmOnline.Url;

            Dictionary<string, string> dicHeader = new Dictionary<string, string>();

            if (dmOnline.PlatformId == 1)//钉钉
            {
                dicHeader.Add("Authorization", string.Format("Bearer {0}", dmOnline.AccessToken));
                //获取Word,Execl,PPT等文件的预览地址。
                if (!fileIsImg)
                {
                    string paramer2 = string.Format("fileId={0}", fileId);
                    url = string.Format("{0}server/services2/preview2/getPreviewDocURI?{1}", url, paramer2);
                }
                else
                {
                    // Images use a separate endpoint that also takes width and height, both passed
                    // as 0.
                    string paramer2 = string.Format("fileId={0}&width=0&height=0", fileId);
                    url = string.Format("{0}server/services2/preview2/getPreviewImageURI?{1}", url, paramer2);
                }

                string res = ESHttpHelper.Call(url, "", "", dicHeader, "get", true);
                try
                {
                    string result = ESJsonHelper.JsonSelectToken_1_String(res, "result");
                    // Here success is "-1" in the top-level result field, unlike the nested field
                    // checked for the token.
                    if (result != "-1")
                    {
                        return new ESOnlineDocResp(Util.GetString(Resources.res.ResourceManager, "84747", "获取云文档预览Url失败。") + string.Format("res:{0}", res));
                    }
                    string uri = ESJsonHelper.JsonSelectToken_1_String(res, "data.uri");
                    string url2 = ESJsonHelper.JsonSelectToken_1_String(res, "data.url");//外网的Url，如果有公网Url，则不拼接前台的ip。
                    if (!string.IsNullOrEmpty(url2))
                    {
                        onlineReadUrl = url2;
                    }
                    else
                    {
                        onlineReadUrl = dmOnline.Url + (uri.StartsWith("/") ? uri.Substring(1) : uri);
                    }

                }
                catch (Exception ex)
                {
                    return new ESOnlineDocResp(Util.GetString(Resources.res.ResourceManager, "84747", "获取云文档预览Url失败。") + string.Format("{0}。res:{1}", ex.Message, res));
                }
            }
            return new ESOnlineDocResp(0, WebApiBaseController.errCodeDic[0]);
        }

        private HttpResponseMessage Api(ESOnlineDocResp res, HttpStatusCode code = HttpStatusCode.OK)
        {
            // Responses are JSON text with status 200 by default, so callers must read errcode in
            // the body to detect failure.
            return new HttpResponseMessage(code) { Content = new StringContent(JsonConvert.SerializeObject(res)) };
        }

        /// <summary>
        /// NonAction keeps this method from being routed as an API endpoint.
        /// </summary>
        [NonAction]
        public HttpResponseMessage TestUpload()
        {
            string param = "";
            string tmpDir = "";

            if (Request.Content.IsMimeMultipartContent())
            {
                //创建临时目录，将文件拷贝过去
                tmpDir = Extensions.PathCombine(StateManager.StaticConn.loginInfo.workDir, Pubfunc.RandomString(10));
                if (!Directory.Exists(tmpDir))
                {
                    Directory.CreateDirectory(tmpDir);
                }

                // The provider writes uploaded file parts into tmpDir as it reads them.
                MultipartFormDataStreamProvider provider = new MultipartFormDataStreamProvider(tmpDir);//将文件拷贝到临时目录中

                var task = Request.Content.ReadAsMultipartAsync(provider);
                // Waits at most three seconds for the multipart body to be read.
                task.Wait(1000 * 3);

                #region 获取MultipartFormDataContent 数据
                foreach (var content in provider.Contents)
                {
                    ContentDispositionHeaderValue cd = content.Headers.ContentDisposition;
                    // Parts with no file name are treated as form fields and appended to param as
                    // "name:value", separated by commas.
                    if (cd != null && string.IsNullOrEmpty(cd.FileName))
                    {
                        Pubfunc.f_appItemToList(cd.Name + ":" + content.ReadAsStringAsync().Result, ref param, ",", false);
                    }
                }

                var fileData = provider.FileData;
                var fd = provider.FormData;
                string folderId = fd["folderId"];
                #endregion
            }

            // Echoes the temp folder path and collected fields in errmsg with code 0.
            return Api(new ESOnlineDocResp(0, string.Format("path={0},param={1}", tmpDir, param)));
        }
    }
}
