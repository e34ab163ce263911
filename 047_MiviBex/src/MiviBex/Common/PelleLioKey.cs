namespace MiviBex.Common
{
    /// <summary>
    /// Redis或MemCache或IIS缓存用到的key集合
    /// </summary>
    public class PelleLioKey
    {
        /// <summary>
        /// 缓存数据Key的命名空间,用于区分
        /// </summary>
        private const string NAMESPACE = "QZStore_";

        /// <summary>
        /// 黑名单-时段
        /// </summary>
        public const string List_TimeLimit = NAMESPACE + "TimeLimitList";

        /// <summary>
        /// 黑名单-ip
        /// </summary>
        public const string List_IpAccess = NAMESPACE + "IpAccessList";

        /// <summary>
        /// 行业
        /// </summary>
        public const string List_Industry = NAMESPACE + "IndustryList";
        /// <summary>
        /// 分类
        /// </summary>
        public const string List_Catagory = NAMESPACE + "CatagoryList";
        /// <summary>
        /// Seo缓存
        /// </summary>
        public const string List_Seo = NAMESPACE + "SeoList";
        /// <summary>
        /// 敏感词缓存
        /// </summary>
        public const string List_Word = NAMESPACE + "WordList";
        /// <summary>
        /// 角色缓存
        /// </summary>
        public const string List_Role = NAMESPACE + "RoleList";
        /// <summary>
        /// 公告缓存
        /// </summary>
        public const string List_Announce = NAMESPACE + "AnnounceList";
        /// <summary>
        /// 广告缓存
        /// </summary>
        public const string List_Adv = NAMESPACE + "AdvList";

        /// <summary>
        /// 评分项缓存
        /// </summary>
        public const string List_ScoreSet = NAMESPACE + "ScoreSetList";
        /// <summary>
        /// IP白名单缓存
        /// </summary>
        public const string List_IpWhite = NAMESPACE + "IpWhiteList";

        /// <summary>
        /// 清除所有缓存
        /// </summary>
        public static void ClearAll()
        {
            PelleLio.RemovelAll(new string[] { List_TimeLimit, List_IpAccess, List_Industry, List_Catagory, List_Seo, List_Word, List_Role, List_Announce, List_Adv, List_ScoreSet, List_IpWhite });
        }
    }
}
