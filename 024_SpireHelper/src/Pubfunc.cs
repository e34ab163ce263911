using System;

namespace SpireHelper
{
    /// <summary>
    ///公共函数
    /// </summary>
    public static class Pubfunc
    {
        /// <summary>
        /// 生成编号：时间戳加4位随机数
        /// </summary>
        /// <returns></returns>
        public static string RandomNo()
        {
            // The number is the seconds count from _GetTimestamp followed by the first four digits
            // of a random non-negative int, so two calls in the same second can still collide.
            string str = _GetTimestamp();
            // Substring(0, 4) throws if Next() returns a value with fewer than four digits.
            str += new Random().Next().ToString().Substring(0, 4);
            return str;

        }


        /// <summary>
        /// 时间戳：当前时间减去2001-3-27所得的秒数
        /// </summary>
        /// <returns></returns>
        private static string _GetTimestamp()
        {
            DateTime dt1970 = new DateTime(2001, 3, 27);
            // The cast to int keeps whole seconds only, so the timestamp changes once per second.
            return ((int)(DateTime.Now - dt1970).TotalSeconds).ToString();
        }

        /// <summary>
        /// 获取文件名   
        /// </summary>
        /// <param name="fileSpec"></param>
        /// <param name="path"></param>
        /// <returns></returns>
        public static string GetPureFileName(string fileSpec, ref string path)
        {
            //ref 为path赋值
            string fileName = "";
            // A backslash or a slash counts as a separator; a bare file name comes back whole,
            // with path set to empty.
            int pos = fileSpec.LastIndexOfAny(new[] { '\\', '/' });
            if (pos >= 0)
            {
                path = fileSpec.Substring(0, pos);
                fileName = fileSpec.Substring(pos + 1);

            }
            else
            {
                path = "";
                fileName = fileSpec;
            }
            return fileName;
        }
    }
}
