namespace EsWeb.Models
{
    /// <summary>The part of the mobile setting that MbFuncController.SaveGlobalStyle saves.</summary>
    public enum EnumMbSysType
    {
        GlobalStyle,
        ScenarioStyle,
        ControlStyle,
    }
}
