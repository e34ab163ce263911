/*
 * Connects managed code to a COM event source and declares a COM message filter. The sink helper
 * receives four outgoing COM events and passes each one to a managed delegate. The event provider
 * creates one sink for each handler added, advises it on the source's connection point, and keeps
 * every sink in one shared list so the matching sink can be unadvised when its handler is removed.
 * The connection point is looked up lazily on the first add and released when the last sink is
 * removed, and the next add looks it up again. The remaining types declare a creatable COM class,
 * the standard OLE message filter interface, a derived interface that adds four methods, and the
 * struct that the incoming-call check receives by reference.
 */
namespace EvveDor
{
    using System;
    using System.Collections;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.ComTypes;
    
    
    /// <summary>
    /// Receives calls from the COM source through the events interface and relays them to
    /// delegates. Each add_ method builds a fresh helper and sets only its own delegate field, so
    /// such a sink reacts to one event and ignores the other three.
    /// </summary>
    [ClassInterfaceAttribute(ClassInterfaceType.None)]
    [TypeLibTypeAttribute(TypeLibTypeFlags.FHidden)]
    public sealed class _IcCaxEventSrcEvents_SinkHelper : _IcCaxEventSrcEvents
    {
        
        /// <summary>
        /// Public so the provider can set it after Advise and compare it in remove_ClickMenu; while
        /// it is null, ClickMenu calls are ignored.
        /// </summary>
        public _IcCaxEventSrcEvents_ClickMenuEventHandler m_ClickMenuDelegate;
        
        public _IcCaxEventSrcEvents_FileNewEventHandler m_FileNewDelegate;
        
        public _IcCaxEventSrcEvents_FileOpenEventHandler m_FileOpenDelegate;
        
        public _IcCaxEventSrcEvents_AppQuitEventHandler m_AppQuitDelegate;
        
        /// <summary>
        /// Cookie returned by IConnectionPoint.Advise for this sink. It stays 0 until Advise
        /// succeeds and is later passed to Unadvise to detach exactly this sink.
        /// </summary>
        public int m_dwCookie;
        
        public void ClickMenu(
                    string Label, 
                    string Command, 
                    string Comment)
        {
            // The null check is needed because sinks built for the other events leave this field
            // null, and the source calls every interface method on every advised sink.
            if ((this.m_ClickMenuDelegate != null))
            {
                this.m_ClickMenuDelegate(Label, Command, Comment);
            }
        }
        
        public void FileNew(string FileName)
        {
            if ((this.m_FileNewDelegate != null))
            {
                this.m_FileNewDelegate(FileName);
            }
        }
        
        public void FileOpen(
                    string FileName, 
                    string ReadOnly)
        {
            if ((this.m_FileOpenDelegate != null))
            {
                // ReadOnly arrives as a string, not a bool, and is passed on unchanged.
                this.m_FileOpenDelegate(FileName, ReadOnly);
            }
        }
        
        public void AppQuit(string Name)
        {
            if ((this.m_AppQuitDelegate != null))
            {
                this.m_AppQuitDelegate(Name);
            }
        }
        
        /// <summary>
        /// Internal, so only this assembly creates sinks. The explicit resets repeat the field
        /// defaults and leave a sink that ignores all four calls until a delegate is set.
        /// </summary>
        internal _IcCaxEventSrcEvents_SinkHelper()
        {
            this.m_dwCookie = 0;
            this.m_ClickMenuDelegate = null;
            this.m_FileNewDelegate = null;
            this.m_FileOpenDelegate = null;
            this.m_AppQuitDelegate = null;
        }
    }
    
    internal sealed partial class _IcCaxEventSrcEvents_EventProvider : _IcCaxEventSrcEvents_Event, IDisposable
    {
        
        /// <summary>
        /// Set once by the constructor and used only by Init. It is kept after the connection point
        /// is released, so a later add can look the point up again.
        /// </summary>
        private IConnectionPointContainer m_ConnectionPointContainer;
        
