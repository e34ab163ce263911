/*
 * Drives an AutoCAD instance through COM late binding. ConnectApplication either attaches to a
 * running AutoCAD or starts one by ProgID, then shows and maximizes it and reads its window
 * handle. It then asks AutoCAD for an add-in object through GetInterfaceObject and hands that
 * add-in the work-mode XML, the handle and the shared event source. Every other public method
 * calls a method by name on that add-in object, so ConnectApplication must have succeeded first.
 * The constructor registers the instance as the thread's COM message filter so calls that a busy
 * AutoCAD rejects are retried. Release frees both COM references, and the finalizer calls it too.
 */
using System;
using System.Runtime.InteropServices;
using System.ComponentModel;
using System.Reflection;
using System.Diagnostics;
using EvveDor;

namespace BraneNo
{
    /// <summary>
    /// AutoCAD控制对象类
    /// </summary>

    public class AcadController : ICaxController, IMessageFilter
    {
        #region 类成员变量

        /// <summary>
        /// Log file name given to every Logger.LogDebug call here; CaxControllerFactory uses the
        /// same name, so both write to one log.
        /// </summary>
        private const string LOG_FILE = "ces_cax_log.txt";

        /// <summary>
        /// CaxApp实际对象引用
        /// </summary>
        private object m_objCaxApp;

        /// <summary>
        /// Dispatch接口对象
        /// </summary>
        private object m_objCaxComponent;

        /// <summary>
        /// 错误代码
        /// </summary>
        private int m_nErrNumber;

        /// <summary>
        /// 错误描述
        /// </summary>
        private string m_sErrDesc;

        /// <summary>
        /// Cax应用对象句柄
        /// </summary>
        private string m_sHandleOfCaxApp;

        /// <summary>
        /// 工作方式:单文档或多文档
        /// </summary>
        private int m_nDocType;

        /// <summary>
        /// Holds the product name that CaxControllerFactory resolves from the registry; the factory
        /// compares it in GetController to decide whether a connected controller can be reused.
        /// </summary>
        private string m_sCaxVersion;

        /// <summary>
        /// Registers an IMessageFilter for the calling thread; COM only honours message filters in
        /// a single-threaded apartment, and the out parameter receives the filter that was
        /// registered before.
        /// </summary>
        [DllImport("ole32.dll", EntryPoint = "CoRegisterMessageFilter")]
        static extern int CoRegisterMessageFilter(IMessageFilter lpMessageFilter, out IMessageFilter
                                                  lplpMessageFilter);

        #endregion

        #region 属性

        /// <summary>
        /// 错误代码
        /// </summary>
        public int ErrNumber
        {
            set { m_nErrNumber = value; }
            get { return m_nErrNumber; }
        }

        /// <summary>
        /// 错误描述
        /// </summary>
        public string ErrDesc
        {
            set { m_sErrDesc = value; }
            get { return m_sErrDesc; }
        }

        /// <summary>
        /// Cax应用对象句柄
        /// </summary>
        public string HandleOfCaxApp
        {
            // Set during ConnectApplication from AutoCAD's hwnd property, as a decimal string;
            // CaxControllerFactory uses this string as the key for the controller.
            set { m_sHandleOfCaxApp = value; }
            get { return m_sHandleOfCaxApp; }
        }

        /// <summary>
        /// 1 单文档;2 多文档
        /// </summary>
        public int DocType
        {
            // CaxControllerFactory sets this before connecting; ConnectApplication passes it to
            // CaxRegistry to pick both ProgIDs and the work-mode XML.
            set { m_nDocType = value; }
            get { return m_nDocType; }
        }

        /// <summary>
        /// Set by CaxControllerFactory before ConnectApplication and only read back by the factory
        /// when matching controllers for reuse.
        /// </summary>
        public string EsCaxVersion
        {
            set { m_sCaxVersion = value; }
            get { return m_sCaxVersion; }
        }
        #endregion

