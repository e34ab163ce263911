using System;
using System.IO;
using System.Windows.Forms;
using CLDBCommon;
using ES_Pub_Functions;
using Microsoft.Win32;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

/// <summary>
/// ESCreateDB as the installer starts it (transaction type, version, install folder), run from its
/// folder (the current one): its server.ini is written beside it, where the accessors read it.
/// The local openGauss counts as installed when its service is registered.
/// </summary>
public class CreateDBTests : IDisposable
{
    private const string LocalServiceKey = @"SYSTEM\CurrentControlSet\services\postgresql";
    private readonly string m_target = Path.Combine(Path.GetTempPath(), "escreatedb_" + Guid.NewGuid().ToString("N"));

    public CreateDBTests()
    {
        Registry.LocalMachine.CreateSubKey(LocalServiceKey);
        Directory.CreateDirectory(m_target);
    }

    public void Dispose()
    {
        Registry.LocalMachine.DeleteSubKeyTree(LocalServiceKey, false);
    }

    /// <summary>One run of the tool; keepDb answers the question asked when ESSystem exists.</summary>
    private ToolHost Run(bool keepDb, string transType, Action<ToolHost> answers = null)
    {
        ToolHost host = new ToolHost();
        host.Stage("openGauss", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "openGauss"));
        host.Stage("ESUpg.ini", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ESUpg.ini"));
        host.Answer["frmSys_SelectDB"] = f =>
        {
            ToolHost.Get<ComboBox>(f, "cboDBProduct").SelectedIndex = 3;
            ToolHost.Get<TextBox>(f, "txtUid").Text = "postgres";
            ToolHost.Get<TextBox>(f, "txtPwd").Text = "postgres";
            ToolHost.Call(f, "btnOK_Click");
            // What the user does when the install stops: close the window (Cancel would drop what it made).
            if (!f.IsDisposed) f.Close();
        };
        host.Answer["frmSys_DBChoice"] = f =>
        {
            ToolHost.Get<RadioButton>(f, keepDb ? "optKeep" : "optNew").Checked = true;
            f.DialogResult = DialogResult.OK;
        };
        if (answers != null) answers(host);
        ToolHost.Start(typeof(frmSys_SelectDB).Assembly, "ESCreateDB.modMain", transType, "21.1.5", m_target);
        return host;
    }

    private static IDBAccessor Dba(string db)
    {
        CESTypeConnState st = DBHelper.GetConnBeforeLogin("127.0.0.1", 7777, "ESSystem", AppDomain.CurrentDomain.BaseDirectory + "/server.ini");
        st.db = db;
        return DBHelper.CreateDba(st);
    }

    private string Result()
    {
        return File.ReadAllText(Path.Combine(m_target, "InstallDBResult.txt"));
    }

    [Fact]
    public void InstallCreatesTheDatabasesUpToTheLicenceCheckAndAnUpgradeFinishesThem()
    {
        using (ToolHost host = Run(false, "0"))
        {
            string shown = string.Join("\n", host.Shown);
            Assert.True(shown.Contains("no licence is registered"), shown);
            // The main window's labels come from the program's string table.
            Assert.Contains("frmSys_SelectDB: 选择数据库安装目录:", shown);
        }
        Assert.Equal("", Result());
        Assert.Equal("ESApp1", Dba("ESSystem").ExecQuery("select Db from ES_Application where AppId = 1").get_fieldsText(0));

        using (Run(true, "1"))
        {
        }
        Assert.Equal("OK|InstallDB is OK", Result().Trim());
        Assert.Equal("21.1.5", Dba("ESSystem").ExecQuery("select version from ES_SysInfo").get_fieldsText(0));
        Assert.Equal("21.1.5", Dba("ESApp1").ExecQuery("select version from ES_HomeInfo").get_fieldsText(0));
        Assert.Equal("21.1.5", Dba("ESUpg").ExecQuery("select version from updateInfo").get_fieldsText(0));
        Assert.Contains("upgrade ESApp1 ok", File.ReadAllText(Path.Combine(m_target, "dblog", "ESPackDB_21.1.5.log")));
    }

    /// <summary>A new install over the one before it, answering the drop dialog with or without a backup.</summary>
    private ToolHost Reinstall(bool backup, string path = null)
    {
        using (Run(false, "0"))
        {
        }
        // The tool's folder holds the server.ini of that install.
        return Run(false, "0", host =>
        {
            host.Stage("server.ini", Path.Combine(m_target, "server.ini"));
            host.Answer["frmSys_DropDB"] = f =>
            {
                ToolHost.Get<RadioButton>(f, "rdoDropDB").Checked = true;
                ToolHost.Get<CheckBox>(f, "chkBackUp").Checked = backup;
                if (path != null) ToolHost.Get<TextBox>(f, "txtPath").Text = path;
                ToolHost.Call(f, "btnOK_Click");
                if (!f.IsDisposed) f.Close();
            };
            host.Answer["frmSys_SelectDB"] = f => f.Close();
        });
    }

    private static int OldDatabases()
    {
        return Dba("ESMasterDB").ExecQuery(
            "select 1 from information_schema.schemata where schema_name in ('essystem', 'esmodel', 'esapp1')").rowCount;
    }

    [Fact]
    public void ANewInstallOverAnOldOneOffersToDropItsDatabasesFirst()
    {
        using (ToolHost host = Reinstall(false))
        {
            Assert.True(OldDatabases() == 0, string.Join("\n", host.Shown));
        }
    }

    [Fact]
    public void ABackupThatFailsDropsNothing()
    {
        // openGauss has no backup in this version.
        using (ToolHost host = Reinstall(true))
        {
            Assert.Contains("未实现", string.Join("\n", host.Shown));
        }
        Assert.Equal(3, OldDatabases());
    }

    [Fact]
    public void ABackupWithABlankFolderIsRefusedAndDropsNothing()
    {
        using (ToolHost host = Reinstall(true, "   "))
        {
            Assert.Contains("请选择数据库备份目录", string.Join("\n", host.Shown));
        }
        Assert.Equal(3, OldDatabases());
    }
}
