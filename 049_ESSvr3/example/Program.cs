// Example host: the native ES application server loads the managed server classes and calls them in
// this order. ESSvrInterface.Start checks the licence first; refused, the server does not start.
using System;
using System.Threading;

static class Program
{
    static int Main()
    {
        VelbeTra.ESSvrInterface svr = new VelbeTra.ESSvrInterface();
        if (!svr.Start())
        {
            Console.Error.WriteLine("ES server not started: " + svr.ErrDescription);
            return 1;
        }
        ES_Sync_Server.cSyncAgent sync = new ES_Sync_Server.cSyncAgent();
        sync.Start();
        // The scheduler: schedules refreshed once at the start, then each minute the periodic tasks and the
        // scheduled task that is due (pTime, an OLE date; 0 reads the schedule afresh).
        ESSvr3.SchedulerService sche = new ESSvr3.SchedulerService();
        sche.RefreshScheTimeOnStartSvr();
        double pTime = 0;
        Timer timer = new Timer(_ =>
        {
            sche.SyncSystemId();
            sche.RunPeriodicTasks();
            if (pTime == 0)
                sche.GetFstSch(ref pTime);
            int hasAutoRmd = 0;
            if (pTime > 0 && DateTime.FromOADate(pTime) <= DateTime.Now)
                sche.ExecSche(ref pTime, ref hasAutoRmd);
        }, null, 0, 60000);
        Console.WriteLine("ES server started; Enter stops it.");
        Console.ReadLine();
        timer.Dispose();
        sync.Dispose();
        return 0;
    }
}
