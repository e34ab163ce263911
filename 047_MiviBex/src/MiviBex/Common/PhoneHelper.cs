/*
 * Checks that a string looks like a mobile number: exactly 11 characters, a first character of
 * "1", and the whole string accepted by RegexHelper.IsIntNum. Any exception leaves the result
 * false.
 */
using System;
using MiviBex.Common;

namespace MiviBex.Common
{
    /// <summary>
    /// 手机帮助类
    /// </summary>
    public class PhoneHelper
    {
        #region 验证手机好

        /// <summary>
        /// 验证手机好
        /// </summary>
        /// <param name="PhoneNo"></param>
        /// <returns></returns>
        public static bool PhoneCollate(string PhoneNo)
        {
            bool flag = false;
            try
            {
                // Null, empty or any other length fails before the other checks run.
                if (!string.IsNullOrEmpty(PhoneNo) && PhoneNo.Length == 11)
                {
                    string startNum = PhoneNo.Substring(0, 1);
                    if (startNum == "1") flag = RegexHelper.IsIntNum(PhoneNo);
                }
            }
            catch (Exception) { }

            return flag;

        }


        #endregion


    }
}
