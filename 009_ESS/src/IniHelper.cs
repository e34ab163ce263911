/*
 * Reads and writes an INI file through the Win32 private-profile functions from kernel32. The path
 * is held in m_sInipath, which is empty after construction and set by Init. Every read, write and
 * existence check uses it, so Init must come first. String reads go through a fixed buffer and
 * fall back to a caller default, while integer reads rely on the API's own default.
 */
using System.Text;
using System.IO;
using System.Runtime.InteropServices;

public class IniHelper
{
    //API函数声明
    [DllImport(@"kernel32")] //写入Ini信息
    private static extern long WritePrivateProfileInt(string _sSection, string _sKeyName, int _nValue, string _sPath);
    //API函数声明
    [DllImport(@"kernel32")] //写入Ini信息
    private static extern long WritePrivateProfileString(string _sSection, string _sKeyName, string _sValue, string _sPath);

    //API函数声明
    [DllImport(@"kernel32")] //取得Ini信息
    private static extern int GetPrivateProfileInt(string _sSection, string _sKeyName, int _nDefault, string _sPath);

    //API函数声明
    [DllImport(@"kernel32")] //取得Ini信息
    private static extern int GetPrivateProfileString(string _sSection, string _sKeyName, string _sDefault, StringBuilder _sValue, int _iSize, string _sPath);

    /// <summary>
    /// INI文件实际路径
    /// </summary>
    public string m_sInipath;

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public IniHelper()
    {
        // Starts with an empty path; Init supplies the file that every later call uses.
        m_sInipath = "";
    }

    /// <summary>
    /// 初始化文件类
    /// </summary>
    /// <param name="iniFile"></param>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public void Init(string iniFile)
    {
        m_sInipath = iniFile;
    }

    //写入
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public void IniWrite(string Section, string Key, string Value)
    {
        // The API's return value is not checked, so this method reports nothing back to the
        // caller.
        WritePrivateProfileString(Section, Key, Value, m_sInipath);
    }

    //读出
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public string IniRead(string Section, string Key, string dftValue = "")
    {
        StringBuilder temp = new StringBuilder(500);
        // The API default is empty, and the returned character count decides the result: 0, from a
        // missing key or an empty value, yields dftValue. The 500-character buffer limits how much
        // of a value can come back.
        int i = GetPrivateProfileString(Section, Key, "", temp, 500, m_sInipath);
        if (i == 0)
            return dftValue;
        return temp.ToString();
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public int IniRead_int(string section, string key, int dftValue = 0)
    {
        int value = dftValue;
        // The Win32 call itself returns dftValue when the key is absent, so the earlier assignment
        // is only a starting value.
        value = GetPrivateProfileInt(section, key, dftValue, m_sInipath);
        return value;
    }

    /// <summary>
    /// 判断文件是否存在
    /// </summary>
    /// <returns>文件是否存在</returns>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public bool ExistINIFile()
    {
        return File.Exists(m_sInipath);
    }
}
