using System;
using System.Runtime.InteropServices;

/// <summary>
/// Static helpers over the Terminal Services API for mapping between session ids and user names.
/// </summary>
internal class WtsSession
{
    /// <summary>
    /// Member order must match the native WTS_INFO_CLASS values, since they are passed as their
    /// ordinal.
    /// </summary>
    public enum WtsInfoClass
    {
        WTSInitialProgram,
        WTSApplicationName,
        WTSWorkingDirectory,
        WTSOEMId,
        WTSSessionId,
        WTSUserName,
        WTSWinStationName,
        WTSDomainName,
        WTSConnectState,
        WTSClientBuildNumber,
        WTSClientName,
        WTSClientDirectory,
        WTSClientProductId,
        WTSClientHardwareId,
        WTSClientAddress,
        WTSClientDisplay,
        WTSClientProtocolType,
        WTSIdleTime,
        WTSLogonTime,
        WTSIncomingBytes,
        WTSOutgoingBytes,
        WTSIncomingFrames,
        WTSOutgoingFrames,
        WTSClientInfo,
        WTSSessionInfo
    }

    [DllImport("Wtsapi32.dll")]
    static extern bool WTSQuerySessionInformation(IntPtr hServer, int sessionId, WtsInfoClass wtsInfoClass, ref IntPtr ppBuffer, ref int pBytesReturned);

    [DllImport("Wtsapi32.dll")]
    static extern bool WTSQueryUserConfig(string pServer, string pUserName, WtsInfoClass wtsInfoClass, ref IntPtr ppBuffer, ref int pBytesReturned);

    [DllImport("Wtsapi32.dll")]
    static extern bool WTSFreeMemory(IntPtr pMemory);

    private WtsSession()
    {
    }

    /// <summary>
    ///     Get Session User
    /// </summary>
    public static string GetSessionUserName(int nSessionId)
    {
        // Returned when the query fails or the name is empty, one byte or less.
        string strResult = "SYSTEM";

        IntPtr ptrUserState = IntPtr.Zero;
        int nReturnedSize = 0;
        if (WTSQuerySessionInformation(
            IntPtr.Zero,
            nSessionId,
            WtsInfoClass.WTSUserName,
            ref ptrUserState, //  OUT User name
            ref nReturnedSize) && nReturnedSize > 1)
        {
            // Read as ANSI because the ANSI entry point is what the default import binds to.
            strResult = Marshal.PtrToStringAnsi(ptrUserState);
            // Memory from the query is owned by the API and must be freed with WTSFreeMemory.
            WTSFreeMemory(ptrUserState);
        }

        return strResult;
    }

    /// <summary>
    ///     获取用户所处的会话，从0开始
    /// </summary>
    public static int GetSessionId(string strServerName, string strUserName)
    {
        IntPtr ptrUserState = IntPtr.Zero;
        int nReturnedSize = 0;
        int nSession = 0;
        // The non-short-circuit & evaluates both sides; the size test reads the value set by the
        // call.
        if (WTSQueryUserConfig(strServerName,
            strUserName,
            WtsInfoClass.WTSSessionInfo,
            ref ptrUserState,
            ref nReturnedSize) & nReturnedSize > 1)
        {
            nSession = Marshal.ReadInt32(ptrUserState);
            WTSFreeMemory(ptrUserState);
        }
        // Returns 0 when the query fails, which is indistinguishable from session 0.
        return nSession;

    }   // GetSessionId
}
