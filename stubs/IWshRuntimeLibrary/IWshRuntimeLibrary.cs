// Stand-in for the Windows Script Host's shortcut objects (IWshRuntimeLibrary), which are COM and not here:
// WshShell.CreateShortcut opens the shortcut at a path (reading it when the file exists) and Save writes it,
// as key=value lines, so the auto-start shortcut that PELLEVIA's settings make can be made and read back.
using System;
using System.Collections.Generic;
using System.IO;

namespace IWshRuntimeLibrary
{
    public interface WshShell
    {
        object CreateShortcut(string pathLink);
    }

    public class WshShellClass : WshShell
    {
        public object CreateShortcut(string pathLink) { return new WshShortcut(pathLink); }
    }

    public interface IWshShortcut
    {
        string FullName { get; }
        string TargetPath { get; set; }
        string WorkingDirectory { get; set; }
        int WindowStyle { get; set; }
        string Description { get; set; }
        string IconLocation { get; set; }
        void Save();
    }

    internal class WshShortcut : IWshShortcut
    {
        private readonly Dictionary<string, string> m_values = new Dictionary<string, string>();

        internal WshShortcut(string path)
        {
            FullName = path;
            if (!File.Exists(path)) return;
            foreach (string line in File.ReadAllLines(path))
            {
                int eq = line.IndexOf('=');
                if (eq > 0) m_values[line.Substring(0, eq)] = line.Substring(eq + 1);
            }
        }

        private string Get(string key) { string v; return m_values.TryGetValue(key, out v) ? v : ""; }

        public string FullName { get; private set; }
        public string TargetPath { get { return Get("TargetPath"); } set { m_values["TargetPath"] = value ?? ""; } }
        public string WorkingDirectory { get { return Get("WorkingDirectory"); } set { m_values["WorkingDirectory"] = value ?? ""; } }
        public int WindowStyle { get { int n; return int.TryParse(Get("WindowStyle"), out n) ? n : 1; } set { m_values["WindowStyle"] = value.ToString(); } }
        public string Description { get { return Get("Description"); } set { m_values["Description"] = value ?? ""; } }
        public string IconLocation { get { return Get("IconLocation"); } set { m_values["IconLocation"] = value ?? ""; } }

        public void Save()
        {
            List<string> lines = new List<string>();
            foreach (KeyValuePair<string, string> kv in m_values) lines.Add(kv.Key + "=" + kv.Value);
            File.WriteAllLines(FullName, lines.ToArray());
        }
    }
}
