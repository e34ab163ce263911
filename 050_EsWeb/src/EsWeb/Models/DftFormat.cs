using System.Globalization;

namespace EsWeb.Models
{
    /// <summary>The format of numbers stored in XML and texts: the invariant culture's, whatever the server's culture.</summary>
    public class DftFormat : IFormatProvider
    {
        public static CultureInfo DftCulture = CultureInfo.InvariantCulture;

        public object GetFormat(Type formatType)
        {
            return DftCulture.GetFormat(formatType);
        }
    }
}
