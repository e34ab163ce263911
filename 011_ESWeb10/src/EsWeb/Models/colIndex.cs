namespace EsWeb.Models
{
    /// <summary>
    /// A new colIndex has every field at 0, so an unset entry cannot be told from one set to 0.
    /// </summary>
    public struct colIndex
    {
        public int rcId;
        public int lstFiller;
        public int wiId;
        public int lockState;
        public int dlDate;
        public int state1;
        public int canUpdate;
        public int CanDelete;
        public int canExport;
        public int canPrint;
        public int isFirst;
        public int noticeState;
        public int canLock;
        public int canUnlock;
        public int lockDeleteState;
        public int canWatchWfProc;
        public int canPrintDeal;
        public int canPrintRead;
        public int read;
        public int tId;
        public int canReturn;
        public int saveRetData;
    }
}
