using System;
using System.Collections.Generic;
using System.IO;
using Microsoft.Win32;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

/// <summary>
/// Writes the registry keys a test needs (Mono keeps its registry in files) and deletes on
/// Dispose every top-level key it created, so each test starts from a machine with no ES, Excel
/// or WPS installed. AppPath is an empty temporary folder used as the ES install directory; the
/// program joins file names to it with a backslash, so ShimFile puts a file at that very path.
/// </summary>
public sealed class RegistryScope : IDisposable
{
    private readonly List<Tuple<RegistryKey, string>> m_created = new List<Tuple<RegistryKey, string>>();
    private readonly string m_root;
    public readonly string AppPath;

    private static readonly string[] s_products = { @"Software\Cynoren", @"Software\Microsoft\Office", @"Software\Kingsoft" };

    public RegistryScope()
    {
        // What another program left in the (file-backed) registry must not count as installed.
        foreach (string k in s_products)
        {
            Registry.LocalMachine.DeleteSubKeyTree(k, false);
            Registry.CurrentUser.DeleteSubKeyTree(k, false);
        }
        m_root = Path.Combine(Path.GetTempPath(), "esenv_" + Guid.NewGuid().ToString("N"));
        AppPath = Path.Combine(m_root, "app");
        Directory.CreateDirectory(AppPath);
    }

    public string ShimFile { get { return AppPath + "\\JalbeLiaShim.dll"; } }

    public RegistryKey Key(RegistryKey root, string path)
    {
        string top = path.Split('\\')[0] == "Software" ? string.Join("\\", path.Split('\\'), 0, 2) : path.Split('\\')[0];
        if (root.OpenSubKey(top) == null)
        {
            m_created.Add(Tuple.Create(root, top));
        }
        return root.CreateSubKey(path);
    }

    public RegistryScope InstallES(string version = "9.5.0")
    {
        var k = Key(Registry.LocalMachine, @"Software\Cynoren\ES2016");
        k.SetValue("appPath", AppPath);
        k.SetValue("version", version);
        return this;
    }

    public RegistryScope InstallExcel()
    {
        Key(Registry.LocalMachine, @"Software\Microsoft\Office\16.0\Excel\InstallRoot").SetValue("path", @"C:\Program Files\Microsoft Office\root\Office16\");
        Key(Registry.CurrentUser, @"Software\Microsoft\Office\16.0\Excel");
        return this;
    }

    public RegistryScope InstallWps()
    {
        Key(Registry.LocalMachine, @"Software\Kingsoft\Office\6.0");
        Key(Registry.CurrentUser, @"Software\Kingsoft\Office\6.0");
        return this;
    }

    public void Dispose()
    {
        for (int i = m_created.Count - 1; i >= 0; i--)
        {
            m_created[i].Item1.DeleteSubKeyTree(m_created[i].Item2, false);
        }
        Directory.Delete(m_root, true);
    }
}
