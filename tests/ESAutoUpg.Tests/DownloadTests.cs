using System;
using System.IO;
using CLDBCommon;
using ES_Tests;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

/// <summary>
/// ESAutoUpg as the client starts it (server, port, version, state): the version gates, then the
/// changed files of ESUpg's sysfile into TempUpg beside the program, listed in upg.ini.
/// </summary>
[Collection("ES database")]
public class DownloadTests
{
    private readonly EsDatabase m_db;

    public DownloadTests(EsDatabase db)
    {
        m_db = db;
    }

    private static void Run(ToolHost host, string localVersion, string version)
    {
        host.Stage("Settings.xml", null, "<Settings><info version=\"" + localVersion + "\" /></Settings>");
        host.Owns("TempUpg");
        host.Owns("upg.ini");
        ToolHost.Start(typeof(frmAu_download).Assembly, "modMain", "127.0.0.1", "7777", version, "0");
    }

    [Fact]
    public void DownloadsTheChangedFilesIntoTempUpgAndListsThemInUpgIni()
    {
        IDBM20 idbm = IDBMFactory.CreateIDBM(DBMSTypes.dmOpenGauss, m_db.Sys);
        EsDatabase.Exec(m_db.Dba("ESMasterDB"), "drop schema if exists ESUpg cascade");
        Assert.True(idbm.CreateDB("ESUpg", ""), idbm.ErrDescription);
        idbm.ExecScriptFile("ESUpg", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DBScripts", "openGauss", "ES_UpgTables.sql"), "", "");
        IDBAccessor upg = m_db.Dba("ESUpg");
        string[] names = { "ESClient.dll", "readme.txt", "ESClient_wps.dll" };
        cESParams rows = new cESParams();
        for (int i = 0; i < names.Length; i++)
        {
            rows.SetInt(0, "fileId", i + 1);
            rows.SetText(1, "fileName", names[i]);
            rows.SetInt(2, "ifNeedReg", 0);
            rows.SetInt(3, "folder", 0);
            // readme.txt is kept where the client has one already.
            rows.SetInt(4, "coverExists", i == 1 ? 0 : 1);
        }
        Assert.True(upg.InsertTable("sysfile", rows), upg.errDescription);
        string content = Path.GetTempFileName();
        File.WriteAllBytes(content, new byte[] { 77, 90, 0, 1, 2 });
        cESParams blob = new cESParams(), where = new cESParams();
        blob.SetBlob(0, "content", content);
        upg.SetBlob("sysfile", blob, where);
        upg.CommitTrans();

        using (ToolHost host = new ToolHost())
        {
            host.Stage("readme.txt", null, "the client's own");
            Run(host, "21.1.0", "21.1.5");

            string tmp = Path.Combine(ToolHost.ProgramDir, "TempUpg");
            Assert.True(File.Exists(Path.Combine(tmp, "ESClient.dll")), string.Join("\n", host.Shown));
            Assert.Equal(new byte[] { 77, 90, 0, 1, 2 }, File.ReadAllBytes(Path.Combine(tmp, "ESClient.dll")));
            Assert.False(File.Exists(Path.Combine(tmp, "readme.txt")));
            // An Excel client gets no WPS client.
            Assert.False(File.Exists(Path.Combine(tmp, "ESClient_wps.dll")));
            Assert.Equal(new[] { "21.1.5", ToolHost.ProgramDir + "\\TempUpg", "ESClient.dll,0,0" },
                File.ReadAllLines(Path.Combine(ToolHost.ProgramDir, "upg.ini")));
        }
    }

    [Fact]
    public void RefusesAnUpgradeAcrossThePatchOnlyVersions()
    {
        using (ToolHost host = new ToolHost())
        {
            Run(host, "9.2.5", "9.2.6");

            Assert.Contains("从当前版本到版本 [9.2.6] 不能自动升级，请运行补丁程序。", string.Join("\n", host.Shown));
            // The error window's labels come from the program's string table.
            Assert.Contains("frmPub_EchoError: 错误代码：", string.Join("\n", host.Shown));
            Assert.False(File.Exists(Path.Combine(ToolHost.ProgramDir, "upg.ini")));
        }
    }
}
