using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;

/// <summary>
/// Runs a database tool's start in this process as its users start it: modMain's Start (what Main
/// runs on its STA thread) with the command-line arguments. A WinForms timer answers the modal
/// dialogs the tool opens on the way: Answer[type name] acts on the dialog, any other is closed
/// with OK; Shown keeps the text of each. The tools read their scripts and files beside the
/// program (Application.StartupPath, in a test run the test host's folder): Stage puts them there
/// and Dispose takes them away again.
/// </summary>
public sealed class ToolHost : IDisposable
{
    public readonly Dictionary<string, Action<Form>> Answer = new Dictionary<string, Action<Form>>();
    public readonly List<string> Shown = new List<string>();
    private readonly HashSet<Form> m_answered = new HashSet<Form>();
    private readonly List<string> m_staged = new List<string>();
    private readonly Timer m_timer = new Timer { Interval = 100 };

    public ToolHost()
    {
        // A program's base folder ends with the separator, and the tools join file names to it
        // (BaseDirectory + "server.ini"); the test's domain is given the same (Mono keeps it here).
        AppDomainSetup setup = (AppDomainSetup)typeof(AppDomain).GetProperty("SetupInformationNoCopy",
            BindingFlags.NonPublic | BindingFlags.Instance).GetValue(AppDomain.CurrentDomain);
        setup.ApplicationBase = setup.ApplicationBase.TrimEnd('/') + "/";
        m_timer.Tick += (s, e) =>
        {
            foreach (Form f in Application.OpenForms.Cast<Form>().Where(f => f.Modal && m_answered.Add(f)).ToList())
            {
                Action<Form> act;
                Shown.Add(f.GetType().Name + ": " + Text(f));
                // Later, from the dialog's own loop, so that the dialogs the answer opens are answered too.
                if (Answer.TryGetValue(f.GetType().Name, out act)) f.BeginInvoke(act, f);
                else f.DialogResult = DialogResult.OK;
            }
        };
        m_timer.Start();
    }

    public static string ProgramDir { get { return Application.StartupPath; } }

    /// <summary>Copies a file or folder to ProgramDir under name, or writes text there, or makes an empty folder.</summary>
    public string Stage(string name, string source = null, string text = null)
    {
        string target = Path.Combine(ProgramDir, name);
        m_staged.Add(target);
        if (source != null && Directory.Exists(source))
        {
            foreach (string f in Directory.GetFiles(source, "*", SearchOption.AllDirectories))
            {
                string t = Path.Combine(target, f.Substring(source.Length + 1));
                Directory.CreateDirectory(Path.GetDirectoryName(t));
                File.Copy(f, t, true);
            }
        }
        else if (source != null) File.Copy(source, target, true);
        else if (text != null) File.WriteAllText(target, text);
        else Directory.CreateDirectory(target);
        return target;
    }

    /// <summary>Also takes away what the tool writes to ProgramDir itself (name: a file or folder).</summary>
    public void Owns(string name) { m_staged.Add(Path.Combine(ProgramDir, name)); }

    public static void Start(Assembly tool, string modMain, params string[] args)
    {
        Type t = tool.GetType(modMain, true);
        t.GetField("m_oParam", BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, args);
        t.GetMethod("Start", BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, new object[] { null });
    }

    public static T Get<T>(object o, string field)
    {
        return (T)o.GetType().GetField(field, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(o);
    }

    public static void Call(object o, string method)
    {
        o.GetType().GetMethod(method, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(o, new object[] { null, EventArgs.Empty });
    }

    /// <summary>What a dialog says: a message box's text, else the texts of its text boxes and labels.</summary>
    private static string Text(Form f)
    {
        FieldInfo msg = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance);
        if (msg != null) return (string)msg.GetValue(f);
        return string.Join(" | ", All(f).Where(c => c is TextBox || c is Label).Select(c => c.Text));
    }

    private static IEnumerable<Control> All(Control c)
    {
        return c.Controls.Cast<Control>().SelectMany(x => new[] { x }.Concat(All(x)));
    }

    public void Dispose()
    {
        m_timer.Dispose();
        foreach (string p in m_staged)
        {
            if (Directory.Exists(p)) Directory.Delete(p, true);
            else if (File.Exists(p)) File.Delete(p);
        }
    }
}
