/*
 * Holds instant-messaging settings; GetConnPort picks a per-address port from ImConnIpPort,
 * falling back to ImListenPort (5222 by default).
 */
using System;

public class ESImSetting
{
    public bool UseIm;
    public int ImListenPort;
    public string ImConnIpPort;
    public bool EnableETalk;
    public bool ImFileSend;

    //"ip1:port1|ip2:port2|..."
    public int GetConnPort(string ip)
    {
        try
        {
            if (string.IsNullOrEmpty(ip))
                return ImListenPort;
            if (string.IsNullOrEmpty(ImConnIpPort))
                return ImListenPort;
            string[] ips = ImConnIpPort.Split('|');
            string[] ipPort;
            foreach (string str in ips)
            {
                ipPort = str.Split(':');
                if (ipPort[0].ToLower() == ip.ToLower())
                {
                    return int.Parse(ipPort[1]);
                }
            }
            return ImListenPort;
        }
        catch (Exception ex)
        {
            return ImListenPort;
        }
    }

    public ESImSetting()
    {
        UseIm = false;
         ImListenPort = 5222;
         ImConnIpPort = "";
        EnableETalk = false;
        ImFileSend = false;
    }
}
