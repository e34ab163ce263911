namespace EsWeb.Models
{
    /// <summary>
    /// Value type, so assigning an EsShape copies every field and edits to a copy stay local.
    /// </summary>
    public struct EsShape
    {
        public string Sheet;
        public int TopLeftCellRow;
        public int TopLeftCellCol;
        public int BottomRightCellRow;
        public double Top;
        public double Width;
        public double Height;
        public double Left;
        public string src;
    }
}
