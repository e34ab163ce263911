/*
 * Wraps a native CESDB.ESParams pointer together with a managed column collection m_cols and a
 * row-by-column grid read through Item(row, col). The typed getters pass a cell's Value to
 * System.Convert, so a value that cannot be converted throws. itemPlainText and itemDataType read
 * only row 0. Disposal follows a two-path pattern: explicit Dispose calls FreeSupress, and
 * Dispose(false) calls FreeParams.
 */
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
        /// <summary>
        /// Counts the entries in m_cols, which Clear empties; rowCount reports Rows separately.
        /// </summary>
        public int count { get { return m_cols.Count; } }

        public int rowCount { get { return Rows; } }

        [SpecialName]

        public unsafe int get_ValInt(int rowFromZero, int colFromZero) { return Convert.ToInt32(Item(rowFromZero, colFromZero).Value); }

        [SpecialName]

        public unsafe double get_ValDouble(int rowFromZero, int colFromZero) { return Convert.ToDouble(Item(rowFromZero, colFromZero).Value); }

        [SpecialName]

        public unsafe System.DateTime get_ValDate(int rowFromZero, int colFromZero) { return Convert.ToDateTime(Item(rowFromZero, colFromZero).Value); }

        public unsafe CESDB.ESParams* getInstance() { return m_pESParams; }

        public unsafe void SetNumber(int number)
        {
            m_number = number;
        }

        public void Clear() { m_cols.Clear(); }



        [return: MarshalAs(UnmanagedType.U1)]

        public unsafe bool itemPlainText(int idxZeroBased)
        {
            return Item(0, idxZeroBased).PlainText;
        }
        public unsafe int itemDataType(int idxZeroBased)
        {
            // Casts the Type of the row-0 item to int, so callers receive its raw numeric value.
            return (int)Item(0, idxZeroBased).Type;
        }


        [HandleProcessCorruptedStateExceptions()]
        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
        {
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
