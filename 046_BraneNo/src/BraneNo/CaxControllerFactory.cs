/*
 * A process-wide registry that creates and reuses CAD controllers. CreateController resolves the
 * installed version and product name through CaxRegistry. It then reuses a live controller,
 * matched by window handle or by document type plus product name, or else builds an AcadController
 * or SolidWorksController, connects it, and stores it keyed by its window handle. One
 * CCaxEventSrcClass, created in the static constructor, is passed to every controller it connects,
 * and its events are re-raised through this class's static events; the handle argument tells
 * subscribers which instance raised them. Failures are reported through the static ErrNumber and
 * ErrDesc.
 */
using System.Collections.Generic;
using EvveDor;

namespace BraneNo
{
    public static class CaxControllerFactory
    {
        /// <summary>
        /// Same log file name as AcadController, so both classes log to one file.
        /// </summary>
        private const string LOG_FILE = "ces_cax_log.txt";

        //ClickMenu事件委托
        public delegate void ClickMenuManipulationHandler(string handleOfCaxApp, string filePathName, string menuClicked);

        //AppQuit事件委托
        public delegate void AppQuitManipulationHandler(string handleOfCaxApp);

        //FileNew事件委托
        public delegate void FileNewManipulationHandler(string handleOfCaxApp);

        //FileOpen事件委托
        public delegate void FileOpenManipulationHandler(string handleOfCaxApp, string filePathName);


        /// <summary>
        /// One instance shared by every controller connected through CreateController; its events
        /// are wired to the relay methods below in the static constructor.
        /// </summary>
        private static CCaxEventSrcClass m_oCaxEventSrc;

        //Cax类型名称
        private static Dictionary<int, string> DOC_TYPE_NAME;

        //已连接的Controller，以CaxApp句柄为键
        private static Dictionary<string, ICaxController> m_hControllers;

        //定义事件函数
        private static ClickMenuManipulationHandler m_oClickMenuManipulationHandler;
        //定义事件
        public static event ClickMenuManipulationHandler ClickMenu
        {
            // The custom accessors store subscribers in the private delegate field, which the
            // matching OnCaxEventSrc method invokes.
            add { m_oClickMenuManipulationHandler += value; }
            remove { m_oClickMenuManipulationHandler -= value; }
        }
        //定义事件触发函数
        private static void OnCaxEventSrcClickMenu(string handleOfCaxApp, string filePathName, string menuClicked)
        {
            // Raising an event with no subscribers does nothing, because the
            // handler field is invoked only when it is not null.
            m_oClickMenuManipulationHandler?.Invoke(handleOfCaxApp, filePathName, menuClicked);
        }

        //定义事件函数
        private static AppQuitManipulationHandler m_oAppQuitManipulationHandler;
        //定义事件
        public static event AppQuitManipulationHandler AppQuit
        {
            add { m_oAppQuitManipulationHandler += value; }
            remove { m_oAppQuitManipulationHandler -= value; }
        }
        //定义事件触发函数
        private static void OnCaxEventSrcAppQuit(string handleOfCaxApp)
        {
            Logger.LogDebug("OnCaxEventSrcAppQuit", LOG_FILE, true, "");
            // Only relays the quit; the controller stays in m_hControllers until RemoveVisitor or
            // DisconnectAll removes it, or until a later reuse lookup finds it invalid.
            m_oAppQuitManipulationHandler?.Invoke(handleOfCaxApp);
        }

        //定义事件函数
        private static FileNewManipulationHandler m_oFileNewManipulationHandler;
        //定义事件
        public static event FileNewManipulationHandler FileNew
        {
            add { m_oFileNewManipulationHandler += value; }
            remove { m_oFileNewManipulationHandler -= value; }
        }
        //定义事件触发函数
        private static void OnCaxEventSrcFileNew(string handleOfCaxApp)
        {
            m_oFileNewManipulationHandler?.Invoke(handleOfCaxApp);
        }

        //定义事件函数
        private static FileOpenManipulationHandler m_oFileOpenManipulationHandler;
        //定义事件
        public static event FileOpenManipulationHandler FileOpen
        {
            add { m_oFileOpenManipulationHandler += value; }
            remove { m_oFileOpenManipulationHandler -= value; }
        }
        //定义事件触发函数
        private static void OnCaxEventSrcFileOpen(string handleOfCaxApp, string filePathName)
        {
            Logger.LogDebug("OnCaxEventSrcFileOpen", LOG_FILE, true, "");
            m_oFileOpenManipulationHandler?.Invoke(handleOfCaxApp, filePathName);
        }

