using System;
using System.ServiceProcess;

namespace ESSysAdmin
{
    /// <summary>
    /// 光之馬匹服務相關
    /// </summary>
    public class Service
    {
        #region 服務名
        /// <summary>
        /// 光之馬匹
        /// </summary>
        public const string cstServiceName = "ES_Server";

        /// <summary>
        /// SMC
        /// </summary>
        public const string cstSMCServiceName = "ES_SMCServer";

        /// <summary>
        /// IM
        /// </summary>
        public const string cstIMService = "GalteNia";

        /// <summary>
        /// NFS Service
        /// </summary>
        public const string cstNFSService = "ES_NFS_Service";

        /// <summary>
        /// 文件共享分析服務
        /// </summary>
        public const string cstShareDocService = "ES_ShareDoc_Server";

        /// <summary>
        /// AI服務
        /// </summary>
        public const string cstAisService = "ES_AIServer";

        /// <summary>
        /// AI MSG服務
        /// </summary>
        public const string cstAimService = "ES_AIMsgServer";

        /// <summary>
        /// Nginx服務
        /// </summary>
        public const string cstNginxService = "ES_nginx";

        /// <summary>
        /// Sync服務
        /// </summary>
        public const string cstSyncService = "ES_Sync_Server";

        /// <summary>
        /// MCP Server 服務
        /// </summary>
        public const string cstMcpServerService = "ES_Mcp_Server";



        #endregion

        #region [檢查光之服務是否存在]

        /// <summary>
        /// 檢查光之服務是否存在
        /// </summary>
        public static bool CheckServiceExists(string serviceName = cstServiceName)
        {
            // Matching is ordinal and case-sensitive, so a name differing only in letter case
            // counts as absent.
            ServiceController[] services = ServiceController.GetServices();

            foreach (ServiceController sc in services)
            {
                //服務名稱
                if (string.CompareOrdinal(sc.ServiceName, serviceName) == 0)
                {
                    return true;
                }
            }
            return false;
        }
        #endregion


        #region [檢查服務是否正常Running]
        /// <summary>
        /// 檢查服務是否正常Running
        /// </summary>
        public static bool CheckServiceRunning(string serviceName = cstServiceName)
        {
            try
            {
                // Checking existence first keeps a missing service from throwing; any other
                // failure reading the status is reported as not running.
                if (CheckServiceExists(serviceName) == false)
                {
                    return false;
                }

                ServiceController sc = new ServiceController(serviceName);
                if (sc.Status == ServiceControllerStatus.Running)
                {
                    return true;
                }

                return false;
            }
            catch (Exception)
            {
                return false;
            }
        }
        #endregion

        #region [重啟服務]

        /// <summary>
        /// 重啟服務
        /// </summary>
        public static void RestartWithCheckRunning(string serviceName)
        {
            if (CheckServiceExists(serviceName) == false)
            {
                return;
            }

            ServiceController sc = new ServiceController(serviceName);
            // Only a service that is running or starting gets restarted; stopped or paused
            // services are left as they are.
            if ((sc.Status.Equals(ServiceControllerStatus.Running) == false) && (sc.Status.Equals(ServiceControllerStatus.StartPending) == false))
            {
                return;
            }

            Restart(serviceName);
        }

        /// <summary>
        /// 重啟服務
        /// </summary>
        public static void Restart(string serviceName)
        {
            if (CheckServiceExists(serviceName) == false)
            {
                return;
            }

            ServiceController sc = new ServiceController(serviceName);

            // Stop waits up to 5 minutes for Stopped, so Start then sees Stopped and starts it. If
            // the stop times out, WaitForStatus throws and Start is never reached.
            Stop(serviceName);
            Start(serviceName, true);
        }

        /// <summary>
        /// 停止服務
        /// </summary>
        public static void Stop(string serviceName)
        {
            if (CheckServiceExists(serviceName) == false)
            {
                return;
            }

            ServiceController sc = new ServiceController(serviceName);
            // This does nothing unless the service is both stoppable and currently running;
            // pending or paused states are left alone.
            if (sc.CanStop && sc.Status == ServiceControllerStatus.Running)
            {
                sc.Stop();
                sc.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromMinutes(5));
                sc.Close();
            }
        }

        /// <summary>
        /// 啟動服務
        /// </summary>
        public static void Start(string serviceName, bool WaitForStatus = true)
        {
            if (CheckServiceExists(serviceName) == false)
            {
                return;
            }

            ServiceController sc = new ServiceController(serviceName);
            // Only a Stopped service is started. With WaitForStatus false this returns right after
            // the start request, before the service is running.
            if (sc.Status == ServiceControllerStatus.Stopped)
            {
                sc.Start();
                if (WaitForStatus)
                {
                    sc.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromMinutes(5));
                }
                sc.Close();
            }
        }
        #endregion
    }
}
