/*
 * Starts the Windows Forms application with visual styles on an STA thread and runs LoginForm as
 * its main form.
 */
using System;
using System.Windows.Forms;
using System.Threading;

static class AppEntry
{
    /// <summary>
    /// 应用程序的主入口点。
    /// </summary>
    [STAThread]
    static void Main()
    {
        Application.EnableVisualStyles();
        Application.SetCompatibleTextRenderingDefault(false);


        Application.Run(new LoginForm());
    }
}
