/*
 * Maps between Terminal Services session ids and user names through Wtsapi32. GetSessionUserName
 * asks the local server for one session's user, and GetSessionId enumerates sessions on a named or
 * local server, returning the first whose user name matches. Every buffer the API allocates is
 * freed with WTSFreeMemory after it is read.
 */
using System;
using System.Runtime.InteropServices;

internal class WtsSession
{
    /// <summary>
    /// Members are passed as integers, so their order must keep the numbering the Wtsapi32
    /// information classes expect.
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

    [DllImport("Wtsapi32.dll")]
    static extern IntPtr WTSOpenServer(string pServerName);

    [DllImport("Wtsapi32.dll")]
    static extern void WTSCloseServer(IntPtr hServer);

    [DllImport("Wtsapi32.dll")]
    static extern bool WTSEnumerateSessions(IntPtr hServer, int reserved, int version, ref IntPtr ppSessionInfo, ref int pCount);

    /// <summary>
    /// Mirrors the native session-information entry field by field; its marshalled size is the
    /// stride used to walk the returned array.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    private struct WtsSessionInfoEntry
    {
        public int SessionId;
        public IntPtr pWinStationName;
        public int State;
    }

    /// <summary>
    /// Only static members exist, so no instances are created.
    /// </summary>
    private WtsSession()
    {
    }

    /// <summary>
    ///     Get Session User
    /// </summary>
    public static string GetSessionUserName(int nSessionId)
    {
        // Returned unchanged when the query fails or returns one byte or less, the size of a lone
        // terminator.
        string strResult = "SYSTEM";

        IntPtr ptrUserState = IntPtr.Zero;
        int nReturnedSize = 0;
        // IntPtr.Zero queries the local server; with no CharSet the ANSI entry point is bound,
        // matching PtrToStringAnsi.
        if (WTSQuerySessionInformation(
            IntPtr.Zero,
            nSessionId,
            WtsInfoClass.WTSUserName,
            ref ptrUserState, //  OUT User name
            ref nReturnedSize) && nReturnedSize > 1)
        {
            strResult = Marshal.PtrToStringAnsi(ptrUserState);
            WTSFreeMemory(ptrUserState);
        }

        return strResult;
    }

    /// <summary>
    ///     获取用户所处的会话，从0开始
    /// </summary>
    public static int GetSessionId(string strServerName, string strUserName)
    {
        // A null or empty server name uses the local server; an opened handle is closed before
        // returning.
        IntPtr hServer = string.IsNullOrEmpty(strServerName) ? IntPtr.Zero : WTSOpenServer(strServerName);
        IntPtr ptrSessions = IntPtr.Zero;
        int nCount = 0;
        // 0 is returned when enumeration fails or no user matches, so it cannot be told apart from
        // a real session 0.
        int nSession = 0;
        // Enumerate the sessions on the server and match each session's user name.
        if (WTSEnumerateSessions(hServer, 0, 1, ref ptrSessions, ref nCount))
        {
            // Entry i lies at base + i × size; in a 64-bit process the size is 24, so entry 2
            // starts 48 bytes in.
            int nEntrySize = Marshal.SizeOf(typeof(WtsSessionInfoEntry));
            for (int i = 0; i < nCount; i++)
            {
                WtsSessionInfoEntry entry = (WtsSessionInfoEntry)Marshal.PtrToStructure(
                    new IntPtr(ptrSessions.ToInt64() + (long)i * nEntrySize), typeof(WtsSessionInfoEntry));
                IntPtr ptrUserState = IntPtr.Zero;
                int nReturnedSize = 0;
                if (WTSQuerySessionInformation(hServer, entry.SessionId, WtsInfoClass.WTSUserName,
                    ref ptrUserState, ref nReturnedSize))
                {
                    // The comparison ignores case; the name buffer is freed before the match is
                    // acted on, so breaking out leaks nothing.
                    bool bMatch = string.Equals(Marshal.PtrToStringAnsi(ptrUserState), strUserName,
                        StringComparison.OrdinalIgnoreCase);
                    WTSFreeMemory(ptrUserState);
                    if (bMatch)
                    {
                        nSession = entry.SessionId;
                        break;
                    }
                }
            }
            // The session array is freed once, after the loop, whether or not a match was found.
            WTSFreeMemory(ptrSessions);
        }
        if (hServer != IntPtr.Zero)
        {
            WTSCloseServer(hServer);
        }
        return nSession;

    }   // GetSessionId
}
