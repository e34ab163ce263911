using System;
using System.Net.Sockets;
using System.Web.SessionState;
using System.Web;

namespace MiviBex.Common
{
    /// <summary>
    /// session扩展
    /// </summary>
    public static  class Extensions
    {
        #region 扩展方法
        #region session方法

        /// <summary>录入Session</summary>
        /// <param name="session">session</param>
        /// <param name="key">The session key.</param>
        /// <param name="obj">The obj.</param>
        public static void Set(this HttpSessionState session, string key, object obj)
        {
            SetObj(session, key, obj);
        }

        /// <summary>获取Session</summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="session">The session.</param>
        /// <param name="key">The session key.</param>
        /// <returns>T.</returns>
        public static T Get<T>(this HttpSessionState session, string key)
        {
            return GetObj<T>(session, key, true);
        }

        /// <summary>获取Session</summary>
        /// <param name="session">The session.</param>
        /// <param name="key">The session key.</param>
        /// <returns>System.Object.</returns>
        public static object Get(this HttpSessionState session, string key)
        {
            return GetObj<object>(session, key, true);
        }

        /// <summary>
        /// 判断Session中是存在key值
        /// </summary>
        /// <param name="session">The session.</param>
        /// <param name="key">The session key.</param>
        /// <returns>System.Boolean.</returns>
        public static bool ContainsKey(this HttpSessionState session, string key)
        {
            // A key whose stored value is null counts as absent.
            return session[key] != null;
        }

        public static string GetString(this HttpSessionState session, string key)
        {

            // Null when the key is missing or the stored value is not a string.
            return session[key] as string;
        }

        public static void SetString(this HttpSessionState session, string key, string val)
        {

            session[key] = val;
        }

        public static void SetInt32(this HttpSessionState session, string key, int val)
        {

            session[key] = val;
        }

        public static int GetInt32(this HttpSessionState session, string key, int defaultVal)
        {
            if (session[key] != null)
            {
                // Throws InvalidCastException unless the stored value is a boxed int; a long or a
                // string fails here.
                return (int)session[key];
            }
            return defaultVal;
        }


        /// <summary>Gets the object.</summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="session">The session.</param>
        /// <param name="key">The session key.</param>
        /// <param name="create">if set to <c>true</c> [create].</param>
        /// <returns>T.</returns>
        public static T GetObj<T>(this HttpSessionState session, string key, bool create = true)
        {
            // Throws InvalidCastException on a type mismatch. For a value-type T, a missing key
            // throws NullReferenceException rather than returning a default.
            return (T)session[key];

        }

        public static void SetObj(this HttpSessionState session, string key, Object val)
        {

            // Stores the reference itself, so later changes to the object are visible to later
            // reads in the same session.
            session[key] = val;
        }
        #endregion
        #endregion
    }
}
