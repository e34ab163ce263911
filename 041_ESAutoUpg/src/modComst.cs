/*
 * Holds shared string constants: four internal key strings and cstKillApps, a single
 * comma-separated string of executable file names.
 */
using Microsoft.Win32;

    internal class modComst
    {
        //全局外部临时密码，检查旧数据密码加密出错时候使用
        internal const string cstKey_tmpPwd = "<TMP_PWD_KEY>";
        
        internal const string esEncryptKey = "<ENCRYPT_KEY>";


        internal const string cstKey_esUserPwd = "<USER_PWD_KEY>";

        internal const string cstWinUserPwdKey = "<WIN_USER_PWD_KEY>";
        /// <summary>
        /// Entries are separated by commas with no spaces, so splitting on ',' gives each name
        /// exactly as written, including its .exe extension.
        /// </summary>
        public const string cstKillApps = "ESAutoUpg_1.exe,ESClientAuto.exe,ESAdmin.exe,ESIMC.exe,ESSvcMgr.exe,ESSysAdmin.exe,PelleVia.exe,ES2012.exe,ES_Server.exe,ES_Server_Sec.exe,ES_SMCServer.exe,NFS_Server.exe,IM_Server.exe,EXCEL.exe,et.exe,aspnet_wp.exe,w3wp.exe,ESEnvironMonitorTool.exe,ESWindowsSecurity.exe";
    }
