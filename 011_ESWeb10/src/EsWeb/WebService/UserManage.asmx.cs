/*
 * Exposes ASMX SOAP operations that add, update, delete, disable and enable users. Each takes a
 * JSON string and returns the string produced by UserManageCore. Every operation first checks the
 * SOAP header. If the header is not valid, it returns EnableErr built from the same input and
 * makes no change.
 */
using System.Web.Services;
using System.Web.Services.Protocols;
using ESCore;
using ESCal3;
using CLDBCommon;
using EsWeb.Models;

namespace EsWeb.WebService
{
    /// <summary>
    /// 用户管理接口(26号文件)
    /// </summary>
    [WebService(Namespace = "http://www.dormero.com/")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [System.ComponentModel.ToolboxItem(false)]
    public class UserManage26 : System.Web.Services.WebService
    {
        /// <summary>
        /// Public because ASP.NET fills the member named in [SoapHeader("header")] from the
        /// incoming SOAP header before each web method runs.
        /// </summary>
        public header header = new header();
        /// <summary>
        /// One core instance per service object; every web method delegates to it with the raw
        /// JSON.
        /// </summary>
        private UserManageCore m_oUserManage = new UserManageCore();


        [WebMethod]
        [SoapHeader("header")]
        //添加用户
        public string AddUser(string json)
        {
            if (!header.IsValid())
                return m_oUserManage.EnableErr(json);

            return m_oUserManage.AddUser(json);
        }

        [WebMethod]
        [SoapHeader("header")]
        //更新用户
        public string UpdateUser(string json)
        {
            if (!header.IsValid())
                return m_oUserManage.EnableErr(json);

            return m_oUserManage.UpdateUser(json);
        }

        [WebMethod]
        [SoapHeader("header")]
        //删除用户
        public string DeleteUser(string json)
        {
            if (!header.IsValid())
                return m_oUserManage.EnableErr(json);

            return m_oUserManage.DeleteUser(json);
        }

        [WebMethod]
        [SoapHeader("header")]
        public string DisableUser(string json)
        {
            if (!header.IsValid())
                return m_oUserManage.EnableErr(json);

            return m_oUserManage.DisableUser(json);
        }

        [WebMethod]
        [SoapHeader("header")]
        public string EnableUser(string json)
        {
            if (!header.IsValid())
                return m_oUserManage.EnableErr(json);

            return m_oUserManage.EnableUser(json);
        }
    }
}