        /// <summary>
        /// The controllers table, the type names and the shared event source, whose events are
        /// handed on to this factory's events.
        /// </summary>
        static CaxControllerFactory()
        {
            // These names are used only to build the "not installed" error text in
            // CreateController.
            DOC_TYPE_NAME = new Dictionary<int, string> { { 1, "AutoCAD" }, { 2, "Pro/Engineer" }, { 3, "SolidWorks" } };
            m_hControllers = new Dictionary<string, ICaxController>();
            m_oCaxEventSrc = new CCaxEventSrcClass();
            // The subscriptions are made once per process and never removed, so the relay lives as
            // long as the process.
            m_oCaxEventSrc.ClickMenu += OnCaxEventSrcClickMenu;
            m_oCaxEventSrc.AppQuit += OnCaxEventSrcAppQuit;
            m_oCaxEventSrc.FileNew += OnCaxEventSrcFileNew;
            m_oCaxEventSrc.FileOpen += OnCaxEventSrcFileOpen;
        }

        private static int gnErrNumber;

        public static int ErrNumber
        {
            set { gnErrNumber = value; }
            get { return gnErrNumber; }
        }

        private static string gsErrDesc;

        public static string ErrDesc
        {
            set { gsErrDesc = value; }
            get { return gsErrDesc; }
        }

        /// <summary>
        /// 创建AutoCAD组件对象
        /// </summary>
        /// <param name="getExistsCaxApp">
        /// 是否复用已运行的对象</param>
        /// <param name="docType">CAD工作模式</param>
        /// <param name="caxVersion">版本</param>
        /// <param name="handleOfCaxApp">CaxApp句柄</param>
        /// <param name="workDir">工作路径</param>
        /// <returns>Cax Controller</returns>
        public static ICaxController CreateController(bool getExistsCaxApp, int docType, string caxVersion, string handleOfCaxApp, string workDir)
        {
            // Clearing first means a successful call leaves ErrNumber 0 and ErrDesc empty.
            ClearError();
            ICaxController Ctrl = null;
            // An empty result means the registry holds no usable installation for this document
            // type and requested version.
            var installedCaxVer = CaxRegistry.SelectVersion(docType, caxVersion);
            if (string.IsNullOrEmpty(installedCaxVer))
            {
                SetError(-1, "未从注册表中找到已安装的 " + DOC_TYPE_NAME[docType]);
                return null;
            }
            // The product name derived from the installed version is stored on the controller as
            // EsCaxVersion and is what GetController matches on.
            string esCaxVer = CaxRegistry.GetEsProductName(docType, installedCaxVer);
            if (string.IsNullOrEmpty(esCaxVer))
            {
                SetError(-1, "还不支持此版本 " + installedCaxVer);
                return null;
            }

            // With a handle, only that exact instance is reused; if it is unknown or no longer
            // valid, a new controller is created without trying a version match.
            if (!string.IsNullOrEmpty(handleOfCaxApp))//如果caxapp句柄存在则先查找有没有，有则复用
            {
                Ctrl = GetVisitor(handleOfCaxApp);//如果m_hControllers存在句柄，则返回Ctrl
                if (Ctrl != null)
                {
                    return Ctrl;
                }
            }
            else//如果caxapp句柄不存在则先查找有没有满足版本的，有则复用
            {
                Ctrl = GetController(docType, esCaxVer);//如果m_hControllers存在docType相同和esCaxVer，则返回Ctrl
                if (Ctrl != null)
                {
                    return Ctrl;
                }
            }

            //如果m_hControllers不存在Ctrl，则创建
            if (docType == 1)//AutoCAD
            {
                Ctrl = new AcadController();
            }
            else if (docType == 3)//SolidWorks
            {
                Ctrl = new SolidWorksController();
            }
            else
            {
                // Document type 2 has a display name but no controller class, so it ends here with
                // an error, as do unknown types.
                SetError(-1, "还不支持此cad类型 " + docType);
                return null;
            }
            ICaxController caxer = Ctrl;
            caxer.DocType = docType;
            caxer.EsCaxVersion = esCaxVer;
            // The registry's installed version goes in as caxVersion; on failure, the controller's
            // error is copied to the factory and the controller is not registered.
            if (!caxer.ConnectApplication(getExistsCaxApp, installedCaxVer, handleOfCaxApp, m_oCaxEventSrc, workDir))
            {
                SetError(caxer.ErrNumber, caxer.ErrDesc);
                return null;
            }
            else
            {
                // The key is the window handle the controller read while connecting;
                // Dictionary.Add throws if that handle is already a key.
                m_hControllers.Add(caxer.HandleOfCaxApp, Ctrl);
            }

            return Ctrl;
        }

