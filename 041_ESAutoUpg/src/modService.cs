/*
 * Checks and starts Windows services by service name through ServiceController and defines four
 * service-name constants. Each method creates its own controller, turns any exception into false
 * and closes the controller in a finally block.
 */
using System;
using System.ServiceProcess;

public class modService
{
    //服务名
    public const string cstServiceName = "ES_Server";
    /// <summary>
    /// SMC服务长名称
    /// </summary>
    public const string cstSMCServiceName = "ES_SMCServer";
    /// <summary>
    /// NFS下载服务
    /// </summary>
    public const string cstNFSServiceName = "ES_NFS_Service";
    /// <summary>
    /// IM传输服务
    /// </summary>
    public const string cstIMServiceName = "IMService";

    /// <summary>
    /// 检查服务是否存在
    /// </summary>
    /// <param name="serviceName"></param>
    /// <returns></returns>
    public static bool CheckServiceExists(string serviceName)
    {
        ServiceController st = new ServiceController(serviceName);
        try
        {
            // Creating the controller does not contact the service manager; reading Status does.
            // It throws when no service has that name, which marks the service as absent.
            ServiceControllerStatus status = st.Status;
            return true;
        }
        catch (Exception)
        {
            return false;
        }
        finally
        {
            st.Close();
        }
    }

    /// <summary>
    /// 检查服务是否运行中
    /// </summary>
    /// <returns></returns>
    public static bool CheckServiceRunning(string serviceName)
    {
        ServiceController serviceController = null;
        try
        {
            serviceController = new ServiceController(serviceName);
            // Only Running counts: StartPending, Paused, StopPending and a missing service all
            // give false.
            return serviceController.Status == ServiceControllerStatus.Running;
        }
        catch (Exception)
        {
            return false;
        }
        finally
        {
            if (serviceController != null)
                serviceController.Close();
        }
    }

    /// <summary>
    /// 启动指定服务
    /// </summary>
    /// <param name="serviceName"></param>
    /// <returns></returns>
    public static bool StartSvc(string serviceName)
    {
        ServiceController serviceController = null;
        try
        {
            serviceController = new ServiceController(serviceName);
            // Start is requested only from Stopped, and the method does not wait for Running. It
            // also returns true when the service is already running or in any other state.
            if (serviceController.Status == ServiceControllerStatus.Stopped)
                serviceController.Start();
            return true ;
        }
        catch (Exception)
        {
            return false;
        }
        finally
        {
            if (serviceController != null)
                serviceController.Close();
        }
    }
}
