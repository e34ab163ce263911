/*
 * Returns the agent settings visible to the current user, limited to their own department when
 * they are a department admin but not a full admin. The settings come back as a table, together
 * with one lookup that maps report route ids and other-function ids to their names.
 */
using System.Collections.Generic;
using System.Web.Http;
using System.Net.Http;
using System.Net.Http.Headers;
using EsWeb.Models;
using Fleck;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

using ICSharpCode.SharpZipLib.Zip;
using CLDBCommon;
using System.DirectoryServices;

namespace EsWeb.Controllers
{
    public partial class SysManageController : BaseApiController
    {
        #region 部门维护
        public ApiResult GetAgentSet()
        {
            // 获取数据

            //初始值为"",当为部门管理员时，只获取本部门的增强设置
            string sDeptId = "";
            // Only a department admin who is not also a full admin gets a department id; everyone
            // else keeps the empty initial value.
            if (st.loginInfo.isDeptAdmin && !st.loginInfo.isAdmin)
            {
                sDeptId = st.loginInfo.chargeDeptId;
            }

            ESAgentSetRepo repo = new ESAgentSetRepo();
            repo.Connect(st, "", "");
            IESRecordset oRs = repo.GetListRs(sDeptId);

            // A null recordset means the query failed, so the repository is passed on to report
            // its error.
            if (oRs == null)
            {
                this.EchoError(repo);
            }

            //用一个字典存储报表路由ID和名称,加快查询报表名称速度
            Dictionary<string, string> dict = new Dictionary<string, string>();
            cTmpRepo tmpRepo = new cTmpRepo();
            tmpRepo.Connect(st, "", "");
            cTmps oTmps = tmpRepo.GetAll("", 0, "", true);
            foreach (cTmp oTmp in oTmps)
            {
                // Add throws ArgumentException on a repeated key, so route ids and the function
                // ids added below must all be distinct.
                dict.Add(oTmp.RtId, oTmp.RtName);
            }

            //用一个字典存储其他功能ID和名称，加快查询名称速度
            ESQryRepo otherRepo = new ESQryRepo();
            otherRepo.Connect(st, "", "");
            cESQrys otherFuncs = otherRepo.GetAll(false, "", false);
            foreach (cESQry otherFunc in otherFuncs)
            {
                // Ids become strings so they share the key type used for route ids.
                dict.Add(otherFunc.Id.ToString(), otherFunc.Name);
            }

            return Api(
                new
                {
                    dtAgentSet =
                        Util.ToDataTable(oRs, null, ""),
                    dict = dict,
                });
        }
        #endregion
    }
}
