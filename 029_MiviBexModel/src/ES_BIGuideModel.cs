/*
 * Holds one user's flags for showing the guide and the design guide, with a creation time.
 */
using System;

namespace MiviBex.Model
{
    /// <summary>
    /// 用户引导对象类
    /// </summary>
    public class ES_BIGuideModel
    {
        public int UserId { get; set; }
        public bool ShowGuide { get; set; }
        public bool ShowDesignGuide { get; set; }
        public DateTime CreateTime { get; set; }
    }
}
