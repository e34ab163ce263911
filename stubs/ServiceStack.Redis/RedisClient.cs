// Stand-in for ServiceStack.Redis (not served): the managers hand out clients over one store in
// this process's memory. Values are kept as JSON (byte[] as they are), lists as lists of strings,
// keys with their expiry time.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using Newtonsoft.Json;

namespace ServiceStack.Redis
{
    public interface IRedisClient : IDisposable
    {
        T Get<T>(string key);
        bool Set<T>(string key, T value, DateTime expiresAt);
        bool Set<T>(string key, T value, TimeSpan expiresIn);
        bool Replace<T>(string key, T value, DateTime expiresAt);
        bool Replace<T>(string key, T value, TimeSpan expiresIn);
        bool Remove(string key);
        void RemoveAll(IEnumerable<string> keys);
        void EnqueueItemOnList(string listId, string value);
        string DequeueItemFromList(string listId);
        string BlockingDequeueItemFromList(string listId, TimeSpan? timeOut);
        long GetListCount(string listId);
        void PushItemToList(string listId, string value);
        long RemoveItemFromList(string listId, string value, int noOfMatches);
        long IncrementValue(string key);
        long DecrementValue(string key);
    }

    public interface IRedisClientsManager : IDisposable
    {
        IRedisClient GetClient();
        IRedisClient GetReadOnlyClient();
    }

    public class PooledRedisClientManager : IRedisClientsManager
    {
        public PooledRedisClientManager(params string[] readWriteHosts) { }
        public IRedisClient GetClient() { return new MemoryRedisClient(); }
        public IRedisClient GetReadOnlyClient() { return new MemoryRedisClient(); }
        public void Dispose() { }
    }

    public class RedisSentinel
    {
        public RedisSentinel(IEnumerable<string> sentinelHosts, string masterName) { }
        public IRedisClientsManager Start() { return new PooledRedisClientManager(); }
    }

    class MemoryRedisClient : IRedisClient
    {
        static readonly Dictionary<string, KeyValuePair<object, DateTime>> values = new Dictionary<string, KeyValuePair<object, DateTime>>();
        static readonly Dictionary<string, List<string>> lists = new Dictionary<string, List<string>>();

        static object Read(string key)
        {
            KeyValuePair<object, DateTime> v;
            if (!values.TryGetValue(key, out v)) return null;
            if (v.Value <= DateTime.Now) { values.Remove(key); return null; }
            return v.Key;
        }

        public T Get<T>(string key)
        {
            lock (values)
            {
                object v = Read(key);
                if (v == null) return default(T);
                return v is byte[] ? (T)v : JsonConvert.DeserializeObject<T>((string)v);
            }
        }

        public bool Set<T>(string key, T value, DateTime expiresAt)
        {
            lock (values)
                values[key] = new KeyValuePair<object, DateTime>(value is byte[] ? (object)value : JsonConvert.SerializeObject(value), expiresAt);
            return true;
        }

        public bool Set<T>(string key, T value, TimeSpan expiresIn) { return Set(key, value, DateTime.Now + expiresIn); }

        public bool Replace<T>(string key, T value, DateTime expiresAt)
        {
            lock (values)
                if (Read(key) == null) return false;
            return Set(key, value, expiresAt);
        }

        public bool Replace<T>(string key, T value, TimeSpan expiresIn) { return Replace(key, value, DateTime.Now + expiresIn); }

        public bool Remove(string key)
        {
            lock (values) lock (lists)
                return values.Remove(key) | lists.Remove(key);
        }

        public void RemoveAll(IEnumerable<string> keys)
        {
            foreach (var key in keys) Remove(key);
        }

        static List<string> List(string listId)
        {
            List<string> list;
            if (!lists.TryGetValue(listId, out list)) lists[listId] = list = new List<string>();
            return list;
        }

        public void EnqueueItemOnList(string listId, string value)
        {
            lock (lists) { List(listId).Insert(0, value); Monitor.PulseAll(lists); }
        }

        public void PushItemToList(string listId, string value)
        {
            lock (lists) { List(listId).Add(value); Monitor.PulseAll(lists); }
        }

        public string DequeueItemFromList(string listId)
        {
            lock (lists)
            {
                var list = List(listId);
                if (list.Count == 0) return null;
                string v = list[list.Count - 1];
                list.RemoveAt(list.Count - 1);
                return v;
            }
        }

        public string BlockingDequeueItemFromList(string listId, TimeSpan? timeOut)
        {
            DateTime end = DateTime.Now + (timeOut ?? TimeSpan.FromDays(1));
            lock (lists)
            {
                while (List(listId).Count == 0)
                {
                    TimeSpan left = end - DateTime.Now;
                    if (left <= TimeSpan.Zero) return null;
                    Monitor.Wait(lists, left);
                }
                return DequeueItemFromList(listId);
            }
        }

        public long GetListCount(string listId)
        {
            lock (lists) return List(listId).Count;
        }

        /// <summary>
        /// A negative count removes that many matches from the tail, 0 all of them.
        /// </summary>
        public long RemoveItemFromList(string listId, string value, int noOfMatches)
        {
            lock (lists)
            {
                var list = List(listId);
                long removed = 0;
                if (noOfMatches < 0)
                {
                    for (int i = list.Count - 1; i >= 0 && removed < -noOfMatches; i--)
                        if (list[i] == value) { list.RemoveAt(i); removed++; }
                }
                else
                    for (int i = 0; i < list.Count && (noOfMatches == 0 || removed < noOfMatches);)
                        if (list[i] == value) { list.RemoveAt(i); removed++; } else i++;
                return removed;
            }
        }

        public long IncrementValue(string key) { return Add(key, 1); }
        public long DecrementValue(string key) { return Add(key, -1); }

        long Add(string key, long by)
        {
            lock (values)
            {
                long n = Convert.ToInt64(Read(key) ?? "0") + by;
                values[key] = new KeyValuePair<object, DateTime>(n.ToString(), DateTime.MaxValue);
                return n;
            }
        }

        public void Dispose() { }
    }
}
