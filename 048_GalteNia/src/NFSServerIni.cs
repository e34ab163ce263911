/*
 * Holds the command and data ports, the fixed ES server settings, a safe server list, an
 * authentication flag and an IP translation list. The inherited INI helper loads and saves them.
 * Read fills every property or throws when the file does not exist. Write calls Init itself, so it
 * works on an instance that was never read. Flags are kept in the file as integers, with 1 or 0
 * written back.
 */
using System;
using System.IO;

public class NFSServerIni : IniHelper
{
    public int CmdPort { get; set; }
    public int DataPort { get; set; }

    public bool EsServerFixed { get; set; }
    public string FixedEsServerIP { get; set; }
    public int FixedEsServerPort { get; set; }
    public string SafeEsServerList { get; set; }

    public bool UseWindowsAuthentication { get; set; }

    public string IpTransList { get; set; }

    public void Read(string iniFile)
    {
        if (File.Exists(iniFile))
        {
            Init(iniFile);
            CmdPort = IniRead_int("server", "port_cmd", 0);
            DataPort = IniRead_int("server", "port_data", 0);
            // Any nonzero value counts as enabled, e.g. 2 reads as true and is later saved as 1.
            EsServerFixed = (IniRead_int("fixed_es_server", "enabled", 0) != 0);
            // The fixed server's address and port live under [server] as ip and port, not under
            // [fixed_es_server] with the enabled flag.
            FixedEsServerIP = IniRead("server", "ip", "127.0.0.1");
            FixedEsServerPort = IniRead_int("server", "port", 7777);
            SafeEsServerList = IniRead("queue_manager", "safe_es_server_list", "");
            UseWindowsAuthentication = (IniRead_int("server", "authentication", 0) != 0);
            IpTransList = IniRead("server", "iptranslist", "");
        }
        else
        {
            throw new Exception(string.Format("无法读取配置文件artery_server.ini! 请尝试修改环境变量{0}", iniFile));
        }
    }

    public void Write(string iniFile)
    {
        // Init must come first so the writes below go to iniFile rather than to a previously set
        // path.
        Init(iniFile);
        IniWrite("server", "port_cmd", CmdPort.ToString());
        IniWrite("server", "port_data", DataPort.ToString());
        IniWrite("fixed_es_server", "enabled", EsServerFixed ? ("1") : ("0"));
        IniWrite("server", "ip", FixedEsServerIP);
        IniWrite("server", "port", FixedEsServerPort.ToString());
        IniWrite("queue_manager", "safe_es_server_list", SafeEsServerList);
        IniWrite("server", "authentication", UseWindowsAuthentication ? ("1") : ("0"));
        IniWrite("server", "iptranslist", IpTransList);
    }
}
