using System;
using System.IO;
using System.Text;
using ESEnvironMonitorTool;
using Microsoft.Win32;
using Xunit;

public class ESExcelTests
{
    private const string ExcelUserKey = @"Software\Microsoft\Office\16.0\Excel";
    private const string AddinKey = @"Software\Microsoft\Office\Excel\Addins\JalbeLia.Connect";

    [Fact]
    public void ExcelIsNotFoundWhenMissingOrWhenItsKeyPointsToWps()
    {
        using (var r = new RegistryScope().InstallES())
        {
            Assert.Equal("Excel not exists", Assert.Throws<Exception>(() => new ESExcel()).Message);

            r.Key(Registry.LocalMachine, @"Software\Microsoft\Office\16.0\Excel\InstallRoot").SetValue("path", @"C:\Kingsoft\WPS Office\office6\");
            Assert.Throws<Exception>(() => new ESExcel());
        }
    }

    [Fact]
    public void TrustedLocationIsAddedByRepair()
    {
        using (var r = new RegistryScope().InstallES().InstallExcel())
        {
            var excel = new ESExcel();
            var d = excel.Detect_TrustedLocations();
            Assert.False(d.State);
            Assert.Equal("信任中心-受信任位置未添加ES安装目录。", d.ResultMsg);

            Assert.True(excel.Repair(DetectObject_Sub.TrustedLocations).State);
            Assert.Equal(r.AppPath + "\\", Registry.CurrentUser.OpenSubKey(ExcelUserKey + @"\Security\Trusted Locations\Location999").GetValue("Path"));
            Assert.True(excel.Detect_TrustedLocations().State);
        }
    }

    [Fact]
    public void AddinPolicyAndVbaAccessAreCheckedAndRepaired()
    {
        using (var r = new RegistryScope().InstallES().InstallExcel())
        {
            var excel = new ESExcel();
            var d = excel.Detect_SecurityDisableAllAddins();
            Assert.False(d.State);
            Assert.StartsWith("未找到注册项 " + ExcelUserKey + @"\Security", d.ResultMsg);

            r.Key(Registry.CurrentUser, ExcelUserKey + @"\Security").SetValue("DisableAllAddins", 1, RegistryValueKind.DWord);
            Assert.Equal("信任中心-加载项，启用了禁用所有应用程序加载项。", excel.Detect_SecurityDisableAllAddins().ResultMsg);
            Assert.False(excel.Detect_AccessVBOM().State);

            Assert.True(excel.Repair(DetectObject_Sub.SecurityDisableAllAddins).State);
            Assert.True(excel.Repair(DetectObject_Sub.AccessVBOM).State);
            Assert.True(excel.Detect_SecurityDisableAllAddins().State);
            Assert.True(excel.Detect_AccessVBOM().State);
        }
    }

    [Fact]
    public void AddinShimMustExistBeRegisteredEnabledAndNotDisabled()
    {
        using (var r = new RegistryScope().InstallES().InstallExcel())
        {
            var excel = new ESExcel();
            Assert.StartsWith("文件缺失：", excel.Detect_JalbeLiaShim().ResultMsg);

            File.WriteAllText(r.ShimFile, "");
            Assert.Equal("加载项未成功注册。", excel.Detect_JalbeLiaShim().ResultMsg);

            var machine = r.Key(Registry.LocalMachine, AddinKey);
            machine.SetValue("LoadBehavior", 2, RegistryValueKind.DWord);
            Assert.Equal("加载项未启用。", excel.Detect_JalbeLiaShim().ResultMsg);

            machine.SetValue("LoadBehavior", 3, RegistryValueKind.DWord);
            Assert.True(excel.Detect_JalbeLiaShim().State);

            var disabled = r.Key(Registry.CurrentUser, ExcelUserKey + @"\Resiliency\DisabledItems");
            disabled.SetValue("1a2b", Encoding.Unicode.GetBytes(@"C:\ES\JalbeLiaShim.dll|jalbelia.connect"), RegistryValueKind.Binary);
            Assert.Equal("加载项被禁用。", excel.Detect_JalbeLiaShim().ResultMsg);
            machine.SetValue("LoadBehavior", 0, RegistryValueKind.DWord);

            // Re-registering with no shim file runs no regsvr32; it clears the disabled item
            // and enables the add-in again.
            File.Delete(r.ShimFile);
            Assert.True(excel.RegistJalbeLiaShim().State);
            Assert.Empty(Registry.CurrentUser.OpenSubKey(ExcelUserKey + @"\Resiliency\DisabledItems").GetValueNames());
            File.WriteAllText(r.ShimFile, "");
            Assert.True(excel.Detect_JalbeLiaShim().State);
        }
    }

    [Fact]
    public void WpsClassKeyUnder32BitExcelClsidIsRenamedAway()
    {
        const string clsid = @"Wow6432Node\CLSID\{00024500-0000-0000-C000-000000000046}";
        using (var r = new RegistryScope().InstallES().InstallExcel())
        {
            r.Key(Registry.ClassesRoot, clsid + @"\InprocServer32\3.0.0.0").SetValue("Assembly", "Kingsoft.Office.Interop.Excel");
            var excel = new ESExcel();
            Assert.Equal("存在错误的32位注册表项。", excel.Detect_RegKey().ResultMsg);

            Assert.True(excel.Repair(DetectObject_Sub.RegKey).State);
            Assert.Null(Registry.ClassesRoot.OpenSubKey(clsid));
            Assert.NotNull(Registry.ClassesRoot.OpenSubKey(clsid + @"_bak\InprocServer32\3.0.0.0"));
            Assert.True(excel.Detect_RegKey().State);
        }
    }
}
