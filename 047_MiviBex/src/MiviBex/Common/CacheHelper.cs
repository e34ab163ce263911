/*
 * Thin static wrappers over ASP.NET's process-wide HttpRuntime.Cache, so every caller in the
 * application shares one key space. Values are read by key, inserted with no expiry, sliding
 * expiry or caller-chosen expiry, and removed either one key at a time or all at once.
 */
using System;
using System.Collections;
using System.Web;
using System.Web.Caching;
namespace MiviBex.Common
{
    public class CacheHelper
    {
        /// <summary>
        /// 获取数据缓存
        /// </summary>
        /// <param name="key">键</param>
        public static object GetCache(string key)
        {
            // Returns null when the key is absent or its entry has expired.
            return HttpRuntime.Cache[key];
        }
        /// <summary> 
        /// 设置数据缓存 
        /// </summary> 
        public static void SetCache(string key, object value)
        {
            HttpRuntime.Cache.Insert(key, value);
        }
        /// <summary>
        /// 设置数据缓存
        /// </summary>
        /// <param name="key">键</param>
        public static void SetCache(string key, object value, TimeSpan timeout)
        {
            // Insert replaces any existing entry under the key. DateTime.MaxValue turns off
            // absolute expiry, so only the sliding timeout applies, and NotRemovable keeps the
            // item from being scavenged under memory pressure.
            HttpRuntime.Cache.Insert(key, value, null, DateTime.MaxValue, timeout, CacheItemPriority.NotRemovable, null);
        }
        /// <summary> 
        /// 设置数据缓存 
        /// </summary> 
        /// <param name="key">键</param>
        public static void SetCache(string key, object value, DateTime expiration, TimeSpan timeSpan)
        {
            HttpRuntime.Cache.Insert(key, value, null, expiration, timeSpan);
        }
        /// <summary>
        /// 移除指定数据缓存
        /// </summary>
        public static void RemoveAllCache(string key)
        {
            HttpRuntime.Cache.Remove(key);
        }
        /// <summary>
        /// 移除全部缓存
        /// </summary>
        public static void RemoveAllCache()
        {
            IDictionaryEnumerator CacheEnum = HttpRuntime.Cache.GetEnumerator();
            while (CacheEnum.MoveNext())
            {
                HttpRuntime.Cache.Remove(CacheEnum.Key.ToString());
            }
        }
    }
}
