using System.ComponentModel.DataAnnotations;

namespace EsWeb.Models
{
    /// <summary>
    /// Holds the password and login policy as plain values; the class itself checks no range, so
    /// limits such as a zero minimum length or zero allowed attempts are left to whatever reads the
    /// settings.
    /// </summary>
    public class LoginRuleModel
    {
        /// <summary>
        /// 最小密码长度
        /// </summary>
        public int PwdMinLen { get; set; }

        /// <summary>
        /// 密码最长有效期，即最多使用天数
        /// </summary>
        public int PwdMaxDay { get; set; }

        /// <summary>
        /// 密码中应同时出现大小写字母
        /// </summary>
        public bool PwdCaseMixed { get; set; }

        /// <summary>
        /// 密码中应同时出现数字和字母
        /// </summary>
        public bool PwdNumCharMixed { get; set; }

        /// <summary>
        /// 密码中应包含特殊字符
        /// </summary>
        public bool PwdHasSpecialChar { get; set; }

        /// <summary>
        /// 不允许与前N次使用的密码相同
        /// </summary>
        public int PwdCycle { get; set; }

        /// <summary>
        /// 首次登录需要修改密码
        /// </summary>
        public bool ChgPwdAtFstLogin { get; set; }

        /// <summary>
        /// 允许密码重置时通过短信提醒
        /// </summary>
        public bool ResetPwdBySMS { get; set; }

        /// <summary>
        /// 允许用户登录的最多尝试次数
        /// </summary>
        public int ErrTimesAllowed { get; set; }

        /// <summary>
        /// 密码过期后允许非登录相关操作
        /// </summary>
        public bool PwdExpNotLogin { get; set; }

        /// <summary>
        /// 闲置锁屏自动唤醒
        /// </summary>
        public bool AwakeAutomatically { get; set; }

        /// <summary>
        /// 闲置锁屏等待分钟数
        /// </summary>
        public int SleepMinutes { get; set; }
    }
}
