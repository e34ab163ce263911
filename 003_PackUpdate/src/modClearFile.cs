using System;

using System.IO;

using System.Runtime.InteropServices;


using System.Runtime.CompilerServices;

/// <summary>
/// Moves a fixed set of six DLLs from the system directory to the Recycle Bin, and only when all
/// six are present.
/// </summary>
public class modClearFile
{
    private const int FO_DELETE = 3;
    private const ushort FOF_NOCONFIRMATION = 16;
    private const ushort FOF_ALLOWUNDO = 64;

    [DllImport("shell32.dll", EntryPoint = "SHFileOperation", CharSet = CharSet.Unicode, SetLastError = true)]
    private static extern int SHFileOperation([In][Out] _SHFILEOPSTRUCT lpFileOp);

    [MethodImpl(MethodImplOptions.NoInlining)]
    private static int DeleteToRecycleBin(string str)
    {
        _SHFILEOPSTRUCT lpFileOp = new _SHFILEOPSTRUCT();
        lpFileOp.wFunc = FO_DELETE;
        // pFrom must be a double-null-terminated list; marshalling supplies one terminator and
        // this adds the other.
        lpFileOp.pFrom = str + "\0";
        lpFileOp.TargetPath = null;
        // No prompt, and the files go to the Recycle Bin.
        lpFileOp.fFlags = FOF_NOCONFIRMATION | FOF_ALLOWUNDO;
        // The result is returned but ClearFile ignores it, so a failed move is not reported.
        return SHFileOperation(lpFileOp);
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    public static void ClearFile()
    {
        string str = modFileSystem.SysDirectory();
        int num = 0;
        checked
        {
            if (File.Exists(str + "\\freebl3.dll"))
                ++num;
            if (File.Exists(str + "\\mozcrt19.dll"))
                ++num;
            if (File.Exists(str + "\\nss3.dll"))
                ++num;
            if (File.Exists(str + "\\nssckbi.dll"))
                ++num;
            if (File.Exists(str + "\\nssdbm3.dll"))
                ++num;
            if (File.Exists(str + "\\softokn3.dll"))
                ++num;
            // Fewer than six found means no file is deleted, not even those present.
            if (num < 6)
                return;
            modClearFile.DeleteToRecycleBin(str + "\\freebl3.dll");
            modClearFile.DeleteToRecycleBin(str + "\\mozcrt19.dll");
            modClearFile.DeleteToRecycleBin(str + "\\nss3.dll");
            modClearFile.DeleteToRecycleBin(str + "\\nssckbi.dll");
            modClearFile.DeleteToRecycleBin(str + "\\nssdbm3.dll");
            modClearFile.DeleteToRecycleBin(str + "\\softokn3.dll");
        }
    }

    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    public class _SHFILEOPSTRUCT
    {
        public IntPtr WindowHandle;
        public uint wFunc;
        public string pFrom;
        public string TargetPath;
        public ushort fFlags;
        public int fAnyOperationsAborted;
        public IntPtr hNameMappings;
        public string lpszProgressTitle;
    }
}
