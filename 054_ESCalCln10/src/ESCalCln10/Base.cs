/*
 * Keeps a last-error code and message, which derived classes record through SetErr and callers
 * read back through ErrNumber and ErrDesc. It also turns a single NPOI worksheet cell into a
 * string. GtCellValue looks up the row and then the cell, and returns an empty string when either
 * is absent. Blank cells read as "0" only when bt asks for the numeric base type. Formula cells
 * are read from their cached result and are not re-evaluated.
 */
using System;
using NPOI.SS.UserModel;


namespace ESCalCln10
{
    public class Base
    {
        private int m_iErrNumber = 0;
        private string m_sErrDesc = "";

        public int ErrNumber
        {
            get { return m_iErrNumber; }
        }

        public string ErrDesc
        {
            get { return m_sErrDesc; }
        }

        protected void SetErr(Exception ex)
        {
            // Every exception records -1 as the error number, so only the message tells one
            // exception from another.
            m_iErrNumber = -1;
            m_sErrDesc = ex.Message;
        }

        protected void SetErr( int errnum, string errDesc )
        {
            m_iErrNumber = errnum;
            m_sErrDesc = errDesc;
        }

        protected String GtCellValue(ISheet sh, int r, int c, int bt=0)
        {
            string sRtn="";

            IRow  oRw = sh.GetRow(r);
            if( oRw == null )return "";

            ICell oCell = oRw.GetCell(c);
            if( oCell == null )return "";

            CellType tp = oCell.CellType;
            switch( tp )
            {
                case CellType.Unknown:
                case CellType.Blank:
                    if( bt == (int)Public.CESEnum_BaseType.esBaseTypeNum )
                        sRtn = "0";
                    else
                        sRtn = "";
                    break;
                case CellType.Numeric:
                    // The double goes through ToString, so the text follows the current culture,
                    // and date cells come back as their serial number.
                    sRtn = oCell.NumericCellValue.ToString();
                    break;
                case CellType.String:
                    sRtn = oCell.StringCellValue;
                    break;
                case CellType.Formula:
                    // When the cached result is an error, unknown or formula type, sRtn stays at
                    // its initial empty string.
                    CellType chld_tp = oCell.CachedFormulaResultType;
                    switch( chld_tp )
                    {
                        case CellType.Numeric:
                            sRtn = oCell.NumericCellValue.ToString();
                            break;
                        case CellType.String:
                            sRtn = oCell.StringCellValue;
                            break;
                        case CellType.Formula:
                            break;
                        case CellType.Unknown:
                            break;
                        case CellType.Boolean:
                            sRtn = oCell.BooleanCellValue == false ? "false" : "true";
                            break;
                        case CellType.Blank:
                            sRtn = "";
                            break;
                        case CellType.Error:
                            break;
                    }
                    break;
                case CellType.Boolean:
                    sRtn = oCell.BooleanCellValue == false ? "false" : "true";
                    break;
                // An error cell gives an empty string, the same result as a missing row or cell.
                case CellType.Error:
                    break;
            }
            return sRtn;
        }
    }
}