        /// <summary>
        /// One entry for each added handler, in the order added, shared by all four events. It is
        /// null before the first add and again after the last remove, which is why the remove_
        /// methods test it for null.
        /// </summary>
        private ArrayList m_aEventSinkHelpers;
        
        /// <summary>
        /// Null means the point has not been looked up yet or has been released. Every add_ method
        /// tests this and calls Init first.
        /// </summary>
        private IConnectionPoint m_ConnectionPoint;
        
        /// <summary>
        /// Looks up the connection point for the events interface identified by the GUID below,
        /// then starts an empty sink list. Callers hold the lock on this and call it only while
        /// m_ConnectionPoint is null.
        /// </summary>
        private void Init()
        {
            IConnectionPoint pCP = null;
            // The Guid(byte[]) constructor reads these 16 bytes in the runtime's Guid layout, so
            // their order must stay exactly as written.
            System.Guid g = new System.Guid(new byte[] {
                    113,
                    39,
                    221,
                    45,
                    233,
                    36,
                    200,
                    66,
                    180,
                    212,
                    155,
                    225,
                    80,
                    156,
                    149,
                    12});
            this.m_ConnectionPointContainer.FindConnectionPoint(ref g, out pCP);
            this.m_ConnectionPoint = ((IConnectionPoint)(pCP));
            // The list is created only after the lookup, so it exists only once a connection point
            // has been obtained.
            this.m_aEventSinkHelpers = new ArrayList();
        }
        
        /// <summary>
        /// Runs when a handler is attached to ClickMenu. Each call advises a new sink, so attaching
        /// the same delegate twice gives two sinks and two callbacks for each event. A null value
        /// still advises a sink, and that sink ignores ClickMenu.
        /// </summary>
        public void add_ClickMenu(_IcCaxEventSrcEvents_ClickMenuEventHandler value)
        {
            _IcCaxEventSrcEvents_SinkHelper sinkObject;
            int cookie;
            bool lockTaken = false;
            try
            {
                // Because of lockTaken, the finally block calls Exit only if the lock was really
                // acquired. Locking on this serialises all eight add and remove methods against
                // the shared list and connection point.
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((this.m_ConnectionPoint == null))
                {
                    this.Init();
                }
                // Setup the event sink
                sinkObject = new _IcCaxEventSrcEvents_SinkHelper();
                cookie = 0;
                // Advise must succeed before the delegate is stored and the sink is listed. If
                // Advise throws, the sink is dropped and nothing is added, so the list holds only
                // advised sinks.
                this.m_ConnectionPoint.Advise(sinkObject, out cookie);
                sinkObject.m_dwCookie = cookie;
                // Set the event handler
                sinkObject.m_ClickMenuDelegate = value;
                // Add it to our list of event handlers
                this.m_aEventSinkHelpers.Add(sinkObject);
            }
            finally
            {
                if (lockTaken)
                {
                    System.Threading.Monitor.Exit(this);
                }
            }
        }
        