        #region 构造函数
        public AcadController()
        {
            // The previous filter returned in rFilter is not kept, so it is not restored when this
            // object goes away.
            IMessageFilter rFilter;
            try
            {
                // Only a missing ole32 is caught; the HRESULT the call returns is ignored, and any
                // other exception reaches the caller of the constructor.
                CoRegisterMessageFilter(this, out rFilter);
            }
            catch (DllNotFoundException)
            {
                // Without COM (no ole32) there are no cross-process calls to filter.
            }
        }
        #endregion

        ~AcadController()
        {
            // Runs on the finalizer thread; Release checks each field for null, so it does nothing
            // if Release was already called.
            this.Release();
        }

        #region Implementation of IMessageFilter
        int IMessageFilter.HandleInComingCall(int dwCallType, IntPtr hTaskCaller, int
                                             dwTickCount, IntPtr lpInterfaceInfo)
        {
            // 0 is SERVERCALL_ISHANDLED, so every incoming call is accepted.
            return 0;
        }

        int IMessageFilter.RetryRejectedCall(IntPtr hTaskCallee, int dwTickCount, int
                                             dwRejectType)
        {
            // A value of 100 or more tells COM to wait that many milliseconds and retry; because
            // -1 is never returned, a call that a busy AutoCAD rejects is retried every second
            // instead of failing.
            return 1000;
        }

        int IMessageFilter.MessagePending(IntPtr hTaskCallee, int dwTickCount, int dwPendingType)
        {
            // 1 is PENDINGMSG_WAITNOPROCESS: while an outgoing call is waiting, pending messages
            // are left in the queue and the wait continues.
            return 1;
        }
        #endregion

        /// <summary>
        /// 释放ActiveX组件
        /// </summary>
        public void Release()
        {
            // The add-in and the application are released in separate try blocks, so a failure on
            // the add-in still lets the application reference be released. Setting each field to
            // null makes a second Release a no-op.
            try
            {
                //如果对象已经创建,则释放
                if (m_objCaxComponent != null)
                {
                    Marshal.FinalReleaseComObject(m_objCaxComponent);
                    m_objCaxComponent = null;
                }
            }
            catch (Exception ex)
            {
                // Release only logs failures and never throws, which matters because the finalizer
                // calls it.
                Logger.LogDebug("AcadController::Release1() error:" + ex.ToString(), LOG_FILE, true, "");
            }

            try
            {
                //如果对象已经创建,则释放
                if (m_objCaxApp != null)
                {
                    Marshal.FinalReleaseComObject(m_objCaxApp);
                    m_objCaxApp = null;
                }
            }
            catch (Exception ex)
            {
                Logger.LogDebug("AcadController::Release2() error:" + ex.ToString(), LOG_FILE, true, "");
            }
        }
        /// <summary>
        /// 创建菜单
        /// </summary>
        /// <param name="menuDef">菜单定义</param>
        /// <returns>操作状态</returns>
        public bool CreateMenu(string menuDef)
        {
            // Always returns true; if the add-in call fails, its exception propagates to the
            // caller instead of going into ErrNumber/ErrDesc.
            bool nOpRet = true;

            //创建菜单
            m_objCaxComponent.GetType().InvokeMember(
                   @"CreateMenu",
                   BindingFlags.InvokeMethod,
                   null,
                   m_objCaxComponent,
                   new object[] { menuDef }
               );

            return nOpRet;
        }

