/*
 * Wraps ServiceStack.Redis as a static cache, queue and counter helper for the rest of the
 * program. Each call borrows a client from RedisManager for its own duration and disposes it at
 * the end of a using block. Writes go to the master, and reads can optionally go to a read-only
 * client. DataSet and DataTable values are stored as XML-with-schema bytes through SetBytesFromT
 * and rebuilt by GetSetFromBytes; other values go through the ServiceStack serializer, and queue
 * items are JSON strings. Empty keys throw, while Redis failures are logged and turned into a
 * fallback return value.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Runtime.Serialization.Formatters.Binary;
using Newtonsoft.Json;
using ServiceStack.Redis;

namespace MiviBex.Common
{
    /// <summary>
    /// 缓存辅助类
    /// </summary>
    public class RedisClient
    {
        /// <summary>
        /// 默认过期时间是168个小时，一周。
        /// </summary>
        private static double _defaultTimeOfHours;

        #region Init
        static RedisClient()
        {
            _defaultTimeOfHours = ConfigHelper.GetDoubleValue("RedisDefaultTimeOfHours", false);
            // Zero or negative results from ConfigHelper are replaced by 168 hours, which is 7 ×
            // 24.
            if (_defaultTimeOfHours <= 0)
            {
                _defaultTimeOfHours = 168;
            }
        }

        /// <summary>
        /// Expiry is computed from local time at the moment of each write. With the default of 168
        /// hours, an entry written at 10:00 expires at 10:00 seven days later.
        /// </summary>
        private static DateTime GetExpiredDt() { return DateTime.Now.AddHours(_defaultTimeOfHours); }
        #endregion Init


        #region Get
        public static string Get(string key, bool fromMaster = false)
        {
            if (string.IsNullOrEmpty(key))
            {
                throw new Exception("缓存的key不能为空！");
            }

            try
            {
                // Redis errors are already caught inside Get<T>, which returns null, so in that
                // case the caller receives null. The empty-string fallback here only covers
                // exceptions that escape that call.
                return Get<string>(key, fromMaster);
            }
            catch (Exception ex)
            {
                LogHelper.Error("==> RedisClient Get Error", ex);
                return string.Empty;
            }
        }

        /// <summary>
        /// Passing fromMaster as false asks RedisManager for a read-only client, and RedisManager
        /// falls back to a master client when none is available.
        /// </summary>
        public static T Get<T>(string key, bool fromMaster = false) where T : class
        {
            if (string.IsNullOrEmpty(key))
            {
                throw new Exception("缓存的key不能为空！");
            }
            try
            {
                using (var client = RedisManager.GetClient(fromMaster))
                {
                    // DataSet and DataTable are recognised by their full type name and fetched as
                    // raw bytes, because Set<T> stores them as XML bytes. Every other T goes
                    // straight to the typed ServiceStack Get.
                    if (typeof(T).ToString() == "System.Data.DataSet" ||
                        typeof(T).ToString() == "System.Data.DataTable")
                    {
                        var b = client.Get<byte[]>(key);
                        // Passing true for a DataTable request makes GetSetFromBytes return the
                        // first table of the rebuilt set, or null if the set has no tables.
                        return GetSetFromBytes(b, typeof(T).ToString() == "System.Data.DataTable") as T;
                    }
                    else
                    {
                        return client.Get<T>(key);
                    }
                }
            }
            catch (Exception ex)
            {
                LogHelper.Error("==> RedisClient Get Error", ex);
                // All failures end here as null, including a missing key: its null byte array
                // cannot be wrapped in a MemoryStream, so that call throws.
                return default(T);
            }
        }
        #endregion Get

        #region Set
        /// <summary>
        /// 缓存默认有效期一周
        /// </summary>
        /// <param name="key"></param>
        /// <param name="value"></param>
        /// <param name="expiresAt"></param>
        /// <returns></returns>
        public static bool Set(string key, string value, DateTime? expiresAt = null)
        {   
            if (string.IsNullOrEmpty(key))
            {
                throw new Exception("缓存的key不能为空！");
            }
            try
            {
                // Delegates to Set<T> with T as string, and that method already reports Redis
                // errors as false.
                return Set<string>(key, value, expiresAt);
            }
            catch (Exception ex)
            {
                LogHelper.Error("==> RedisClient Set Error", ex);
                return false;
            }
        }

        /// <summary>
        /// 缓存默认有效期一周
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="key"></param>
        /// <param name="value"></param>
        /// <param name="expiresAt"></param>
        /// <returns></returns>
        public static bool Set<T>(string key, T value, DateTime? expiresAt = null)
        {
            if (string.IsNullOrEmpty(key))
            {
                throw new Exception("缓存的key不能为空！");
            }
            try
            {
                // Writes always use a master client, obtained through GetClient(true).
                using (var client = RedisManager.GetClient(true))
                {
                    // The test uses the runtime type of value, so a DataTable passed in as object
                    // still takes the byte path. The stored XML can be read back by Get<T> only
                    // when T is DataSet or DataTable.
                    if (value is DataTable || value is DataSet)
                    {
                        var b = SetBytesFromT(value);
                        // A null expiresAt gives now plus _defaultTimeOfHours, while a value
                        // supplied by the caller is used as given.
                        if (expiresAt != null)
                        {
                            return client.Set<byte[]>(key, b, expiresAt.Value);
                        }
                        else
                        {
                            return client.Set<byte[]>(key, b, GetExpiredDt());
                        }
                    }
                    else
                    {
                        if (expiresAt != null)
                        {
                            return client.Set<T>(key, value, expiresAt.Value);
                        }
                        else
                        {                            
                            return client.Set<T>(key, value, GetExpiredDt());
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LogHelper.Error("==> RedisClient Set Error", ex);
                return false;
            }
        }
        #endregion Set

        #region Remove
        public static bool Remove(string key)
        {
            if (string.IsNullOrEmpty(key))
            {
                throw new Exception("缓存的key不能为空！");
            }

            try
            {
                using (var client = RedisManager.GetClient(true))
                {
                    // Returns the ServiceStack result of the delete. Failures are logged together
                    // with the key and reported as false.
                    return client.Remove(key);
                }
            }
            catch (Exception ex)
            {
                LogHelper.Error("==> RedisClient Remove Error::Key=" + key, ex);
                return false;
            }
        }

        public static bool RemoveAll(IEnumerable<string> keys)
        {
            // A null key list returns false without contacting Redis. Otherwise true is returned
            // as soon as the client call completes, no matter how many of the keys existed.
            if (keys != null)
            {
                try
                {
                    using (var client = RedisManager.GetClient(true))
                    {
                        client.RemoveAll(keys);
                    }
                    return true;
                }
                catch (Exception ex)
                {
                    LogHelper.Error("==> RedisClient RemoveAll Error", ex);
                }
            }
            return false;
        }
        #endregion Remove

        #region Replace
        /// <summary>
        /// 缓存默认有效期一周
        /// </summary>
        /// <param name="key"></param>
        /// <param name="value"></param>
        /// <param name="expiresAt"></param>
        /// <returns></returns>
        public static bool Replace(string key, string value, DateTime? expiresAt = null)
        {
            if (string.IsNullOrEmpty(key))
            {
                throw new Exception("缓存的key不能为空！");
            }
            try
            {
                // Delegates to Replace<T> with T as string, which already catches and logs Redis
                // errors.
                return Replace<string>(key, value, expiresAt);
            }
            catch (Exception ex)
            {
                LogHelper.Error("==> RedisClient Replace Error", ex);
                return false;
            }
        }

        /// <summary>
        /// 缓存默认有效期一周
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="key"></param>
        /// <param name="value"></param>
        /// <param name="expiresAt"></param>
        /// <returns></returns>
        public static bool Replace<T>(string key, T value, DateTime? expiresAt = null)
        {
            if (string.IsNullOrEmpty(key))
            {
                throw new Exception("缓存的key不能为空！");
            }
            try
            {
                using (var client = RedisManager.GetClient(true))
                {
                    if (value is DataTable || value is DataSet)
                    {
                        // Uses the same byte form as Set<T>. The ?? operator picks the caller's
                        // expiry or falls back to the default lifetime.
                        return client.Replace<byte[]>(key, SetBytesFromT(value), expiresAt ?? GetExpiredDt());
                    }
                    if (expiresAt != null)
                    {
                        return client.Replace<T>(key, value, expiresAt.Value);
                    }
                    else
                    {                        
                        return client.Replace<T>(key, value, GetExpiredDt());
                    }
                }
            }
            catch (Exception ex)
            {
                LogHelper.Error("==> RedisClient Replace Error", ex);
                return false;
            }
        }
        #endregion Replace

        #region RedisList

        #region Enqueue
        /// <summary>
        /// Adds the string to the Redis list named by key, and DequeueItemFromList later pops from
        /// the opposite end, so enqueued items come out first-in, first-out. Success means only
        /// that the client call did not throw.
        /// </summary>
        public static bool Enqueue(string key, string value)
        {
            if (string.IsNullOrEmpty(key))
            {
                throw new Exception("缓存的key不能为空！");
            }
            try
            {
                using (var client = RedisManager.GetClient(true))
                {
                    client.EnqueueItemOnList(key, value);
                }
                return true;
            }
            catch (Exception ex)
            {
                LogHelper.Error("==> RedisClient Enqueue Error", ex);
                return false;
            }
        }

        /// <summary>
        /// The value is serialized to JSON with Newtonsoft, so consumers read it back with
        /// Dequeue&lt;T&gt; or JsonConvert.
        /// </summary>
        public static bool Enqueue<T>(string key, T value) where T : class
        {
            if (string.IsNullOrEmpty(key))
            {
                throw new Exception("缓存的key不能为空！");
            }
            try
            {
                string serializeObject = JsonConvert.SerializeObject(value);
                return Enqueue(key, serializeObject);
            }
            catch (Exception ex)
            {
                LogHelper.Error("==> RedisClient Enqueue Error", ex);
                return false;
            }
        }
        #endregion Enqueue

        #region Dequeue
        /// <summary>
        /// In blocking mode the call waits up to span for an item, or 60 seconds when none is
        /// given. A timeout or an empty list yields null, while an error yields an empty string.
        /// </summary>
        public static string Dequeue(string listId, bool isBlock = true, TimeSpan? span = null)
        {
            if (string.IsNullOrEmpty(listId))
            {
                throw new Exception("缓存的key不能为空！");
            }
            try
            {
                using (var client = RedisManager.GetClient(true))
                {
                    string result;
                    if (isBlock)
                    {
                        if (span == null)
                        {
                            // Assigning the default to span here keeps the timeout at 60 seconds
                            // for both the generic and the string overloads.
                            span = TimeSpan.FromSeconds(60);
                        }
                        result = client.BlockingDequeueItemFromList(listId, span);
                    }
                    else
                    {
                        result = client.DequeueItemFromList(listId);
                    }
                    return result;
                }
            }
            catch (Exception ex)
            {
                LogHelper.Error("==> RedisClient Dequeue Error", ex);
                return string.Empty;
            }
        }

        /// <summary>
        /// Always uses blocking mode with the 60-second default wait, and a timeout, which returns
        /// null, becomes default(T).
        /// </summary>
        public static T Dequeue<T>(string listId) where T : new()
        {
            if (string.IsNullOrEmpty(listId))
            {
                throw new Exception("缓存的key不能为空！");
            }
            try
            {
                var value = Dequeue(listId, true);
                if (value == null)
                {
                    return default(T);
                }
                return JsonConvert.DeserializeObject<T>(value);
            }
            catch (Exception ex)
            {
                LogHelper.Error("==> RedisClient Dequeue Error", ex);
                return default(T);
            }
        }
        #endregion Dequeue

        #region GetListCount
        /// <summary>
        /// Returns -1 on error, which keeps failures apart from 0, the count for an empty or
        /// missing list.
        /// </summary>
        public static long GetListCount(string listId)
        {
            if (string.IsNullOrEmpty(listId))
            {
                throw new Exception("缓存的key不能为空！");
            }
            try
            {
                using (var client = RedisManager.GetClient(true))
                {
                    return client.GetListCount(listId);
                }
            }
            catch (Exception ex)
            {
                LogHelper.Error("==> RedisClient GetListCount Error:listId=" + listId + ",error=", ex);
                return -1;
            }
        }
        #endregion GetListCount


        #region Push
        public static bool Push(string key, string value)
        {
            if (string.IsNullOrEmpty(key))
            {
                throw new Exception("缓存的key不能为空！");
            }
            try
            {
                using (var client = RedisManager.GetClient(true))
                {
                    // ServiceStack pushes onto the right end of the list, the same end
                    // DequeueItemFromList pops from. A pushed item is therefore returned by the
                    // next Dequeue, ahead of any enqueued items.
                    client.PushItemToList(key, value);
                    return true;
                }
            }
            catch (Exception ex)
            {
                LogHelper.Error("==> RedisClient Push Error", ex);
                return false;
            }
        }

        public static bool Push<T>(string key, T value) where T : class
        {
            if (string.IsNullOrEmpty(key))
            {
                throw new Exception("缓存的key不能为空！");
            }
            try
            {
                string serializeObject = JsonConvert.SerializeObject(value);
                // The value goes through the same JSON step as Enqueue<T>, so Dequeue<T> can read
                // it back.
                return Push(key, serializeObject);
            }
            catch (Exception ex)
            {
                LogHelper.Error("==> RedisClient Push Error", ex);
                return false;
            }
        }
        #endregion Push

        #region RemoveItemFromList
        /// <summary>
        /// The value is serialized to JSON again and must match the stored string exactly, so it
        /// must produce the same text as Enqueue&lt;T&gt; or Push&lt;T&gt; did. The count of -1
        /// passed to the list removal deletes at most one matching entry, searching from the tail.
        /// </summary>
        public static bool RemoveItemFromList<T>(string key, T value) where T : class
        {
            try
            {
                using (var client = RedisManager.GetClient(true))
                {
                    string serializeObject = JsonConvert.SerializeObject(value);
                    client.RemoveItemFromList(key, serializeObject, -1);
                }
                return true;
            }
            catch (Exception ex)
            {
                LogHelper.Error("==> RedisClient RemoveItemFromList Error", ex);
                return false;
            }
        }
        #endregion RemoveItemFromList
        #endregion RedisList

        #region 增长
        /// <summary>
        /// Increments the counter atomically on the master. A missing key counts as 0, so the first
        /// call returns 1, and failures are reported as -1.
        /// </summary>
        public static long Incr(string key)
        {
            try
            {
                using (var client = RedisManager.GetClient(true))
                {
                    return client.IncrementValue(key);
                }
            }
            catch (Exception ex)
            {
                LogHelper.Error("==> RedisClient Incr Error", ex);
                return -1;
            }
        }
        #endregion

        #region 减少
        /// <summary>
        /// Decrements the counter atomically on the master, and failures are logged and reported as
        /// -1.
        /// </summary>
        public static long Decr(string key)
        {
            try
            {
                using (var client = RedisManager.GetClient(true))
                {
                    return client.DecrementValue(key);
                }
            }
            catch (Exception ex)
            {
                LogHelper.Error("==> RedisClient Decr Error", ex);
                return -1;
            }
        }
        #endregion

        #region Serialize && Deserialize Byte
        /// <summary>
        /// A DataSet is written as XML including its schema, so column types survive the round
        /// trip. Other values use BinaryFormatter, but within this class only DataSet and DataTable
        /// values are ever passed in.
        /// </summary>
        public static byte[] SetBytesFromT<T>(T t)
        {
            using (MemoryStream stream = new MemoryStream())
            {
                if ((object)t is DataSet || (object)t is DataTable)
                {
                    DataSet ds = (object)t as DataSet;
                    if (ds == null)
                    {
                        ds = new DataSet();
                        // The table is copied because a DataTable that already belongs to a
                        // DataSet cannot be added to another one.
                        ds.Tables.Add(((DataTable)(object)t).Copy());
                    }
                    ds.WriteXml(stream, XmlWriteMode.WriteSchema);
                }
                else
                {
                    BinaryFormatter formatter = new BinaryFormatter();
                    formatter.Serialize(stream, t);
                }
                return stream.ToArray();
            }
        }

        /// <summary>
        /// Reverses the XML-with-schema form produced by SetBytesFromT. ReadSchema rebuilds the
        /// column types before the rows are loaded.
        /// </summary>
        private static object GetSetFromBytes(byte[] b, bool isTable)
        {
            using (var memStream = new MemoryStream(b))
            {
                DataSet ds = new DataSet();
                ds.ReadXml(memStream, XmlReadMode.ReadSchema);
                if (isTable)
                {
                    return ds.Tables.Count > 0 ? ds.Tables[0] : null;
                }
                return ds;
            }
        }
        #endregion
    }
}
