namespace EvveDor
{
    using System;
    using System.Collections.Generic;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.ComTypes;

    public delegate void _IcCaxEventSrcEvents_ClickMenuEventHandler(string Label, string Command, string Comment);
    public delegate void _IcCaxEventSrcEvents_FileNewEventHandler(string FileName);
    public delegate void _IcCaxEventSrcEvents_FileOpenEventHandler(string FileName, string ReadOnly);
    public delegate void _IcCaxEventSrcEvents_AppQuitEventHandler(string Name);

    /// <summary>The events a CAD add-in raises, as the source calls them on each sink.</summary>
    [Guid("2ddd2771-24e9-42c8-b4d4-9be1509c950c")]
    public interface _IcCaxEventSrcEvents
    {
        void ClickMenu(string Label, string Command, string Comment);
        void FileNew(string FileName);
        void FileOpen(string FileName, string ReadOnly);
        void AppQuit(string Name);
    }

    public interface _IcCaxEventSrcEvents_Event
    {
        void add_ClickMenu(_IcCaxEventSrcEvents_ClickMenuEventHandler value);
        void remove_ClickMenu(_IcCaxEventSrcEvents_ClickMenuEventHandler value);
        void add_FileNew(_IcCaxEventSrcEvents_FileNewEventHandler value);
        void remove_FileNew(_IcCaxEventSrcEvents_FileNewEventHandler value);
        void add_FileOpen(_IcCaxEventSrcEvents_FileOpenEventHandler value);
        void remove_FileOpen(_IcCaxEventSrcEvents_FileOpenEventHandler value);
        void add_AppQuit(_IcCaxEventSrcEvents_AppQuitEventHandler value);
        void remove_AppQuit(_IcCaxEventSrcEvents_AppQuitEventHandler value);
    }

    public interface CMyMessageFilter : IMyMessageFilter { }

    internal sealed partial class _IcCaxEventSrcEvents_EventProvider
    {
        /// <summary>Detaches the remaining sinks from the source.</summary>
        private void Finalize()
        {
            if (m_aEventSinkHelpers == null) return;
            foreach (_IcCaxEventSrcEvents_SinkHelper sink in m_aEventSinkHelpers)
                m_ConnectionPoint.Unadvise(sink.m_dwCookie);
            m_aEventSinkHelpers = null;
            m_ConnectionPoint = null;
        }
    }

    /// <summary>
    /// The event source shared with the CAD add-ins: .NET handlers subscribe to its events through the
    /// event provider, and an add-in raises an event by calling the matching Fire_ method.
    /// </summary>
    public class CCaxEventSrcClass : IConnectionPointContainer
    {
        readonly _IcCaxEventSrcEvents_EventProvider events;
        readonly ConnectionPoint point;

        public CCaxEventSrcClass()
        {
            point = new ConnectionPoint(this);
            events = new _IcCaxEventSrcEvents_EventProvider(this);
        }

        public event _IcCaxEventSrcEvents_ClickMenuEventHandler ClickMenu { add { events.add_ClickMenu(value); } remove { events.remove_ClickMenu(value); } }
        public event _IcCaxEventSrcEvents_FileNewEventHandler FileNew { add { events.add_FileNew(value); } remove { events.remove_FileNew(value); } }
        public event _IcCaxEventSrcEvents_FileOpenEventHandler FileOpen { add { events.add_FileOpen(value); } remove { events.remove_FileOpen(value); } }
        public event _IcCaxEventSrcEvents_AppQuitEventHandler AppQuit { add { events.add_AppQuit(value); } remove { events.remove_AppQuit(value); } }

        public void Fire_ClickMenu(string Label, string Command, string Comment) { foreach (var s in point.Sinks) s.ClickMenu(Label, Command, Comment); }
        public void Fire_FileNew(string FileName) { foreach (var s in point.Sinks) s.FileNew(FileName); }
        public void Fire_FileOpen(string FileName, string ReadOnly) { foreach (var s in point.Sinks) s.FileOpen(FileName, ReadOnly); }
        public void Fire_AppQuit(string Name) { foreach (var s in point.Sinks) s.AppQuit(Name); }

        void IConnectionPointContainer.EnumConnectionPoints(out IEnumConnectionPoints ppEnum) { throw new NotSupportedException(); }

        void IConnectionPointContainer.FindConnectionPoint(ref Guid riid, out IConnectionPoint ppCP)
        {
            ppCP = riid == typeof(_IcCaxEventSrcEvents).GUID ? point : null;
        }

        sealed class ConnectionPoint : IConnectionPoint
        {
            readonly IConnectionPointContainer owner;
            readonly Dictionary<int, _IcCaxEventSrcEvents> sinks = new Dictionary<int, _IcCaxEventSrcEvents>();
            int next;
            internal ConnectionPoint(IConnectionPointContainer owner) { this.owner = owner; }

            internal List<_IcCaxEventSrcEvents> Sinks { get { lock (sinks) return new List<_IcCaxEventSrcEvents>(sinks.Values); } }

            public void Advise(object pUnkSink, out int pdwCookie)
            {
                lock (sinks) { pdwCookie = ++next; sinks.Add(pdwCookie, (_IcCaxEventSrcEvents)pUnkSink); }
            }

            public void Unadvise(int dwCookie) { lock (sinks) sinks.Remove(dwCookie); }
            public void GetConnectionInterface(out Guid pIID) { pIID = typeof(_IcCaxEventSrcEvents).GUID; }
            public void GetConnectionPointContainer(out IConnectionPointContainer ppCPC) { ppCPC = owner; }
            public void EnumConnections(out IEnumConnections ppEnum) { throw new NotSupportedException(); }
        }
    }
}
