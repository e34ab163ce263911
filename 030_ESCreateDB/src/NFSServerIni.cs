/*
 * Loads and saves the SERVER section of a server.ini file as typed properties. Read fills the
 * ports, the fixed-server flag and its address, two raw list strings and the Windows
 * authentication flag, using defaults for absent keys, and Write puts the same keys back. Both
 * call base.Init on the path first. Flags are kept in the file as integers and mapped to bools.
 */
using System;
using System.IO;


    //new-format server.ini
    public class NFSServerIni : IniHelper
    {
        private int  fCmdPort;
        public int CmdPort { get { return this.fCmdPort; } set { this.fCmdPort = value; } }

        private int  fDataPort;
        public int DataPort { get { return this.fDataPort; } set { this.fDataPort = value; } }

        private bool fEsServerFixed;
        public bool EsServerFixed { get { return this.fEsServerFixed; } set { this.fEsServerFixed = value; } }

        private string  fFixedEsServerIP;
        public string FixedEsServerIP { get { return this.fFixedEsServerIP; } set { this.fFixedEsServerIP = value; } }

        private int    fFixedEsServerPort;
        public int FixedEsServerPort { get { return this.fFixedEsServerPort; } set { this.fFixedEsServerPort = value; } }

        private string    fSafeEsServerList;
        public string SafeEsServerList { get { return this.fSafeEsServerList; } set { this.fSafeEsServerList = value; } }


        private bool fUseWindowsAuthentication;
        public bool UseWindowsAuthentication { get { return this.fUseWindowsAuthentication; } set { this.fUseWindowsAuthentication = value; } }

        private string fIpTransList;
        public string IpTransList { get { return this.fIpTransList; } set { this.fIpTransList = value; } }

        public void Read(string iniFile)
        {
            // A missing file is an error here, while Write makes no such check.
            if (File.Exists(iniFile) == false)
            {
                string msg = String.Format("The file [{0}] does not exist.", iniFile);

                throw new Exception(msg);
            }

            // Init must run before the IniRead calls so they read from this file.
            base.Init(iniFile);

            // Absent port keys fall back to 0.
            this.CmdPort = IniRead_int("SERVER", "CMDPORT", 0);
            this.DataPort = IniRead_int("SERVER", "DATAPORT", 0);

            // 지정된 서비스센터 주소로 대화할 것인지 결정
            if (IniRead_int("SERVER", "ESSERVER_CFN_FIXED", 0) == 0)
            {
                // Any nonzero value sets the flag, not only 1; for example, 2 gives true.
                this.EsServerFixed = false;
            }
            else
            {
                this.EsServerFixed = true;
            }

            this.FixedEsServerIP = IniRead("SERVER", "ESSERVER_IP", "127.0.0.1");
            this.FixedEsServerPort = IniRead_int("SERVER", "ESSERVER_PORT", 7777);
            // The list is kept as the raw string, with no splitting here.
            this.SafeEsServerList = IniRead("SERVER", "SAFE_ESSERVER_LIST", "");


            //  win-auth or ..
            if (IniRead_int("SERVER", "USE_WINDOWS_AUTHENTICATION", 0) == 0)
            {
                // As with the fixed flag, any nonzero value means true.
                this.UseWindowsAuthentication = false;
            }
            else
            {
                this.UseWindowsAuthentication = true;
            }

            this.IpTransList = IniRead("SERVER", "IPTRANS_LIST", "");
            
        }


        public void Write(string iniFile)       // Write new-format server.ini
        {
            base.Init(iniFile);

            // Section and key names match those in Read, so a later Read loads these values. Bools
            // are written as 1 or 0, which Read maps back to the same bools.
            base.IniWrite("SERVER", "CMDPORT", this.CmdPort.ToString());
            base.IniWrite("SERVER", "DATAPORT", this.DataPort.ToString());
            base.IniWrite("SERVER", "ESSERVER_CFN_FIXED", this.EsServerFixed ? "1" : "0");
            base.IniWrite("SERVER", "ESSERVER_IP", this.FixedEsServerIP);
            base.IniWrite("SERVER", "ESSERVER_PORT", this.FixedEsServerPort.ToString());
            base.IniWrite("SERVER", "SAFE_ESSERVER_LIST", this.SafeEsServerList);

            base.IniWrite("SERVER", "USE_WINDOWS_AUTHENTICATION", this.UseWindowsAuthentication ? "1" : "0");

            base.IniWrite("SERVER", "IPTRANS_LIST", this.IpTransList);
        }

    }
