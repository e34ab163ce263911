/*
 * Answers host and address questions with DNS lookups of the local machine. IsLocalHost decides
 * whether a server string names this machine by testing loopback forms, then the local host name,
 * then each address DNS resolves for it, and it also returns that name and a comma-joined address
 * list. GetComputerName and GetIps expose the same lookups directly. CheckIpValid tests an address
 * against a '|'-separated list of patterns, handing each to IpIsPattern, which accepts an exact
 * address, a last-segment '*' or a last-segment range.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Net;

public static class ComputerHelper
{
    /// <summary>
    /// 判断计算机是否为本机器
    /// </summary>
    /// <param name="server"></param>
    /// <returns></returns>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public static bool IsLocalHost(string server)
    {
        // This overload discards the host name and address list that the full overload produces.
        string computerName = "", ips = "";
        return IsLocalHost(server, ref computerName, ref ips);
    }

    /// <summary>
    /// 判断计算机是否为本机器
    /// </summary>
    /// <param name="server">要判断的IP地址</param>
    /// <param name="computerName">返回的计算机名</param>
    /// <param name="ips">逗号分隔的IP地址串</param>
    /// <returns></returns>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public static bool IsLocalHost(string server, ref string computerName, ref string ips)
    {
        // The outputs are cleared first so that they are empty if the method returns early.
        computerName = "";
        ips = "";

        string computerName2 = Dns.GetHostName();
        IPAddress[] ipAddresses = Dns.GetHostAddresses(computerName2);
        // Gives up only when the host name is empty and DNS also returns no addresses; the outputs
        // stay empty in that case.
        if (string.IsNullOrEmpty(computerName2) && ipAddresses.Length == 0) return false;
        computerName = computerName2;
        StringBuilder sbIps = new StringBuilder();
        // The addresses are kept as strings both for the comma-joined ips output and for the exact
        // comparison with the server string further down.
        var temps = new string[ipAddresses.Length];
        for (int j = 0; j < ipAddresses.Length; j++)
        {
            temps[j] = ipAddresses[j].ToString();
            if (j > 0)
                sbIps.Append(@",");
            sbIps.Append(temps[j]);
        }
        ips = sbIps.ToString();

        // These exact loopback forms are tested on the raw string, before any port suffix is
        // removed.
        if (server == @"127.0.0.1" || server == @"localhost" || server.ToLower() == @"::1")
        {
            return true;
        }

        string ip = server;
        int j1 = server.IndexOf(@":");
        if (j1 >= 0)
            ip = server.Substring(0, j1);

        // Host names compare case-insensitively, while the addresses below compare as exact
        // strings.
        if (ip.ToLower() == computerName2.ToLower() || ip.ToLower() == @"localhost")
        {
            return true;
        }

        for (int k = 0; k < temps.Length; k++)
        {
            if (ip == temps[k]) return true;
        }

        return false;
    }

    /// <summary>
    /// 获取计算机名
    /// </summary>
    /// <returns></returns>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public static string GetComputerName()
    {
        return Dns.GetHostName();
    }
    /// <summary>
    /// 获取所有Ip
    /// </summary>
    /// <returns></returns>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public static string GetIps()
    {
        //获取本机所有IP、主机名
        IPAddress[] ipAddress = System.Net.Dns.GetHostAddresses(ComputerHelper.GetComputerName());
        // Unlike the ips output of IsLocalHost, this list leaves out IPv6 link-local addresses.
        List<string> ip = new List<string>();
        for (int i = 0; i < ipAddress.Length; i++)
        {
            if (!ipAddress[i].IsIPv6LinkLocal)
            {
                ip.Add(ipAddress[i].ToString());
            }
        }
        string ips = string.Join(@",", ip.ToArray());
        return ips;
    }

    /// <summary>
    /// 根据参数指定的IP段列表检查某一个IP是否合法
    /// </summary>
    /// <param name="ip">要检查的IP</param>
    /// <param name="patternList">IP段列表</param>
    /// <returns></returns>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public static bool CheckIpValid(string ip, string patternList)
    {
        string[] patterns = patternList.Split('|');
        int count = patterns.Length;
        bool hasMatched = false;
        // Patterns are tried in order and the first match ends the search; if none matches, the
        // result is false.
        for (int i = 0; i < count; i++)
        {
            string pattern = patterns[i];
            if (IpIsPattern(ip, pattern))
            {
                hasMatched = true;
                break;
            }
        }
        return hasMatched;
    }

    /// <summary>
    /// 判断IP是否符合IP段规则
    /// </summary>
    /// <param name="ip"></param>
    /// <param name="pattern"></param>
    /// <returns></returns>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private static bool IpIsPattern(string ip, string pattern)
    {
        bool res = false;

        // Spaces are stripped from both strings, and an exact textual match succeeds at once, so a
        // plain single address works as a pattern.
        string ip0 = ip.Replace(@" ", string.Empty);
        string pattern0 = pattern.Replace(@" ", string.Empty);

        if (ip0 == pattern0)
        {
            return true;
        }

        res = false;

        // Both strings are split at the last '.', so only the final segment can be a wildcard or a
        // range.
        int j = ip0.LastIndexOf(@".");
        if (j < 0)
            return false;

        string ipPrefix = ip0.Substring(0, j);
        string ipN = ip0.Substring(j + 1);

        j = pattern0.LastIndexOf(@".");
        if (j < 0)
            return false;

        string patternPrefix = pattern0.Substring(0, j);
        string patternN = pattern0.Substring(j + 1);

        if (ipPrefix != patternPrefix)
        {
            return false;
        }

        if (patternN == @"*")
        {
            res = true;
        }
        else
        {
            j = patternN.IndexOf('-');
            if (j < 0)
                return false;
            string patternMin = patternN.Substring(0, j);
            string patternMax = patternN.Substring(j + 1);
            if (Pubfunc.ToInt(ipN) >= Pubfunc.ToInt(patternMin) && Pubfunc.ToInt(ipN) <= Pubfunc.ToInt(patternMax))
            {
                res = true;
            }
        }
        return res;
    }
}
