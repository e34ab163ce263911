// Stand-in for the Windows service controller (System.ServiceProcess), which can't reach a Windows
// service here: the members NfsSvrConfig calls to restart the file server's service, and EsWeb's Service
// (ESSysAdmin) to find and stop one. Each named
// service keeps its status for the process; Start and Stop take effect at once.
using System;
using System.Collections.Generic;

namespace System.ServiceProcess
{
    public enum ServiceControllerStatus
    {
        Stopped = 1,
        StartPending = 2,
        StopPending = 3,
        Running = 4,
        ContinuePending = 5,
        PausePending = 6,
        Paused = 7
    }

    public class ServiceController
    {
        private static readonly Dictionary<string, ServiceControllerStatus> statuses = new Dictionary<string, ServiceControllerStatus>();
        private readonly string serviceName;

        public ServiceController(string name)
        {
            serviceName = name;
        }

        public string ServiceName
        {
            get { return serviceName; }
        }

        /// <summary>A service can be stopped while it runs.</summary>
        public bool CanStop
        {
            get { return Status == ServiceControllerStatus.Running; }
        }

        /// <summary>The services this process has started or stopped.</summary>
        public static ServiceController[] GetServices()
        {
            lock (statuses)
            {
                var list = new List<ServiceController>();
                foreach (var name in statuses.Keys) list.Add(new ServiceController(name));
                return list.ToArray();
            }
        }

        public void Close()
        {
        }

        public ServiceControllerStatus Status
        {
            get
            {
                lock (statuses)
                {
                    ServiceControllerStatus status;
                    return statuses.TryGetValue(serviceName, out status) ? status : ServiceControllerStatus.Stopped;
                }
            }
        }

        public void Start()
        {
            lock (statuses)
            {
                statuses[serviceName] = ServiceControllerStatus.Running;
            }
        }

        public void Stop()
        {
            lock (statuses)
            {
                statuses[serviceName] = ServiceControllerStatus.Stopped;
            }
        }

        public void WaitForStatus(ServiceControllerStatus desiredStatus, TimeSpan timeout)
        {
            // Start and Stop have already taken effect.
        }
    }
}
