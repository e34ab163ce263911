/*
 * Wraps a native CESDB.DBAgent pointer in a disposable class: explicit Dispose calls
 * reg_clean_supress and suppresses finalization, while Dispose(false) calls reg_clean instead.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.ConstrainedExecution;
using System.Runtime.ExceptionServices;

namespace CLDBCommon
{
    public partial class DBAgent : System.IDisposable
    {
        unsafe CESDB.DBAgent* pDBAgent_;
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
