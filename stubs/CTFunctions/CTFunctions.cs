// Stand-in for the document-signing library whose CTFunctions the web forms' export calls (outside code, not served).
// A signed export is wrapped by that library's signing client, which is not on this machine, so no file written here is
// signed: UnSignFile finds nothing to unwrap and says so with an empty path, and the export goes on with its own stream.
using System.IO;

public static class CTFunctions
{
    /// <summary>The path of the unsigned copy of a signed file written under dir; "" when the file is not signed.</summary>
    public static string UnSignFile(Stream file, string dir)
    {
        return "";
    }

    /// <summary>The bytes of the file at path in a stream positioned at its start.</summary>
    public static MemoryStream MemoryStreamFromFile(string path)
    {
        return new MemoryStream(File.ReadAllBytes(path));
    }
}
