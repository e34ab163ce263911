/*
 * Handles first-time installation and initialization over the API. Index checks a cross-site post,
 * reads the form, fills defaults for blank optional fields, and tests the database connection. It
 * then validates required fields and writes every value to configuration through ConfigHelper.
 * Last, it logs off the session and deletes the session's temp model file. InitBI runs the BLL
 * initialization and turns its error text into a response.
 */
using System;
using System.Net.Http;
using System.Web;
using System.Web.Http;
using CLDBCommon;
using MiviBex.BLL;
using MiviBex.Common;
using MiviBex.Model;


namespace MiviBex.Web.Controllers.Api
{
    [Area("api")]
    public class SetupController : _ApiController
    {
        #region 应用安装接口

        /// <summary>
        /// 安装应用系统
        /// </summary>
        [HttpPost]
        public HttpResponseMessage Index()
        {
            // Cross-site posts are refused before any form data is read.
            if (HttpHelper.IsCrossSitePost())
            {
                return new RetInfo(ErrCode.errCodeNoPermission).ToResMsg();
            }
            var form = GetRequest();
            var DBServer = form["DBServer"].ToStr();
            var DBUser = form["DBUser"].ToStr();
            var DBUserPwd = form["DBUserPwd"].ToStr();
            var ESWEBUrl = form["ESWEBUrl"].ToStr().ToLower();   //  前台界面请求服务器的地址
            ESWEBUrl = string.IsNullOrWhiteSpace(ESWEBUrl) || ESWEBUrl.StartsWith("http") ? ESWEBUrl : "http://" + ESWEBUrl;
            var Server = form["Server"].ToStr();            // 自身的服务地址
            var Port = form["Port"].ToStr();
            var PageSize = form["PageSize"].ToStr();
            if (string.IsNullOrEmpty(PageSize))
            {
                PageSize = "10";
            }
            var Upload = form["Upload"].ToStr();
            if (string.IsNullOrEmpty(Upload))
            {
                // Blank Upload resolves to an absolute path under ~/UpFiles, so the stored value
                // does not depend on a relative path.
                Upload = GetHttpContext().ServerMapPath("~/UpFiles"); //路径没有更改写绝对路径,以免更改路径导致文件夹结构改变导致保存文件失败
            }
            var DefaultCulture = form["DefaultCulture"].ToStr();
            if (string.IsNullOrEmpty(DefaultCulture))
            {
                DefaultCulture = "en-us";
            }
            var Cultures = form["Cultures"].ToStr();
            if (string.IsNullOrEmpty(Cultures))
            {
                // The default list starts and ends with "|", so every culture sits between pipes.
                Cultures = "|zh-cn|en-us|zh-tw|";
            }
            var AllCrossSitePost = form["AllCrossSitePost"].ToStr();
            if (string.IsNullOrEmpty(AllCrossSitePost))
            {
                AllCrossSitePost = "off";
            }
            var DBProduct = form["DBProduct"].ToStr();
            var DBPort = form["DBPort"].ToInt32();
            var DBDriver = form["DBDriver"].ToStr();

            // 验证数据库连接
            var errInfo = ES_SesLogBLL.TestConnect((DBMSTypes)int.Parse(DBProduct), DBServer, DBPort, DBUser, DBUserPwd, DBDriver);
            if (!string.IsNullOrWhiteSpace(errInfo))
            {
                return new RetInfo(ErrCode.ConnectServerFail, errInfo).ToResMsg(); // 连接失败
            }
            if (string.IsNullOrWhiteSpace(DBServer))
            {
                return new RetInfo((ErrCode)102, L.R("R65154") + L.R("R65153")).ToResMsg();
            }
            if (string.IsNullOrWhiteSpace(DBUser))
            {
                return new RetInfo((ErrCode)102, L.R("R65155") + L.R("R65153")).ToResMsg();
            }
            if (string.IsNullOrWhiteSpace(DBUserPwd))
            {
                return new RetInfo((ErrCode)102, L.R("R65156") + L.R("R65153")).ToResMsg();
            }

            // Product 15 also needs a driver name.
            if (int.Parse(DBProduct) == 15 && string.IsNullOrWhiteSpace(DBDriver))
            {
                return new RetInfo((ErrCode)102, L.R("R65825", "数据库驱动") + L.R("R65153")).ToResMsg();
            }

            // SetDB 0 also requires the web URL, server and port. Any other value skips these
            // checks.
            if (form["SetDB"].ToInt32() == 0)
            {
                if (string.IsNullOrWhiteSpace(ESWEBUrl))
                {
                    return new RetInfo((ErrCode)102, L.R("R65157") + L.R("R65153")).ToResMsg();
                }
                if (string.IsNullOrWhiteSpace(Server))
                {
                    return new RetInfo((ErrCode)102, L.R("R65136") + L.R("R65153")).ToResMsg();
                }
                if (string.IsNullOrWhiteSpace(Port))
                {
                    return new RetInfo((ErrCode)102, L.R("R65170") + L.R("R65153")).ToResMsg();
                }
            }
            // Only the encrypted password is written to configuration.
            DBUserPwd = EncryptHelper.EncryptMessage(DBUserPwd);
            ConfigHelper.WriteSetting("Server", Server);
            ConfigHelper.WriteSetting("Port", Port);
            ConfigHelper.WriteSetting("DBServer", DBServer);
            ConfigHelper.WriteSetting("DBUser", DBUser);
            ConfigHelper.WriteSetting("DBUserPwd", DBUserPwd);
            ConfigHelper.WriteSetting("ESWEBUrl", ESWEBUrl);
            ConfigHelper.WriteSetting("PageSize", PageSize);
            ConfigHelper.WriteSetting("Upload", Upload);
            ConfigHelper.WriteSetting("DefaultCulture", DefaultCulture);
            ConfigHelper.WriteSetting("Cultures", Cultures);
            // Only the exact value "on" becomes "true"; any other value is stored as "false".
            ConfigHelper.WriteSetting("AllCrossSitePost", AllCrossSitePost == "on" ? "true" : "false");
            ConfigHelper.WriteSetting("DBProduct", DBProduct);
            ConfigHelper.WriteSetting("DBPort", DBPort.ToString());
            ConfigHelper.WriteSetting("DBDriver", DBDriver);

            // 登出
            ES_SesLogBLL.LogOff(null);
            // 删除临时文件的数据模型文件
            var session = GetHttpContext();
            if (session != null && session.Session != null)  // 同步的情况下
            {
                // The temp file is named "user_" plus the session id under ~/UpFiles/Temp. It is
                // removed only when a session exists and the file is found.
                var realFile = GetHttpContext().ServerMapPath("~/UpFiles/Temp/user_") + session.Session.GetSessionID();
                if (FileHelper.IsExist(realFile))
                {
                    FileHelper.DeleteFile(realFile);
                }
            }
            return true.ToResMsg();
        }

        /// <summary>
        /// 初始化应用系统
        /// (已安装)
        /// </summary>
        [HttpPost]
        public HttpResponseMessage InitBI()
        {
            var errInfo = "";
            ES_ApplicationBLL.InitBI(ref errInfo);
            // An empty errInfo after InitBI means success; any text is returned with errCodeInfo.
            if (string.IsNullOrWhiteSpace(errInfo))
            {
                return true.ToResMsg();
            }
            return new RetInfo(ErrCode.errCodeInfo, errInfo).ToResMsg();
        }

        #endregion
    }
}
