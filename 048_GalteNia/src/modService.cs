/*
 * Registers, removes, starts and stops the Windows service named GalteNia, whose executable is
 * found in the running program's startup folder. Each operation first checks registration by
 * scanning the installed services with a case-insensitive name match. InstallService removes any
 * existing registration before it installs and commits. ServiceStart always asks for a stop first,
 * then starts the service once it reads Stopped.
 */
using System;
using System.Configuration.Install;
using System.ServiceProcess;
using System.Collections;
using System.Windows.Forms;
public class modService
{
    #region Service and ServiceControl
    /// <summary>
    /// ServiceStop repeats this name as a literal, so both places must change together.
    /// </summary>
    private const string cstServiceName = "GalteNia";
    static string GetServiceFilePath()
    {
        // Application.StartupPath ties the installer path to the folder of the running executable,
        // not the current directory.
        return Application.StartupPath + @"\GalteNia.exe";
    }
    public static bool IsServiceExisted()// 服务是否注册
    {
        bool blnResult = false;
        ServiceController[] services = ServiceController.GetServices();
        ServiceController item;
        for (int i = 0; i < services.Length; i++)
        {
            item = services[i];
            // Lowercasing both sides makes "galtenia" or "GALTENIA" count as registered.
            if (item.ServiceName.ToLower() == cstServiceName.ToLower())
            {
                blnResult = true;
                break;
            }
        }
        return blnResult;
    }
    public static void InstallService()// 安装
    {
        // An existing registration is removed first, so the install always starts from an
        // unregistered service.
        if (IsServiceExisted())
        {
            UninstallService();
        }
        AssemblyInstaller installer = new AssemblyInstaller();// Installs assemblies that contain classes inheriting from System.Configuration.Install.Installer
        try
        {
            installer.UseNewContext = true;
            installer.Path = GetServiceFilePath();
            // Install fills this state and Commit reads it; it is not kept afterwards, which is
            // why UninstallService passes null.
            IDictionary savedState = new Hashtable();// Implements the IDictionary interface using a hash table 哈希映射
            installer.Install(savedState);
            installer.Commit(savedState);
        }
        finally
        {
            if (installer != null)
            {
                installer.Dispose();
            }
        }
    }
    public static void UninstallService()// 卸载
    {
        if (IsServiceExisted())
        {
            AssemblyInstaller installer = new AssemblyInstaller();
            try
            {
                installer.UseNewContext = true;
                installer.Path = GetServiceFilePath();
                installer.Uninstall(null);
            }
            finally
            {
                if (installer != null)
                {
                    installer.Dispose();
                }
            }
        }
    }
    public static void ServiceStart()// 开始
    {
        // ServiceStop can return while the service is still StopPending. For example, Running
        // becomes StopPending, then the wait below blocks until Stopped, and then Start runs.
        ServiceStop();
        if (!IsServiceExisted())
        {
            return;
        }

        ServiceController service = new ServiceController(cstServiceName);
        try
        {
            if (service.Status == ServiceControllerStatus.StopPending)
            {
                service.WaitForStatus(ServiceControllerStatus.Stopped);
            }
            // Any other status, such as StartPending or Running, gets no Start call.
            if (service.Status == ServiceControllerStatus.Stopped)
            {
                service.Start();
            }
        }
        finally
        {
            if (service != null)
            {
                service.Dispose();
            }
        }
    }
    public static void ServiceStop()// 停止
    {
        if (IsServiceExisted())
        {
            ServiceController service = new ServiceController("GalteNia");
            try
            {
                if (service.Status != ServiceControllerStatus.Stopped)
                {
                    // Stop is sent repeatedly until the status reads StopPending or Stopped. The loop returns
                    // once stopping has begun and does not wait for Stopped.
                    while (true)
                    {
                        service.Refresh();
                        if (service.Status == ServiceControllerStatus.StopPending || service.Status == ServiceControllerStatus.Stopped)
                        {
                            break;
                        }

                        // If the service refuses to stop, Stop throws, and the finally block still
                        // disposes the controller.
                        service.Stop();
                    }
                }
            }
            finally
            {
                if (service != null)
                {
                    service.Dispose();
                }
            }
        }
    }
    #endregion
}
