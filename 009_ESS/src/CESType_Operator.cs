/// <summary>
/// Groups user, department and agent ids and names, plus an OpenId, as public fields.
/// </summary>
public class CESType_Operator
{
    public int UserId;
    public string UserLogin;
    public string UserName;
    public int DeptId;
    public string DeptName;
    public int AgentId;
    public string AgentName;
    public string OpenId;

    /// <summary>
    /// Strings start empty rather than null; integer ids stay at their default of zero.
    /// </summary>
    public CESType_Operator()
    {
        UserLogin = "";
        UserName = "";
        DeptName = "";
        AgentName = "";
        OpenId = "";
    }
}
