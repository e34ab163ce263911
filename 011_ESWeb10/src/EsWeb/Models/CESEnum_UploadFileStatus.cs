namespace EsWeb.Models
{
    /// <summary>A cached file's progress when it is ready (Util.SaveFile's progress, 0–100).</summary>
    public enum CESEnum_UploadFileStatus
    {
        Success = 100,
    }
}
