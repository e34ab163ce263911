using System;
using System.Runtime.InteropServices;

namespace ClESRule
{
    /// <summary>
    /// State of one expression parser, held in unmanaged memory that CESExpresstion points at.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    internal struct ESExpression
    {
        public int FormDataIn;
        public int ErrNumber;
        [MarshalAs(UnmanagedType.U1)] public bool UseIsNull;
        [MarshalAs(UnmanagedType.U1)] public bool ThiscaseVarOn1RcId;
    }

    /// <summary>
    /// Accessors of the parser state that CESExpresstion's properties call.
    /// </summary>
    internal static unsafe class Module1
    {
        internal static int GetFormDataIn(ESExpression* p) { return p->FormDataIn; }
        internal static void SetFormDataIn(ESExpression* p, int v) { p->FormDataIn = v; }
        internal static int GetErrNumber(ESExpression* p) { return p->ErrNumber; }
        internal static bool GetUseIsNull(ESExpression* p) { return p->UseIsNull; }
        internal static void SetUseIsNull(ESExpression* p, bool v) { p->UseIsNull = v; }
        internal static bool GetThiscaseVarOn1RcId(ESExpression* p) { return p->ThiscaseVarOn1RcId; }
        internal static void SetThiscaseVarOn1RcId(ESExpression* p, bool v) { p->ThiscaseVarOn1RcId = v; }
    }

    public partial class CESExpresstion
    {
        public unsafe CESExpresstion()
        {
            m_pESExpr = (ESExpression*)Marshal.AllocHGlobal(sizeof(ESExpression));
            *m_pESExpr = new ESExpression();
        }

        ~CESExpresstion()
        {
            Dispose(false);
        }

        // Releases the parser state: ReleaseOnDispose from Dispose(), ReleaseOnFinalize from the finalizer.
        private unsafe void ReleaseOnDispose()
        {
            ReleaseOnFinalize();
        }

        private unsafe void ReleaseOnFinalize()
        {
            if (m_pESExpr != null)
            {
                Marshal.FreeHGlobal((IntPtr)m_pESExpr);
                m_pESExpr = null;
            }
        }
    }
}
