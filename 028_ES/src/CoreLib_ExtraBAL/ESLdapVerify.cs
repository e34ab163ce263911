/*
 * Checks a user's login and password through an externally configured web service. IDMLdapVerify
 * reads a pipe-separated setting from row 1 of ES_SysInfo, calls the configured SOAP method
 * through ESHttpHelper.InvokeWebService, and deserializes the JSON reply into IDMLdapVerifyRes. A
 * missing or empty setting returns false. A reply whose Result is not "true" (ignoring case)
 * throws with the reply's Desc. Every exception is rethrown with the prefix "IDMLdapVerify:" and
 * the stepMsg trail appended.
 */
using System;
using System.Linq;
using Newtonsoft.Json;

namespace CoreLib_ExtraBAL
{
    /// <summary>
    /// Holds the JSON reply. Result is compared as text, not as a boolean.
    /// </summary>
    public class IDMLdapVerifyRes
    {
        private string _Result;
        private string _Desc;
        public string Result
        {
            get { return _Result; }
            set { _Result = value; }
        }
        public string Desc
        {
            get { return _Desc; }
            set { _Desc = value; }
        }

    }
    public static class ExternalVerify
    {
        /// <summary>
        /// IDMLdap验证
        /// </summary>
        /// <param name="st"></param>
        /// <param name="userLogin"></param>
        /// <param name="pwd"></param>
        /// <returns></returns>
        public static bool IDMLdapVerify(CESTypeConnState st,string userLogin,string pwd)
        {
            string stepMsg = "";
            try
            {
                // The settings query is run against the ESSystem database, so the connection state
                // is pointed there first.
                if (st.db != "ESSystem")
                {
                    st.db = "ESSystem";
                }


                var dba = DBHelper.CreateDba(st);

                string s1 = "select IDMLdapVerify from ES_SysInfo where Id=1";
                CLDBCommon.cESParams param = new CLDBCommon.cESParams();
                CLDBCommon.IESRecordset res1 = dba.ExecQuery(s1, param);
                string IDMLdapVerify = "";
                using (res1)
                {
                    if (res1.eof)
                    {
                        return false;
                    }
                    IDMLdapVerify = res1.get_fieldsText("IDMLdapVerify");
                    if (string.IsNullOrEmpty(IDMLdapVerify))
                    {
                        return false;
                    }
                }

                //调用外部接口，外部接口返回结果
                string[] paras = IDMLdapVerify.Split('|');
                // The setting has five fields: service URL, class name, method name, service user
                // and service password. Fewer fields throw IndexOutOfRangeException, which the
                // catch wraps.
                string wsurl = paras[0];
                string file = paras[1];
                string functionName = paras[2];
                string userName = paras[3];
                string password = paras[4];
                // The service credentials come first, followed by the login and password being
                // checked.
                object[] param2 = new object[] {
                    userName,
                    password,
                    userLogin,
                    pwd
                };
                // An empty class field makes InvokeWebService take the class name from the URL.
                var tmpRes = ESHttpHelper.InvokeWebService(wsurl, file, functionName, param2, ref stepMsg);

                var res = Newtonsoft.Json.JsonConvert.DeserializeObject<IDMLdapVerifyRes>(tmpRes.ToString());

                if (res.Result.ToLower()!="true")
                {
                    throw new Exception(res.Desc);
                }
                return true;
            }
            catch (Exception ex)
            {
                // stepMsg is appended so the message shows which InvokeWebService stage was last
                // reached.
                throw new Exception("IDMLdapVerify:" + ex.Message + " " + stepMsg);
            }

        }
    }
}
