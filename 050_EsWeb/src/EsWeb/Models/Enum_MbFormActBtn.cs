namespace EsWeb.Models
{
    /// <summary>A mobile form's default action button (dftAct; 1 fills the form directly).</summary>
    public enum Enum_MbFormActBtn
    {
        Save = 0,
    }
}
