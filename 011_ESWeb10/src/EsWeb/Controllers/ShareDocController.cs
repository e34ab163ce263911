/*
 * Serves the front end of shared document editing, with one endpoint per public method.
 * GetShareDoc runs a chain of checks: the case, the system setting, the report template and the
 * HTTPS state. It returns `ips = false` at the first one that fails, or else the file service
 * addresses plus the current session's credentials. CheckStackBeUpd asks ESShareDocRepo whether
 * the edit stack changed since the document was opened. The encrypt and decrypt endpoints apply
 * SM4 with one shared constant key. Every repository connects through the same session object
 * `st`.
 */
using EsWeb.Models;
using EsWeb.Utility;
using Newtonsoft.Json;
using System;
using System.Linq;
using System.Web;

namespace EsWeb.Controllers
{
    /// <summary>
    /// 编辑文档控制器
    /// </summary>
    [Auth]
    public class ShareDocController : BaseApiController
    {

        /// <summary>
        /// ShareDocEncrypt and ShareDocDecrypt both pass this key to SM4, so one reverses the
        /// other's output.
        /// </summary>
        private const string cstCiper = "SHARE_DOC_CIPHER_KEY_PLACEHOLDER";

        /// <summary>
        /// 获取文档编辑回调地址
        /// </summary>
        /// <returns></returns>
        public ApiResult GetShareDoc()
        {
            string rcId = Request["rcId"];

            // If CheckWbExists reports true for this case, the request stops here, before any
            // settings or templates are read.
            if (CheckWbExists(rcId, false))
            {
                return Api(new { ips = false });
            }

            ESSysSettingRepo repo = new ESSysSettingRepo();
            repo.Connect(st);
            var shareDocSetting = repo.GetShareDocSetting();
            if (shareDocSetting == null) EchoError(repo);
            if (!shareDocSetting.UseShareDoc)
            {
                return Api(new { ips = false });
            }

            string rtId = Request["rtId"];
            //如果前端只传rcId,请求报告信息
            if (rtId == "todo" || rtId == "redo" || rtId == "open")
            {
                cRepCaseRepo caseRepo = new cRepCaseRepo();
                caseRepo.Connect(st);
                var rc = caseRepo.GetOne(rcId);
                if (rc == null)
                {
                    return Api(new { ips = false });
                }
                rtId = rc.RtId;
            }
            if (string.IsNullOrEmpty(rtId))
            {
                return Api(new { ips = false });
            }
            cTmpRepo tmpRepo = new cTmpRepo();
            tmpRepo.Connect(st);
            // The template's EnableShareDoc flag is the second switch, on top of the system-wide
            // UseShareDoc setting. Both must be on.
            cTmp tmp = tmpRepo.GetOne(rtId, CESEnum_KeyName.esByRt, false, false);
            if (tmp == null)
            {
                EchoError(tmpRepo);
            }
            var ips = tmp.Prop.EnableShareDoc;
            if (!ips)
            {
                return Api(new { ips = false });
            }
            string host = "";
            string configHost = Util.GetSetting("Host");


            //1. 如果config文件里host不是127.0.0.1并且不是localhost，直接使用
            if (!ComputerHelper.IsLocalHost(configHost))
            {
                host = configHost;
            }

            //2. 如果是localhost或127.0.0.1，取本机ip地址
            else
            {
                host = Request.GetHost();

                //2.1 如果取得的host还带有端口号，过滤掉，只要ip部分
                if (host.Contains(":"))
                {
                    host = host.Split(':')[0];
                }

                //2.2如果取得host是localhost，转成127.0.0.1，因为localhost前端javascrip使用会出错
                if (host.ToLower() == "localhost")
                {
                    host = "127.0.0.1";
                }

            }
            
            int port = shareDocSetting.GetConnPort(host);
            string fileServiceUrl = host + ":" + port.ToString();

            string fileServiceUrlSSL = "";
            // When the page was served over HTTPS (`https` equal to "on", any case), the SSL
            // address is required. Without ShareDocUseSSL the whole answer is `ips = false`. Over
            // plain HTTP fileServiceUrlSSL stays empty.
            if (!string.IsNullOrEmpty(Request.ServerVariables["https"]))
            {
                if (Request.ServerVariables["https"].ToLower() == "on")
                {
                    if (!shareDocSetting.ShareDocUseSSL)
                    {
                        return Api(new { ips = false });
                    }
                    int portSSL = shareDocSetting.GetConnPortSSL(host);
                    fileServiceUrlSSL = host + ":" + portSSL.ToString();
                }
            }

            return Api(new
            {
                ips,
                fileServiceUrl,
                fileServiceUrlSSL,
                sesId = st.loginInfo.sesId,
                authToken = st.loginInfo.authToken,
                dbName = st.db//报告库是实际从前端传过来的。没有用指定的报告库名字                
            });
        }

        /// <summary>
        /// 检测编辑堆栈是否有更新,如果有更新,要求前端把最新堆栈下载到本地并进行服务器上的合并
        /// </summary>
        /// <returns></returns>
        public ApiResult CheckStackBeUpd()
        {
            string rcid = Request["rcId"];
            // A null result from GetUpdStack means the repository failed, and its error number and
            // description are returned in place of the flag.
            DateTime openTime = ConvertHelper.ToDateTime(Request["OpenTime"]);
            ESShareDocRepo esr = new ESShareDocRepo();
            esr.Connect(st, "", "");
            var needUpdate = esr.GetUpdStack(rcid, openTime);
            if (needUpdate == null) return Api(esr.ErrNumber, esr.ErrDescription);
            return Api(needUpdate);
        }

        /// <summary>
        /// 文档编辑敏感信息加密
        /// 如数据库连接字符串等
        /// </summary>
        /// <returns></returns>
        public ApiResult ShareDocEncrypt()
        {
            string msg = Request["msg"];
            // The SM4 output is returned as it comes, with no check of msg.
            var res = DBHelper.EncryptSM4(msg, cstCiper);
            return Api(res);
        }

        /// <summary>
        /// 文档编辑敏感信息解密
        /// </summary>
        /// <returns></returns>
        public ApiResult ShareDocDecrypt()
        {
            string msg = Request["msg"];
            var res = DBHelper.DecryptSM4(msg, cstCiper);
            return Api(res);
        }

    }
}
