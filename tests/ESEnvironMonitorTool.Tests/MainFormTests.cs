using System;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using Microsoft.Win32;
using Xunit;

/// <summary>
/// Drives MainForm the way its buttons do, through its private handlers (the parts of Detect
/// that end in a message box are called one by one).
/// </summary>
public class MainFormTests
{
    private const string ExcelUserKey = @"Software\Microsoft\Office\16.0\Excel";

    private static object Call(object o, string name, params object[] args)
    {
        return o.GetType().GetMethod(name, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(o, args);
    }

    private static T Get<T>(object o, string name)
    {
        return (T)o.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(o);
    }

    [Fact]
    public void WindowShowsInstallInfoAndOnlyTheInstalledOffice()
    {
        using (var r = new RegistryScope().InstallES().InstallExcel())
        using (var f = new MainForm(new string[0]))
        {
            f.Show();
            Assert.Equal("安装目录：" + r.AppPath + " 版本号：9.5.0", Get<Label>(f, "lblESInfo").Text);
            Assert.True(Get<Panel>(f, "pnlESExcel").Visible);
            Assert.False(Get<Panel>(f, "pnlESWps").Visible);
            Assert.Equal(6, Get<DataGridView>(f, "grd").ColumnCount);
        }
    }

    [Fact]
    public void DetectionRowsAreFilteredByObjectAndRepairedOneByOne()
    {
        using (var r = new RegistryScope().InstallES().InstallExcel())
        using (var f = new MainForm(new string[0]))
        {
            File.WriteAllText(r.ShimFile, "");
            r.Key(Registry.LocalMachine, @"Software\Microsoft\Office\Excel\Addins\JalbeLia.Connect").SetValue("LoadBehavior", 3, RegistryValueKind.DWord);
            f.Show();
            Call(f, "ClearData");
            Call(f, "Detect_ESExcel");
            Call(f, "Detect_ESRunEnviron");
            var grd = Get<DataGridView>(f, "grd");
            Assert.Equal(7, grd.RowCount);
            Assert.True(Get<bool>(f, "m_bDetectFail"));
            // A passed add-in row offers re-registering; a failed row offers repair.
            Assert.Equal("重新注册", grd.Rows[0].Cells[2].Value);
            Assert.Equal("修复", grd.Rows[1].Cells[2].Value);

            var pic = Get<PictureBox>(f, "picESRunEnviron");
            Call(f, "picDetectObject_Click", pic, EventArgs.Empty);
            Assert.Equal(2, grd.RowCount);
            Call(f, "picDetectObject_Click", pic, EventArgs.Empty);
            Assert.Equal(7, grd.RowCount);

            Assert.Equal(((int)DetectObject_Sub.TrustedLocations).ToString(), grd.Rows[1].Cells[4].Value.ToString());
            var rs = (DetectResult)Call(f, "Repair", DetectObject_Main.ESExcel, DetectObject_Sub.TrustedLocations, 1);
            Assert.True(rs.State);
            Assert.Equal("1", grd.Rows[1].Cells[5].Value.ToString());
            Assert.Equal("", grd.Rows[1].Cells[2].Value);
        }
    }

    [Fact]
    public void SilentStartRepairsWhatFailedAndCloses()
    {
        using (var r = new RegistryScope().InstallES().InstallExcel())
        {
            r.Key(Registry.CurrentUser, ExcelUserKey + @"\Security").SetValue("DisableAllAddins", 1, RegistryValueKind.DWord);
            var f = new MainForm(new[] { "1" });
            f.Show();
            Assert.True(f.IsDisposed || !f.Visible);

            var security = Registry.CurrentUser.OpenSubKey(ExcelUserKey + @"\Security");
            Assert.Equal(0, security.GetValue("DisableAllAddins"));
            Assert.Equal(1, security.GetValue("AccessVBOM"));
            Assert.Equal(r.AppPath + "\\", security.OpenSubKey(@"Trusted Locations\Location999").GetValue("Path"));
        }
    }
}
