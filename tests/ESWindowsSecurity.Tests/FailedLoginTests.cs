using System;
using System.Diagnostics;
using System.IO;
using System.Windows.Forms;
using ESWindowsSecurity;
using Xunit;

/// <summary>
/// Failed logins (Security log, event 4625) go into Mono's file-backed event log in a fresh
/// folder; frmMain's "analyse history" button reads them and blocks through the firewall
/// stand-in.
/// </summary>
public class FailedLoginTests
{
    private const string Source = "Microsoft-Windows-Security-Auditing";

    private static string Message(string ip)
    {
        return "帐户登录失败。\r\n\r\n登录类型:\t\t\t3\r\n\r\n登录失败的帐户:\r\n\t安全 ID:\t\tS-1-0-0\r\n\t帐户名:\t\tadmin\r\n\r\n"
            + "网络信息:\r\n\t工作站名:\tPC1\r\n\t源网络地址:\t" + ip + "\r\n\t源端口:\t\t60091\r\n\r\n";
    }

    private static void WriteFailedLogin(string ip, int times)
    {
        for (int i = 0; i < times; i++)
        {
            EventLog.WriteEntry(Source, Message(ip), EventLogEntryType.FailureAudit, 4625);
        }
    }

    private static string NewLog()
    {
        string dir = Path.Combine(Path.GetTempPath(), "eslog_" + Guid.NewGuid().ToString("N"));
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" + dir);
        EventLog.CreateEventSource(Source, "Security");
        return dir;
    }

    private static string ScanHistory()
    {
        using (var form = new frmMain())
        {
            form.Show();
            ((Button)form.Controls.Find("btnProcLogSecurity", true)[0]).PerformClick();
            form.Hide();
        }
        return "," + ESWindowDefender.GetBlockedIPs() + ",";
    }

    [Fact]
    public void AddressPastTheLimitIsBlockedAndOneBelowItIsNot()
    {
        NewLog();
        WriteFailedLogin("10.1.2.3", AppSetting.loginFailNumber);
        WriteFailedLogin("10.9.9.9", AppSetting.loginFailNumber - 1);

        string blocked = ScanHistory();
        Assert.Contains(",10.1.2.3,", blocked);
        Assert.DoesNotContain(",10.9.9.9,", blocked);
    }

    [Fact]
    public void AnAddressThatTheRuleHoldsAloneStaysBlockedWhenItIsBlockedAgain()
    {
        NewLog();
        // The rule as the firewall reads it back after an earlier run blocked this one address.
        ESWindowDefender.DeleteRule();
        new NetFwTypeLib.FwPolicy2().Rules.Add(new NetFwTypeLib.FwRule { Name = ESWindowDefender.kRuleName, RemoteAddresses = "10.7.7.7/255.255.255.255" });
        WriteFailedLogin("10.7.7.7", AppSetting.loginFailNumber);

        Assert.Contains(",10.7.7.7,", ScanHistory());
    }

    [Fact]
    public void WhiteListedAddressAndFailuresFartherApartThanTheTimeSpanAreNotBlocked()
    {
        string dir = NewLog();
        AppSetting.m_whiteList.Add("10.5.5.5");
        WriteFailedLogin("10.5.5.5", AppSetting.loginFailNumber);
        // Entries 6.. written as files, as the log keeps them, each a time span and a minute apart.
        for (int i = 0; i < AppSetting.loginFailNumber; i++)
        {
            DateTime t = DateTime.Now.AddMinutes(-(AppSetting.loginFailTimeSpan + 1) * i);
            File.WriteAllText(Path.Combine(dir, "Security", (AppSetting.loginFailNumber + 1 + i) + ".log"), "InstanceID: 4625\nEntryType: 16\nSource: " + Source
                + "\nCategory: 0\nTimeGenerated: " + t.ToString("yyyyMMddHHmmssfff") + "\nReplacementStrings: 1\n" + Message("10.6.6.6") + "\0");
        }

        string blocked = ScanHistory();
        AppSetting.m_whiteList.Remove("10.5.5.5");
        Assert.DoesNotContain(",10.5.5.5,", blocked);
        Assert.DoesNotContain(",10.6.6.6,", blocked);
    }
}
