/*
 * Holds a native CESDB.CDBAccessor pointer, null when constructed, and exposes it raw through
 * getInstance. Disposal follows a two-path pattern: explicit Dispose calls reg_clean_supress, and
 * Dispose(false) calls reg_clean.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.ConstrainedExecution;
using System.Runtime.ExceptionServices;

namespace CLDBCommon
{
    public partial class IDBAccessor : System.IDisposable
    {
        unsafe CESDB.CDBAccessor* m_pDBA;
        public IDBAccessor()
        {
            unsafe {m_pDBA = null;}
        }
        /// <summary>
        /// Returns the stored pointer unchecked, so it is null until some other member of the class
        /// assigns it.
        /// </summary>
        public unsafe CESDB.CDBAccessor* getInstance() { return m_pDBA; }

        /// <summary>
        /// The error number of the last call that failed; 0 after a call that succeeded.
        /// </summary>
        public int errNumber { get { return m_errNumber; } }


        [HandleProcessCorruptedStateExceptions()]
        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
        {
            if (disposing) { reg_clean_supress(); return; } else { reg_clean(); }
        }
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
    }


}
