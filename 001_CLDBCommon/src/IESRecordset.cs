/*
 * Owns a native CESDB.CDBIRecordset pointer that can be replaced while the object is alive.
 * setInstance does the replacement under a lock and releases the current recordset before storing
 * the new one. Free, Close and Dispose(false) release through ReleaseRecordset, while explicit
 * Dispose goes through FreeIntSupress.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.ConstrainedExecution;
using System.Runtime.ExceptionServices;

namespace CLDBCommon
{
    public partial class IESRecordset : System.IDisposable
    {
        unsafe CESDB.CDBIRecordset* m_pRs;
        /// <summary>
        /// Set to true by setInstance(null) and cleared by a non-null pointer; it tells setInstance
        /// whether a held recordset still needs releasing.
        /// </summary>
        private bool m_disposed; // to detect redundant calls
        private object m_syncLock;
        public IESRecordset()
        {
            unsafe { m_pRs = null; }
            m_disposed = false;
            m_syncLock = new object();
        }

        public unsafe void setInstance(CESDB.CDBIRecordset* p)
        {
            System.Threading.Monitor.Enter(m_syncLock);
            try
            {
                // The old recordset is released only while the flag is false, so a pointer already
                // marked released is not freed a second time.
                if (!m_disposed) FreeInternal();
                if (p != null)
                {
                    unsafe { m_pRs = p; }
                    m_disposed = false;
                }
                else
                    m_disposed = true;
            }
            finally
            {
                System.Threading.Monitor.Exit(m_syncLock);
            }
        }

        public unsafe CESDB.CDBIRecordset* getInstance()
        {
            return m_pRs;
        }

        public void Free() { ReleaseRecordset(); }
        public void Close() { ReleaseRecordset(); }

        [HandleProcessCorruptedStateExceptions()]
        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
        {
            if (disposing) { FreeIntSupress(); return; }
            ReleaseRecordset();
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
    }

}
