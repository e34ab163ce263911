/*
 * Connects a COM object's connection point to managed event subscribers. The constructor only
 * stores the object as a connection point container. Init then looks up one connection point by a
 * fixed interface GUID and creates the sink helper list, so it must run after construction and
 * before any sink is tracked.
 */
namespace CoESFpAppLib_x64
{
    internal sealed partial class _IESFpAppEvents_EventProvider : global::CoESFpAppLib_x64._IESFpAppEvents_Event, global::System.IDisposable
    {
        private global::System.Runtime.InteropServices.ComTypes.IConnectionPointContainer m_ConnectionPointContainer;
        /// <summary>
        /// Stays null until Init runs.
        /// </summary>
        private global::System.Collections.ArrayList m_aEventSinkHelpers;
        private global::System.Runtime.InteropServices.ComTypes.IConnectionPoint m_ConnectionPoint;
        private void Init()
        {
            global::System.Runtime.InteropServices.ComTypes.IConnectionPoint tempConnectionPoint = null;
            global::System.Guid tempGuid = new global::System.Guid(new byte[] {
                    26,
                    120,
                    206,
                    38,
                    28,
                    34,
                    30,
                    73,
                    173,
                    21,
                    27,
                    89,
                    223,
                    7,
                    128,
                    50});
            m_ConnectionPointContainer.FindConnectionPoint(ref tempGuid, out tempConnectionPoint);
            m_ConnectionPoint = (global::System.Runtime.InteropServices.ComTypes.IConnectionPoint)tempConnectionPoint;
            m_aEventSinkHelpers = new global::System.Collections.ArrayList();
        }

        public _IESFpAppEvents_EventProvider(object container)
        {
            // The cast throws InvalidCastException if the container does not expose
            // IConnectionPointContainer.
            this.m_ConnectionPointContainer = (global::System.Runtime.InteropServices.ComTypes.IConnectionPointContainer)container;
        }

        public void Dispose()
        {
            Finalize();
            // Finalize has already run the cleanup, so suppressing the finalizer stops it from
            // running a second time.
            global::System.GC.SuppressFinalize(this);
        }
    }
}
