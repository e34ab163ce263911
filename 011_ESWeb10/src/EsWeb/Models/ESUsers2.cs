/*
 * Keeps the users read from the user repository in a dictionary keyed by login, and matches
 * imported external users to those users by mobile phone. A connected instance comes from the
 * constructor taking connection state, which also copies the login's feature level; GetAll refills
 * the dictionary, while GetAssUsers looks up each selected imported user, stores the external user
 * id on the matched user, saves it, and returns one AssUser result row per imported user that has
 * a mobile number.
 */
namespace EsWeb.Models
{
    using System.Collections.Generic;

    public class ESUsers2 : Dictionary<string, ESUser>
    {
        /// <summary>
        /// Owned repository; err returns its ErrInfo, so it reports the outcome of the latest
        /// repository call.
        /// </summary>
        private ESUserRepo m_oRepository = new ESUserRepo();

        /// <summary>
        /// Feature level copied from login info; GetAssUsers handles source 1 only when it is 4 or
        /// more.
        /// </summary>
        public int feature = 0;

        public CESError err
        {
            get
            {
                return this.m_oRepository.ErrInfo;
            }
        }

        public ESUsers2()
        {
        }

        public ESUsers2(CESTypeConnState st)
        {
            this.feature = st.loginInfo.feature;
            this.m_oRepository.Connect(st, "");
        }

        /// <summary>
        /// Clears first, so the dictionary holds only the latest result; deptId 0 lists all users,
        /// any other value is passed as text to filter by department. Dictionary.Add throws if two
        /// returned users share a Login.
        /// </summary>
        public void GetAll(int deptId = 0)
        {
            this.Clear();
            ESUsers users = null;
            if (deptId == 0)
            {
                users = this.m_oRepository.GetList("", 0);
            }
            else
            {
                users = this.m_oRepository.GetList("", 0, -1, deptId.ToString());
            }

            for (int i = 0; i < users.Count; i++)
            {
                this.Add(users[i].Login, users[i]);
            }
        }

        public List<AssUser> GetAssUsers(ImportUser oImpUser, int fromDingOrWx)
        {
            List<AssUser> oAssUsers = new List<AssUser>();
            // Source 0 reads SelectedWXUsers and source 1 SelectedDingUsers; any other value
            // returns an empty list.
            if (fromDingOrWx == 0)
            {
                foreach (WxUser user in oImpUser.SelectedWXUsers.Values)
                {
                    AssUser oAssUser = new AssUser();
                    oAssUser.WxUserId = user.userid;
                    oAssUser.AppUserName = user.name;
                    oAssUser.Phone = user.mobile;
                    // Imported users with an empty mobile are skipped and get no result row at
                    // all.
                    if (user.mobile != "")
                    {
                        var o = this.m_oRepository.GetOne(user.mobile, CESEnum_UserFilterType.mobilePhone);
                        // An empty Login on the returned user is treated as not found; otherwise
                        // the external id is stored on the matched user and saved, and the row
                        // gets that user's name, email and id.
                        if (o.Login != "")
                        {
                            oAssUser.ESUserName = o.Name;
                            oAssUser.Email = o.Email;
                            oAssUser.ESUserId = o.Id;
                            o.WxUserId = user.userid;
                            this.m_oRepository.Save(ref o);
                        }
                        else
                        {
                            // Unmatched rows carry the localized R275 text instead of the user
                            // fields.
                            oAssUser.AssResult = Util.GetString(Resources.res.ResourceManager, "R275", "未找到关联用户");
                        }

                        oAssUsers.Add(oAssUser);
                    }
                }
            }
            else if (fromDingOrWx == 1)
            {
                if (this.feature >= 4)
                {
                    foreach (DingUser user in oImpUser.SelectedDingUsers.Values)
                    {
                        AssUser oAssUser = new AssUser();
                        oAssUser.DingUserId = user.userid;
                        oAssUser.AppUserName = user.name;
                        oAssUser.Phone = user.mobile;
                        if (user.mobile != "")
                        {
                            var o = this.m_oRepository.GetOne(user.mobile, CESEnum_UserFilterType.mobilePhone);
                            if (o.Login != "")
                            {
                                oAssUser.ESUserName = o.Name;
                                oAssUser.Email = o.Email;
                                oAssUser.ESUserId = o.Id;
                                o.DingUserId = user.userid;
                                this.m_oRepository.Save(ref o);
                            }
                            else
                            {
                                oAssUser.AssResult = Util.GetString(Resources.res.ResourceManager, "R275", "未找到关联用户");
                            }

                            oAssUsers.Add(oAssUser);
                        }
                    }
                }
            }

            return oAssUsers;
        }
    }

    public class AssUser
    {
        public string WxUserId { get; set; }

        public string DingUserId { get; set; }

        public string ESUserName { get; set; }

        public string AppUserName { get; set; }

        public string Email { get; set; }

        public string Phone { get; set; }

        public string AssResult { get; set; }

        public int ESUserId { get; set; }
    }

    public class ChgPwd
    {
        public string OldPd { get; set; }
        public string NewPd { get; set; }
        public string ConfirmPd { get; set; }
    }


    public class UserAddProp
    {
        public int Id { get; set; }

        public string Name { get; set; }

        public string Value { get; set; }

        public string RealName { get; set; }

        public int StdId { get; set; }

        public int StdType { get; set; }

        public CESEnum_BaseType BaseType { get; set; }

        public int L { get; set; }

        public System.Data.DataTable StdData { get; set; }

        public string Source { get; set; }
    }
}
