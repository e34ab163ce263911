/// <summary>
/// Stub login that always returns true and empty strings in all outputs.
/// </summary>
public class ESConnTest
{
  public bool LoginOnServer(string loginInfo, string clnIpConnected,
		out string sesId, out string sesInfo, out string delSessions) {
    sesId = "";
    sesInfo = "";
    delSessions = "";
    return true;
	}

}
