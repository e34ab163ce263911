// Stand-in for cmd.exe, the Windows command interpreter, which this machine lacks. The programs
// write their command lines to its standard input, ending with "&exit" (modCmd.runCmd/runCmd1).
// It starts the .NET program each command names, under mono with its arguments, and does not wait
// for it, as cmd does for a windowed program; backslashes in the path are taken as folder
// separators. It runs nothing else: no built-in command, and no RegAsm, regsvr32 or rundll32 (there
// is no COM and no Windows shell here); for such a command it says that it does not run it.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Text;

internal static class Cmd
{
    private static int Main()
    {
        string line;
        while ((line = Console.In.ReadLine()) != null)
        {
            foreach (string command in Split(line, '&'))
            {
                List<string> words = Split(command.Trim(), ' ');
                if (words.Count == 0) continue;
                if (words[0].Equals("exit", StringComparison.OrdinalIgnoreCase)) return 0;
                Run(command.Trim(), words);
            }
        }
        return 0;
    }

    private static void Run(string command, List<string> words)
    {
        string program = words[0].Trim('"').Replace('\\', '/');
        if (!File.Exists(program) || !IsManaged(program))
        {
            Console.Error.WriteLine("cmd.exe stand-in: not run here (only a .NET program is started; no COM, no Windows shell): " + command);
            return;
        }
        StringBuilder args = new StringBuilder();
        for (int i = 1; i < words.Count; i++)
            args.Append(' ').Append(words[i]);
        ProcessStartInfo info = new ProcessStartInfo("mono", "\"" + program + "\"" + args);
        info.UseShellExecute = false;
        Process.Start(info);
    }

    /// <summary>A .NET program: a PE file with a CLI header (data directory 14).</summary>
    private static bool IsManaged(string file)
    {
        using (BinaryReader r = new BinaryReader(File.OpenRead(file)))
        {
            if (r.BaseStream.Length < 0x100 || r.ReadUInt16() != 0x5A4D) return false;
            r.BaseStream.Position = 0x3C;
            r.BaseStream.Position = r.ReadInt32() + 24;
            int dirs = r.ReadUInt16() == 0x20B ? 112 : 96;
            r.BaseStream.Position += dirs - 2 + 14 * 8;
            return r.ReadUInt32() != 0;
        }
    }

    /// <summary>Splits at each separator outside double quotes; the quotes stay in the parts.</summary>
    private static List<string> Split(string text, char separator)
    {
        List<string> parts = new List<string>();
        StringBuilder part = new StringBuilder();
        bool quoted = false;
        foreach (char c in text)
        {
            if (c == '"') quoted = !quoted;
            if (c == separator && !quoted)
            {
                if (part.Length > 0) parts.Add(part.ToString());
                part.Clear();
            }
            else part.Append(c);
        }
        if (part.Length > 0) parts.Add(part.ToString());
        return parts;
    }
}
