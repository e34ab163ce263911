/*
 * Reads appSettings and connectionStrings entries from the application's configuration as typed
 * values, and can add or update an appSettings entry in the web configuration file. Each
 * appSettings reader comes as a pair: a one-argument overload that passes throwException as true,
 * and a two-argument version that wraps the lookup in try/catch. On failure the two-argument
 * version either throws a new Exception naming the key or returns a fallback value: empty string,
 * empty array, 0 or false. The readers fetch the raw text through GetValue. The array and numeric
 * readers parse that text with ConvertHelper, while GetBool compares it to "true" itself.
 */
using System;
using System.Configuration;
using System.Web;
using System.Web.Configuration;

namespace MiviBex.Common
{
    /// <summary>
    /// 获取配置文件中的参数的助手类
    /// </summary>
    public class ConfigHelper
    {
        /// <summary>
        /// 获取配置文件中指定名称的参数值
        /// </summary>
        /// <param name="key">参数名称</param>
        /// <returns>参数值</returns>
        public static string GetValue(string key)
        {
            return GetValue(key, true);
        }
        /// <summary>
        /// 获取配置文件中指定名称的参数值
        /// </summary>
        /// <param name="key">参数名称</param>
        /// <param name="throwException">是否抛出异常</param>
        /// <returns>参数值</returns>
        public static string GetValue(string key, bool throwException)
        {
            try
            {
                // A key absent from appSettings yields null here, not an exception, so a missing
                // key returns null rather than string.Empty; the catch covers exceptions raised
                // while loading the configuration.
                return ConfigurationManager.AppSettings[key];
            }
            catch
            {
                if (throwException)
                {
                    // The original exception is dropped; only the key survives in the new message.
                    throw new Exception("配置文件获取" + key + "失败");
                }
                return string.Empty;
            }
        }

        /// <summary>
        /// 获取配置文件中指定名称的字符串列表
        /// </summary>
        /// <param name="key">参数名称</param>
        /// <returns>参数值</returns>
        public static string[] GetStringArrayValue(string key)
        {
            return GetStringArrayValue(key, true);
        }
        public static string[] GetStringArrayValue(string key, bool throwException)
        {
            try
            {
                // GetValue is called with throwException true, but anything it throws is caught
                // below, so this method's own flag still decides the outcome.
                string val = GetValue(key);
                return ConvertHelper.ToStringArray(val, ',');
            }
            catch
            {
                if (throwException)
                {
                    throw new Exception("配置文件获取" + key + "失败");
                }
                return new string[0];
            }
        }

        /// <summary>
        ///  获取配置文件中指定名称的整型参数值
        /// </summary>
        /// <param name="key">参数名称</param>
        /// <returns>参数值</returns>
        public static int GetInt32Value(string key)
        {
            return GetInt32Value(key, true);
        }
        public static int GetInt32Value(string key, bool throwException)
        {
            try
            {
                // Only an exception from GetValue or ConvertHelper.ToInt32 reaches the catch; how
                // a null or non-numeric value is handled rests with ConvertHelper.
                return ConvertHelper.ToInt32(GetValue(key));
            }
            catch
            {
                if (throwException)
                {
                    throw new Exception("配置文件获取" + key + "失败");
                }
                return 0;
            }
        }

        public static double GetDoubleValue(string key)
        {
            return GetDoubleValue(key, true);
        }
        public static double GetDoubleValue(string key, bool throwException)
        {
            try
            {
                string val = GetValue(key);
                return ConvertHelper.ToDouble(val);
            }
            catch
            {
                if (throwException)
                {
                    throw new Exception("配置文件获取" + key + "失败");
                }
                return 0;
            }
        }

        /// <summary>
        /// 获取配置文件中指定名称的整型列表
        /// </summary>
        /// <param name="key">参数名称</param>
        /// <returns>参数值</returns>
        public static int[] GetInt32ArrayValue(string key)
        {
            return GetInt32ArrayValue(key, true);
        }
        public static int[] GetInt32ArrayValue(string key, bool throwException)
        {
            try
            {
                string val = GetValue(key);
                return ConvertHelper.ToInt32Array(val, ',');
            }
            catch
            {
                if (throwException)
                {
                    throw new Exception("配置文件获取" + key + "失败");
                }
                return new int[0];
            }
        }
        /// <summary>
        /// 获取配置文件中指定名称的布尔类型的值
        /// </summary>
        /// <param name="key">参数名称</param>
        /// <returns>布尔值</returns>
        public static bool GetBool(string key)
        {
            return GetBool(key, true);
        }
        /// <summary>
        /// 获取配置文件中指定名称的布尔类型的值
        /// </summary>
        /// <param name="key">参数名称</param>
        /// <param name="throwException">是否抛出异常</param>
        /// <returns>布尔值</returns>
        public static bool GetBool(string key, bool throwException)
        {
            try
            {
                // A missing key makes GetValue return null, so ToLower throws and the catch
                // decides: rethrow when throwException is true, false otherwise. "True" and "TRUE"
                // give true, while "1", "yes" or " true" with a space give false.
                return GetValue(key).ToLower().Equals("true");
            }
            catch
            {
                if (throwException)
                {
                    throw new Exception("配置文件获取" + key + "失败");
                }
                return false;
            }
        }

        /// <summary>
        /// 获取连接字符串配置
        /// </summary>
        /// <param name="key">连接字符串key</param>
        /// <param name="throwException">是否抛出异常</param>
        /// <returns>连接字符串</returns>
        public static string GetConnectionString(string key, bool throwException = true)
        {
            try
            {
                // ConnectionStrings returns null for an unknown name, so reading ConnectionString
                // throws; with throwException false the catch falls through to string.Empty.
                return ConfigurationManager.ConnectionStrings[key].ConnectionString;
            }
            catch (Exception ex)
            {
                if (throwException)
                {
                    // The new message joins the original message and stack trace with a comma; the
                    // original exception type is not kept.
                    throw new Exception(ex.Message + "," + ex.StackTrace);
                }
            }
            return string.Empty;
        }

        /// <summary>
        /// 添加配置项
        /// </summary>
        /// <param name="name">配置项名称</param>
        /// <param name="value">配置项值</param>
        public static void WriteSetting(string name, string value)
        {
            //读取配置文件
            Configuration cfg = WebConfigurationManager.OpenWebConfiguration(HttpContext.Current.Request.ApplicationPath);
            // Needs an active HTTP request for the application path; changes stay in memory until
            // cfg.Save() writes them, and nothing here catches exceptions.
            AppSettingsSection appcfg = (AppSettingsSection)cfg.GetSection("appSettings");
            //判断配置项是否存在
            if (appcfg.Settings[name] == null)
            {
                //添加新配置项
                appcfg.Settings.Add(name, value);
            }
            else
            {
                //更改配置项的值
                appcfg.Settings[name].Value = value;
            }
            //保存对配置文件的更改
            cfg.Save();
        }
    }
}
