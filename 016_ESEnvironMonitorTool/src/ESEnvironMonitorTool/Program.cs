using System;
using System.Security.Principal;
using System.Windows.Forms;

namespace ESEnvironMonitorTool
{
    internal static class Program
    {
        /// <summary>
        /// 应用程序的主入口点。
        /// </summary>
        [STAThread]
        private static void Main(params string[] param)
        {
            // Visual styles and text rendering must be set before any form is created, so these
            // calls come first.
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);

            // Under UAC, an administrator account still runs with a filtered token, so this check
            // is false until the process is elevated.
            System.Security.Principal.WindowsIdentity currentIdentity = System.Security.Principal.WindowsIdentity.GetCurrent();
            WindowsPrincipal windiowsPrincipal = new System.Security.Principal.WindowsPrincipal(currentIdentity);

            // Check whether the application is running as a member of the Built-In Administrators group.
            // Note that this code is actually false even if the application is running from an Administrator account, but the User Account Control (UAC) feature prevents intrusive access.
            if (windiowsPrincipal.IsInRole(WindowsBuiltInRole.Administrator))
            {
                Application.Run(new MainForm(param));
            }
            else
            {
                System.Diagnostics.ProcessStartInfo processStartInfo = new System.Diagnostics.ProcessStartInfo();
                processStartInfo.UseShellExecute = true;
                processStartInfo.WorkingDirectory = Environment.CurrentDirectory;
                processStartInfo.FileName = Application.ExecutablePath;
                // The "runas" verb asks for elevation through the UAC prompt. It works only
                // because UseShellExecute is true.
                processStartInfo.Verb = "runas";
                if (param != null)
                {
                    // Each argument is quoted before joining, so an argument that contains spaces
                    // arrives whole.
                    processStartInfo.Arguments = String.Join(" ", Array.ConvertAll(param, QuoteArgument));
                }
                try
                {
                    System.Diagnostics.Process.Start(processStartInfo);
                }
                catch (Exception)
                {
                    // If the user declines the UAC prompt, Process.Start throws and this instance
                    // quits without showing a form.
                    return;
                }

                // No message loop has started in this instance, so it ends here and the elevated
                // copy carries on.
                Application.Exit();
            }
        }

        private static string QuoteArgument(string arg)
        {
            if (arg.Length > 0 && arg.IndexOfAny(new[] { ' ', '\t', '\n', '\v', '"' }) < 0)
                return arg;
            System.Text.StringBuilder sb = new System.Text.StringBuilder("\"");
            int backslashes = 0;
            foreach (char c in arg)
            {
                if (c == '\\') { backslashes++; continue; }
                if (c == '"') sb.Append('\\', backslashes * 2 + 1);
                else sb.Append('\\', backslashes);
                backslashes = 0;
                sb.Append(c);
            }
            sb.Append('\\', backslashes * 2);
            sb.Append('"');
            return sb.ToString();
        }


    }
}
