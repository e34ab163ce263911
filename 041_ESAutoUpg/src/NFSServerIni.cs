/*
 * Loads the eight keys of an INI file's SERVER section into typed properties and saves them back,
 * both through the IniHelper base class. Read needs the file to exist before it calls base Init,
 * then fills each property, falling back to a default for absent keys. Write calls Init and then
 * writes every property back as text.
 */
using System;
using System.IO;

public class NFSServerIni: IniHelper
{
    // Section "SERVER"
    public int CmdPort { get; set; }
    public int DataPort { get; set; }
    public bool EsServerFixed { get; set; }
    public string FixedEsServerIP { get; set; }
    public int FixedEsServerPort { get; set; }
    public string SafeEsServerList { get; set; }
    public bool UseWindowsAuthentication { get; set; }        
    public string IpTransList { get; set; }    
    
    // methods
    public void Read(string iniFile)    
    {
        // Check file
        if (!File.Exists(iniFile))
        {
            // Read stops here before Init, so a missing file never yields default values.
            throw new Exception(String.Format("The file [{0}] does not exist.", iniFile));
        }        
        
        // Initialize base class
        base.Init(iniFile);
        
        // Read keys in section "SERVER"
        CmdPort = IniRead_int("SERVER", "CMDPORT", 0);
        DataPort = IniRead_int("SERVER", "DATAPORT", 0);
        // Any nonzero integer counts as true, for example 2 reads as true; Write stores it back as
        // "1".
        EsServerFixed = (IniRead_int("SERVER", "ESSERVER_CFN_FIXED", 0) != 0);
        FixedEsServerIP = IniRead("SERVER", "ESSERVER_IP", "127.0.0.1");
        FixedEsServerPort = IniRead_int("SERVER", "ESSERVER_PORT", 7777);
        SafeEsServerList = IniRead("SERVER", "SAFE_ESSERVER_LIST", "");
        UseWindowsAuthentication = (IniRead_int("SERVER", "USE_WINDOWS_AUTHENTICATION", 0) != 0);
        IpTransList = IniRead("SERVER", "IPTRANS_LIST", "");            
    }
    
    /// <summary>
    /// Unlike Read, Write does no existence check before Init.
    /// </summary>
    public void Write(string iniFile)    
    {
        // Initialize base class
        base.Init(iniFile);
        
        // Write keys to section "SERVER"
        IniWrite("SERVER", "CMDPORT", CmdPort.ToString());
        IniWrite("SERVER", "DATAPORT", DataPort.ToString());
        IniWrite("SERVER", "ESSERVER_CFN_FIXED", EsServerFixed ? "1" : "0");
        IniWrite("SERVER", "ESSERVER_IP", FixedEsServerIP);
        IniWrite("SERVER", "ESSERVER_PORT", FixedEsServerPort.ToString());
        IniWrite("SERVER", "SAFE_ESSERVER_LIST", SafeEsServerList);
        IniWrite("SERVER", "USE_WINDOWS_AUTHENTICATION", UseWindowsAuthentication ? "1" : "0");
        IniWrite("SERVER", "IPTRANS_LIST", IpTransList);
    }
}
