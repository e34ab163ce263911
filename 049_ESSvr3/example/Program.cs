// Example host: the native ES application server loads the managed server classes and calls them in
// this order. ESSvrInterface.Start checks the licence first; refused, the server does not start.
using System;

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
        Console.WriteLine("ES server started; Enter stops it.");
        Console.ReadLine();
        sync.Dispose();
        return 0;
    }
}
