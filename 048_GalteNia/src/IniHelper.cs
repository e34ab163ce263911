/*
 * Wraps the Windows kernel32 private-profile functions so derived classes can read and write
 * string and integer values by section and key in one INI file. Init stores the path that every
 * later read and write uses, so it must be called first. Reads hand back the caller's default when
 * a key yields nothing, and writes pass values straight to the API.
 */
using System;
using System.Text;
using System.Runtime.InteropServices;
using System.IO;
using System.Windows.Forms;

public class IniHelper
{
    [DllImport("kernel32")]
    private static extern long WritePrivateProfileInt(string Section,
           string Key, int Value, string FilePath);
    [DllImport("kernel32")]
    private static extern long WritePrivateProfileString(string Section,
           string Key, string Value, string FilePath);
    [DllImport("kernel32")]
    private static extern int GetPrivateProfileInt(string Section, string Key,
           int Default, string FilePath);
    [DllImport("kernel32")]
    private static extern int GetPrivateProfileString(string Section,
           string Key, string Default, StringBuilder retVal,
           int Size, string FilePath);
    /// <summary>
    /// Target path shared by every read and write; empty until Init runs.
    /// </summary>
    public string m_sInipath = "";
    public void Init(String iniFile)
    {
        m_sInipath = iniFile;
    }

    public void IniWrite(string Section, string Key, string Value)
    {
        WritePrivateProfileString(Section, Key, Value, m_sInipath); //调用INI文件写入函数
    }
    public string IniRead(string Section, string Key, string dftValue="")
    {
        StringBuilder temp = new StringBuilder(500);
        // Passing "" as the API default means a missing key and an empty value both copy 0
        // characters, so both fall back to dftValue. Longer values are cut to fit the
        // 500-character buffer.
        int i = GetPrivateProfileString(Section, Key, "", temp, 500, m_sInipath);
        if (i == 0)
        {
            return dftValue;
        }
        else
        {
            return temp.ToString();
        }
    }

    public int IniRead_int(string section, string key, int dftValue = 0)
    {
        int result = dftValue;
        // The API returns dftValue itself when the key is absent.
        result = GetPrivateProfileInt(section, key, dftValue, m_sInipath);
        return result;
    }
    public bool ExistINIFile()
    {
        return File.Exists(m_sInipath);
    }
}