        /// <summary>
        /// 连接AutoCAD应用
        /// </summary>
        /// <param name="getExistsCaxApp">
        /// true 检查是否存在已创建的对象
        /// false 创建新的对象</param>
        /// <param name="caxVersion">caxVersion标识</param>
        /// <param name="appName">App名称</param>
        /// <param name="caxEventSrc">事件源</param>
        /// <param name="workDir">工作文件夹</param>
        /// <returns>操作状态</returns>
        public bool ConnectApplication(bool getExistsCaxApp, string caxVersion, string appName, CCaxEventSrcClass
                                       caxEventSrc, string workDir)
        {
            // Records the last step reached so the catch block can report it; for example, a
            // failure inside GetInterfaceObject produces an ErrDesc ending in ", step = 4".
            var nStep = 0;
            // Both ProgIDs come from the registry, based on DocType and the caxVersion passed in;
            // the factory passes the installed version it selected.
            var progId = CaxRegistry.GetProgId(DocType, caxVersion);
            var addinProgId = CaxRegistry.GetAddInProgId(DocType, caxVersion);
            Logger.LogDebug(String.Format("caxVersion={0}, progId={1}, addInProgId={2}", caxVersion, progId, addinProgId), LOG_FILE, true, "");
            //创建/返回CAX应用对象
            if (getExistsCaxApp) 
            {
                //尝试从运行中的对象中获取AutoCAD对象
                try
                {
                    // Any failure to find a running instance is swallowed, so the code falls
                    // through and creates a new AutoCAD.
                    m_objCaxApp = Marshal.GetActiveObject(progId);
                    Logger.LogDebug("after GetActiveObject", LOG_FILE, true, "");
                }
                catch { }
            }
            if (m_objCaxApp == null)
            {
                //创建AutoCAD对象
                try
                {
                    // Starts a new AutoCAD through Visual Basic's CreateObject with the same
                    // ProgID; a failure here ends the connection with ErrNumber -1.
                    m_objCaxApp = Microsoft.VisualBasic.Interaction.CreateObject(progId);
                    Logger.LogDebug("after CreateInstance", LOG_FILE, true, "");
                }
                catch (Exception e)
                {
                    Logger.LogDebug("CreateInstance error:" + e.ToString(), LOG_FILE, true, "");
                    ErrNumber = -1;
                    ErrDesc = "Cannot create object of type \"" + progId + "\"";
                    return false;
                }
            }

            if (m_objCaxApp == null)
            {
                ErrNumber = -1;
                ErrDesc = "启动 Autocad 失败，请重试。";
                return false;
            }

            PropertyDescriptorCollection properties;
            PropertyDescriptor prop;
            try
            {
                // Reads the properties that the COM object exposes through its type information;
                // an empty collection is treated as a failed connection.
                properties = TypeDescriptor.GetProperties(m_objCaxApp);
                if (properties.Count == 0)
                {
                    ErrNumber = -1;
                    ErrDesc = "获取 Autocad 属性失败，请重试。";
                    return false;
                }

                nStep = 1;
                // Acad显示
                prop = properties.Find("Visible", true);
                // Property lookup ignores case; if a property is not found, prop is null, and the
                // resulting exception is reported by the catch block with the current step.
                prop.SetValue(m_objCaxApp, true);
                Logger.LogDebug("after Set Visible", LOG_FILE, true, "");

                nStep = 2;
                //最大化窗口
                prop = properties.Find("WindowState", true);
                prop.SetValue(m_objCaxApp, 3);
                Logger.LogDebug("after Set WindowState", LOG_FILE, true, "");

                nStep = 3;
                prop = properties.Find("hwnd", true);
                // The window handle is stored as a string; after a successful connect the factory
                // registers the controller under this value.
                HandleOfCaxApp = prop.GetValue(m_objCaxApp).ToString();
                Logger.LogDebug("after Get hwnd", LOG_FILE, true, "");

                nStep = 4;
                //得到Component Object
                m_objCaxComponent = m_objCaxApp.GetType().InvokeMember(
                    @"GetInterfaceObject",
                    BindingFlags.InvokeMethod,
                    null,
                    m_objCaxApp,
                    new object[] { addinProgId }
                    );
                if (m_objCaxComponent == null)
                {
                    ErrNumber = -1;
                    ErrDesc = "从 Autocad 中获取插件对象失败，请重试。";
                    return false;
                }
                Logger.LogDebug("after GetInterfaceObjec", LOG_FILE, true, "");

                nStep = 5;
                //得到工作方式
                var sWorkMode = CaxRegistry.LoadLocalizedXml(DocType);
                Logger.LogDebug("after GetDD", LOG_FILE, true, "");

                nStep = 6;
                //设置文本的输出方式
                m_objCaxComponent.GetType().InvokeMember(
                    @"SetDD",
                    BindingFlags.InvokeMethod,
                    null,
                    m_objCaxComponent,
                    new object[] { sWorkMode }
                    );
                Logger.LogDebug("after SetDD", LOG_FILE, true, "");

                nStep = 7;
                //传入Cax应用程序句柄
                m_objCaxComponent.GetType().InvokeMember(
                    @"SetCaxHandle",
                    BindingFlags.InvokeMethod,
                    null,
                    m_objCaxComponent,
                    new object[] { HandleOfCaxApp }
                    );
                Logger.LogDebug("after SetCaxHandle", LOG_FILE, true, "");

                nStep = 8;
                //加载应用事件源
                m_objCaxComponent.GetType().InvokeMember(
                    @"SetEventSrc",
                    BindingFlags.InvokeMethod,
                    null,
                    m_objCaxComponent,
                    new object[] { caxEventSrc }
                    );
               Logger.LogDebug("after SetEventSrc", LOG_FILE, true, "");

                // Marks that every step completed; nothing reads it after this point.
                nStep = 9;
            }
            catch (Exception e)
            {
                this.ErrNumber = -1;
                this.ErrDesc = "Problem executing component: " + e.Message + ", step = " + nStep;
                // Only a failure while getting the add-in object (step 4) adds the hint to run
                // AutoCAD once as administrator.
                if (nStep == 4)
                {
                    ErrDesc += ", 请用管理员身份运行一次 autocad。";
                }
                return false;
            }

            return true;
        }

