// Stand-in for the Office shared interop types (Microsoft.Office.Core), not served: the ribbon the host hands to an
// add-in, command bars, the host's list of COM add-ins, and the shape and colour enums the add-in compares with.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Xml;
using Extensibility;

namespace Microsoft.Office.Core
{
    public enum MsoShapeType
    {
        msoAutoShape = 1, msoCallout = 2, msoChart = 3, msoComment = 4, msoFreeform = 5, msoGroup = 6,
        msoFormControl = 8, msoLine = 9, msoLinkedOLEObject = 10, msoLinkedPicture = 11, msoOLEControlObject = 12,
        msoPicture = 13, msoTextBox = 17
    }

    public enum MsoTriState { msoFalse = 0, msoTrue = -1, msoCTrue = 1 }

    public enum MsoColorType { msoColorTypeRGB = 1, msoColorTypeScheme = 2, msoColorTypeMixed = -2 }

    public interface IRibbonUI
    {
        void Invalidate();
        void InvalidateControl(string ControlID);
    }

    public interface IRibbonControl
    {
        string Id { get; }
        object Context { get; }
        string Tag { get; }
    }

    public interface IRibbonExtensibility
    {
        string GetCustomUI(string RibbonID);
    }

    /// <summary>The ribbon the host hands to the add-in's onLoad callback; it keeps what was asked of it.</summary>
    public class RibbonUI : IRibbonUI
    {
        public string ActiveTab { get; private set; }
        public List<string> Invalidated { get; } = new List<string>();
        public void Invalidate() { Invalidated.Add(""); }
        public void InvalidateControl(string ControlID) { Invalidated.Add(ControlID); }
        public void InvalidateControlMso(string ControlID) { Invalidated.Add(ControlID); }
        public void ActivateTab(string ControlID) { ActiveTab = ControlID; }
    }

    /// <summary>A ribbon control as the host passes it to a callback.</summary>
    public class RibbonControl : IRibbonControl
    {
        public RibbonControl(string id, string tag, object context) { Id = id; Tag = tag; Context = context; }
        public string Id { get; }
        public object Context { get; }
        public string Tag { get; }
    }

    public class CommandBar
    {
        public CommandBar(string name, int index) { Name = name; Index = index; }
        public string Name { get; set; }
        public int Index { get; }
        public bool Enabled { get; set; } = true;
        public bool Visible { get; set; } = true;
    }

    /// <summary>A built-in command of the host's menus, found by its control id.</summary>
    public class CommandBarControl
    {
        public CommandBarControl(int id) { Id = id; }
        public int Id { get; }
        public bool Enabled { get; set; } = true;
        public bool Visible { get; set; } = true;
    }

    /// <summary>The host's built-in pop-up bars, by the names the add-in looks for.</summary>
    public class CommandBars : IEnumerable
    {
        private readonly List<CommandBar> m_bars = new List<CommandBar>();
        public CommandBars()
        {
            foreach (var name in new[] { "Cell", "List Range Popup", "List Range Layout Popup", "Visual Basic", "Protection", "Forms", "Control Toolbox" })
                m_bars.Add(new CommandBar(name, m_bars.Count + 1));
        }
        public bool DisableCustomize { get; set; }
        public int Count => m_bars.Count;
        public CommandBar this[object Index] =>
            Index is string s ? m_bars.First(b => string.Equals(b.Name, s, StringComparison.OrdinalIgnoreCase)) : m_bars[Convert.ToInt32(Index) - 1];
        public IEnumerator GetEnumerator() => m_bars.GetEnumerator();

        private readonly Dictionary<int, CommandBarControl> m_controls = new Dictionary<int, CommandBarControl>();
        /// <summary>The built-in command with the control id Id (the host holds every one of its commands).</summary>
        public CommandBarControl FindControl(object Type = null, object Id = null)
        {
            int id = Convert.ToInt32(Id);
            if (!m_controls.TryGetValue(id, out var c)) m_controls[id] = c = new CommandBarControl(id);
            return c;
        }
    }

