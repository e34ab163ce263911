/// <summary>
/// Holds the outcome of one check. ResultMsgF puts "√" in front only when State is true and the
/// message is not "-": with State true, "OK" gives "√OK" and "-" stays "-". The one-argument
/// constructor leaves State false and ResultMsg null.
/// </summary>
public class DetectResult
{
    public DetectObject_Sub SubObj;
    public bool State;

    public string ResultMsg;
    /// <summary>
    /// True的话，在前面补个√
    /// </summary>
    public string ResultMsgF
    {
        get
        {
            if (State)
            {
                if (ResultMsg != "-")
                {
                    return "√" + ResultMsg;
                }
                else
                {
                    return ResultMsg;
                }
            }
            return ResultMsg;
        }
    }

    public DetectResult(DetectObject_Sub subObj)
    {
        SubObj = subObj;
    }

    public DetectResult(DetectObject_Sub subObj, bool state, string resultMsg)
    {
        SubObj = subObj;
        ResultMsg = resultMsg;
        State = state;
    }
}
