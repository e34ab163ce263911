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
        public unsafe CESDB.CDBAccessor* getInstance() { return m_pDBA; }

        /// <summary>
        /// Reads the error number held by the native accessor.
        /// </summary>
        public unsafe int errNumber { get { return  Module1.AccessorErrNumber(m_pDBA);} }


        [HandleProcessCorruptedStateExceptions()]
        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
        {
            // Explicit disposal uses reg_clean_supress. reg_clean runs only when disposing is
            // false.
            if (disposing) { reg_clean_supress(); return; } else { reg_clean(); }
        }
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
    }


}
