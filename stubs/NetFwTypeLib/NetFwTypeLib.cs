// Stand-in for the Windows firewall's COM type library (NetFwTypeLib; there is no COM here): the
// interfaces and values ESWindowsSecurity calls, with FwPolicy2/FwRule/FwMgr in place of the COM
// classes "HNetCfg.FwPolicy2", "HNetCfg.FwRule" and the firewall manager. The rules and the
// enabled flag are kept in memory for the process, as the machine's firewall would keep them.
using System;
using System.Collections;
using System.Collections.Generic;

namespace NetFwTypeLib
{
    public enum NET_FW_RULE_DIRECTION_ { NET_FW_RULE_DIR_IN = 1, NET_FW_RULE_DIR_OUT = 2 }
    public enum NET_FW_IP_PROTOCOL_ { NET_FW_IP_PROTOCOL_TCP = 6, NET_FW_IP_PROTOCOL_UDP = 17, NET_FW_IP_PROTOCOL_ANY = 256 }
    public enum NET_FW_ACTION_ { NET_FW_ACTION_BLOCK = 0, NET_FW_ACTION_ALLOW = 1 }

    public interface INetFwRule
    {
        string Name { get; set; }
        string Description { get; set; }
        NET_FW_RULE_DIRECTION_ Direction { get; set; }
        int Protocol { get; set; }
        string RemoteAddresses { get; set; }
        NET_FW_ACTION_ Action { get; set; }
        string Grouping { get; set; }
        string InterfaceTypes { get; set; }
        bool Enabled { get; set; }
    }

    public interface INetFwRules : IEnumerable
    {
        int Count { get; }
        void Add(INetFwRule rule);
        void Remove(string name);
    }

    public interface INetFwPolicy2
    {
        INetFwRules Rules { get; }
    }

    public interface INetFwProfile
    {
        bool FirewallEnabled { get; set; }
    }

    public interface INetFwPolicy
    {
        INetFwProfile CurrentProfile { get; }
    }

    public interface INetFwMgr
    {
        INetFwPolicy LocalPolicy { get; }
    }

    public class FwRule : INetFwRule
    {
        public string Name { get; set; }
        public string Description { get; set; }
        public NET_FW_RULE_DIRECTION_ Direction { get; set; }
        public int Protocol { get; set; }
        public string RemoteAddresses { get; set; }
        public NET_FW_ACTION_ Action { get; set; }
        public string Grouping { get; set; }
        public string InterfaceTypes { get; set; }
        public bool Enabled { get; set; }
    }

    /// <summary>The rule list; Remove deletes every rule of that name, as the firewall does.</summary>
    public class FwRules : INetFwRules
    {
        internal static readonly List<INetFwRule> All = new List<INetFwRule>();
        public int Count { get { return All.Count; } }
        public void Add(INetFwRule rule) { All.Add(rule); }
        public void Remove(string name) { All.RemoveAll(r => r.Name == name); }
        public IEnumerator GetEnumerator() { return All.ToArray().GetEnumerator(); }
    }

    public class FwPolicy2 : INetFwPolicy2
    {
        public INetFwRules Rules { get { return new FwRules(); } }
    }

    /// <summary>Firewall manager; the firewall starts switched off until a caller enables it.</summary>
    public class FwMgr : INetFwMgr, INetFwPolicy, INetFwProfile
    {
        private static bool enabled;
        public INetFwPolicy LocalPolicy { get { return this; } }
        public INetFwProfile CurrentProfile { get { return this; } }
        public bool FirewallEnabled { get { return enabled; } set { enabled = value; } }
    }
}