        /// <summary>
        /// Detaches the first sink whose ClickMenu delegate equals value by delegate equality (same
        /// target and method), so one remove undoes one matching add. A null value, or a handler
        /// that was never added, matches nothing and changes nothing.
        /// </summary>
        public void remove_ClickMenu(_IcCaxEventSrcEvents_ClickMenuEventHandler value)
        {
            int i;
            int itemCount;
            _IcCaxEventSrcEvents_SinkHelper sinkObject;
            bool lockTaken = false;
            try
            {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((this.m_aEventSinkHelpers != null))
                {
                    // itemCount is read once before the loop. It stays correct because the loop
                    // breaks right after the only RemoveAt.
                    itemCount = this.m_aEventSinkHelpers.Count;
                    i = 0;
                    for (; (i < itemCount); i++)
                    {
                        // Find the sink object we need to remove
                        sinkObject = ((_IcCaxEventSrcEvents_SinkHelper)(this.m_aEventSinkHelpers[i]));
                        // The null test skips sinks created for the other three events, which
                        // share this list.
                        if (((sinkObject.m_ClickMenuDelegate != null) 
                                    && sinkObject.m_ClickMenuDelegate.Equals(value)))
                        {
                            // We found it remove it and unadvise it
                            this.m_aEventSinkHelpers.RemoveAt(i);
                            // The cookie saved at add time makes the source stop calling just this
                            // sink.
                            this.m_ConnectionPoint.Unadvise(sinkObject.m_dwCookie);
                            // Cleanup if we don't have any more interfaces to fire events against
                            if ((itemCount == 1))
                            {
                                // itemCount == 1 means the removed sink was the last one. For
                                // example, one handler added and then removed gives a count of 1
                                // and an empty list. The COM reference is released and both fields
                                // are set to null, so the next add runs Init again.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                this.m_ConnectionPoint = null;
                                this.m_aEventSinkHelpers = null;
                            }
                            // Only the first match is removed, so a handler added twice needs two
                            // remove calls.
                            break;
                        }
                    }
                }
            }
            finally
            {
                if (lockTaken)
                {
                    System.Threading.Monitor.Exit(this);
                }
            }
        }
        
        /// <summary>
        /// Follows the pattern of add_ClickMenu but stores the delegate in m_FileNewDelegate. The
        /// sink joins the same list and uses the same connection point.
        /// </summary>
        public void add_FileNew(_IcCaxEventSrcEvents_FileNewEventHandler value)
        {
            _IcCaxEventSrcEvents_SinkHelper sinkObject;
            int cookie;
            bool lockTaken = false;
            try
            {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((this.m_ConnectionPoint == null))
                {
                    this.Init();
                }
                // Setup the event sink
                sinkObject = new _IcCaxEventSrcEvents_SinkHelper();
                cookie = 0;
                this.m_ConnectionPoint.Advise(sinkObject, out cookie);
                sinkObject.m_dwCookie = cookie;
                // Set the event handler
                sinkObject.m_FileNewDelegate = value;
                // Add it to our list of event handlers
                this.m_aEventSinkHelpers.Add(sinkObject);
            }
            finally
            {
                if (lockTaken)
                {
                    System.Threading.Monitor.Exit(this);
                }
            }
        }
        
