using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using NfsSvrConfig;
using Ocx11;
using Xunit;

// The dialog's ini beside the program (NfsSvrDatabase.ini), loaded, edited through the form's own
// controls and saved with its OK button; message boxes are answered from a timer.
public class ConfigDialogTests
{
    static readonly string IniPath = AppDomain.CurrentDomain.BaseDirectory + "NfsSvrDatabase.ini";

    static frmNfs_Config ShowDialogWith(string debug, string ssmUrl)
    {
        File.WriteAllLines(IniPath, new[] { "[NfsServerConfig]", "Height=640", "Width=480", "Debug=" + debug,
            "BasePath=/srv/nfs", "Port=7777", "NfsUser=e1|e2", "SsmEnable=0", "SsmUrl=" + ssmUrl });
        var form = new frmNfs_Config();
        form.Show();
        Application.DoEvents();
        return form;
    }

    static T Get<T>(Form form, string name)
    {
        return (T)form.GetType().GetField(name, BindingFlags.Instance | BindingFlags.NonPublic).GetValue(form);
    }

    // Clicks OK and answers each message box it opens, in turn; returns how many were shown.
    static int ClickOk(Form form, params DialogResult[] answers)
    {
        var queue = new Queue<DialogResult>(answers);
        var answered = new HashSet<Form>();
        var timer = new Timer { Interval = 50 };
        timer.Tick += (s, e) =>
        {
            foreach (Form box in Application.OpenForms.Cast<Form>().ToArray())
            {
                if (box.GetType().Name == "MessageBoxForm" && box.Visible && answered.Add(box))
                {
                    box.DialogResult = queue.Count > 0 ? queue.Dequeue() : DialogResult.OK;
                }
            }
        };
        timer.Start();
        Get<Button>(form, "ButtonOk").PerformClick();
        timer.Stop();
        timer.Dispose();
        return answered.Count;
    }

    static Dictionary<string, string> ReadIni()
    {
        return File.ReadAllLines(IniPath).Where(l => l.Contains("="))
            .ToDictionary(l => l.Substring(0, l.IndexOf('=')), l => l.Substring(l.IndexOf('=') + 1));
    }

    [Fact]
    public void SimpleMode_LoadsEditsAndSavesTheIni_ThenRestartsTheService()
    {
        var form = ShowDialogWith("0", "");
        Assert.Equal("640", Get<TextBox>(form, "TextBoxHost").Text);
        Assert.Equal("/srv/nfs", Get<TextBox>(form, "TextBoxPath").Text);
        Assert.True(Get<RadioButton>(form, "RadioButtonAdvanced").Checked);

        Get<RadioButton>(form, "RadioButtonSimple").Checked = true;
        Assert.True(Get<TextBox>(form, "TextBoxPath").Enabled);
        Assert.False(Get<TabControl>(form, "TabControlAdvanced").Enabled);
        Get<TextBox>(form, "TextBoxRetryCount").Text = "500";
        Get<TextBox>(form, "TextBoxPath").Text = "/data/nfs";
        Get<TextBox>(form, "TextBoxServerPort").Text = "8888";
        Get<CheckBox>(form, "CheckBoxUseSsl").Checked = true;

        // The restart prompt is answered Yes; the restart's own message follows.
        Assert.Equal(2, ClickOk(form, DialogResult.Yes, DialogResult.OK));
        Assert.True(form.IsDisposed);
        var ini = ReadIni();
        Assert.Equal("640", ini["Height"]);
        Assert.Equal("500", ini["Width"]);
        Assert.Equal("1", ini["Debug"]);
        Assert.Equal("/data/nfs", ini["BasePath"]);
        Assert.Equal("8888", ini["Port"]);
        Assert.Equal("e1|e2", ini["NfsUser"]);
        Assert.Equal("1", ini["SsmEnable"]);
        Assert.Equal("", ini["SsmUrl"]);
    }

    [Fact]
    public void AdvancedMode_SavesAMappingRowOfTheGrid()
    {
        var form = ShowDialogWith("1", "");
        Assert.True(Get<RadioButton>(form, "RadioButtonSimple").Checked);
        Get<RadioButton>(form, "RadioButtonAdvanced").Checked = true;
        Assert.False(Get<TextBox>(form, "TextBoxPath").Enabled);
        Get<TabControl>(form, "TabControlAdvanced").SelectedIndex = 1;
        Get<CheckBox>(form, "CheckBoxMappings").Checked = true;
        var grid = Get<MyGrid>(form, "GridMappings");
        Assert.Equal(1, grid.RowCount);
        grid.set_Text(0, 1, "host1");
        grid.set_Text(0, 2, "2049");
        grid.set_Text(0, 4, "e2");
        grid.set_Text(0, 5, "3049");

        Assert.Equal(1, ClickOk(form, DialogResult.No));
        Assert.True(form.IsDisposed);
        var ini = ReadIni();
        Assert.Equal("0", ini["Debug"]);
        // Host, port, entry and port, in the order the dialog reads them back; the separators
        // between them come from the form's string table.
        Assert.Matches("^host1.*2049.*e2.*3049$", ini["SsmUrl"]);
    }

    [Fact]
    public void Validation_ShowsTheFaultAndKeepsTheDialogOpenWithoutSaving()
    {
        var form = ShowDialogWith("0", "");
        var before = File.ReadAllText(IniPath);
        Get<TabControl>(form, "TabControlAdvanced").SelectedIndex = 0;
        Get<CheckBox>(form, "CheckBoxMappings").Checked = true;
        var grid = Get<MyGrid>(form, "GridMappings");
        grid.set_Text(0, 1, "host1");
        grid.set_Text(0, 2, "port");

        // A mapping port that is no number: the mappings tab is shown.
        Assert.Equal(1, ClickOk(form));
        Assert.Equal(1, Get<TabControl>(form, "TabControlAdvanced").SelectedIndex);

        // An empty first box stops the save before the mappings are looked at.
        Get<TextBox>(form, "TextBoxHost").Text = "";
        Assert.Equal(1, ClickOk(form));

        // A size that is no number is refused the same way, with the mappings off.
        Get<CheckBox>(form, "CheckBoxMappings").Checked = false;
        Get<TextBox>(form, "TextBoxHost").Text = "12k";
        Assert.Equal(1, ClickOk(form));
        Assert.False(form.IsDisposed);
        Assert.Equal(before, File.ReadAllText(IniPath));
        form.Close();
    }
}
