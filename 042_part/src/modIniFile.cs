/*
 * Loads server and database connection settings from an INI file into a caller's connection-state
 * record, using server.ini in the application base directory when no path is given.
 */
using System;
using System.IO;

  public class modIniFile
  {
    public static bool ReadIni_(ref CESTypeConnState st, string iniFile = "")
    {
      string @as;
      if (string.IsNullOrEmpty(iniFile))
      {
        @as = System.AppDomain.CurrentDomain.BaseDirectory + "server.ini";
      }
      else{
        @as = iniFile;
      }
      // A missing file returns false before st is touched, so the caller's existing values remain.
      if (!System.IO.File.Exists(@as))
      {
        return false;
      }

      ServerIni by = new ServerIni();
      by.Read(@as);

      st.loginInfo.sesId = "";
      st.isLocal = 1;
      st.assigned = 1;
      st.server = by.server;
      st.port = by.port;
      st.dtcHost = by.dtcHost;
      st.dbServer = by.dbServer;

      st.dbPort = by.dbPort;
      st.dbmsType = by.dbmsType;
      st.uid = by.dbUid;
      st.pwd = by.dbPwd;
      st.pwdPlain = 0;

      return true;
    }
  }
