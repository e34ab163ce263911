using System.IO;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

/// <summary>
/// ESAutoUpg_1 as ESAutoUpg hands over to it (version, state): the files that upg.ini lists go from
/// the download folder into the program folder, then the version is recorded.
/// </summary>
public class PackTests
{
    private static ToolHost Prepare(string listed)
    {
        ToolHost host = new ToolHost();
        // The window closes itself once the files are applied.
        host.Answer["frmAu_Pack"] = f => { };
        string tmp = host.Stage("TempUpg");
        File.WriteAllText(Path.Combine(tmp, "ESClient.dll"), "new client");
        host.Stage("upg.ini", null, "21.1.5\r\n" + ToolHost.ProgramDir + "\\TempUpg\r\n" + listed);
        host.Stage("Settings.xml", null, "<Settings><info version=\"21.1.0\" /></Settings>");
        host.Owns("ESClient.dll");
        return host;
    }

    private static string LocalVersion()
    {
        return File.ReadAllText(Path.Combine(ToolHost.ProgramDir, "Settings.xml"));
    }

    [Fact]
    public void AppliesTheDownloadedFilesRecordsTheVersionAndClearsTheLocalDatabase()
    {
        using (ToolHost host = Prepare("ESClient.dll,0,0\r\n"))
        {
            host.Stage("_ESApp1.eld", null, "local data");
            ToolHost.Start(typeof(frmAu_Pack).Assembly, "modMain", "21.1.5", "0");

            Assert.Equal("new client", File.ReadAllText(Path.Combine(ToolHost.ProgramDir, "ESClient.dll")));
            Assert.Contains("version=\"21.1.5\"", LocalVersion());
            Assert.False(File.Exists(Path.Combine(ToolHost.ProgramDir, "_ESApp1.eld")));
            Assert.Contains("已成功升级到版本 [21.1.5]。", string.Join("\n", host.Shown));
        }
    }

    [Fact]
    public void AFileThatCannotBeUpdatedKeepsTheOldVersion()
    {
        using (ToolHost host = Prepare("ESClient.dll,0,0\r\nESMissing.dll,0,0\r\n"))
        {
            ToolHost.Start(typeof(frmAu_Pack).Assembly, "modMain", "21.1.5", "0");

            Assert.Contains("有 [1] 个文件未能更新，本次升级未成功。更新失败的文件是 [ESMissing.dll]。", string.Join("\n", host.Shown));
            // The error window's labels come from the program's string table.
            Assert.Contains("frmPub_EchoError: 错误代码：", string.Join("\n", host.Shown));
            Assert.Contains("version=\"21.1.0\"", LocalVersion());
        }
    }
}
