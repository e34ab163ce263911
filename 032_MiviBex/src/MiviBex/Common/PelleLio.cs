using System.Collections.Generic;

namespace MiviBex.Common
{
    /// <summary>
    /// 缓存键
    /// </summary>
    public class PelleLioKey
    {
        #region 变量
        /// <summary>
        /// Every key below shares this prefix, so the entries this class manages can be told apart
        /// from other items in the shared application cache.
        /// </summary>
        private const string _StoreString = "QZStore_";

        /// <summary>
        /// 时间限制
        /// </summary>
        public const string List_TimeLimit = _StoreString + "TimeLimitList";

        /// <summary>
        /// Ip禁止访问列表
        /// </summary>
        public const string List_IpAccess = _StoreString + "IpAccessList";

        /// <summary>
        /// 行业列表
        /// </summary>
        public const string List_Industry = _StoreString + "IndustryList";

        /// <summary>
        /// 类别列表
        /// </summary>
        public const string List_Catagory = _StoreString + "CatagoryList";

        /// <summary>
        /// Seo列表
        /// </summary>
        public const string List_Seo = _StoreString + "SeoList";

        /// <summary>
        /// 屏蔽词列表
        /// </summary>
        public const string List_Word = _StoreString + "WordList";

        /// <summary>
        /// 角色列表
        /// </summary>
        public const string List_Role = _StoreString + "RoleList";

        /// <summary>
        /// 公告列表
        /// </summary>
        public const string List_Announce = _StoreString + "AnnounceList";

        /// <summary>
        /// 广告列表
        /// </summary>
        public const string List_Adv = _StoreString + "AdvList";

        /// <summary>
        /// ScoreSet列表
        /// </summary>
        public const string List_ScoreSet = _StoreString + "ScoreSetList";

        /// <summary>
        /// Ip 白名单列表
        /// </summary>
        public const string List_IpWhite = _StoreString + "IpWhiteList";
        #endregion
        /// <summary>
        /// 清除缓存
        /// </summary>
        public static void ClearAll()
        {
            // ClearAll removes only the keys listed here. A new key constant must also be added to
            // this array, or ClearAll will leave it in place.
            string[] strKeys = new string[] {
                List_TimeLimit,
                List_IpAccess,
                List_Industry,
                List_Catagory,
                List_Seo,
                List_Word,
                List_Role,
                List_Announce,
                List_Adv,
                List_ScoreSet,
                List_IpWhite
            };
            // Passing an explicit key list means other entries in the process-wide cache are kept.
            PelleLio.RemovelAll(strKeys);
        }
    }

    /// <summary>
    /// 默认缓存 基于System.Web.Cache
    /// </summary>
    public class DefaultCacheStrategy : ICacheStrategy
    {
        /// <summary>
        /// 对Cache的引用
        /// </summary>
        protected static volatile System.Web.Caching.Cache webCache;

        /// <summary>
        /// 给web用得 减少每次都引用
        /// </summary>
        static DefaultCacheStrategy()
        {
            // HttpRuntime.Cache is a single instance per application domain, so it is read once
            // here and shared by every strategy instance.
            webCache = System.Web.HttpRuntime.Cache;
        }

        public DefaultCacheStrategy()
        { }

        /// <summary>
        /// 超时 1小时 
        /// </summary>
        protected int TimeOut = 3600;
        #region ICacheStrategy Members


        /// <summary>
        /// 设置单个key value的缓存 已经存在则覆盖之前的内容
        /// </summary>
        /// <param name="key"></param>
        /// <param name="value"></param>
        public virtual void Set(string key, object value)
        {
            if (string.IsNullOrWhiteSpace(key) || value == null)
            {
                return;
            }
            // The entry expires TimeOut seconds from now (3600, so one hour). With no sliding
            // expiration, reads do not extend it. High priority makes it one of the last to be
            // evicted under memory pressure. Insert replaces any existing entry.
            webCache.Insert(key, value, null, System.DateTime.Now.AddSeconds(TimeOut), System.Web.Caching.Cache.NoSlidingExpiration, System.Web.Caching.CacheItemPriority.High, null);
        }

