/// <summary>
/// Holds two port numbers; both default to 0 when unset.
/// </summary>
public class AiCfg {

    public int port { get; set; }
    public int port_ssl { get; set; }

    public AiCfg() { }

}
