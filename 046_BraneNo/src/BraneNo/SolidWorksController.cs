/*
 * Drives a CAD application through COM late binding, calling every member by name with
 * InvokeMember. ConnectApplication attaches to a running instance or creates one from a ProgID
 * looked up in CaxRegistry, makes it visible, records its window handle, loads a companion add-in
 * DLL and passes the add-in the localized dictionary XML, the handle, the event source and the
 * working directory. Later calls forward to that add-in object, except CloseFile, which calls the
 * application itself. Both COM references live in fields shared by every method, so
 * ConnectApplication must succeed first, and Release, also run by the finalizer, drops them.
 * CreateMenu, RefreshTable, UpdateTable, SaveFile and CloseFile have no catch, so invocation
 * errors reach the caller.
 */
using System;
using System.Diagnostics;
using System.Linq;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using EvveDor;
using Process = System.Diagnostics.Process;
using Microsoft.Win32;

namespace BraneNo
{
	public class SolidWorksController : ICaxController
	{
        /// <summary>
        /// Failures set this to -1 with a message in ErrDesc; nothing in this class clears either
        /// one on success, so they keep the last failure.
        /// </summary>
        private int m_ErrNumber;
        public int ErrNumber { get { return m_ErrNumber; } set { m_ErrNumber = value; } }

        private string m_ErrDesc;
        public string ErrDesc { get { return m_ErrDesc; } set { m_ErrDesc = value; } }

        /// <summary>
        /// String form of the application's main window handle, read through Frame.GetHWnd and
        /// passed to the add-in by SetCaxHandle.
        /// </summary>
        private string m_handleOfCaxApp;
        public string HandleOfCaxApp { get { return m_handleOfCaxApp; } set { m_handleOfCaxApp = value; } }

        /// <summary>
        /// Key for every CaxRegistry lookup (application ProgID, add-in ProgID, localized XML), so
        /// it must be set before ConnectApplication.
        /// </summary>
        private Int32 m_DocType;
        public Int32 DocType { get { return m_DocType; } set { m_DocType = value; } }

        
        /// <summary>
        /// Selects the add-in ProgID, while the caxVersion argument of ConnectApplication selects
        /// the application ProgID.
        /// </summary>
        private string m_esCaxVersion;
        public string EsCaxVersion { get { return m_esCaxVersion; } set { m_esCaxVersion = value; } }

        /// <summary>
        /// Both stay null until ConnectApplication succeeds; the add-in object is obtained from the
        /// application, and Release frees them in that order.
        /// </summary>
        object m_caxAddInObject = null;
		object m_caxApplication = null;

		/// <summary>
		/// 构造函数
		/// </summary>
		public SolidWorksController()
		{
		}

		/// <summary>
		/// 析构函数
		/// </summary>
		~SolidWorksController()
		{
			// Runs on the finalizer thread if the caller never called Release.
			Release();
			return;
		}

