using System.IO;
using Microsoft.Win32;
using Xunit;

public class ESWpsTests
{
    private const string EtUserKey = @"Software\Kingsoft\Office\6.0\et";

    [Fact]
    public void WpsTrustedLocationIsAddedByRepair()
    {
        using (var r = new RegistryScope().InstallES().InstallWps())
        {
            var wps = new ESWps();
            Assert.False(wps.Detect_TrustedLocations().State);

            Assert.True(wps.Repair(DetectObject_Sub.TrustedLocations_Wps).State);
            Assert.Equal(r.AppPath + "\\", Registry.CurrentUser.OpenSubKey(EtUserKey + @"\Security\Trusted Locations\Location999").GetValue("Path"));
            Assert.True(wps.Detect_TrustedLocations().State);
        }
    }

    [Fact]
    public void WpsAddinShimNeedsItsAddinsClFlag()
    {
        using (var r = new RegistryScope().InstallES().InstallWps())
        {
            File.WriteAllText(r.ShimFile, "");
            r.Key(Registry.LocalMachine, @"Software\Microsoft\Office\Excel\Addins\JalbeLia.Connect");
            var wps = new ESWps();
            Assert.Equal(@"未找到注册项 \HKEY_CURRENT_USER\Software\Kingsoft\Office\ET\AddinsCL", wps.Detect_JalbeLiaShim().ResultMsg);

            r.Key(Registry.CurrentUser, @"Software\Kingsoft\Office\ET\AddinsCL");
            Assert.Equal("加载项未启用。", wps.Detect_JalbeLiaShim().ResultMsg);

            File.Delete(r.ShimFile);
            Assert.True(wps.RegistJalbeLiaShim().State);
            File.WriteAllText(r.ShimFile, "");
            Assert.True(wps.Detect_JalbeLiaShim().State);
        }
    }

    [Fact]
    public void Es94WithWps2019AndOneComponentModeAreReportedButNotRepaired()
    {
        using (var r = new RegistryScope().InstallES("9.4.1").InstallWps())
        {
            r.Key(Registry.CurrentUser, @"Software\Kingsoft\Office\6.0\Common").SetValue("version", "10.1.0.7698");
            var wps = new ESWps();
            Assert.True(wps.Detect_VersionCheck().State);
            Assert.Equal("-", wps.Detect_WpsRunMode().ResultMsg);

            r.Key(Registry.CurrentUser, @"Software\Kingsoft\Office\6.0\Common").SetValue("version", "11.1.0.9912");
            r.Key(Registry.ClassesRoot, @"KWPS.Document.12\shell\open\command").SetValue("", @"""C:\WPS\office6\prometheus.exe"" /wps ""%1""");
            Assert.Equal("高级企业版9.4不支持wps2019", wps.Detect_VersionCheck().ResultMsg);
            Assert.False(wps.Detect_WpsRunMode().State);
            Assert.False(wps.Repair(DetectObject_Sub.VersionCheck).State);
            Assert.False(wps.Repair(DetectObject_Sub.WpsRunMode).State);
        }
    }

    [Fact]
    public void VbProjectTrustIsReadFromApplicationSettings()
    {
        using (var r = new RegistryScope().InstallES().InstallWps())
        {
            var wps = new ESWps();
            Assert.StartsWith("未找到注册项 " + EtUserKey + @"\Application Settings", wps.Detect_KDEVBProjectTrust().ResultMsg);

            var settings = r.Key(Registry.CurrentUser, EtUserKey + @"\Application Settings");
            settings.SetValue("KDEVBProjectTrust", 0, RegistryValueKind.DWord);
            Assert.False(wps.Detect_KDEVBProjectTrust().State);
            Assert.False(wps.Repair(DetectObject_Sub.KDEVBProjectTrust).State);

            settings.SetValue("KDEVBProjectTrust", 1, RegistryValueKind.DWord);
            Assert.True(wps.Detect_KDEVBProjectTrust().State);
        }
    }
}
