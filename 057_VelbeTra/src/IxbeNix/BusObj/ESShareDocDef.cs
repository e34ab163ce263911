/*
 * Defines three serializable holders of public fields, with no behavior, for shared documents. The
 * first holds server settings for plain and SSL listening, including certificate and key file
 * paths. The second records who opened a record, in which session and when. The third stores an
 * update stack string under an update id, with its record, session and time.
 */
using System;

namespace IxbeNix.BusObj
{
    [Serializable]
    public class ESShareDocSetting
    {
        public bool UseShareDoc;
        public int ShareDocSvrListenPort;
        public string ShareDocSvrIpPort;
        public bool ShareDocUseSSL;
        public int ShareDocSvrSSLPort;
        public string ShareDocSvrSSLIpPort;
        public string ShareDocSvrSSLCertFile;
        public string ShareDocSvrSSLKeyFile;

    }

    [Serializable]
    public class ESShareDocState
    {
        public string RcId;
        public int OpenBy;
        public string OpenByName;
        public string SesId;
        public DateTime OpenTime;
    }

    [Serializable]
    public class ESShareDocUpdStack
    {
        public int UpdId;
        public string RcId;
        public string SesId;
        public DateTime UpdTime;
        public string UpdStack;
    }
}
