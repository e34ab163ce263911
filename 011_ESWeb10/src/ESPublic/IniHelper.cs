using System.Text;
using System.Runtime.InteropServices;


namespace ESPublic
{
    /// <summary>

    /// ini配置文件操作类

    /// </summary>

    class IniHelper
    {
        #region 声明读写INI文件的API函数

        [DllImport("kernel32")] 
        private static extern long WritePrivateProfileString(string section, string key, string val, string filePath);

        [DllImport("kernel32")] 
        private static extern int GetPrivateProfileString(string section, string key, string def, StringBuilder retVal, int size, string filePath); 
        #endregion

        private string m_sPath;//INI文件名

        public IniHelper(string path)
        {
            this.m_sPath = path;
        }



        /// <summary>
        /// 写入INI文件
        /// </summary>
        /// <param name="section">项目名称(如 [TypeName] )</param>
        /// <param name="key">键</param>
        /// <param name="value">值</param>
        public void WriteValue(string section,string key,string value)
        {
            WritePrivateProfileString(section,key,value,this.m_sPath);
        }

        /// <summary>
        /// Numbers are stored as decimal text and read back by the int overload of ReadValue.
        /// </summary>
        public void WriteValue(string section, string key, int value)
        {
            WriteValue(section, key, value.ToString());
        }

        /// <summary>
        /// 读出INI文件
        /// </summary>
        /// <param name="section">项目名称(如 [TypeName] )</param>
        /// <param name="key">键</param>
        public string ReadValue(string section, string key, string defaultV="")
        {
            // Values longer than 254 characters come back truncated, since the buffer holds 255
            // including the terminator.
            StringBuilder temp = new StringBuilder(255);
            // Passing an empty API default makes a missing key and an empty value look the same,
            // so both yield defaultV.
            GetPrivateProfileString(section, key, "", temp, 255, this.m_sPath);
            string result = temp.ToString();
            if(string.IsNullOrEmpty(result))
            {
                result = defaultV;
            }

            return result;
            
        }

        public int ReadValue(string section, string key, int defaultV=0)
        {
            int result = 0;
            StringBuilder temp = new StringBuilder(255);
            GetPrivateProfileString(section, key, "", temp, 255, this.m_sPath);
            string sResult=temp.ToString();
            // Non-numeric or out-of-range text, such as "12a" or "99999999999", also yields
            // defaultV.
            if(string.IsNullOrEmpty(sResult) || !int.TryParse(sResult,out result))
            {
                result = defaultV;
            }

            return result;
        }

      
    }
}