        /// <summary>
        /// 设置单个key value的缓存 已经存在则覆盖之前的内容，有效期以秒为单位
        /// </summary>
        /// <param name="key"></param>
        /// <param name="value"></param>
        /// <param name="expire">单位：秒</param>
        public virtual void Set(string key, object value, int expire)
        {
            // An empty key or a null value returns without storing anything. A whitespace-only key
            // is accepted here, unlike in Set(key, value).
            if (key == null || key.Length == 0 || value == null)
            {
                return;
            }
            // expire is counted in seconds from the call, so 300 means five minutes. A value of 0
            // or less gives an expiry time that has already been reached.
            webCache.Insert(key, value, null, System.DateTime.Now.AddSeconds(expire), System.Web.Caching.Cache.NoSlidingExpiration, System.Web.Caching.CacheItemPriority.High, null);

        }
        /// <summary>
        /// 设置单个key value的缓存 已经存在则覆盖之前的内容，有效期到指定日期
        /// </summary>
        /// <param name="key"></param>
        /// <param name="value"></param>
        /// <param name="expire">过期时间</param>
        public virtual void Set(string key, object value, System.DateTime expire)
        {
            if (key == null || key.Length == 0 || value == null)
            {
                return;
            }
            // The absolute expiry is used exactly as given, compared against local DateTime.Now
            // time.
            webCache.Insert(key, value, null, expire, System.Web.Caching.Cache.NoSlidingExpiration, System.Web.Caching.CacheItemPriority.High, null);

        }

        /// <summary>
        /// 移除指定key的缓存
        /// </summary>
        /// <param name="key"></param>
        public virtual void Remove(string key)
        {
            if (string.IsNullOrWhiteSpace(key))
            {
                return;
            }
            webCache.Remove(key);
        }

        /// <summary>
        /// 获取单个key的缓存
        /// </summary>
        /// <param name="key"></param>
        /// <returns></returns>
        public virtual object Get(string key)
        {
            if (string.IsNullOrWhiteSpace(key))
            {
                return null;
            }
            return webCache.Get(key);
        }

        /// <summary>
        /// 清空所有缓存
        /// </summary>
        public virtual void RemoveAll(IEnumerable<string> keys = null)
        {
            // With a null argument, the entire application cache is emptied, including entries
            // that were not stored through this class.
            if (keys == null)
            {
                System.Collections.IDictionaryEnumerator CacheEnum = System.Web.HttpRuntime.Cache.GetEnumerator();
                while (CacheEnum.MoveNext())
                {
                    webCache.Remove(CacheEnum.Key.ToString());
                }
            }
            else
            {
                // Keys that are not present in the cache are ignored by Remove.
                foreach (string key in keys)
                    webCache.Remove(key);
            }
        }
        #endregion
    }
    /// <summary>
    /// web应用缓存 基于System.Web.Cache
    /// 防止并发
    /// </summary>
    public class PelleLio
    {
        /// <summary>
        /// 一个ICacheStrategy的实例
        /// </summary>
        private static ICacheStrategy cs;
        /// <summary>
        /// 锁对象
        /// </summary>
        private static object lockHelper;

        /// <summary>
        /// One strategy instance and one lock object are shared by all callers for the life of the
        /// application domain.
        /// </summary>
        static PelleLio()
        {
            lockHelper = new object();
            cs = new DefaultCacheStrategy();
        }

        /// <summary>
        /// A private constructor, because the class is used only through its static members.
        /// </summary>
        private PelleLio()
        { }

        /// <summary>
        /// 设置单个key value的缓存 已经存在则覆盖之前的内容
        /// </summary>
        /// <param name="key"></param>
        /// <param name="value"></param>
        public static void Set(string key, object value)
        {
            // Writes are serialised on lockHelper. Get and Remove do not take this lock.
            lock (lockHelper)
            {
                cs.Set(key, value);
            }
        }

        /// <summary>
        /// 设置单个key value的缓存 已经存在则覆盖之前的内容，有效期以秒计
        /// </summary>
        /// <param name="key"></param>
        /// <param name="o"></param>
        /// <param name="expire">过期时间(秒)</param>
        public static void Set(string key, object o, int expire)
        {
            lock (lockHelper)
            {
                cs.Set(key, o, expire);
            }
        }
        /// <summary>
        /// 设置单个key value的缓存 已经存在则覆盖之前的内容
        /// </summary>
        /// <param name="key"></param>
        /// <param name="o"></param>
        /// <param name="expire">过期时间</param>
        public static void Set(string key, object o, System.DateTime expire)
        {
            lock (lockHelper)
            {
                cs.Set(key, o, expire);
            }
        }

        /// <summary>
        /// 获取单个key的内容
        /// </summary>
        /// <param name="key"></param>
        /// <returns></returns>
        public static object Get(string key)
        {
            if (string.IsNullOrWhiteSpace(key))
            {
                return null;
            }
            return cs.Get(key);
        }
        /// <summary>
        /// 移除单个key
        /// </summary>
        /// <param name="key"></param>
        public static void Remove(string key)
        {
            if (string.IsNullOrWhiteSpace(key))
            {
                return;
            }
            cs.Remove(key);
        }

        /// <summary>
        /// 清空所有缓存
        /// </summary>
        public static void RemovelAll(IEnumerable<string> keys = null)
        {
            // Passing null clears the whole application cache, not only the QZStore_ keys.
            cs.RemoveAll(keys);
        }
    }


}
