/*
 * Creates two agents when Start is called and disposes them on Dispose. Dispose skips any agent
 * that Start never created.
 */
namespace ES_Sync_Server
{
    public class cSyncAgent
    {
        #region internal members
        cScheAgent oScheAgent;
        cMsgAgent  oMsgAgent;
        #endregion
        #region public methods
        public cSyncAgent()
        {

        }
        public void Start()
        {
            oScheAgent = new cScheAgent();
            oMsgAgent = new cMsgAgent();
        }
        public void Dispose()
        {
            if (oScheAgent != null)
            {
                oScheAgent.Dispose();
            }

            if (oMsgAgent != null)
            {
                oMsgAgent.Dispose();
            }
        }
        #endregion 
    }
}
