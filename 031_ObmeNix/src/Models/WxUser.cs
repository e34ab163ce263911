/*
 * Holds one enterprise WeChat member as plain get/set properties. WxUsers fills userid, name and
 * department from JSON, and fills mobile and email only when it is not in simple mode. Position
 * and gender are never set there, so they keep their defaults unless a caller sets them.
 */
#region

using System.Web;

#endregion

namespace ObmeNix.Models
{
    public class WxUser
    {
        private string m_strUserId;
        private string m_strName;
        /// <summary>
        /// Holds department ids as integers; WxUsers copies the whole JSON array, so a member can
        /// belong to several departments.
        /// </summary>
        private int[] m_department ;
        private string m_strPosition;
        private string m_strMobile;
        private CESEnum_WxUserGender m_Gender;
        private string m_strEmail;

        public string userid
        {
            get { return m_strUserId; }
            set { m_strUserId = value; }
        }

        public string name
        {
            get { return m_strName; }
            set { m_strName = value; }
        }

        public int[] department
        {
            get { return m_department; }
            set { m_department = value; }
        }

        public string position
        {
            get { return m_strPosition; }
            set { m_strPosition = value; }
        }

        public string mobile
        {
            get { return m_strMobile; }
            set { m_strMobile = value; }
        }

        public CESEnum_WxUserGender gender
        {
            get { return m_Gender; }
            set { m_Gender = value; }
        }

        public string email
        {
            get { return m_strEmail; }
            set { m_strEmail = value; }
        }

        /// <summary>
        /// Returns a new one-element array whose only entry is null, whatever departments the
        /// member has.
        /// </summary>
        public string[] departmentName()
        {
            string[] result = new string[1];

            return result;
        }

        public WxUser()
        {
            
        }
    }
}
