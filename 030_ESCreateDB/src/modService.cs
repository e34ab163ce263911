/*
 * Wraps System.ServiceProcess.ServiceController for the services named by the constants here. Each
 * call opens its own controller, closes it in finally, and turns any exception into false.
 */
using System;
using System.ServiceProcess;

public class modService
{
    public const string cstServiceName = "ES_Server";
    public const string cstSMCServiceName = "ES_SMCServer";
    public const string cstNFSServiceName = "ES_NFS_Service";
    public const string cstIMServiceName = "IMService";

    public static bool CheckServiceExists(string serviceName)
    {
        ServiceController sc = new ServiceController(serviceName);
        try
        {
            // Reading Status throws when the service is not installed, which is how its absence is
            // detected.
            ServiceControllerStatus servStatus = sc.Status;    
            return true;
        }
        catch (Exception ex)
        {
            return false;
        }
        finally
        {
            sc.Close();
        }        
    }

    //检查服务是否在运行
    public static bool CheckServiceRunning(string serviceName)
    {
        ServiceController sc = null;
        try
        {
            sc = new ServiceController(serviceName);
            return sc.Status == System.ServiceProcess.ServiceControllerStatus.Running;           
        }
        catch (Exception ex)
        {
            return false;
        }
        finally
        {
            if (sc != null)
                sc.Close();
        }
    }


    public static bool StartSvc(string serviceName)
    {
        ServiceController sc = null;
        try
        {
            sc = new ServiceController(serviceName);
            // Only a Stopped service is started, and Start does not wait, so true means the
            // request was issued or the service was in another state, not that it is running.
            if (sc.Status == System.ServiceProcess.ServiceControllerStatus.Stopped)
            {
                sc.Start();
            }

            return true;
        }
        catch (Exception ex)
        {
            return false;
        }
        finally
        {
            if (sc != null)
                sc.Close();
        }
    }
}
