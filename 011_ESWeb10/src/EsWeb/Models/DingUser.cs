/*
 * Plain data record for a DingTalk user, with public field names matching the user JSON keys, so
 * DingHelper serializes chosen fields into create and update bodies. The constructor gives every
 * string field an empty value and places the user in department 1. The bools start false, except
 * active, which starts true.
 */
namespace EsWeb.Models
{
    using System;
    using System.Web;

    public class DingUser
    {
        public DingUser()
        {
            userid = "";
            name = "" ;
            orderInDepts = "" ;
            int[] d = { 1 } ;
            department = d ;  //钉钉后台的通讯录的根目录的 Id
            position = "" ;
            mobile = ""  ;
            tel = "";
            workPlace = "" ;
            remark = "" ;
            email = "" ;
            jobnumber = "" ;
            dingId = "";
            active = true;
            avatar = "";
        }

        public string userid;
        public string name ;
        public string orderInDepts ;
        public int[] department ;
        public string position ;
        public string mobile ;
        public string tel ;
        public string workPlace ;
        public string remark ;
        public string email ;
        public string jobnumber ;
        public bool isHide ;
        public bool isSenior ;

        /// <summary>
        /// isAdmin through avatar are not sent by either helper's create or update calls; they are
        /// filled only when user JSON is deserialized into this type.
        /// </summary>
        public bool isAdmin ;
        public string dingId;
        public bool isLeader;
        public bool isBoss;
        public bool active; //	boolean	是否已经激活
        public String avatar;   //头像
    }

}
