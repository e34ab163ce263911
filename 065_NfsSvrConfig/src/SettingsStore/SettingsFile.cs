/*
 * Holds NFS server settings in static fields and stores them in the "NfsServerConfig" section of
 * an INI file. LoadSettings and SaveSettings both settle the file path first, then read or write
 * every field under a fixed key. Callers change values through the Set methods between those
 * calls. Because the state is static, all callers share one copy of the settings.
 */
using System;

namespace SettingsStore
{
    class SettingsFile
    {
        /// <summary>
        /// Set this before the first load or save to use a different file; if it is null or empty,
        /// the default path is filled in.
        /// </summary>
        public static string ConfigPath;
        private static int bufferSize;
        private static int retryCount;
        private static bool enableLogging;
        private static string hostName;
        private static int port;
        private static string userName;
        private static bool useSsl;
        private static string label;

        public static void LoadSettings()
        {
            
            EnsureConfigPath();
           
            IniFile ini = new IniFile(ConfigPath);
            
            // Field names and INI keys differ: bufferSize is stored under "Height" and retryCount
            // under "Width", and SaveSettings uses the same pairs so values round-trip.
            bufferSize = ini.ReadInt("NfsServerConfig", "Height", 0);

            retryCount = ini.ReadInt("NfsServerConfig", "Width", 0);

            // Booleans are stored as integers: any nonzero value reads as true (for example, 2
            // gives true), and SaveSettings writes back 1 or 0.
            enableLogging = (ini.ReadInt("NfsServerConfig", "Debug", 0) != 0);

            hostName = ini.ReadString("NfsServerConfig", "BasePath", @"C:\BRAVEVIA\NFS");

            // The third argument is the fallback for this key, here port 7777.
            port = ini.ReadInt("NfsServerConfig", "Port", 7777);

            userName = ini.ReadString("NfsServerConfig", "NfsUser", "");

            useSsl = (ini.ReadInt("NfsServerConfig", "SsmEnable", 0) != 0);

            label = ini.ReadString("NfsServerConfig", "SsmUrl", "");
        }

        public static void SaveSettings()
        {
            EnsureConfigPath();
           
            IniFile ini = new IniFile(ConfigPath);


            // Writes go through the getters, so the file receives whatever the last load or Set
            // call left in the fields.
            ini.WriteInt("NfsServerConfig", "Height", GetBufferSize());
            ini.WriteInt("NfsServerConfig", "Width", GetRetryCount());
            ini.WriteInt("NfsServerConfig", "Debug", (GetEnableLogging() ? 1 : 0));
            ini.WriteString("NfsServerConfig", "BasePath", GetHostName());
            ini.WriteInt("NfsServerConfig", "Port", GetPort());
            ini.WriteString("NfsServerConfig", "NfsUser", GetUserName());
            ini.WriteInt("NfsServerConfig", "SsmEnable", (GetUseSsl() ? 1 : 0));
            ini.WriteString("NfsServerConfig", "SsmUrl", GetLabel());
        }

        private static void EnsureConfigPath()
        {
            // A path that is already set, whether by the caller or by an earlier call, is kept.
            if (!string.IsNullOrEmpty(ConfigPath))
            {
                return;
            }

            string baseDirectory = AppDomain.CurrentDomain.BaseDirectory;
            // The file name is appended directly to the application base directory, with no
            // separator added.
            ConfigPath = baseDirectory + @"NfsSvrDatabase.ini";
        }

        public static void SetBufferSize(int o)
        {
            bufferSize = o;
        }

        public static int GetBufferSize()
        {
            return bufferSize;
        }

        public static void SetRetryCount(int o)
        {
            retryCount = o;
        }

        public static int GetRetryCount()
        {
            return retryCount;
        }

        public static void SetEnableLogging(bool o)
        {
            enableLogging = o;
        }

        public static bool GetEnableLogging()
        {
            return enableLogging;
        }

        public static void SetHostName(string o)
        {
            hostName = o;
        }

        public static string GetHostName()
        {
            return hostName;
        }

        public static void SetPort(int o)
        {
            port = o;
        }

        public static int GetPort()
        {
            return port;
        }

        public static void SetUserName(string o)
        {
            userName = o;
        }

        public static string GetUserName()
        {
            return userName;
        }

        public static void SetUseSsl(bool o)
        {
            useSsl = o;
        }

        public static bool GetUseSsl()
        {
            return useSsl;
        }

        public static void SetLabel(string o)
        {
            label = o;
        }

        public static string GetLabel()
        {
            return label;
        }
    }
}
