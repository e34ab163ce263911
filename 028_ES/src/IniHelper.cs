/*
 * Wraps the Windows kernel32 profile functions to read and write keys in one INI file, whose path
 * must be set by Init before use.
 */
using System.Text;
using System.Runtime.InteropServices;
using System.IO;

using CLDBCommon;


public class IniHelper
{
    public string m_sInipath = "";

    [DllImport("kernel32")]
    private static extern long WritePrivateProfileInt(string p0, string p1, int p2, string p3);
    [DllImport("kernel32")]
    private static extern long WritePrivateProfileString(string p0, string p1, string p2, string p3);
    [DllImport("kernel32")]
    private static extern int GetPrivateProfileInt(string p0, string p1, int p2, string p3);
    [DllImport("kernel32")]
    private static extern int GetPrivateProfileString(string p0, string p1, string p2, StringBuilder p3, int p4, string p5);

    public void Init(string iniFile) { m_sInipath = iniFile; }

    public void IniWrite(string Section, string Key, string Value) { WritePrivateProfileString(Section, Key, Value, m_sInipath); }

    public string IniRead(string Section, string Key, string dftValue = "")
    {
        StringBuilder temp = new StringBuilder(500);
        // GetPrivateProfileString returns the number of characters copied into the 500-character
        // buffer. A return of 0, for a missing key or for an empty value, yields dftValue.
        int i = GetPrivateProfileString(Section, Key, "", temp, 500, m_sInipath);
        if (i == 0) { return dftValue; }
        else { return temp.ToString(); }
    }

    public int IniRead_int(string section, string key, int dftValue = 0)
    {
        int rtn = dftValue;
        // The API itself returns dftValue when the key is absent.
        rtn = GetPrivateProfileInt(section, key, dftValue, m_sInipath);
        return rtn;
    }

    //检查文件是否存在
    public bool ExistINIFile()
    {
        return File.Exists(m_sInipath);
    }
}