        public static string GetCurVer(int docType)
        {
            // Asks the registry with an empty requested version and returns whatever version
            // string it selects.
            string docVer = CaxRegistry.SelectVersion(docType, "");
            return docVer;
        }

        public static string GetVers()
        {
            return CaxRegistry.BuildProductsXml();
        }

        /// <summary>
        /// Returns null for an unknown handle. A registered controller that fails ConnIsValid is
        /// released and removed, so the next CreateController with that handle connects afresh.
        /// </summary>
        public static ICaxController GetVisitor(string handleOfCaxApp)
        {
            if (!m_hControllers.ContainsKey(handleOfCaxApp))
            {
                return null;
            }
            ICaxController oCtrl = m_hControllers[handleOfCaxApp];
            //因为调用过Disconnect函数，在此判断Ctrl的可用性
            if (!oCtrl.ConnIsValid())
            {
                oCtrl.Release();
                m_hControllers.Remove(handleOfCaxApp);
                return null;
            }
            return oCtrl;
        }

        public static void RemoveVisitor(string handleOfCaxApp)
        {
            // Unknown handles are ignored. Unlike DisconnectAll, this releases the COM references
            // without first calling the controller's Disconnect.
            Logger.LogDebug("RemoveVisitor() in,handleOfCaxApp=" + handleOfCaxApp, LOG_FILE, true, "");
            if (!m_hControllers.ContainsKey(handleOfCaxApp))
            {
                return;
            }
            Logger.LogDebug("m_hControllers.ContainsKey(handleOfCaxApp)=" + m_hControllers.ContainsKey(handleOfCaxApp), LOG_FILE, true, "");
            ICaxController oCtrl = m_hControllers[handleOfCaxApp];
            oCtrl.Release();
            Logger.LogDebug("oCtrl.Release", LOG_FILE, true, "");
            m_hControllers.Remove(handleOfCaxApp);
            Logger.LogDebug("m_hControllers.Remove(handleOfCaxApp)", LOG_FILE, true, "");
        }

        public static void DisconnectAll()
        {
            if (m_hControllers.Count == 0)
            {
                return;
            }
            // Each controller gets Disconnect and then Release; the dictionary is cleared only
            // after the loop, because removing entries while enumerating would throw.
            foreach (ICaxController oCtrl in m_hControllers.Values)
            {
                oCtrl.Disconnect();
                oCtrl.Release();
            }
            m_hControllers.Clear();
        }

        /// <summary>
        /// 获取Controller对象
        /// </summary>
        /// <param name="docType">CAD工作模式</param>
        /// <param name="caxVersion"></param>
        /// <returns></returns>
        private static ICaxController GetController(int docType, string caxVersion)
        {
            if (m_hControllers.Count == 0)
            {
                return null;
            }
            // The first controller with the same document type and product name wins. A dead match
            // is removed and null is returned at once, which also keeps the removal from
            // disturbing the enumeration; any later entries are not examined.
            foreach (ICaxController oCtrl in m_hControllers.Values)//增加检测机制
            {
                //版本相同则可以复用
                if (oCtrl.DocType == docType && oCtrl.EsCaxVersion == caxVersion)
                {
                    //因为调用过Disconnect函数，在此判断Ctrl的可用性
                    if (!oCtrl.ConnIsValid())
                    {
                        oCtrl.Release();
                        // Removes the entry by HandleOfCaxApp, the same value CreateController
                        // used as its key.
                        m_hControllers.Remove(oCtrl.HandleOfCaxApp);
                        return null;
                    }
                    return oCtrl;
                }
            }
            return null;
        }

        #region EsCAXProject私有函数
        private static void ClearError()
        {
            // Resets the static error to 0 and an empty description; only CreateController calls
            // this, at its start.
            SetError(0, "");
        }

        private static void SetError(int nNumber, string sDesc)
        {
            gnErrNumber = nNumber;
            gsErrDesc = sDesc;
        }
        #endregion
    }
}
