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
        internal static int qn(ESExpression* p) { return p->FormDataIn; }
        internal static void qm(ESExpression* p, int v) { p->FormDataIn = v; }
        internal static int qk(ESExpression* p) { return p->ErrNumber; }
        internal static bool qp(ESExpression* p) { return p->UseIsNull; }
        internal static void qo(ESExpression* p, bool v) { p->UseIsNull = v; }
        internal static bool qr(ESExpression* p) { return p->ThiscaseVarOn1RcId; }
        internal static void qs(ESExpression* p, bool v) { p->ThiscaseVarOn1RcId = v; }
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

        // Releases the parser state: rn from Dispose(), ro from the finalizer.
        private unsafe void rn()
        {
            ro();
        }

        private unsafe void ro()
        {
            if (m_pESExpr != null)
            {
                Marshal.FreeHGlobal((IntPtr)m_pESExpr);
                m_pESExpr = null;
            }
        }
    }
}