        /// <summary>
        /// 建立菜单
        /// </summary>
        /// <param name="menuDef"></param>
        /// <returns></returns>
        public bool CreateMenu(string menuDef)
        {
            // Throws if ConnectApplication has not set the add-in object; returns true whenever
            // the call does not throw.
            m_caxAddInObject.GetType().InvokeMember("CreateMenu",
                                      BindingFlags.Default | BindingFlags.InvokeMethod,
                                      null,
                                      m_caxAddInObject,
                                      new Object[] { menuDef });

            return true;
        }
		/// <summary>
		/// 连接到机械 CAD 应用程序
		/// </summary>
		/// <param name="getExistsCaxApp">
		/// <para> true 连接到运行中的机械 CAD 应用程序(如果有)；</para>
		/// <para> false 总是新建一个机械 CAD 应用程序。</para>
		/// </param>
		/// <param name="caxVersion">
		/// <para> 值参考：</para>
		/// <para> UGNXV1847 西门子 NX V1847 </para>
		/// <para> UGNXV1872 西门子 NX V1872 </para>
		/// <para> CATV5R22 CATIA V5R22   </para>
		/// <para> PROEV5042 Creo Parametric V5042</para>
		/// </param>
		/// <param name="appName"></param>
		/// <param name="caxEventSrc"></param>
		/// <param name="workDir"></param>
		/// <returns></returns>
		public bool ConnectApplication(bool getExistsCaxApp, string caxVersion, string appName, CCaxEventSrcClass caxEventSrc, string workDir)
		{

			#region 获取 CaxProgId和 CaxAddInProgId
            // Two version values are used: the caxVersion argument for the application and the
            // EsCaxVersion property for the add-in.
            string caxProgId = CaxRegistry.GetProgId(this.DocType, caxVersion);
            string addInProgId = CaxRegistry.GetAddInProgId(this.DocType, this.EsCaxVersion);
            Logger.WriteLogInfo(string.Format("caxVersion={0}, progId={1}, addInProgId={2}", caxVersion, caxProgId, addInProgId), "ces_cax_log.txt", true, "");

			if (getExistsCaxApp)
			{
				try
				{
					// Looks up a running instance registered under the ProgID; any failure is
					// swallowed so the code falls through to creating one.
					m_caxApplication = Marshal.GetActiveObject(caxProgId);
                    Logger.WriteLogInfo("after GetActiveObject", "ces_cax_log.txt", true, "");

				}
				catch
				{
				}
			}
            
            // A reference left from an earlier successful connect is reused here, even when
            // getExistsCaxApp is false.
            if (m_caxApplication == null)
            {
                try
                {
                    // Starts a new instance from the ProgID; a creation failure returns false at
                    // once with the ProgID in ErrDesc.
                    m_caxApplication = Microsoft.VisualBasic.Interaction.CreateObject(caxProgId);
                    Logger.WriteLogInfo("after CreateInstance", "ces_cax_log.txt", true, "");
                }
                catch
                {
                    ErrNumber = -1;
                    ErrDesc = string.Format("Cannot create object of type {0}", caxProgId);
                    return false;
                }
            }
			if (m_caxApplication == null)
			{
				ErrNumber = -1;
				ErrDesc = "启动 SolidWorks 失败, 请重试";
				return false;
			}
			try
			{
				//将可视化显示出来
                m_caxApplication.GetType().InvokeMember("Visible", BindingFlags.Default | BindingFlags.SetProperty, null, m_caxApplication, new Object[] { true });
                
				// The window handle is reached in two steps, Frame and then GetHWnd, and stored as
				// text.
				object frameObj = m_caxApplication.GetType().InvokeMember("Frame", BindingFlags.InvokeMethod, null, m_caxApplication, new Object[0]);
                HandleOfCaxApp = frameObj.GetType().InvokeMember("GetHWnd", BindingFlags.InvokeMethod, null, frameObj, null).ToString();

                //locate the add-in module first, otherwise call LoadAddIn will fail
                string strModulePath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) + "\\" +
                                       (Is64Bit() ? "CESwServer18_x64.dll" : "CESwServer18.dll");
                if(!File.Exists(strModulePath))
			    {
			        ErrNumber = -1;
			        ErrDesc = "插件文件 " + strModulePath + " 不存在";
			        return false;
				}

                Logger.WriteLogInfo("begin loadding AddIn " + strModulePath, "ces_cax_log.txt", true, "");
			    // LoadAddIn receives the full path checked just above.
			    m_caxApplication.GetType().InvokeMember("LoadAddIn", BindingFlags.Default | BindingFlags.InvokeMethod, null, m_caxApplication, new Object[] { strModulePath });
                Logger.WriteLogInfo("after LoadAddIn", "ces_cax_log.txt", true, "");
                //获取 CaxAddInObject 对象,以执行相应的接口操作
                m_caxAddInObject = m_caxApplication.GetType().InvokeMember("GetAddInObject",
                                                                         BindingFlags.Default |
                                                                         BindingFlags.InvokeMethod,
                                                                         null,
                                                                         m_caxApplication,
                                                                         new Object[] { addInProgId });
				if (m_caxAddInObject == null)
				{
					ErrNumber = -1;
					ErrDesc = "从 SolidWorks 中获取插件对象失败,请重试";
					return false;
				}
                Logger.WriteLogInfo("after GetAddInObject", "ces_cax_log.txt", true, "");

                //设置字典
				string ddText = CaxRegistry.LoadLocalizedXml(this.DocType);
                Logger.WriteLogInfo("after GetDD", "ces_cax_log.txt", true, "");

                // The setup calls run in order SetDD, SetCaxHandle, SetEventSrc and then
                // SetWorkDir; SetCaxHandle needs HandleOfCaxApp, which was read earlier.
                m_caxAddInObject.GetType().InvokeMember("SetDD",
				                                        BindingFlags.Default | BindingFlags.InvokeMethod,
				                                        null,
				                                        m_caxAddInObject,
				                                        new Object[] { ddText });
                Logger.WriteLogInfo("after SetDD", "ces_cax_log.txt", true, "");

                //设置Cax应用程序句柄
                m_caxAddInObject.GetType().InvokeMember("SetCaxHandle",
                                                       BindingFlags.Default | BindingFlags.InvokeMethod,
                                                       null,
                                                       m_caxAddInObject,
                                                       new Object[] { HandleOfCaxApp });
                Logger.WriteLogInfo("after SetCaxHandle, HandleOfCaxApp=" + HandleOfCaxApp, "ces_cax_log.txt", true, "");
				
				// 设置事件源
                m_caxAddInObject.GetType().InvokeMember("SetEventSrc",
				                                        BindingFlags.Default | BindingFlags.InvokeMethod,
				                                        null,
				                                        m_caxAddInObject,
				                                        new Object[] { caxEventSrc });
                Logger.WriteLogInfo("after SetEventSrc", "ces_cax_log.txt", true, "");

				// 设置工作目录
				if (!string.IsNullOrEmpty(workDir))
				{
                    // Skipped for a null or empty workDir, leaving the add-in's own default.
                    m_caxAddInObject.GetType().InvokeMember("SetWorkDir",	BindingFlags.Default | BindingFlags.InvokeMethod,	null,	m_caxAddInObject, new Object[] { workDir });
                    Logger.WriteLogInfo("after SetWorkDir", "ces_cax_log.txt", true, "");
				}
			}
			catch (Exception e)
			{
				// Only the application reference is released here; an add-in object obtained
				// before the exception stays in its field until Release.
				ErrNumber = -1;
			    ErrDesc = "error on start solidworks: " + e.Message;
			    if (m_caxApplication != null)
				{
					Marshal.FinalReleaseComObject(m_caxApplication);
					m_caxApplication = null;
				}
				return false;
			}
			return true;

