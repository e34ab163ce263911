/*
 * Wraps the process-wide HttpRuntime cache in static helpers, so every caller shares one
 * string-keyed store. Insert replaces any existing entry under the same key.
 */
using System;
using System.Collections;
using System.Web;
using System.Web.Caching;

namespace MiviBex.Common
{
    public class CacheHelper
    {
        public static object GetCache(string key)
        {
            return HttpRuntime.Cache[key];
        }

        public static void SetCache(string key, object value)
        {
            HttpRuntime.Cache.Insert(key, value);
        }

        /// <summary>
        /// Uses a sliding expiration with no absolute limit, and marks the item NotRemovable so
        /// memory pressure does not evict it.
        /// </summary>
        public static void SetCache(string key, object value, TimeSpan timeout)
        {
            HttpRuntime.Cache.Insert(key, value, null, DateTime.MaxValue, timeout, CacheItemPriority.NotRemovable, null);
        }

        /// <summary>
        /// Passes both expirations through to Insert unchanged.
        /// </summary>
        public static void SetCache(string key, object value, DateTime expiration, TimeSpan timeSpan)
        {
            HttpRuntime.Cache.Insert(key, value, null, expiration, timeSpan);
        }

        public static void RemoveAllCache(string key)
        {
            HttpRuntime.Cache.Remove(key);
        }

        public static void RemoveAllCache()
        {
            // Walks the cache's enumerator and removes each key it reports.
            IDictionaryEnumerator CacheEnum = HttpRuntime.Cache.GetEnumerator();

            while (CacheEnum.MoveNext())
            {
                HttpRuntime.Cache.Remove(CacheEnum.Key.ToString());
            }
        }
    }
}
