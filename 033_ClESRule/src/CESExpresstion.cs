/*
 * Wraps a native ESExpression pointer in a disposable managed object. Each property passes that
 * pointer to a Module1 function to read or write one setting, and ErrNumber can only be read.
 * Dispose picks one of two release paths by its flag, and the public Dispose takes the explicit
 * path and then suppresses finalization.
 */
using System;
using ClESRule;
using System.Runtime;
using System.Security.Permissions;
using System.Runtime.ConstrainedExecution;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;

namespace ClESRule
{
    public partial class CESExpresstion : IDisposable
    {
        /// <summary>
        /// Nothing here checks this for null. Every property hands it to Module1 as it is, so it
        /// has to point at a live native expression whenever a property is read or set.
        /// </summary>
        private unsafe ClESRule.ESExpression* m_pESExpr;
        public unsafe int FormDataIn
        {
            get
            {
                return Module1.GetFormDataIn(this.m_pESExpr);
            }
            set
            {
                Module1.SetFormDataIn(this.m_pESExpr, value);
            }
        }
        public unsafe int ErrNumber
        {
            get
            {
                return Module1.GetErrNumber(this.m_pESExpr);
            }
        }
        public unsafe bool UseIsNull
        {
            // U1 marshals the bool as a single byte, both on this return and on the setter's value
            // parameter below.
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return Module1.GetUseIsNull(this.m_pESExpr);
            }
            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                Module1.SetUseIsNull(this.m_pESExpr, value);
            }
        }
        public unsafe bool ThiscaseVarOn1RcId
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return Module1.GetThiscaseVarOn1RcId(this.m_pESExpr);
            }
            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                Module1.SetThiscaseVarOn1RcId(this.m_pESExpr, value);
            }
        }
        [HandleProcessCorruptedStateExceptions]
        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
        {
            // An explicit Dispose call takes the ReleaseOnDispose path. A call with false takes the ReleaseOnFinalize path, so
            // the two cleanups never both run from one call.
            if (disposing)
            {
                this.ReleaseOnDispose();
            }
            else
            {
                this.ReleaseOnFinalize();
            }
        }

        public void Dispose()
        {
            this.Dispose(true);
            // This comes after the release, so that once the object is disposed the runtime no
            // longer runs its finalizer.
            GC.SuppressFinalize(this);
        }
    }
}
