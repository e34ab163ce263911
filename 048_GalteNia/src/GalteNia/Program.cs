/*
 * Chooses how the executable runs from its first argument. With no arguments, Main hands a
 * MyService to the service control manager; -debug, -install or -uninstall call the matching
 * modService method and return. ProjectInstaller describes the service for installer tools: it
 * runs as LocalSystem, starts automatically and uses the name that MyService sets.
 */
using System.Collections.Generic;
using System.ServiceProcess;
using System.Windows.Forms;
using System.Configuration.Install;
using System.ComponentModel;


namespace GalteNia
{
    static class Program
    {

        /// <summary>
        /// 应用程序的主入口点。
        /// </summary>
        static void Main(string[] args)
        {
            ServiceBase[] ServiceToRun;
            // An empty argument list is how the service control manager launches the process;
            // ServiceBase.Run blocks until the service stops.
            if (args == null || args.Length == 0)
            {
                ServiceToRun = new ServiceBase[]{
                    new MyService()
                };

                ServiceBase.Run(ServiceToRun);
                return;
            }

            if (args.Length > 0)
            {
                string szarg = args[0];
                // Arguments are matched exactly and case-sensitively; any other first argument
                // makes Main return without doing anything.
                if (szarg == @"-debug")
                {
                    modService.ServiceStart();
                    return;
                }
                else if (szarg == @"-install")
                {
                    modService.InstallService();
                    return;
                }
                else if (szarg == @"-uninstall")
                {
                    modService.UninstallService();
                    return;
                }
            }

        }
    }

    /// <summary>
    /// RunInstaller(true) lets installer tools such as InstallUtil find this class and run its two
    /// installers.
    /// </summary>
    [RunInstaller(true)]
    public class ProjectInstaller : Installer
    {
        private System.ComponentModel.IContainer components;
        private System.ServiceProcess.ServiceProcessInstaller serviceProcessInstaller;
        private ServiceInstaller serviceInstaller;

        public ProjectInstaller()
        {
            InitializeComponent();
        }

        /// <summary>
        /// 清理所有正在使用的资源。
        /// </summary>
        /// <param name="disposing">如果应释放托管资源，为 true；否则为 false。</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }

        #region 组件设计器生成的代码

        /// <summary>
        /// 设计器支持所需的方法 - 不要
        /// 使用代码编辑器修改此方法的内容。
        /// </summary>
        private void InitializeComponent()
        {
            this.serviceProcessInstaller = new System.ServiceProcess.ServiceProcessInstaller();
            this.serviceInstaller = new ServiceInstaller();
            // 
            // serviceProcessInstaller
            // 
            this.serviceProcessInstaller.Account = System.ServiceProcess.ServiceAccount.LocalSystem;
            this.serviceProcessInstaller.Password = null;
            this.serviceProcessInstaller.Username = null;
            // 
            // serviceInstaller
            // 
            this.serviceInstaller.Description = "为工作流提供转发通知.";
            this.serviceInstaller.ServiceName = "DISM_ImAgent_Service";
            this.serviceInstaller.StartType = System.ServiceProcess.ServiceStartMode.Automatic;
            // 
            // ProjectInstaller
            // 
            this.Installers.AddRange(new System.Configuration.Install.Installer[] {
            this.serviceProcessInstaller, this.serviceInstaller});

        }

        #endregion
    }
}
