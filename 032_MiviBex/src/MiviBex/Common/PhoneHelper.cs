/*
 * Accepts a phone number only when it has exactly 11 characters, starts with "1" and passes
 * RegexHelper.IsIntNum; null, empty input or any exception gives false.
 */
using System;

namespace MiviBex.Common
{
    public class PhoneHelper
    {
        public static bool PhoneCollate(string PhoneNo)
        {
            bool flag = false;
            try
            {
                if ((!string.IsNullOrEmpty(PhoneNo)) && PhoneNo.Length == 11)
                {
                    string strNo = PhoneNo.Substring(0, 1);
                    if (strNo == "1")
                    {
                        flag = RegexHelper.IsIntNum(PhoneNo);
                    }
                }
            }
            catch (Exception)
            {

            }
            return flag;
        }
    }
}
