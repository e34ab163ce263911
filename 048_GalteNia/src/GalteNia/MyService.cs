/*
 * Runs a cImAgent as a Windows service. Start and continue go through ServiceStart, which builds
 * and starts a new agent; stop, pause and shutdown go through ServiceStop, which disposes the
 * agent and closes the static log in modLogFile. MyService opens the log only in its constructor.
 */
using System;
using System.ServiceProcess;
using System.Windows.Forms;

namespace GalteNia
{
    public class MyService : ServiceBase
    {
        /// <summary>
        /// Replaced by a fresh agent on every ServiceStart; an agent is not reused after a pause.
        /// </summary>
        private cImAgent oIm;
        private System.ComponentModel.IContainer components;

        public MyService()
        {
            // Sets ServiceName to the same name that ProjectInstaller registers; the log file is
            // then opened in append mode in the executable's folder.
            InitializeComponent();

            //获取程序所在路径
            modLogFile.OpenLogFile(Application.StartupPath + @"\GalteNia.log");	
        }

        protected override void OnStart(string[] args)
        {
            ServiceStart();
        }

        protected override void OnStop()
        {
            ServiceStop();
        }
        /// <summary>
        /// Pausing tears the agent down rather than suspending it; OnContinue builds a new one.
        /// </summary>
        protected override void OnPause()
        {
            base.OnPause();
            ServiceStop();
        }

        protected override void OnContinue()
        {
            base.OnContinue();
            ServiceStart();
        }

        protected override void OnShutdown()
        {
            base.OnShutdown();
            ServiceStop();
        }

        private void ServiceStart()
        {
            try
            {
                modLogFile.WriteLog_("启动服务");

                oIm = new cImAgent();
                oIm.Start();

                modLogFile.WriteLog_("启动服务成功");
            }
            catch (Exception oErr)
            {
                modLogFile.WriteLog_("启动服务错误：" + oErr.Message);
                // Disposes a partly started agent and closes the log; the exception is
                // rethrown, so the service manager sees the start as failed.
                ServiceStop();
                throw;
            }
        }

        private void ServiceStop()
        {
            try
            {
                modLogFile.WriteLog_("停止服务");
                // oIm is still null when the cImAgent constructor threw during the first start.
                if (oIm != null) oIm.Dispose();
            }
            catch (Exception oErr)
            {
                // A failure while disposing is only logged; the finally block still closes the
                // log.
                modLogFile.WriteLog_("停止服务错误：" + oErr.Message);
            }
            finally
            {
                modLogFile.CloseLogFile();
            }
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
            components = new System.ComponentModel.Container();
            this.ServiceName = "DISM_ImAgent_Service";
        }

        #endregion
    }
}
