using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using CLDBCommon;
using ES_Tests;
using Xunit;

/// <summary>
/// The whole client update as its users run it: ESAutoUpg, started as its own program with the
/// server's version, downloads the changed files, hands over through cmd.exe (the stand-in in
/// stubs/cmd, first on PATH) to ESAutoUpg_1, and that one applies them and records the version.
/// </summary>
[Collection("ES database")]
public class UpdateTests
{
    private readonly EsDatabase m_db;

    public UpdateTests(EsDatabase db)
    {
        m_db = db;
    }

    [Fact]
    public void TheSecondStageAppliesTheDownloadedFilesAndRecordsTheNewVersion()
    {
        string here = AppDomain.CurrentDomain.BaseDirectory;
        IDBM20 idbm = IDBMFactory.CreateIDBM(DBMSTypes.dmOpenGauss, m_db.Sys);
        EsDatabase.Exec(m_db.Dba("ESMasterDB"), "drop schema if exists ESUpg cascade");
        Assert.True(idbm.CreateDB("ESUpg", ""), idbm.ErrDescription);
        idbm.ExecScriptFile("ESUpg", Path.Combine(here, "DBScripts", "openGauss", "ES_UpgTables.sql"), "", "");
        IDBAccessor upg = m_db.Dba("ESUpg");
        // The server's upgrade set: the second stage with its language resources, and a new client.
        string[] langs = { "en", "zh-chs", "zh-cht", "zh-hans", "zh-hant" };
        string client = Path.GetTempFileName();
        File.WriteAllText(client, "new client");
        for (int i = 0; i <= langs.Length + 1; i++)
        {
            string name = i == 0 ? "ESAutoUpg_1.exe" : i <= langs.Length ? langs[i - 1] + "\\ESAutoUpg_1.resources.dll" : "ESClient.dll";
            cESParams row = new cESParams(), blob = new cESParams(), where = new cESParams();
            row.SetInt(0, "fileId", i + 1);
            row.SetText(1, "fileName", name);
            row.SetInt(2, "ifNeedReg", 0);
            row.SetInt(3, "folder", 0);
            row.SetInt(4, "coverExists", 1);
            Assert.True(upg.InsertTable("sysfile", row), upg.errDescription);
            blob.SetBlob(0, "content", i == 0 ? Path.Combine(here, "upg", "ESAutoUpg_1.exe") : client);
            where.SetInt(0, "fileId", i + 1);
            Assert.True(upg.SetBlob("sysfile", blob, where), upg.errDescription);
        }
        upg.CommitTrans();

        // The client's program folder, version 21.1.0.
        string dir = Path.Combine(Path.GetTempPath(), "esautoupg-" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(dir);
        foreach (string f in Directory.GetFiles(here))
            File.Copy(f, Path.Combine(dir, Path.GetFileName(f)));
        foreach (string lang in langs)
            Directory.CreateDirectory(Path.Combine(dir, lang));
        File.WriteAllText(Path.Combine(dir, "Settings.xml"), "<Settings><info version=\"21.1.0\" /></Settings>");

        // timeout puts the programs in a group of their own, so that ending it ends them all: the
        // second stage ends with a message box that nobody closes here.
        ProcessStartInfo info = new ProcessStartInfo("timeout", "120 mono ESAutoUpg.exe 127.0.0.1 7777 21.1.5 0");
        info.UseShellExecute = false;
        info.WorkingDirectory = dir;
        info.EnvironmentVariables["PATH"] = Path.Combine(here, "cmd") + ":" + Environment.GetEnvironmentVariable("PATH");
        info.EnvironmentVariables["MONO_IOMAP"] = "all";
        string settings = Path.Combine(dir, "Settings.xml");
        using (Process update = Process.Start(info))
        {
            try
            {
                for (int i = 0; i < 600 && !update.HasExited && !File.ReadAllText(settings).Contains("21.1.5"); i++)
                    Thread.Sleep(100);
                Assert.Contains("version=\"21.1.5\"", File.ReadAllText(settings));
                Assert.Equal("new client", File.ReadAllText(Path.Combine(dir, "ESClient.dll")));
            }
            finally
            {
                if (!update.HasExited) Process.Start("kill", update.Id.ToString()).WaitForExit();
                update.WaitForExit();
                Directory.Delete(dir, true);
            }
        }
    }
}
