/// <summary>
/// Four public strings naming a master table, a slave table, an operator and a condition.
/// </summary>
public class JoinCond
{
    public string MasterTable;
    public string SlaveTable;
    public string OP;
    public string Cond;
}