        /// <summary>
        /// 打开文件
        /// </summary>
        /// <param name="filePath">文件路径</param>
        /// <returns>操作状态</returns>
        public bool OpenFile(string filePath)
        {
            // The existence check runs in this process before AutoCAD is asked; a missing path
            // sets ErrNumber -1 and returns false. Otherwise the method returns true, and any
            // failure from the add-in propagates as an exception.
            if (!System.IO.File.Exists(filePath))
            {
                SetError(-1, String.Format("{0} 不存在", filePath));
                return false;
            }
            bool bRet = true;

            m_objCaxComponent.GetType().InvokeMember(
                @"OpenFile",
                BindingFlags.InvokeMethod,
                null,
                m_objCaxComponent,
                new object[] { filePath }
                );

            return bRet;
        }



        /// <summary>
        /// 刷新表
        /// </summary>
        /// <param name="tableNames">表名</param>
        /// <param name="dbFileName">库文件名</param>
        /// <returns>操作状态</returns>
        public bool RefreshTable(string tableNames, string dbFileName)
        {
            bool nOpRet = true;

            // The add-in's RefreshTable receives the database file first and the table names
            // second, the reverse of this method's parameter order; UpdateTable passes them in
            // parameter order.
            m_objCaxComponent.GetType().InvokeMember(
                @"RefreshTable",
                BindingFlags.InvokeMethod,
                null,
                m_objCaxComponent,
                new object[] { dbFileName, tableNames }
                );

            return nOpRet;
        }


        /// <summary>
        /// 更新表
        /// </summary>
        /// <param name="tableNames">表名</param>
        /// <param name="dbFileName">库文件名</param>
        /// <returns>操作状态</returns>
        public bool UpdateTable(string tableNames, string dbFileName)
        {
            bool bRet = true;

            m_objCaxComponent.GetType().InvokeMember(
                @"UpdateTable",
                BindingFlags.InvokeMethod,
                null,
                m_objCaxComponent,
                new object[] { tableNames, dbFileName }
                );

            return bRet;
        }


        /// <summary>
        /// 保存文件
        /// </summary>
        /// <param name="filePath">文件路径</param>
        /// <returns>操作状态</returns>
        public bool SaveFile(string filePath)
        {
            bool bRet = true;

            // The add-in reports success as a bool; on false, its errDescription property is
            // copied into ErrDesc with ErrNumber -1.
            bRet = (bool)m_objCaxComponent.GetType().InvokeMember(
                @"SaveFile",
                BindingFlags.InvokeMethod,
                null,
                m_objCaxComponent,
                new object[] { filePath }
                );

            if (!bRet)
            {
                string sErrDesc = (string)m_objCaxComponent.GetType().InvokeMember(
                    @"errDescription",
                    BindingFlags.GetProperty,
                    null,
                    m_objCaxComponent,
                    new object[0]
                    );
                SetError(-1, sErrDesc);
            }

            return bRet;
        }