        /// <summary>
        /// Follows remove_ClickMenu but matches only m_FileNewDelegate, so sinks for other events
        /// are never taken out here.
        /// </summary>
        public void remove_FileNew(_IcCaxEventSrcEvents_FileNewEventHandler value)
        {
            int i;
            int itemCount;
            _IcCaxEventSrcEvents_SinkHelper sinkObject;
            bool lockTaken = false;
            try
            {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((this.m_aEventSinkHelpers != null))
                {
                    itemCount = this.m_aEventSinkHelpers.Count;
                    i = 0;
                    for (; (i < itemCount); i++)
                    {
                        // Find the sink object we need to remove
                        sinkObject = ((_IcCaxEventSrcEvents_SinkHelper)(this.m_aEventSinkHelpers[i]));
                        if (((sinkObject.m_FileNewDelegate != null) 
                                    && sinkObject.m_FileNewDelegate.Equals(value)))
                        {
                            // We found it remove it and unadvise it
                            this.m_aEventSinkHelpers.RemoveAt(i);
                            this.m_ConnectionPoint.Unadvise(sinkObject.m_dwCookie);
                            // Cleanup if we don't have any more interfaces to fire events against
                            if ((itemCount == 1))
                            {
                                // The list is shared, so this release happens only when no sink
                                // for any of the four events remains.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                this.m_ConnectionPoint = null;
                                this.m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
            finally
            {
                if (lockTaken)
                {
                    System.Threading.Monitor.Exit(this);
                }
            }
        }
        
        /// <summary>
        /// Same add pattern, storing the two-argument FileOpen handler in its own sink.
        /// </summary>
        public void add_FileOpen(_IcCaxEventSrcEvents_FileOpenEventHandler value)
        {
            _IcCaxEventSrcEvents_SinkHelper sinkObject;
            int cookie;
            bool lockTaken = false;
            try
            {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((this.m_ConnectionPoint == null))
                {
                    this.Init();
                }
                // Setup the event sink
                sinkObject = new _IcCaxEventSrcEvents_SinkHelper();
                cookie = 0;
                this.m_ConnectionPoint.Advise(sinkObject, out cookie);
                sinkObject.m_dwCookie = cookie;
                // Set the event handler
                sinkObject.m_FileOpenDelegate = value;
                // Add it to our list of event handlers
                this.m_aEventSinkHelpers.Add(sinkObject);
            }
            finally
            {
                if (lockTaken)
                {
                    System.Threading.Monitor.Exit(this);
                }
            }
        }
        
        /// <summary>
        /// Same remove pattern, matching only m_FileOpenDelegate.
        /// </summary>
        public void remove_FileOpen(_IcCaxEventSrcEvents_FileOpenEventHandler value)
        {
            int i;
            int itemCount;
            _IcCaxEventSrcEvents_SinkHelper sinkObject;
            bool lockTaken = false;
            try
            {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((this.m_aEventSinkHelpers != null))
                {
                    itemCount = this.m_aEventSinkHelpers.Count;
                    i = 0;
                    for (; (i < itemCount); i++)
                    {
                        // Find the sink object we need to remove
                        sinkObject = ((_IcCaxEventSrcEvents_SinkHelper)(this.m_aEventSinkHelpers[i]));
                        if (((sinkObject.m_FileOpenDelegate != null) 
                                    && sinkObject.m_FileOpenDelegate.Equals(value)))
                        {
                            // We found it remove it and unadvise it
                            this.m_aEventSinkHelpers.RemoveAt(i);
                            this.m_ConnectionPoint.Unadvise(sinkObject.m_dwCookie);
                            // Cleanup if we don't have any more interfaces to fire events against
                            if ((itemCount == 1))
                            {
                                // As with the other events, only removing the last remaining sink
                                // of any kind releases the connection point.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                this.m_ConnectionPoint = null;
                                this.m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
            finally
            {
                if (lockTaken)
                {
                    System.Threading.Monitor.Exit(this);
                }
            }
        }
        
        /// <summary>
        /// Same add pattern for AppQuit. Like the others, it runs Init again if an earlier remove
        /// released the connection point.
        /// </summary>
        public void add_AppQuit(_IcCaxEventSrcEvents_AppQuitEventHandler value)
        {
            _IcCaxEventSrcEvents_SinkHelper sinkObject;
            int cookie;
            bool lockTaken = false;
            try
            {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((this.m_ConnectionPoint == null))
                {
                    this.Init();
                }
                // Setup the event sink
                sinkObject = new _IcCaxEventSrcEvents_SinkHelper();
                cookie = 0;
                this.m_ConnectionPoint.Advise(sinkObject, out cookie);
                sinkObject.m_dwCookie = cookie;
                // Set the event handler
                sinkObject.m_AppQuitDelegate = value;
                // Add it to our list of event handlers
                this.m_aEventSinkHelpers.Add(sinkObject);
            }
            finally
            {
                if (lockTaken)
                {
                    System.Threading.Monitor.Exit(this);
                }
            }
        }
        
        /// <summary>
        /// Same remove pattern, matching only m_AppQuitDelegate.
        /// </summary>
        public void remove_AppQuit(_IcCaxEventSrcEvents_AppQuitEventHandler value)
        {
            int i;
            int itemCount;
            _IcCaxEventSrcEvents_SinkHelper sinkObject;
            bool lockTaken = false;
            try
            {
                System.Threading.Monitor.Enter(this, ref lockTaken);
                if ((this.m_aEventSinkHelpers != null))
                {
                    itemCount = this.m_aEventSinkHelpers.Count;
                    i = 0;
                    for (; (i < itemCount); i++)
                    {
                        // Find the sink object we need to remove
                        sinkObject = ((_IcCaxEventSrcEvents_SinkHelper)(this.m_aEventSinkHelpers[i]));
                        if (((sinkObject.m_AppQuitDelegate != null) 
                                    && sinkObject.m_AppQuitDelegate.Equals(value)))
                        {
                            // We found it remove it and unadvise it
                            this.m_aEventSinkHelpers.RemoveAt(i);
                            this.m_ConnectionPoint.Unadvise(sinkObject.m_dwCookie);
                            // Cleanup if we don't have any more interfaces to fire events against
                            if ((itemCount == 1))
                            {
                                // After this, m_aEventSinkHelpers is null, and a later remove of
                                // any event returns at the null test without doing anything.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                this.m_ConnectionPoint = null;
                                this.m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
            finally
            {
                if (lockTaken)
                {
                    System.Threading.Monitor.Exit(this);
                }
            }
        }
        
        /// <summary>
        /// The container must implement IConnectionPointContainer, or the cast throws
        /// InvalidCastException. No connection point lookup happens here; it waits until the first
        /// add.
        /// </summary>
        public _IcCaxEventSrcEvents_EventProvider(object container)
        {
            this.m_ConnectionPointContainer = ((IConnectionPointContainer)(container));
        }
        
        /// <summary>
        /// Runs Finalize directly, then tells the GC not to call the finalizer again for this
        /// object.
        /// </summary>
        public void Dispose()
        {
            Finalize();
            System.GC.SuppressFinalize(this);
        }
    }
    
    /// <summary>
    /// Declares a creatable COM class identified by its GUID attribute. With ComImport,
    /// constructing it creates the COM object, and the runtime sends the extern InternalCall
    /// methods to that object's implementation.
    /// </summary>
    [ComImportAttribute()]
    [GuidAttribute("85D00FCA-103F-4806-8A69-2F76CC757DE4")]
    [TypeLibTypeAttribute(TypeLibTypeFlags.FCanCreate)]
    [ClassInterfaceAttribute(ClassInterfaceType.None)]
    public class CMyMessageFilterClass : IMyMessageFilter, CMyMessageFilter
    {
        
        /// <summary>
        /// PreserveSig returns the native uint result as it is instead of turning failure codes
        /// into exceptions. The same holds for the other two filter methods.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [PreserveSig()]
        public virtual extern uint HandleInComingCall(
                        [InAttribute()] uint dwCallType, 
                        [InAttribute()] System.IntPtr htaskCaller, 
                        [InAttribute()] uint dwTickCount, 
                        [InAttribute()] ref tagINTERFACEINFO lpInterfaceInfo);
        
        [MethodImpl(MethodImplOptions.InternalCall)]
        [PreserveSig()]
        public virtual extern uint RetryRejectedCall(
                        [InAttribute()] System.IntPtr htaskCallee, 
                        [InAttribute()] uint dwTickCount, 
                        [InAttribute()] uint dwRejectType);
        
        [MethodImpl(MethodImplOptions.InternalCall)]
        [PreserveSig()]
        public virtual extern uint MessagePending(
                        [InAttribute()] System.IntPtr htaskCallee, 
                        [InAttribute()] uint dwTickCount, 
                        [InAttribute()] uint dwPendingType);
        
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void block();
        
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void unblock();
        
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void registerMessageFilter();
        
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void unregisterMessageFilter();
    }
    
    /// <summary>
    /// Matches the OLE INTERFACEINFO structure passed to HandleInComingCall: the object called, the
    /// IID of the interface called, and the method within it. Sequential layout with Pack=4 keeps
    /// the field offsets equal to the native struct, so the field order must not change.
    /// </summary>
    [StructLayoutAttribute(LayoutKind.Sequential, Pack=4)]
    public struct tagINTERFACEINFO
    {
        
        /// <summary>
        /// Marshalled as a plain IUnknown pointer rather than a specific interface.
        /// </summary>
        [MarshalAs(UnmanagedType.IUnknown)]
        public object pUnk;
        
        public System.Guid iid;
        
        public ushort wMethod;
    }
    
    /// <summary>
    /// The standard COM IMessageFilter with its well-known IID. Because it is declared
    /// InterfaceIsIUnknown, its three methods take the vtable slots right after IUnknown's, in the
    /// order shown.
    /// </summary>
    [ComImportAttribute()]
    [GuidAttribute("00000016-0000-0000-C000-000000000046")]
    [InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IMessageFilter
    {
        
        /// <summary>
        /// Returns a SERVERCALL code that tells COM whether the incoming call was handled, rejected
        /// or should be retried later. dwCallType gives the kind of call that arrived.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [PreserveSig()]
        uint HandleInComingCall(
                        [InAttribute()] uint dwCallType, 
                        [InAttribute()] System.IntPtr htaskCaller, 
                        [InAttribute()] uint dwTickCount, 
                        [InAttribute()] ref tagINTERFACEINFO lpInterfaceInfo);
        
        /// <summary>
        /// Per the COM contract, 0xFFFFFFFF cancels the rejected outgoing call, a value below 100
        /// retries it at once, and any larger value is a delay in milliseconds before retrying.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [PreserveSig()]
        uint RetryRejectedCall(
                        [InAttribute()] System.IntPtr htaskCallee, 
                        [InAttribute()] uint dwTickCount, 
                        [InAttribute()] uint dwRejectType);
        
        /// <summary>
        /// Returns a PENDINGMSG code that tells COM whether to cancel the outgoing call, wait and
        /// process the message, or wait without processing it.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [PreserveSig()]
        uint MessagePending(
                        [InAttribute()] System.IntPtr htaskCallee, 
                        [InAttribute()] uint dwTickCount, 
                        [InAttribute()] uint dwPendingType);
    }
    
    /// <summary>
    /// COM interop does not carry base interface methods into a derived interface's vtable, so the
    /// three IMessageFilter methods are declared again here with new, first and in the same order.
    /// This keeps their slots ahead of the four added methods.
    /// </summary>
    [ComImportAttribute()]
    [GuidAttribute("7B262CBD-8C31-45CD-AB1A-EEEAE622990D")]
    [InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IMyMessageFilter : IMessageFilter
    {
        
        [MethodImpl(MethodImplOptions.InternalCall)]
        [PreserveSig()]
        new uint HandleInComingCall(
                        [InAttribute()] uint dwCallType, 
                        [InAttribute()] System.IntPtr htaskCaller, 
                        [InAttribute()] uint dwTickCount, 
                        [InAttribute()] ref tagINTERFACEINFO lpInterfaceInfo);
        
        [MethodImpl(MethodImplOptions.InternalCall)]
        [PreserveSig()]
        new uint RetryRejectedCall(
                        [InAttribute()] System.IntPtr htaskCallee, 
                        [InAttribute()] uint dwTickCount, 
                        [InAttribute()] uint dwRejectType);
        
        [MethodImpl(MethodImplOptions.InternalCall)]
        [PreserveSig()]
        new uint MessagePending(
                        [InAttribute()] System.IntPtr htaskCallee, 
                        [InAttribute()] uint dwTickCount, 
                        [InAttribute()] uint dwPendingType);
        
        /// <summary>
        /// With PreserveSig and a void return, the runtime treats the native method as returning
        /// nothing, so no HRESULT is checked or turned into an exception for this and the next
        /// three calls.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [PreserveSig()]
        void block();
        
        [MethodImpl(MethodImplOptions.InternalCall)]
        [PreserveSig()]
        void unblock();
        
        /// <summary>
        /// Slot order matters: these two methods must stay after block and unblock to line up with
        /// the native vtable.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [PreserveSig()]
        void registerMessageFilter();
        
        [MethodImpl(MethodImplOptions.InternalCall)]
        [PreserveSig()]
        void unregisterMessageFilter();
    }
}