    /// <summary>One loaded add-in: Object is what the add-in hands out through AddInInst.Object in OnConnection.</summary>
    public class COMAddIn
    {
        internal COMAddIn(string progId, object instance) { ProgId = progId; Instance = instance; }
        public string ProgId { get; }
        public string Description { get; set; }
        public object Object { get; set; }
        public bool Connect { get; internal set; }
        /// <summary>The add-in's own class, as the host created it.</summary>
        public object Instance { get; }
        /// <summary>The custom UI XML the add-in returned, if it has a ribbon.</summary>
        public string CustomUI { get; internal set; }
        public RibbonUI Ribbon { get; internal set; }

        /// <summary>A user presses a control of the add-in's ribbon: its onAction callback gets the control.</summary>
        public void Press(string controlId)
        {
            var doc = new XmlDocument();
            doc.LoadXml(CustomUI);
            var node = (XmlElement)doc.SelectSingleNode("//*[@id='" + controlId + "']");
            Instance.GetType().InvokeMember(node.GetAttribute("onAction"), BindingFlags.InvokeMethod | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.IgnoreCase,
                null, Instance, new object[] { new RibbonControl(controlId, node.GetAttribute("tag"), null) });
        }
    }

    /// <summary>
    /// The host's add-ins. Add creates the class registered under the ProgId (VB's CreateObject: the ProgId
    /// attribute or full name of a class in the loaded program's assemblies), connects it through IDTExtensibility2
    /// and, when it has a ribbon, loads its custom UI and calls its onLoad callback with the host's ribbon.
    /// </summary>
    public class COMAddIns : IEnumerable
    {
        private readonly object m_app;
        private readonly List<COMAddIn> m_items = new List<COMAddIn>();
        public COMAddIns(object application) { m_app = application; }
        public int Count => m_items.Count;
        public COMAddIn Item(object Index) =>
            Index is string s ? m_items.First(a => string.Equals(a.ProgId, s, StringComparison.OrdinalIgnoreCase)) : m_items[Convert.ToInt32(Index) - 1];
        public IEnumerator GetEnumerator() => m_items.GetEnumerator();

        public COMAddIn Add(string progId)
        {
            var addIn = new COMAddIn(progId, Microsoft.VisualBasic.Interaction.CreateObject(progId));
            m_items.Add(addIn);
            Array custom = new object[0];
            if (addIn.Instance is IDTExtensibility2 ext)
                ext.OnConnection(m_app, ext_ConnectMode.ext_cm_Startup, addIn, ref custom);
            addIn.Connect = true;
            if (addIn.Instance is IRibbonExtensibility rx)
            {
                addIn.CustomUI = rx.GetCustomUI("Microsoft.Excel.Workbook");
                addIn.Ribbon = new RibbonUI();
                var doc = new XmlDocument();
                doc.LoadXml(addIn.CustomUI);
                var onLoad = doc.DocumentElement.GetAttribute("onLoad");
                if (onLoad != "")
                    addIn.Instance.GetType().InvokeMember(onLoad, BindingFlags.InvokeMethod | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.IgnoreCase,
                        null, addIn.Instance, new object[] { addIn.Ribbon });
            }
            if (addIn.Instance is IDTExtensibility2 ext2)
                ext2.OnStartupComplete(ref custom);
            return addIn;
        }

        /// <summary>The host shuts down: every add-in is told, in the order they were loaded.</summary>
        public void DisconnectAll()
        {
            foreach (var addIn in m_items)
            {
                Array custom = new object[0];
                if (addIn.Connect && addIn.Instance is IDTExtensibility2 ext)
                {
                    ext.OnBeginShutdown(ref custom);
                    ext.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, ref custom);
                }
                addIn.Connect = false;
            }
        }
    }
}
