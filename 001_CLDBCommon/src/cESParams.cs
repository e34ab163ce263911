using System;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;
using System.Runtime.ExceptionServices;
using System.Runtime.ConstrainedExecution;

namespace CLDBCommon
{
    public partial class cESParams : System.IDisposable
    {
        unsafe CESDB.ESParams* m_pESParams;
        public unsafe int count { get { return Module1.ParamsCount(m_pESParams); } }

        public unsafe int rowCount { get { return Module1.ParamsRowCount(m_pESParams); } }

        [SpecialName]

        public unsafe int get_ValInt(int rowFromZero, int colFromZero) { return Module1.ParamsValInt(m_pESParams, rowFromZero, colFromZero); }

        [SpecialName]

        public unsafe double get_ValDouble(int rowFromZero, int colFromZero) { return Module1.ParamsValDouble(m_pESParams, rowFromZero, colFromZero); }

        [SpecialName]

        public unsafe System.DateTime get_ValDate(int rowFromZero, int colFromZero) { double nTime = Module1.ParamsValDouble(m_pESParams, rowFromZero, colFromZero); return System.DateTime.FromOADate(nTime); }

        public unsafe CESDB.ESParams* getInstance() { return m_pESParams; }

        public unsafe void SetNumber(int number)
        {
            Module1.ParamsSetNumber(m_pESParams, number);
        }

        public unsafe void Clear() { Module1.ParamsClear(m_pESParams); }



        [return: MarshalAs(UnmanagedType.U1)]

        public unsafe bool itemPlainText(int idxZeroBased)
        {
            bool b = false;
            CESDB.ESParams.ESItemDef* p = Module1.ParamsItemDef(m_pESParams, idxZeroBased);
            // Any nonzero byte at this fixed offset in the item definition counts as plain text.
            if (*(byte*)((long)p + 0x54) != 0) { b = true; }
            return b;
        }
        public unsafe int itemDataType(int idxZeroBased)
        {
            int typ;
            CESDB.ESParams.ESItemDef* p = Module1.ParamsItemDef(m_pESParams, idxZeroBased);
            // The type is read as a raw int at a fixed offset, so it depends on the native item
            // layout.
            typ = *(int*)((long)p + 0x24);
            return typ;
        }


        [HandleProcessCorruptedStateExceptions()]
        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
        {
            // Explicit disposal takes the suppressing free and returns. FreeParams runs only when
            // disposing is false.
            if (disposing)
            {
                FreeSupress();
                return;
            }
            FreeParams();
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
    }



}