			#endregion 获取 CaxProgId和 CaxAddInProgId
		}
		/// <summary>
		/// 打开文件
		/// </summary>
		/// <param name="filePath">文件路径</param>
		/// <returns></returns>
		public bool OpenFile(string filePath)
		{
			#region 打开文件
			// The path is checked on the local file system before the add-in is asked to open it.
			if (!File.Exists(filePath))
			{
                WriteErrInfo(-1, string.Format("{0} 不存在", filePath));
                return false;
			}

            bool retResult = true;
            try
            {
                m_caxAddInObject.GetType().InvokeMember("OpenFile", BindingFlags.Default | BindingFlags.InvokeMethod, null, m_caxAddInObject, new Object[] { filePath });
                return retResult;
            }
            catch (Exception e)
            {
                ErrNumber = -1;
                ErrDesc = "failed to call method OpenFile of AddIns: " + e.Message;
                return false;
			}

            #endregion //OpenFile(string filePath)
		}
		/// <summary>
		/// 刷新数据表
		/// </summary>
		/// <param name="tableNames">数据表名列表,用 ; 分隔各表名</param>
		/// <param name="dbFileName">数据库文件路径</param>
		/// <returns></returns>
        public bool RefreshTable(string tableNames, string dbFileName)
        {
            // Returns true whenever the call does not throw; the add-in's return value is not
            // read. tableNames holds names separated by ';'.
            bool bResult = true;
            m_caxAddInObject.GetType().InvokeMember("RefreshTable", BindingFlags.Default | BindingFlags.InvokeMethod, null, m_caxAddInObject, new Object[] { tableNames, dbFileName });
            return bResult;
		}
		/// <summary>
		/// 更新数据表
		/// </summary>
		/// <param name="tableNames">数据表名列表,用 ; 分隔各表名</param>
		/// <param name="dbFileName">数据库文件路径</param>
		/// <returns></returns>
		public bool UpdateTable(string tableNames, string dbFileName)
        {
            bool bResult = true;
            m_caxAddInObject.GetType().InvokeMember("UpdateTable", BindingFlags.Default | BindingFlags.InvokeMethod, null, m_caxAddInObject, new Object[] { tableNames, dbFileName });
            
            return bResult;
		}
		/// <summary>
		/// 保存文件
		/// </summary>
		/// <param name="filePath">文件路径</param>
		/// <returns></returns>
		public bool SaveFile(string filePath)
		{
			#region 保存文件
            bool bResult = true;
            m_caxAddInObject.GetType().InvokeMember("SaveFile", BindingFlags.Default | BindingFlags.InvokeMethod, null, m_caxAddInObject, new Object[] { filePath });
			return bResult;
			#endregion //SaveFile(string filePath)
		}
		/// <summary>
		/// 关闭文件
		/// </summary>
		/// <param name="filePath">文件路径</param>
		/// <returns></returns>
		public bool CloseFile(string filePath)
		{
			#region 关闭文件
            bool bResult = true;
            // Closes through the application's CloseDoc rather than the add-in, so it needs only
            // the application reference.
            m_caxApplication.GetType().InvokeMember("CloseDoc", BindingFlags.Default | BindingFlags.InvokeMethod, null, m_caxApplication, new Object[] { filePath });
			return bResult;
			#endregion //CloseFile(string filePath)
		}
		/// <summary>
		/// 断开机械 CAD 应用程序的连接
		/// </summary>
		public void Disconnect()
		{
            try
            {
                // Every error is swallowed, including when no add-in object is set; the COM
                // references stay held until Release.
                m_caxAddInObject.GetType().InvokeMember("Disconnect", BindingFlags.Default | BindingFlags.InvokeMethod, null, m_caxAddInObject, new Object[0]);
            }
            catch
            {
			}

			return;
		}
		/// <summary>
		/// 释放对象
		/// </summary>
		public void Release()
		{
			// Fields are nulled after FinalReleaseComObject, so a second Release, such as the one
			// from the finalizer, does nothing.
			if (m_caxAddInObject != null)
			{
				Marshal.FinalReleaseComObject(m_caxAddInObject);
				m_caxAddInObject = null;
			}
			if (m_caxApplication != null)
			{
				Marshal.FinalReleaseComObject(m_caxApplication);
				m_caxApplication = null;
			}
			return;
		}
        /// <summary>
        /// 获取引用文件信息
        /// </summary>
        /// <param name="filePath">文件路径</param>
        /// <returns>引用文件列表</returns>
	    public string GetDependencies(string filePath)
	    {
	        try
	        {
	            // Returns the add-in's result as text; on any exception it logs and returns an
	            // empty string, so an empty result can also mean failure.
	            return m_caxAddInObject.GetType().InvokeMember("GetDependencies", BindingFlags.Default | BindingFlags.InvokeMethod, null, m_caxAddInObject, new Object[] { filePath }).ToString();
	        }
	        catch (Exception e)
	        {
                Logger.WriteLogInfo(e.ToString(), "ces_cax_log.txt", true, "");
            }
            return "";
	    }
        /// <summary>
        /// 判断连接的客户端还是否可用
        /// </summary>
        /// <returns></returns>
        public bool ConnIsValid()
        {
            try
            {
                // Read as a property and cast to int; 0 means the add-in reports a live
                // connection.
                int ret = (int)m_caxAddInObject.GetType().InvokeMember("ConnIsValid", BindingFlags.GetProperty, null, m_caxAddInObject, null);
                Logger.WriteLogInfo("SolidWorksController::ConnIsValid(), ret=" + ret, "ces_cax_log.txt", true, "");

                // A live add-in still counts as invalid if the application window is hidden: ret=0
                // with Visible=false gives false, ret=0 with Visible=true gives true, and any
                // other ret gives false.
                if (ret == 0)
                {
                    object visibleObj = m_caxApplication.GetType().InvokeMember("Visible", BindingFlags.GetProperty, null, m_caxApplication, null);
                    bool visible = (bool)visibleObj;
                    Logger.WriteLogInfo("SolidWorksController::ConnIsValid(), visible=" + visible, "ces_cax_log.txt", true, "");
                    if (!visible)
                    {
                        return false;
                    }
                }
                return ret == 0;
            }
            catch (Exception e)
            {
                Logger.WriteLogInfo(e.ToString(), "ces_cax_log.txt", true, "");
            }

            return false; //When is here, it must be error.
        }

        private bool Is64Bit()
        {
            // Reads the machine-level variable: a value such as "AMD64" contains "64" and selects
            // the x64 DLL, while "x86" selects the plain one.
            string strPathVariableValue = Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE", EnvironmentVariableTarget.Machine);

            return strPathVariableValue.Contains("64");
        }

        //Internal function to write error info
        private void WriteErrInfo(int errCode, string errDesc)
        {
            // Used by OpenFile for its missing-file case; the other methods assign the two
            // properties directly.
            ErrNumber = errCode;
            ErrDesc = errDesc;
        }
    }
}
