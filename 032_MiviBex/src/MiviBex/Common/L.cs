namespace MiviBex.Common
{
    /// <summary>
    /// Short form of LangHelper.GetString: the resource string of an id, or the default.
    /// </summary>
    public static class L
    {
        public static string R(string msgId, string defaultVal = "")
        {
            return LangHelper.GetString(msgId, defaultVal);
        }
    }
}
