using System;
using ServiceStack.Redis;

namespace MiviBex.Common
{
    /// <summary>
    /// Redis 操作管理辅助类
    /// ServiceStack.Redis
    /// </summary>
    public class RedisManager
    {
        #region 静态化对象

        private static IRedisClientsManager manager;

        static RedisManager()
        {
            try
            {
                string value = ConfigHelper.GetValue("RedisServerHost", false);
                if(string.IsNullOrEmpty(value)) {
                    throw new Exception("RedisServerHost config is null.");
                }
                if (manager == null)
                {
                    if (value.ToLower().StartsWith("sentinel://"))
                    {
                        GetSentinelManager(value);
                    }
                    else
                    {
                        GetRedisManager(value);
                    }
                }
            }
            catch (Exception ex)
            {
                LogHelper.Error("RedisServerHost init fail", ex);
                ClearRedisInstance();

                // An exception from a static constructor leaves the type unusable: every later use
                // of RedisManager in the AppDomain raises TypeInitializationException.
                throw new Exception("RedisServerHost init fail. ex:" + ex.Message);
            }
        }

        private static void GetRedisManager(string hostStr)
        {
            string[] redisConfigInfo = hostStr.Split(',');
            if (redisConfigInfo.Length <= 0)
            {
                throw new Exception("RedisServerHost config is error.");
            }
            // Every listed host is given to the pool as a read-write host.
            manager = new PooledRedisClientManager(redisConfigInfo);
        }

        private static void GetSentinelManager(string hostStr)
        {
            /*
              sentinel://ip:port,ip2:port2?masterName=<master-name>
             */
            string addressList=  hostStr.Substring(11);
            if(string.IsNullOrEmpty(addressList)){
                throw new Exception("redis sentinel config is error");
            }
            string masterName="mymaster";
            var param = addressList.Split('?');
            if(param.Length>1){
                // Pairs are split on & and then on =. Entries without a value are skipped, names
                // compare without case, and only masterName is used, so without it the master name
                // stays mymaster.
                var temps = param[1].Split('&');
                foreach ( string item in temps)
                {
                   var t= item.Split('=');
                   string val = t.Length>1? t[1] :null ;
                   if(val==null){
                       continue;
                   }
                    string key = t[0].ToLower();
                    switch(key){
                        case "mastername":
                        masterName = val;
                        break;
                    }
                }

            }
            // Empty entries from stray commas are dropped from the sentinel list.
            RedisSentinel sentinel = new RedisSentinel(param[0].Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries),masterName );
            // Start connects to the sentinels and returns the client manager used for all later
            // GetClient calls.
            manager = sentinel.Start();
        }
        private static void ClearRedisInstance()
        {
            manager = null;
        }
        #endregion
        #region 公共方法
        /// <summary>
        /// 获取Redis客户端
        /// </summary>
        /// <param name="isMaster">是否从master主库中取 </param>
        /// <returns></returns>
        public static IRedisClient GetClient(bool isMaster = true)
        {
            // Writes and explicit master reads go straight to the master; the caller owns the
            // returned client and must dispose it.
            if (isMaster)
            {
                return manager.GetClient();
            }

            IRedisClient client = null;
            try
            {
                // If the manager gives no read-only client or throws, the master client is used
                // instead, so a read still gets a client.
                client = manager.GetReadOnlyClient();
                if (client == null)
                {
                    client = manager.GetClient();
                }
            }
            catch (Exception ex)
            {
                LogHelper.Error("GetClient(isMaster {isMaster})", ex);
                client = manager.GetClient();
            }

            return client;
        }
        #endregion
    }
}
