/*
 * Plain data holder for an operator: user and department identity, an optional agent user (id and
 * name) and an OpenId, with no behaviour.
 */
using System.DirectoryServices;
using System.DirectoryServices.Protocols;
using CLDBCommon;

namespace VelbeTra
{
    ///    <summary>
    /// 操作员对象
    /// </summary> 
    public class CESType_Operator
    {

        public int UserId;

        public string UserLogin;

        public string UserName;

        public int DeptId;

        public string DeptName;

        // 当前用户是否和其授权用户登录
        public int AgentId;

        public string AgentName;    //代用户名


        public string OpenId;
 
    }
}
