// Stand-in for the Windows service controller (System.ServiceProcess), which can't reach a Windows
// service here: the members NfsSvrConfig and GalteNia's modService call, and the database tools'
// modService (is a service installed?). Each named service keeps its status for the process; Start
// and Stop take effect at once. A service that was never started or stopped here is installed when
// the service database names it, as on Windows: a key of its name under
// HKLM\SYSTEM\CurrentControlSet\Services (Mono's registry); any other makes Status throw.
// EsWeb's Service (ESSysAdmin) finds and stops one too.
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
                List<ServiceController> list = new List<ServiceController>();
                foreach (string name in statuses.Keys) list.Add(new ServiceController(name));
                return list.ToArray();
            }
        }

        public void Dispose()
        {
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
                    if (statuses.TryGetValue(serviceName, out status)) return status;
                }
                using (Microsoft.Win32.RegistryKey k = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"SYSTEM\CurrentControlSet\Services\" + serviceName))
                {
                    if (k == null) throw new InvalidOperationException("Service " + serviceName + " was not found on computer '.'.");
                    return ServiceControllerStatus.Stopped;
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

        public void Refresh()
        {
            // Status is read afresh each time.
        }

        public void WaitForStatus(ServiceControllerStatus desiredStatus, TimeSpan timeout = default(TimeSpan))
        {
            // Start and Stop have already taken effect.
        }
    }
}
