/*
 * Caches objects in the ASP.NET application cache, HttpRuntime.Cache. DefaultCacheStrategy stores
 * entries with absolute expirations and high priority and quietly ignores bad keys or null values.
 * PelleLio is a static facade that creates one strategy in its static constructor and forwards
 * every call to it. It serializes the Set overloads under a lock, while Get, Remove and RemovelAll
 * run without one.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Web.Caching;

namespace MiviBex.Common
{
    /// <summary>
    /// 有关缓存的策略
    /// </summary>
    public class DefaultCacheStrategy : ICacheStrategy
    {
        /// <summary>
        /// 获取web缓存
        /// </summary>
        protected static volatile System.Web.Caching.Cache webCache = System.Web.HttpRuntime.Cache;

        /// <summary>
        /// 超时时间（秒）
        /// </summary>
        protected int TimeOut = 3600;

        /// <summary>
        /// 将数据对象value加入到缓存
        /// </summary>
        /// <param name="key">键</param>
        /// <param name="value">数据对象</param>
        public virtual void Set(string key, object value)
        {
            // Blank keys and null values are skipped; the entry expires TimeOut seconds from now
            // (3600 gives one hour), with no sliding renewal, and Insert replaces any entry
            // already under the key.
            if (string.IsNullOrWhiteSpace(key) || value == null) return;
            webCache.Insert(key, value, null, DateTime.Now.AddSeconds(TimeOut), System.Web.Caching.Cache.NoSlidingExpiration, CacheItemPriority.High, null);
        }

        /// <summary>
        /// 将数据对象value加入到缓存
        /// </summary>
        /// <param name="key">键</param>
        /// <param name="value">数据对象</param>
        /// <param name="expire">过期时间，单位：秒</param>
        public virtual void Set(string key, object value, int expire)
        {
            // Only null or empty keys are rejected here, so a whitespace key such as " " is
            // stored, unlike in the two-argument overload; expire 300 means five minutes.
            if (key == null || key.Length == 0 || value == null) return;
            webCache.Insert(key, value, null, DateTime.Now.AddSeconds(expire), System.Web.Caching.Cache.NoSlidingExpiration, CacheItemPriority.High, null);
        }

        /// <summary>
        /// 将数据对象value加入到缓存
        /// </summary>
        /// <param name="key">键</param>
        /// <param name="value">数据对象</param>
        /// <param name="expire">过期时间</param>
        public virtual void Set(string key, object value, DateTime expire)
        {
            if (key == null || key.Length == 0 || value == null) return;
            // The given moment is used as the absolute expiry; it is compared against the cache's
            // clock as is.
            webCache.Insert(key, value, null, expire, System.Web.Caching.Cache.NoSlidingExpiration, CacheItemPriority.High, null);
        }

        /// <summary>
        /// 从缓存中移除指定键的缓存数据
        /// </summary>
        /// <param name="key">键</param>
        public virtual void Remove(string key)
        {
            if (string.IsNullOrWhiteSpace(key)) return;
            // Removing a key that is absent does nothing.
            webCache.Remove(key);
        }

        /// <summary>
        /// 从缓存中读取指定键的内容
        /// </summary>
        /// <param name="key">键</param>
        /// <returns>存储的数据对象</returns>
        public virtual object Get(string key)
        {
            if (string.IsNullOrWhiteSpace(key)) return null;
            // Null comes back both for a blank key and for a missing or expired entry.
            return webCache.Get(key);
        }
        /// <summary>
        /// 清空当前缓存(给出键时只清除这些键的缓存，否则全部清除)
        /// </summary>
        public virtual void RemoveAll(IEnumerable<string> keys = null)
        {
            if (keys == null)
            {
                // This enumerates HttpRuntime.Cache, the same object as webCache, so every entry
                // in the application cache is removed, not only those set through this class.
                IDictionaryEnumerator cacheEnum = System.Web.HttpRuntime.Cache.GetEnumerator();
                while (cacheEnum.MoveNext())
                {
                    webCache.Remove(cacheEnum.Key.ToString());
                }
            }
            else
            {
                foreach (string key in keys)
                {
                    // Blank keys in the list are skipped rather than passed to the cache.
                    if (!string.IsNullOrWhiteSpace(key)) webCache.Remove(key);
                }
            }
        }
    }

    /// <summary>
    /// Web项目缓存机制
    /// </summary>
    public class PelleLio
    {
        /// <summary>
        /// The single strategy instance that all static members use.
        /// </summary>
        private static ICacheStrategy _cacheStrategy;
        /// <summary>
        /// 互斥对象
        /// </summary>
        private static object lockHelper = new object();

        static PelleLio()
        {
            // The static constructor runs once, before any member is first used.
            _cacheStrategy = new DefaultCacheStrategy();
        }

        /// <summary>
        /// The private constructor prevents instances; all access is through the static members.
        /// </summary>
        private PelleLio()
        {
        }

        /// <summary>
        /// 将数据对象value加入到缓存
        /// </summary>
        /// <param name="key">键</param>
        /// <param name="value">数据对象</param>
        public static void Set(string key, object value)
        {
            // The lock makes concurrent Set calls run one at a time; reads are not locked.
            lock (lockHelper)
                _cacheStrategy.Set(key, value);
        }
        /// <summary>
        /// 将数据对象value加入到缓存
        /// </summary>
        /// <param name="key">键</param>
        /// <param name="o">数据对象</param>
        /// <param name="expire">过期时间，单位：秒</param>
        public static void Set(string key, object o, int expire)
        {
            lock (lockHelper)
                _cacheStrategy.Set(key, o, expire);
        }
        /// <summary>
        /// 将数据对象值加入到缓存
        /// </summary>
        /// <param name="key">键</param>
        /// <param name="o">数据对象</param>
        /// <param name="expire">过期时间</param>
        public static void Set(string key, object o, DateTime expire)
        {
            lock (lockHelper)
                _cacheStrategy.Set(key, o, expire);
        }

        /// <summary>
        /// 从缓存中读取指定键的内容
        /// </summary>
        /// <param name="key">键</param>
        /// <returns>存储的数据对象</returns>
        public static object Get(string key)
        {
            // A blank key returns null before the strategy is reached.
            if (string.IsNullOrWhiteSpace(key)) return null;
            return _cacheStrategy.Get(key);
        }

        /// <summary>
        /// 从缓存中移除指定键的缓存数据
        /// </summary>
        public static void Remove(string key)
        {
            if (string.IsNullOrWhiteSpace(key)) return;
            _cacheStrategy.Remove(key);
        }

        /// <summary>
        /// 清空当前缓存(给出键时只清除这些键的缓存，否则全部清除)
        /// </summary>
        public static void RemovelAll(IEnumerable<string> keys = null)
        {
            // Null keys clear the whole application cache; PelleLioKey.ClearAll instead passes its
            // fixed list of keys.
            _cacheStrategy.RemoveAll(keys);
        }


    }
}
