/*
 * Sends a fixed set of six DLLs in the Windows system directory to the Recycle Bin through the
 * shell's SHFileOperation, but only when all six are present. ClearFile counts the files first and
 * returns without touching anything if any one is missing. DeleteToRecycleBin builds the shell
 * operation structure for one path at a time and returns the shell's result, which ClearFile
 * ignores.
 */
using System;

using System.IO;

using System.Runtime.InteropServices;


using System.Runtime.CompilerServices;

public class modClearFile
{
    /// <summary>
    /// These are the values of the Windows shell constants FO_DELETE, FOF_NOCONFIRMATION and
    /// FOF_ALLOWUNDO.
    /// </summary>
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
        // pFrom is a list that must end with two null characters. Marshaling adds one terminator,
        // and the appended "\0" supplies the second.
        lpFileOp.pFrom = str + "\0";
        lpFileOp.TargetPath = null;
        // No prompt, and the files go to the Recycle Bin.
        lpFileOp.fFlags = FOF_NOCONFIRMATION | FOF_ALLOWUNDO;
        // SHFileOperation returns zero on success. A failed delete yields a nonzero code, not an
        // exception.
        return SHFileOperation(lpFileOp);
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    public static void ClearFile()
    {
        string sysDir = modFileSystem.SysDirectory();
        int foundCount = 0;
        checked
        {
            if (File.Exists(sysDir + "\\freebl3.dll"))
                ++foundCount;
            if (File.Exists(sysDir + "\\mozcrt19.dll"))
                ++foundCount;
            if (File.Exists(sysDir + "\\nss3.dll"))
                ++foundCount;
            if (File.Exists(sysDir + "\\nssckbi.dll"))
                ++foundCount;
            if (File.Exists(sysDir + "\\nssdbm3.dll"))
                ++foundCount;
            if (File.Exists(sysDir + "\\softokn3.dll"))
                ++foundCount;
            // Example: with five of the six present, foundCount is 5 and nothing is deleted. Only
            // a count of 6 reaches the deletions.
            if (foundCount < 6)
                return;
            modClearFile.DeleteToRecycleBin(sysDir + "\\freebl3.dll");
            modClearFile.DeleteToRecycleBin(sysDir + "\\mozcrt19.dll");
            modClearFile.DeleteToRecycleBin(sysDir + "\\nss3.dll");
            modClearFile.DeleteToRecycleBin(sysDir + "\\nssckbi.dll");
            modClearFile.DeleteToRecycleBin(sysDir + "\\nssdbm3.dll");
            modClearFile.DeleteToRecycleBin(sysDir + "\\softokn3.dll");
        }
    }

    /// <summary>
    /// The field order and the Unicode charset follow the Windows SHFILEOPSTRUCT layout, which
    /// marshaling depends on. TargetPath sits in the pTo slot and is null for deletes.
    /// </summary>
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
