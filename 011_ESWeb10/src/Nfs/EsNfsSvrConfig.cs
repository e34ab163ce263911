using System;

namespace Nfs
{
    /// <summary>
    /// Settings live in static properties, so Load and Save share one copy across the process.
    /// </summary>
    class EsNfsSvrConfig
    {
        /// <summary>
        /// Set this before Load or Save to use another file; InitFilePath only fills it when null
        /// or empty.
        /// </summary>
        static public string m_sFilePath;

        // for server
        static public int CmdPort{get;set;}
        static public int DataPort{get;set;}

        //for client
        static public bool EsServerFixed{get;set;}
        static public string FixedEsServerIP{get;set;}
        static public int FixedEsServerPort{get;set;}
        static public string SafeEsServerList{get;set;}

        // for server, auth
        static public bool UseWindowsAuthentication{get;set;}

        //IP 转换
        static public string IpTransList { get; set; }

        static public void Load()
        {
            InitFilePath();
            ESPublic.IniHelper ini_helper = new ESPublic.IniHelper(m_sFilePath);
            // Ports fall back to 0 when the key is missing or not an integer.
            CmdPort = ini_helper.ReadValue("SERVER","CMDPORT",0);
            DataPort = ini_helper.ReadValue("SERVER","DATAPORT",0);

            // Any nonzero integer counts as true; Save writes it back as 1 or 0.
            EsServerFixed = 0 != ini_helper.ReadValue("SERVER", "ESSERVER_CFN_FIXED", 0);
            FixedEsServerIP = ini_helper.ReadValue("SERVER", "ESSERVER_IP", "127.0.0.1");
			FixedEsServerPort = ini_helper.ReadValue("SERVER", "ESSERVER_PORT", 7777);
            SafeEsServerList = ini_helper.ReadValue("SERVER", "SAFE_ESSERVER_LIST", "");
			UseWindowsAuthentication = 0 != ini_helper.ReadValue("SERVER", "USE_WINDOWS_AUTHENTICATION", 0);
            IpTransList = ini_helper.ReadValue("SERVER", "IPTRANS_LIST", "");
        }

        /// <summary>
        /// A null string property deletes its key, so the next Load returns that key's default.
        /// </summary>
        static public void Save()
        {
            InitFilePath();
            ESPublic.IniHelper ini_helper = new ESPublic.IniHelper(m_sFilePath);
           
            ini_helper.WriteValue("SERVER", "CMDPORT", CmdPort);
            ini_helper.WriteValue("SERVER", "DATAPORT", DataPort);

            ini_helper.WriteValue("SERVER", "ESSERVER_CFN_FIXED", EsServerFixed ? 1 : 0);
            ini_helper.WriteValue("SERVER", "ESSERVER_IP", FixedEsServerIP);
            ini_helper.WriteValue("SERVER", "ESSERVER_PORT", FixedEsServerPort);
            ini_helper.WriteValue("SERVER", "SAFE_ESSERVER_LIST", SafeEsServerList);
			ini_helper.WriteValue("SERVER", "USE_WINDOWS_AUTHENTICATION", UseWindowsAuthentication ? 1 : 0);
            ini_helper.WriteValue("SERVER", "IPTRANS_LIST", IpTransList);
        }

        private static void InitFilePath()
        {
            if(!String.IsNullOrEmpty(m_sFilePath))
            {
                return;
            }
			string work_dir=System.AppDomain.CurrentDomain.BaseDirectory;
			m_sFilePath = work_dir+"/NFSServer.ini";
        }
    }
}
