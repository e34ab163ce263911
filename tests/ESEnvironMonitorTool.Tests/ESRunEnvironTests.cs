using System.Globalization;
using ESEnvironMonitorTool;
using Xunit;

public class ESRunEnvironTests
{
    [Fact]
    public void InstallPathCheckNeedsTheInstallAndTheMachinePath()
    {
        using (var r = new RegistryScope())
        {
            Assert.Equal("请检查Excel服务器是否安装正确。", new ESRunEnviron().Detect_Path().ResultMsg);

            r.InstallES();
            // Mono keeps no machine-level environment, so the Path value is reported missing.
            var env = new ESRunEnviron();
            Assert.Equal("未获取到环境变量中Path的值。", env.Detect_Path().ResultMsg);
            Assert.False(env.Repair(DetectObject_Sub.ESInstallPath).State);
        }
    }

    [Fact]
    public void ChineseDateFormatOnANonChineseSystemFails()
    {
        Assert.DoesNotContain("zh", CultureInfo.InstalledUICulture.Name.ToLower());
        var saved = CultureInfo.CurrentCulture;
        try
        {
            CultureInfo.CurrentCulture = new CultureInfo("en-US");
            Assert.True(new ESRunEnviron().Detect_LanguageDateFormat().State);

            CultureInfo.CurrentCulture = new CultureInfo("zh-CN");
            var env = new ESRunEnviron();
            Assert.Equal("英文操作系统不支持中文日期格式。", env.Detect_LanguageDateFormat().ResultMsg);
            Assert.False(env.Repair(DetectObject_Sub.LanguageDateFormat).State);
        }
        finally
        {
            CultureInfo.CurrentCulture = saved;
        }
    }
}