        /// <summary>
        /// 关闭文件
        /// </summary>
        /// <param name="filePath">文件路径</param>
        /// <returns>操作状态</returns>
        public bool CloseFile(string filePath)
        {
            bool bRet = true;

            // Follows the same pattern as SaveFile: a false result pulls errDescription from the
            // add-in into ErrDesc.
            bRet = (bool)m_objCaxComponent.GetType().InvokeMember(
                @"CloseFile",
                BindingFlags.InvokeMethod,
                null,
                m_objCaxComponent,
                new object[] { filePath }
                );

            if (!bRet)
            {
                string sErrDesc = (string)m_objCaxComponent.GetType().InvokeMember(
                    @"errDescription",
                    BindingFlags.GetProperty,
                    null,
                    m_objCaxComponent,
                    new object[0]
                    );
                SetError(-1, sErrDesc);
            }

            return bRet;
        }

        public void Disconnect()
        {
            try
            {
                // Every exception is swallowed, including the one thrown when no add-in object
                // exists. The COM references are kept; Release has to be called separately.
                m_objCaxComponent.GetType().InvokeMember(
                        @"Disconnect",
                        BindingFlags.InvokeMethod,
                        null,
                        m_objCaxComponent,
                        new object[0]);
            }
            catch { }
        }

        public bool ConnIsValid()
        {
            try
            {
                // Reading FullName makes a call into the AutoCAD process, so a closed or
                // unreachable AutoCAD throws here and the method returns false.
                PropertyDescriptorCollection properties = TypeDescriptor.GetProperties(m_objCaxApp);
                if (properties.Count == 0)
                {
                    return false;
                }
                PropertyDescriptor prop = properties.Find("FullName", true);
                string s = prop.GetValue(m_objCaxApp).ToString();
                // After the application answers, the add-in's own ConnIsValid property decides the
                // result; any exception, including a missing property, gives false.
                bool ret = (bool)m_objCaxComponent.GetType().InvokeMember(
                        @"ConnIsValid",
                        BindingFlags.GetProperty,
                        null,
                        m_objCaxComponent,
                        null);
                return ret;
            }
            catch (Exception)
            {
                return false;
            }
        }

        public String GetDependencies(String filePath)
        {
            return "";
        }

        #region EsCAXProject私有函数

        /// <summary>
        /// 清除错误代码
        /// </summary>
        private void ClearError()
        {
            ErrNumber = 0;
            ErrDesc = "";
        }

        /// <summary>
        /// OpenFile, SaveFile and CloseFile use this to record failures; callers read the result
        /// through ErrNumber and ErrDesc.
        /// </summary>
        private void SetError(int nNumber, string sDesc)
        {
            ErrNumber = nNumber;
            ErrDesc = sDesc;
        }

        /// <summary>
        /// 如果存在干扰的程序，关闭它
        /// </summary>
        /// <param name="handle"></param>
        private static void KillDisturbApp(int handle)
        {
            string[] processName = { "acad" };
            string usrName = System.Environment.UserName;

            foreach (string pName in processName)
            {
                Process[] pro = Process.GetProcessesByName(pName);
                foreach (Process p in pro)
                {
                    if (p.MainWindowHandle.ToInt32() == 0 || handle == p.MainWindowHandle.ToInt32())
                    {
                        try
                        {
                            if (usrName == WtsSession.GetSessionUserName(p.SessionId))
                            {
                                Logger.LogDebug("kill " + pName + ".exe,handleOfCaxApp=" + p.MainWindowHandle.ToInt32(), LOG_FILE, true, "");
                                p.Kill();
                            }
                        }
                        catch (Exception)
                        {
                            p.Kill();
                        }
                    }
                }
            }
        }

        #endregion
    }
}
