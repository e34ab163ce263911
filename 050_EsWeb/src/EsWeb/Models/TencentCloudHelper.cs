namespace EsWeb.Models
{
    /// <summary>The rest of the OCR helper: the picture sent to the recognition service.</summary>
    public partial class TencentCloudHelper
    {
        /// <summary>The picture file's bytes in Base64; null when it can't be read.</summary>
        public static string ImageToBase64(string fileFullName)
        {
            try
            {
                return Convert.ToBase64String(File.ReadAllBytes(fileFullName));
            }
            catch (Exception)
            {
                return null;
            }
        }
    }
}
