using System;
using System.Diagnostics;
using System.Threading;

internal class Module
{
    private static void GuardAgainstDebugger(object watchedThread)
    {
        Thread thread = watchedThread as Thread;
        // Called without a thread, this starts a background copy that watches the caller, while
        // the caller's loop watches that copy.
        if (thread == null)
        {
            thread = new Thread(new ParameterizedThreadStart(GuardAgainstDebugger));
            thread.IsBackground = true;
            thread.Start(Thread.CurrentThread);
            Thread.Sleep(500);
        }
        while (true)
        {
            if (Debugger.IsAttached || Debugger.IsLogging())
            {
                Environment.FailFast(null);
            }
            if (!thread.IsAlive)
            {
                Environment.FailFast(null);
            }
            // It polls every 1000 ms and ends the process if a debugger is attached or logging, or
            // if the watched thread has died.
            Thread.Sleep(0x3e8);
        }
    }
}
