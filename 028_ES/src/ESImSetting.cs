/*
 * Holds instant-messaging switches and ports, and picks the port to connect to for a given server
 * address from an optional override list, falling back to ImListenPort.
 */
using System;

// IM 配置
public class ESImSetting
{
    public bool UseIm = false;
    public bool EnableETalk = false;
    public bool ImFileSend = false;
    public bool ImScreenShot = false;
    public int ImListenPort = 5222;
    public string ImConnIpPort = "";


    /// <summary>
    /// Example: with ImConnIpPort "host1:6000|HOST2:7000", ip "host2" gives 7000. No match, empty
    /// input, or a matching entry with no ':' or a bad number gives ImListenPort.
    /// </summary>
    public int GetConnPort(string ip)
    {
        try
        {
            if (ip == null || ip == "") return ImListenPort;
            if (ImConnIpPort == null || ImConnIpPort == "") return ImListenPort;
            var arr = ImConnIpPort.Split('|');
            foreach (var ipPort in arr)
            {
                var tmp = ipPort.Split(':');
                if (tmp[0].ToLower() == ip.ToLower()) return Int32.Parse(tmp[1]);
            }
            return ImListenPort;
        }
        catch(Exception)
        {
            return ImListenPort;
        }
    }
}
