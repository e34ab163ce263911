/*
 * Runs periodic background work over one shared ESSync instance. The constructor creates the
 * instance with retries and starts two background threads only if that succeeds. One thread runs
 * the schedule every minute and stops the service on a timeout. The other refreshes sync
 * information every minute and logs its failures.
 */
using System;
using ESSync;
using System.Threading;



public class cScheAgent
{
    private ESSync.ESSync oESSync;
    
    
    public cScheAgent()
    {
        Thread thExec = null;
        Thread thRSI = null;
        if(NewESSync() == false)
        {
            modLogFile.WriteLog_("ScheAgent NewESSync fail");
            return;
        }
        thExec =  new Thread(new ThreadStart(Exec));
        thExec.IsBackground = true;
        thExec.Start();        
        thRSI = new Thread(new ThreadStart(RefreshSyncInfo));
        thRSI.IsBackground = true;
        thRSI.Start();
    }
    
    /// <summary>
    /// Makes up to 30 attempts, 3 seconds apart. A non-empty ErrDesc right after construction is
    /// treated like a thrown exception: the instance is discarded and the attempt is retried.
    /// </summary>
    private bool NewESSync()
    {
        bool bR = false;
        int i = 0;
        while(i < 30)
        {
            try
            {
                if(oESSync == null)
                {
                    oESSync = new ESSync.ESSync();

                    if(string.IsNullOrEmpty(oESSync.ErrDesc) == false)
                    {
                        throw new Exception(oESSync.ErrDesc);
                    }
                    bR = true;
                    break;               
                }
            }
            catch(Exception ex)
            {
                i++;
                modLogFile.WriteLog_("NewESSync  Exception[" + ex.Message + "]");
                Thread.Sleep(3000);
                oESSync = null;
            }
        }
        return bR;

    }
    public void Dispose()
    {
    }


    private void Exec()
    {
        while(true)
        {
            Thread.Sleep(1000 * 60);            
            if( oESSync.ExecSche() == false)
            {
                modLogFile.WriteLog_(oESSync.ErrDesc);
                // This is an exact match, so only an ErrDesc equal to "Timeout" stops the service.
                // Other failures are logged and the loop goes on.
                if(oESSync.ErrDesc == "Timeout")
                {
                    modLogFile.WriteLog_("Database connect timeout in exec");
                    modService.ServiceStop();
                }
                continue;
            }
        }
    }
    
    private void RefreshSyncInfo()
    {
        while(true)
        {
            Thread.Sleep(1000 * 60);           
            if(oESSync.RefreshSyncInfo() == false)
            {
                // This is a substring match, so any error that mentions "Timeout" is skipped
                // without logging, unlike in Exec.
                if(oESSync.ErrDesc.Contains("Timeout"))
                {
                    continue;
                }
                modLogFile.WriteLog_(oESSync.ErrDesc);
                continue;
            }
        }
    }
}
