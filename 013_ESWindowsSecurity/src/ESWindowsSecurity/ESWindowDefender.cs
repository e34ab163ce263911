using System;
namespace ESWindowsSecurity
{
    public class ESWindowDefender
    {
        /// <summary>
        /// Every method locates the rule by this name alone and acts only on the first rule
        /// enumerated with it.
        /// </summary>
        public const string kRuleName = "ESSECURITY_BLOCK_IP";

        /// <summary>
        /// Held by CreateOutRule and RemoveIP. A C# lock is reentrant on one thread, so the
        /// RemoveIP call made while CreateOutRule holds it does not block. GetBlockedIPs and
        /// DeleteRule do not take it.
        /// </summary>
        private static readonly object thisLock = new object();

        public static bool CreateOutRule(string remoteAddresses, ref bool exists)
        {
            lock (thisLock)
            {
                exists = false;
                string ip_mask = remoteAddresses + "/255.255.255.255";
                NetFwTypeLib.INetFwPolicy2 firewallPolicy = (NetFwTypeLib.INetFwPolicy2)Activator.CreateInstance(typeof(NetFwTypeLib.FwPolicy2));
                if (firewallPolicy != null && firewallPolicy.Rules.Count > 0)
                {
                    foreach (NetFwTypeLib.INetFwRule rule in firewallPolicy.Rules)
                    {
                        if (rule.Name == kRuleName)
                        {
                            if (("," + rule.RemoteAddresses + ",").Contains("," + ip_mask + ","))
                            {
                                exists = true;
                                // A rule whose only entry is this address is left unchanged.
                                if (rule.RemoteAddresses == ip_mask)
                                {
                                    return true;
                                }
                                // RemoveIP strips the existing entry before it is appended again
                                // below.
                                RemoveIP(remoteAddresses);
                            }
                            rule.RemoteAddresses = rule.RemoteAddresses + "," + ip_mask;
                            return true;
                        }
                    }
                }
                // Reached when no rule carries kRuleName. Here the address is assigned without the
                // mask suffix, and an empty argument leaves the rule's default.
                NetFwTypeLib.INetFwRule firewallRule = (NetFwTypeLib.INetFwRule)Activator.CreateInstance(typeof(NetFwTypeLib.FwRule));
                firewallRule.Name = kRuleName;
                firewallRule.Description = "禁止指定IP访问本机";
                firewallRule.Direction = NetFwTypeLib.NET_FW_RULE_DIRECTION_.NET_FW_RULE_DIR_IN;
                firewallRule.Protocol = (int)NetFwTypeLib.NET_FW_IP_PROTOCOL_.NET_FW_IP_PROTOCOL_ANY;
                if (!string.IsNullOrEmpty(remoteAddresses))
                {
                    firewallRule.RemoteAddresses = remoteAddresses;
                }
                firewallRule.Action = NetFwTypeLib.NET_FW_ACTION_.NET_FW_ACTION_BLOCK;
                firewallRule.Grouping = "ES";
                firewallRule.InterfaceTypes = "All";
                firewallRule.Enabled = true;

                try
                {
                    // Add the Firewall Rule
                    firewallPolicy.Rules.Add(firewallRule);
                }
                catch (Exception ex)
                {
                    // COM failures are rethrown as a plain Exception whose message carries the
                    // rule name and the original message.
                    string msg = string.Format("防火墙添加规则出错：{0} {1}", kRuleName, ex.Message);
                    throw new Exception(msg);
                }
            }
            return true;
        }

        public static void RemoveIP(string remoteAddresses = null)
        {
            lock (thisLock)
            {
                remoteAddresses = remoteAddresses + "/255.255.255.255";
                NetFwTypeLib.INetFwPolicy2 firewallPolicy = (NetFwTypeLib.INetFwPolicy2)Activator.CreateInstance(typeof(NetFwTypeLib.FwPolicy2));
                foreach (NetFwTypeLib.INetFwRule rule in firewallPolicy.Rules)
                {
                    if (rule.Name == kRuleName)
                    {
                        // When this address is the rule's only entry, the whole rule is deleted
                        // rather than left with an empty list.
                        if (rule.RemoteAddresses == remoteAddresses)
                        {
                            DeleteRule();
                        }
                        else
                        {
                            string new_ip = "," + rule.RemoteAddresses + ",";
                            if (new_ip.Contains("," + remoteAddresses + ","))
                            {
                                // Example: removing a/M from ",a/M,b/M," gives ",b/M,", and the
                                // Substring drops the outer commas to leave "b/M".
                                new_ip = new_ip.Replace("," + remoteAddresses + ",", ",");
                                if (new_ip.StartsWith(","))
                                {
                                    new_ip = new_ip.Substring(1, new_ip.Length - 2);
                                }
                                rule.RemoteAddresses = new_ip;
                            }
                        }
                        // Only the first rule with the name is examined, whether or not it held
                        // the address.
                        return;
                    }
                }
            }
        }

        public static string GetBlockedIPs()
        {
            NetFwTypeLib.INetFwPolicy2 firewallPolicy = (NetFwTypeLib.INetFwPolicy2)Activator.CreateInstance(typeof(NetFwTypeLib.FwPolicy2));
            foreach (NetFwTypeLib.INetFwRule rule in firewallPolicy.Rules)
            {
                if (rule.Name == kRuleName)
                {
                    string strIP = rule.RemoteAddresses;
                    strIP = strIP.Replace("/255.255.255.255", "");
                    return strIP;
                }
            }
            return "";
        }

        public static bool DeleteRule()
        {
            NetFwTypeLib.INetFwPolicy2 firewallPolicy = (NetFwTypeLib.INetFwPolicy2)Activator.CreateInstance(typeof(NetFwTypeLib.FwPolicy2));

            try
            {
                // Removes by name only; the rule's address list is not checked.
                firewallPolicy.Rules.Remove(kRuleName);
            }
            catch (Exception ex)
            {
                string msg = string.Format("防火墙删除规则出错：{0} {1}", kRuleName, ex.Message);
                throw new Exception(msg);
            }

            return true;
        }

        private static NetFwTypeLib.INetFwMgr GetFirewallManager()
        {
            // Creates the INetFwMgr object; it is used only by the enabled check and EnableFW below.
            Type objectType = typeof(NetFwTypeLib.FwMgr);
            return Activator.CreateInstance(objectType) as NetFwTypeLib.INetFwMgr;
        }

        public static bool Firewall_Is_Open()
        {
            NetFwTypeLib.INetFwMgr fwMgr = GetFirewallManager();
            return fwMgr.LocalPolicy.CurrentProfile.FirewallEnabled;
        }

        public static void EnableFW()
        {
            GetFirewallManager().LocalPolicy.CurrentProfile.FirewallEnabled = true;
        }




    }
}
