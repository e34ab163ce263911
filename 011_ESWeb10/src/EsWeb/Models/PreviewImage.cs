namespace EsWeb.Models
{
    /// <summary>
    /// Value type, so assignment copies all fields. Margin and Orientation are held as strings.
    /// </summary>
    public struct PreviewImage
    {
        public int Width;
        public int Height;
        public string Margin;
        public string Orientation;
        public string src;
    }
}
