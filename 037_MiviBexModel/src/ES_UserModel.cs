using System;

namespace MiviBex.Model
{
    /// <summary>
    /// 用户 (ESUser): the columns ES_UserDAL reads; Roles (the core's ESUserRoles) is in
    /// ES_UserModel.Roles.cs.
    /// </summary>
    public partial class ES_UserModel
    {
        public int UserId { get; set; }
        public string Account { get; set; }
        public int State { get; set; }
        public string RealName { get; set; }
        public string Sex { get; set; }
        public DateTime? BirDay { get; set; }
        public string ImageUrl { get; set; }
        public DateTime? RegDate { get; set; }
        public int DeptId { get; set; }
        public string Tel { get; set; }
        public string Email { get; set; }
        public string Description { get; set; }
        public int OrderNo { get; set; }
        public string OtpAuthConf { get; set; }
        public string OtpAuthInfo { get; set; }
        public string PwdAuthConf { get; set; }
        public int GroupId { get; set; }
        public int PwdAuthCount { get; set; }
        public string SoundFeatures { get; set; }
        public string SoundPlayText { get; set; }
        public DateTime? LastLogTime { get; set; }
        public string LastLogIp { get; set; }
        public string LastLogSes { get; set; }
        public int IsAdmin { get; set; }
        public string Pwd { get; set; }
        public string WinSkin { get; set; }
        public string Station { get; set; }
        public int IsDa { get; set; }
        // The names the BI tables' system variables read (ES_User's columns).
        public string UserName { get; set; }
        public string UserLogin { get; set; }
        public string DispName { get; set; }
        public string DeptName { get; set; }
        public string MobilePhone { get; set; }
    }
}
