/*
 * Plain record for one DingTalk user with public fields. Strings start empty, not null, department
 * starts as the single id 1, and active starts true.
 */
namespace ObmeNix.Models
{
    public class DingUser
    {
        public string userid = "";
        public string name = "";
        /// <summary>
        /// DingUsers.GetAll fills this as brace-wrapped text; department 5 with order 12 gives
        /// "{5:12}".
        /// </summary>
        public string orderInDepts = "";
        public int[] department = new int[] { 1 };
        public string position = "";
        public string mobile = "";
        public string tel = "";
        public string workPlace = "";
        public string remark = "";
        public string email = "";
        public string jobnumber = "";
        public bool isHide;
        public bool isSenior;
        public bool isAdmin;
        public string dingId = "";
        public bool isLeader;
        public bool isBoss;
        public bool active = true;
        public string avatar = "";
    }
}
