using System.Collections.Generic;

namespace EsWeb.Models
{
    /// <summary>The row heights and column widths of a printed sheet as the client sends them (the VB site's SheetSize).</summary>
    public class SheetSize
    {
        public int SheetNo;
        public List<SheetRow> Rows;
        public List<SheetCol> Columns;
    }

    public class SheetRow
    {
        public int rowIndex;
        public double rowHeight;
    }

    public class SheetCol
    {
        public int colIndex;
        public double colHeight;
    }
}
