// Stand-in for ES2012.exe, the product's desktop client, which is not in the repo. The Excel add-in
// (ConnectBase.login) starts it as: 1 "<active workbook>" [server port appDb user password]. It signs the user in
// through the server's own login (VelbeTra.ESSvrInterface → ESUserConnSvr1Repo.LoginOnServer, with this machine's
// server.ini), whose licence check refuses. On a refusal it reports the reason and calls nothing back; the add-in's
// outerLogin is called back by the real client only after a login that passes the check.
using System;
using CLDBCommon;
using CommonLib;
using Newtonsoft.Json;
using VelbeTra;

internal static class ES2012
{
    private static int Main(string[] args)
    {
        // The add-in starts it as "<folder>\ES2012.exe": Mono then takes the folder above for the program's own, where
        // neither its libraries nor server.ini lie; it runs again in a domain based on its real folder.
        string dir = System.IO.Path.GetDirectoryName(typeof(ES2012).Assembly.Location.Replace('\\', '/'));
        if (System.IO.Path.GetFullPath(AppDomain.CurrentDomain.BaseDirectory).TrimEnd('/') != dir)
            return AppDomain.CreateDomain("ES2012", null, new AppDomainSetup { ApplicationBase = dir })
                .ExecuteAssembly(System.IO.Path.Combine(dir, "ES2012.exe"), args);
        return SignIn(args);
    }

    private static int SignIn(string[] args)
    {
        if (args.Length < 7)
        {
            Console.Error.WriteLine("ES2012 (stand-in): no sign-in given; expected 1 \"<workbook>\" server port appDb user password.");
            return 2;
        }
        CESTypeConnApplyInfo apply = new CESTypeConnApplyInfo();
        apply.server = args[2];
        apply.port = int.Parse(args[3]);
        apply.db = args[4];
        apply.loginName = args[5];
        apply.pwd = args[6];
        apply.AppNo = CESEnum_AppNo.ExcelClient;
        apply.loginType = CESEnum_LoginType.logPC;
        apply.hostname = Environment.MachineName;
        apply.ipAddr = "127.0.0.1";
        apply.clnVersion = "";
        ESSvrInterface svr = new ESSvrInterface();
        string sesId, sesInfo, delSessions;
        if (!svr.LoginOnServer(JsonConvert.SerializeObject(apply), "127.0.0.1", out sesId, out sesInfo, out delSessions))
        {
            Console.Error.WriteLine("ES2012 (stand-in): the login was refused: " + svr.ErrDescription);
            return 1;
        }
        Console.WriteLine(sesInfo);
        return 0;
    }
}
