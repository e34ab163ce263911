using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using CLDBCommon;
using ES_Pub_Functions;
using ES_Tests;
using Microsoft.Win32;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

/// <summary>
/// ESPackDB as the server's upgrade runs it (version, 1 for ESUpg, the application databases): it
/// finds the server folder through the ES_Server service's ImagePath and reads its server.ini.
/// </summary>
[Collection("ES database")]
public class PackDBTests
{
    private const string ServiceKey = @"SYSTEM\CurrentControlSet\Services\ES_Server";
    private readonly EsDatabase m_db;

    public PackDBTests(EsDatabase db)
    {
        m_db = db;
    }

    [Fact]
    public void UpgradesESSystemAndTheAppDatabaseAndLoadsTheListedFilesIntoESUpg()
    {
        string target = Path.Combine(Path.GetTempPath(), "espackdb_" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(target);
        File.WriteAllText(Path.Combine(target, "server.ini"), "[server]\nserver=127.0.0.1\nport=7777\n[database]\ndbmsType=14\n" +
            "dbServer=127.0.0.1\ndbPort=5432\ndbUid=postgres\ndbPwd=" + DBHelper.EncryptDbPwd_("postgres") + "\n");
        Registry.LocalMachine.CreateSubKey(ServiceKey).SetValue("ImagePath", "\"" + target + "\\ES_Server.exe\"");
        using (ToolHost host = new ToolHost())
        {
            string bin = AppDomain.CurrentDomain.BaseDirectory;
            host.Stage("openGauss", Path.Combine(bin, "openGauss"));
            host.Stage("ESUpg.ini", Path.Combine(bin, "ESUpg.ini"));
            host.Stage("ESUpgFile.txt", null, "ESClient.dll,0,0,1,v1\r\nreadme.txt,0,0,0,v1\r\nabsent.dll,0,0,1,v1\r\n");
            string source = host.Stage("source");
            File.WriteAllBytes(Path.Combine(source, "ESClient.dll"), new byte[] { 77, 90, 0, 1, 2 });
            File.WriteAllText(Path.Combine(source, "readme.txt"), "upgrade 21.1.5");

            ToolHost.Start(typeof(ESPackDB.frmSys_PackDB).Assembly, "ESPackDB.modMain", "21.1.5", "1", EsDatabase.AppDb);
        }
        Registry.LocalMachine.DeleteSubKeyTree(ServiceKey, false);

        Assert.Equal("21.1.5", m_db.Dba("ESSystem").ExecQuery("select version from ES_SysInfo").get_fieldsText(0));
        Assert.Equal("21.1.5", m_db.Dba().ExecQuery("select version from ES_HomeInfo").get_fieldsText(0));
        IESRecordset rs = m_db.Dba("ESUpg").ExecQuery("select fileId, fileName, coverExists, content from sysfile order by fileId");
        Assert.Equal(2, rs.rowCount);
        Assert.Equal("ESClient.dll", rs.get_fieldsText("fileName"));
        string saved = Path.Combine(target, "ESClient.dll");
        bool overwrite = true;
        rs.ReadBlobToFile("content", saved, ref overwrite);
        Assert.Equal(new byte[] { 77, 90, 0, 1, 2 }, File.ReadAllBytes(saved));
        rs.MoveNext();
        Assert.Equal("readme.txt", rs.get_fieldsText("fileName"));
        Assert.Equal(0, rs.get_fieldsInt("coverExists"));
        Assert.Equal("21.1.5", m_db.Dba("ESUpg").ExecQuery("select version from updateInfo").get_fieldsText(0));
        Assert.Contains("upgrade " + EsDatabase.AppDb + " ok",
            File.ReadAllText(Path.Combine(target, "dblog", "ESPackDB_" + EsDatabase.AppDb + "_21.1.5.log")));
    }

    [Fact]
    public void TheWindowShowsItsTitleFromTheStringTable()
    {
        using (ESPackDB.frmSys_PackDB window = new ESPackDB.frmSys_PackDB())
        {
            window.ShowAndReturn();
            Assert.Equal("服务器数据库升级补丁", ToolHost.Get<Label>(window, "label1").Text);
        }
    }
}
