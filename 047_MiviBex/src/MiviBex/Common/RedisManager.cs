using System;
using ServiceStack.Redis;

namespace MiviBex.Common
{
    public class RedisManager
    {
        static IRedisClientsManager _pool;
                     
        static RedisManager()
        {
            try
            {
                string connectString = ConfigHelper.GetValue("RedisMaster", false);
                if (string.IsNullOrEmpty(connectString))
                {
                    throw new Exception("请检查Redis连接参数是否正确;");
                }
                if (_pool == null)
                {
                    if (connectString.ToLower().StartsWith("sentinel://"))
                    {
                        CreateSentinelPool(connectString);
                    }
                    else
                    {
                        CreatePooledPool(connectString);
                    }
                }
            }
            catch (Exception ex)
            {
                LogHelper.Error("==> init _pool Error in RedisManager", ex); 
                ClearPool();
                throw new Exception("初始化Redis出错请检查Redis配置是否正确：" +  ex.Message);
            }
        }

        private static void CreatePooledPool(string connectString)
        {
            // Each comma-separated entry becomes one read-write host. For example,
            // "h1:6379,h2:6380" gives two hosts for PooledRedisClientManager.
            string[] master = connectString.Split(',');
            if (master.Length <= 0)
            {
                throw new Exception("请设置正确的Redis服务器参数！(支持多台)");
            }
            _pool = new PooledRedisClientManager(master);
        }

        private static void CreateSentinelPool(string connectString)
        {
            //sentinel://host1:26379,host2:26380,host3:26381?master=mybios
            var connectArray = connectString.Substring(11);
            if (string.IsNullOrEmpty(connectArray))
            {
                throw new Exception("请设置正确的Redis sentinel服务器参数！(支持多台)");
            }
            string masterName = "mybios";//默认sentinel模式下，master名称设置为mybios
            var spArr = connectArray.Split('?');
            //查询masterName信息
            if(spArr.Length > 1)
            {
                // The query part is split into key=value pairs. Pairs without '=' and keys other
                // than master are ignored, and the key is compared case-insensitively, so
                // "?Master=abc" sets masterName to abc.
                var kvsArr = spArr[1].Split('&');
                foreach (var kv in kvsArr)
                {
                    var tempArr = kv.Split('=');
                    var value = (tempArr.Length > 1) ? tempArr[1] : null;
                    if (value == null) { continue; }

                    var key = tempArr[0].ToLower();
                    switch (key)
                    {
                        case "master":
                            masterName = value;
                            break;
                    }
                }
            }
            // Empty host entries left by stray commas are dropped. Start returns the client
            // manager that becomes the pool.
            var sentinel = new RedisSentinel(spArr[0].Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries), masterName);
            _pool = sentinel.Start();
        }

        private static void ClearPool()
        {
            _pool = null;
        }

        /// <summary>
        /// Read-only requests fall back to a master client when the pool returns null or throws.
        /// The caller therefore gets a client unless the master request itself fails.
        /// </summary>
        public static IRedisClient GetClient(bool isMaster = true)
        {
            if (isMaster)
            {
                return _pool.GetClient();
            }
            else
            {
                IRedisClient client = null;
                try
                {
                    client = _pool.GetReadOnlyClient();
                    if (client == null)
                    {
                        client = _pool.GetClient();
                    }
                }
                catch (Exception ex)
                {
                    LogHelper.Error("==> RedisManager GetReadOnlyClient Error", ex);
                    client = _pool.GetClient();
                }
                return client;
            }
        }
    }
}
