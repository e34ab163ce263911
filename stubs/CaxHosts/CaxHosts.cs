// Stand-in for the CAD host programs (AutoCAD, SolidWorks) and the product's add-in running inside them: a host keeps
// the drawings it has open and the add-in's menu; a click on a menu item is passed to the event source the add-in was
// handed, as the real add-in does. Reached by ProgId through CreateObject.
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;

namespace CaxHosts
{
    /// <summary>What AutoCAD and SolidWorks share: a window handle, open drawings and the loaded add-in.</summary>
    public abstract class CaxHost
    {
        static int lastHwnd = 0x10000;
        /// <summary>Every host started in this process, like the running-object table.</summary>
        public static readonly List<CaxHost> Running = new List<CaxHost>();

        protected CaxHost()
        {
            hwnd = ++lastHwnd;
            lock (Running) Running.Add(this);
        }

        public int hwnd { get; }
        public bool Visible { get; set; }
        public int WindowState { get; set; }
        public string FullName { get { return GetType().Name; } }
        public List<string> Documents { get; } = new List<string>();
        public string ActiveDocument { get; internal set; }
        public CaxAddIn AddIn { get; protected set; }

        /// <summary>The user clicks an item of the add-in's menu.</summary>
        public void ClickMenu(string label)
        {
            if (AddIn == null || AddIn.MenuDef == null || !AddIn.MenuDef.Contains(label))
                throw new InvalidOperationException("no menu item " + label);
            AddIn.Fire("Fire_ClickMenu", hwnd.ToString(), ActiveDocument ?? "", label);
        }

        /// <summary>The user quits the program.</summary>
        public void Quit()
        {
            AddIn?.Fire("Fire_AppQuit", hwnd.ToString());
            lock (Running) Running.Remove(this);
        }

        protected CaxAddIn LoadAddIn(string progId, string expected)
        {
            if (progId != expected) throw new COMException("add-in not registered: " + progId);
            return AddIn ?? (AddIn = new CaxAddIn(this));
        }
    }

    [ProgId("AutoCAD.Application.24")]
    public class AcadApplication : CaxHost
    {
        public object GetInterfaceObject(string progId) { return LoadAddIn(progId, "CEAcadServer24.CESupport24"); }
    }

    [ProgId("SldWorks.Application.26")]
    public class SldWorksApplication : CaxHost
    {
        public object Frame() { return new SldFrame(hwnd); }
        public int LoadAddIn(string modulePath) { return File.Exists(modulePath) ? 0 : 2; }
        public object GetAddInObject(string progId) { return LoadAddIn(progId, "CESwServer18.CESwServer18"); }
        public bool CloseDoc(string path) { return AddIn.CloseFile(path); }
    }

    public class SldFrame
    {
        readonly int hwnd;
        internal SldFrame(int hwnd) { this.hwnd = hwnd; }
        public int GetHWnd() { return hwnd; }
    }

    /// <summary>The product's add-in inside a host: opens and saves drawings and raises the host's events.</summary>
    public class CaxAddIn
    {
        readonly CaxHost host;
        object eventSrc;
        internal CaxAddIn(CaxHost host) { this.host = host; }

        public string MenuDef { get; private set; }
        public string WorkMode { get; private set; }
        public string CaxHandle { get; private set; }
        public string WorkDir { get; private set; }
        public string errDescription { get; private set; } = "";
        public bool ConnIsValid { get { return eventSrc != null && CaxHost.Running.Contains(host); } }

        public void CreateMenu(string menuDef) { MenuDef = menuDef; }
        public void SetDD(string dd) { WorkMode = dd; }
        public void SetCaxHandle(string handle) { CaxHandle = handle; }
        public void SetEventSrc(object src) { eventSrc = src; }
        public void SetWorkDir(string dir) { WorkDir = dir; }
        public void Disconnect() { eventSrc = null; }

        public bool OpenFile(string path)
        {
            if (!host.Documents.Contains(path)) host.Documents.Add(path);
            host.ActiveDocument = path;
            return true;
        }

        public bool SaveFile(string path)
        {
            if (host.ActiveDocument == null) { errDescription = "no drawing open"; return false; }
            if (path != host.ActiveDocument) File.Copy(host.ActiveDocument, path, true);
            return true;
        }

        public bool CloseFile(string path)
        {
            host.Documents.Remove(path);
            if (host.ActiveDocument == path) host.ActiveDocument = host.Documents.Count > 0 ? host.Documents[host.Documents.Count - 1] : null;
            return true;
        }

        public void RefreshTable(string a, string b) { }
        public void UpdateTable(string tableNames, string dbFileName) { }
        public string GetDependencies(string path) { return ""; }

        internal void Fire(string method, params object[] args)
        {
            eventSrc?.GetType().InvokeMember(method, BindingFlags.InvokeMethod, null, eventSrc, args);
        }
    }
}
