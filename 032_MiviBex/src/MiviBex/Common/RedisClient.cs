/*
 * Static wrapper over ServiceStack.Redis for caching values, for list-based queues and for
 * counters. Each call borrows a client from RedisManager inside a using block. Writes always go to
 * the master, while Get can read from a replica. DataTable and DataSet values are stored as
 * BinaryFormatter bytes through SetBytesFromT and GetObjFromBytes, queue items as JSON strings,
 * and other values through the client's own typed calls. Set and Replace without an expiry use the
 * configured hour count. Key checks throw to the caller, while server errors are logged and mapped
 * to a fallback value.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Newtonsoft.Json;
using System.Data;

using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Binary;
using System.IO;
using ServiceStack.Redis;

namespace MiviBex.Common
{
    /// <summary>
    /// Redis 操作类
    /// </summary>
    public class RedisClient
    {
        /// <summary>
        /// Hours added to the current time for the default expiry. It is shared by every Set and
        /// Replace and fixed once the static constructor has run.
        /// </summary>
        private static double _expiresDuration;
        static RedisClient()
        {
            // A value of zero or less falls back to 168 hours, which is seven days.
            _expiresDuration = ConfigHelper.GetDoubleValue("RedisDuration", false);
            if (_expiresDuration <= 0)
                _expiresDuration = 168;
        }
        /// <summary>
        /// 获取图片和表格截止时间
        /// </summary>
        /// <returns></returns>
        private static DateTime GetExpireTime()
        {
            // Uses local time; for example, at 10:00 with 168 hours, the entry expires at 10:00
            // seven days later.
            return DateTime.Now.AddHours(_expiresDuration);
        }
        #region 内部调用基础方法

        /// <summary>
        /// 获取String类型数据
        /// </summary>
        /// <param name="key"></param>
        /// <param name="fromMaster">是否从master主库中取</param>
        /// <returns></returns>
        public static string Get(string key, bool fromMaster = false)
        {
            // The key check sits outside the try, so a null or empty key reaches the caller as an
            // exception instead of an empty result; the other methods with this check behave the
            // same way.
            if (string.IsNullOrEmpty(key))
                throw new Exception("键不能为null或者空字符串!");
            try
            {
                // Get<T> logs its own errors and returns null, so a failed read usually comes back
                // null here; string.Empty is returned only for an exception that escapes that
                // call.
                return Get<string>(key, fromMaster);
            }
            catch (Exception ex)
            {
                LogHelper.Error("Get(string key)", ex);
                return string.Empty;
            }
        }

        /// <summary>
        ///获取指定Key的值
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="key"></param>
        /// <param name="fromMaster">是否从master主库中取</param>
        /// <returns></returns>
        public static T Get<T>(string key, bool fromMaster = false) where T : class
        {
            if (string.IsNullOrEmpty(key))
                throw new Exception("键不能为null或者空字符串!");
            try
            {
                // With fromMaster false, RedisManager hands out a read-only client where it can
                // and falls back to the master.
                using (var client = RedisManager.GetClient(fromMaster))
                {
                    // Only a T declared exactly as DataTable or DataSet reads the raw bytes that
                    // Set<T> stores for those types.
                    if (typeof(T).ToString() == "System.Data.DataTable" || typeof(T).ToString() == "System.Data.DataSet")
                    {
                        var bytes = client.Get<byte[]>(key);
                        // A missing key yields null bytes; the MemoryStream constructor then
                        // throws, and the catch below logs it and returns null.
                        return GetObjFromBytes(bytes) as T;
                    }
                    return client.Get<T>(key);
                }
            }
            catch (Exception ex)
            {
                LogHelper.Error("redis Get<T>(string key)", ex);
                // T is constrained to a class, so default(T) is null.
                return default(T);
            }

        }

        /// <summary>
        /// 存储字符串到缓存服务器
        /// </summary>
        /// <param name="key"></param>
        /// <param name="value"></param>
        /// <param name="expiresAt"></param>
        /// <returns></returns>
        public static bool Set(string key, string value, DateTime? expiresAt = null)
        {
            if (string.IsNullOrEmpty(key))
                throw new Exception("键不能为null或者空字符串!");
            try
            {
                return Set<string>(key, value, expiresAt);
            }
            catch (Exception ex)
            {
                LogHelper.Error("Set(string key, string value, DateTime expiresAt)", ex);
                return false;
            }
        }

        /// <summary>
        /// 存储数据到缓存服务器
        /// </summary>
        /// <param name="key">缓存Key</param>
        /// <param name="value">缓存Value</param>
        /// <param name="expiresAt">过期时间</param>
        /// <returns></returns>
        public static bool Set<T>(string key, T value, DateTime? expiresAt = null)
        {
            if (string.IsNullOrEmpty(key))
                throw new Exception("键不能为null或者空字符串!");
            try
            {
                // Writes always ask RedisManager for the master client.
                using (var client = RedisManager.GetClient(true))
                {
                    // The runtime type is tested, so subclasses of DataTable or DataSet are also
                    // stored as BinaryFormatter bytes.
                    if (value is System.Data.DataTable || value is DataSet)
                    {
                        if (expiresAt.HasValue)
                        {
                            return client.Set<byte[]>(key, SetBytesFromT(value), expiresAt.Value);
                        }
                        else
                        {
                            // Without an explicit expiry, the configured duration applies, so Set
                            // never stores a key without an expiry.
                            var dt = GetExpireTime();
                            return client.Set<byte[]>(key, SetBytesFromT(value), dt);
                        }
                    }
                    else
                    {
                        if (expiresAt.HasValue)
                        {
                            return client.Set(key, value, expiresAt.Value);
                        }
                        else
                        {
                            var dt = GetExpireTime();
                            return client.Set(key, value, dt);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Server and serialization errors are logged and reported as false.
                LogHelper.Error("Set<T>(string key, T value, DateTime expiresAt)", ex);
                return false;
            }
        }

        /// <summary>
        /// 删除Redis中指定的key
        /// </summary>
        /// <param name="key">键</param>
        /// <returns></returns>
        public static bool Remove(string key)
        {
            if (string.IsNullOrEmpty(key))
                throw new Exception("键不能为null或者空字符串!");
            try
            {
                using (var client = RedisManager.GetClient(true))
                {
                    // Returns the client's result, which reports whether a key was actually
                    // deleted.
                    return client.Remove(key);
                }
            }
            catch (Exception ex)
            {
                LogHelper.Error("Remove(string key):" + key, ex);
                return false;
            }
        }

        /// <summary>
        /// 删除指定key集
        /// </summary>
        /// <param name="keys"></param>
        /// <returns></returns>
        public static bool RemoveAll(IEnumerable<string> keys)
        {
            // Null keys return false without contacting the server. Otherwise the result is true
            // whether or not any of the keys existed.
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
                    LogHelper.Error("RemoveAll(IEnumerable<string> keys):", ex);
                    return false;
                }
            }
            return false;
        }

        /// <summary>
        /// 仅当key存在时更新
        /// </summary>
        /// <param name="key"></param>
        /// <param name="value"></param>
        /// <param name="expiresAt"></param>
        /// <returns></returns>
        public static bool Replace(string key, string value, DateTime? expiresAt = null)
        {
            if (string.IsNullOrEmpty(key))
                throw new Exception("键不能为null或者空字符串!");
            try
            {
                return Replace<string>(key, value, expiresAt);
            }
            catch (Exception ex)
            {
                LogHelper.Error("Replace(string key, string value, DateTime expiresAt)", ex);
                return false;
            }
        }

        /// <summary>
        /// 仅当key存在时更新
        /// </summary>
        /// <param name="key"></param>
        /// <param name="value"></param>
        /// <param name="expiresAt"></param>
        /// <returns></returns>
        public static bool Replace<T>(string key, T value, DateTime? expiresAt = null)
        {
            if (string.IsNullOrEmpty(key))
                throw new Exception("键不能为null或者空字符串!");
            try
            {
                using (var client = RedisManager.GetClient(true))
                {
                    if (value is System.Data.DataTable || value is DataSet)
                    {
                        // As in Set<T>, tables and data sets are written as bytes, and a missing
                        // expiry falls back to the configured duration; the client's Replace
                        // result is returned unchanged.
                        return client.Replace<byte[]>(key, SetBytesFromT(value), expiresAt ?? GetExpireTime());
                    }
                    if (expiresAt.HasValue)
                    {
                        return client.Replace(key, value, expiresAt.Value);
                    }
                    else
                    {
                        var dt = GetExpireTime();
                        return client.Replace(key, value, dt);
                    }
                }
            }
            catch (Exception ex)
            {
                LogHelper.Error("Replace<T>(string key, T value, DateTime expiresAt)", ex);
                return false;
            }
        }

        /// <summary>
        /// 进队列
        /// </summary>
        /// <param name="key">消息通道</param>
        /// <param name="value">消息</param>
        public static bool Enqueue(string key, string value)
        {
            if (string.IsNullOrEmpty(key))
                throw new Exception("键不能为null或者空字符串!");
            try
            {
                using (var client = RedisManager.GetClient(true))
                {
                    // Items added here are taken out by Dequeue on the same key in first-in
                    // first-out order; no expiry is set on the list.
                    client.EnqueueItemOnList(key, value);
                }
                return true;
            }
            catch (Exception ex)
            {
                LogHelper.Error("Enqueue(string key, string value)", ex);
                return false;
            }
        }

        /// <summary>
        /// 进队列
        /// </summary>
        /// <param name="key">消息通道</param>
        /// <param name="value">消息</param>
        public static bool Enqueue<T>(string key, T value) where T : class
        {
            if (string.IsNullOrEmpty(key))
                throw new Exception("键不能为null或者空字符串!");
            try
            {
                // The value is stored as JSON so Dequeue<T> can rebuild it; a serialization error
                // is logged and returns false.
                string t = Newtonsoft.Json.JsonConvert.SerializeObject(value);
                return Enqueue(key, t);
            }
            catch (Exception ex)
            {
                LogHelper.Error("Enqueue<T>(string key, T value)", ex);
                return false;
            }
        }

        /// <summary>
        /// 出队列
        /// </summary>
        /// <param name="listId"></param>
        /// <return></return>
        public static string Dequeue(string listId, bool isBlock = true, TimeSpan? span = null)
        {
            if (string.IsNullOrEmpty(listId))
                throw new Exception("键不能为null或者空字符串!");
            try
            {
                using (var client = RedisManager.GetClient(true))
                {
                    if (isBlock)
                    {
                        // A blocking read waits at most 60 seconds by default and yields null on
                        // timeout, as a non-blocking read does for an empty list.
                        if (span == null)
                            span = TimeSpan.FromSeconds(60);
                        return client.BlockingDequeueItemFromList(listId, span);
                    }
                    return client.DequeueItemFromList(listId);
                }
            }
            catch (Exception ex)
            {
                LogHelper.Error("Dequeue(string listId, bool isBlock = true, TimeSpan? span = null)", ex);
                // Errors return string.Empty, which callers can tell apart from the null of an
                // empty queue.
                return string.Empty;
            }
        }

        /// <summary>
        /// 出队列(泛型)
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="listId"></param>
        /// <returns></returns>
        public static T Dequeue<T>(string listId) where T : new()
        {
            if (string.IsNullOrEmpty(listId))
                throw new Exception("键不能为null或者空字符串!");
            try
            {
                // Uses the blocking form with the 60-second default, so this call can wait up to a
                // minute.
                string json = Dequeue(listId);
                // An empty queue or a timeout gives null and maps to default(T); a string.Empty
                // from a failed Dequeue is passed to the JSON deserializer instead.
                if (json == null)
                    return default(T);
                return JsonConvert.DeserializeObject<T>(json);
            }
            catch (Exception ex)
            {
                LogHelper.Error("Redis=>Dequeue<T>({listId})", ex);
                return default(T);
            }
        }

        /// <summary>
        /// 获取队列数量
        /// </summary>
        /// <param name="listId"></param>
        /// <returns></returns>
        public static long GetListCount(string listId)
        {
            if (string.IsNullOrEmpty(listId))
                throw new Exception("键不能为null或者空字符串!");
            try
            {
                using (var client = RedisManager.GetClient(true))
                {
                    return client.GetListCount(listId);
                }
            }
            catch (Exception ex)
            {
                LogHelper.Error("Redis=>GetListCount(" + listId + ")", ex);
                // -1 signals failure, distinct from 0, which Redis reports for a missing or empty
                // list.
                return -1;
            }
        }

        /// <summary>
        /// 从头部压入队列
        /// </summary>
        /// <param name="key"></param>
        /// <param name="value"></param>
        /// <returns></returns>
        public static bool Push(string key, string value)
        {
            if (string.IsNullOrEmpty(key))
                throw new Exception("键不能为null或者空字符串!");
            try
            {
                using (var client = RedisManager.GetClient(true))
                {
                    // Stores the string as-is, with no expiry on the list.
                    client.PushItemToList(key, value);
                    return true;
                }
            }
            catch (Exception ex)
            {
                LogHelper.Error("Redis=>Push({key}, {value})", ex);
                return false;
            }
        }

        /// <summary>
        /// 从头部压入队列
        /// </summary>
        /// <param name="key"></param>
        /// <param name="value"></param>
        /// <returns></returns>
        public static bool Push<T>(string key, T value) where T : class
        {
            if (string.IsNullOrEmpty(key))
                throw new Exception("键不能为null或者空字符串!");
            try
            {
                // Serialized to JSON like Enqueue<T>, so RemoveItemFromList<T> can find the item
                // by its JSON text.
                string t = Newtonsoft.Json.JsonConvert.SerializeObject(value);
                return Push(key, t);
            }
            catch (Exception ex)
            {
                LogHelper.Error("Redis=>Push<T>({key}, T value)", ex);
                return false;
            }
        }

        /// <summary>
        /// 删除list中的指定对象
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="key"></param>
        /// <param name="value"></param>
        /// <returns></returns>
        public static bool RemoveItemFromList<T>(string key, T value) where T : class
        {
            // Unlike most methods here, there is no key check, so a bad key is logged and returns
            // false instead of throwing.
            try
            {
                using (var client = RedisManager.GetClient(true))
                {
                    // Uses the same JSON serialization as Push<T> and Enqueue<T>; an entry matches
                    // only if its JSON text is identical, including property order.
                    string t = Newtonsoft.Json.JsonConvert.SerializeObject(value);
                    // In Redis list removal, a count of -1 removes at most one matching entry,
                    // searching from the tail of the list.
                    client.RemoveItemFromList(key, t, -1);
                }
                return true;
            }
            catch (Exception ex)
            {
                LogHelper.Error("Redis=>RemoveItemFromList<T>({key}, T value)", ex);
                return false;
            }
        }

        /// <summary>
        /// 使Key的值加一
        /// </summary>
        /// <param name="key"></param>
        /// <returns></returns>
        public static long Incr(string key)
        {
            try
            {
                using (var client = RedisManager.GetClient(true))
                {
                    // Redis treats a missing key as 0, so the first call on a new key returns 1.
                    // Errors are logged and return -1.
                    return client.IncrementValue(key);
                }
            }
            catch (Exception ex)
            {
                LogHelper.Error("Redis=>Incr({key})", ex);
                return -1;
            }
        }

        /// <summary>
        /// 使Key的值减一
        /// </summary>
        /// <param name="key"></param>
        /// <returns></returns>
        public static long Decr(string key)
        {
            try
            {
                using (var client = RedisManager.GetClient(true))
                {
                    // A missing key starts from 0, so the first call on a new key returns -1.
                    return client.DecrementValue(key);
                }
            }
            catch (Exception ex)
            {
                LogHelper.Error("Redis=>Decr({key})", ex);
                return -1;
            }
        }


        /// <summary>
        /// 根据对象获取该对象的二进制数据
        /// </summary>
        /// <typeparam name="T">数据类型</typeparam>
        /// <param name="t">对象</param>
        /// <returns>二进制数组</returns>
        public static byte[] SetBytesFromT<T>(T t)
        {
            BinaryFormatter formatter = new BinaryFormatter();

            using (MemoryStream memory = new MemoryStream())
            {
                // BinaryFormatter writes full type information into the stream, which
                // GetObjFromBytes checks against DataTypesBinder when reading it back.
                formatter.Serialize(memory, t);

                return memory.ToArray();
            }
        }

        /// <summary>
        /// 根据二进制数据重构对象
        /// </summary>
        /// <param name="buffer">数据包的二进制流</param>
        /// <returns>指定数据类型的对象</returns>
        static object GetObjFromBytes(byte[] buffer)
        {

            using (MemoryStream memory = new MemoryStream(buffer))
            {

                BinaryFormatter formatter = new BinaryFormatter();
                // The binder is consulted for each type named in the stream. Any type outside its
                // allowed set stops deserialization with a SerializationException, which Get<T>
                // logs and turns into null.
                formatter.Binder = new DataTypesBinder();

                return formatter.Deserialize(memory);

            }



        }

        /// <summary>
        /// 仅允许反序列化DataSet/DataTable及其基础类型
        /// </summary>
        private sealed class DataTypesBinder : SerializationBinder
        {
            public override Type BindToType(string assemblyName, string typeName)
            {
                // For example, System.Data.DataTable passes because it lives in the DataSet
                // assembly, and System.Int32 from mscorlib passes as a primitive.
                // System.Collections.Hashtable from mscorlib fails the test below and is rejected.
                if (assemblyName != null && (assemblyName.StartsWith("System.Data,") || assemblyName.StartsWith("mscorlib,")))
                {
                    Type type = Type.GetType(typeName + ", " + assemblyName, false);
                    if (type != null && (type.Assembly == typeof(DataSet).Assembly || type.IsPrimitive || type == typeof(string) || type == typeof(Version)))
                        return type;
                }
                throw new SerializationException("Type not allowed: " + typeName);
            }
        }

        #endregion
    }
}
