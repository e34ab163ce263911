using System.Collections.Generic;

namespace EsWeb.Models
{
    // The messages of the master-data (MDM) bus that MDMUserController and MDMDeptController take and answer:
    // esbInfo (the bus's envelope) and requestInfo/resultInfo.ESB.DATA.DATAINFOS.DATAINFO (the records).

    public class MDMEsbInfo
    {
        public string instId;
        public string target;
        public string requestTime;
        public string responseTime;
        public string returnStatus;
        public string returnCode;
        public string returnMsg;
    }

    public class MDMDataInfos<T>
    {
        public string PUUID;
        public string SYNCODE;
        /// <summary>1: departments missing from the message are neither deleted nor their users handed over.</summary>
        public int NOTDELNOGIVE;
        public List<T> DATAINFO = new List<T>();
    }

    public class MDMData<T>
    {
        public MDMDataInfos<T> DATAINFOS = new MDMDataInfos<T>();
    }

    public class MDMEsb<T>
    {
        public string RESULT;
        public string DESC;
        public MDMData<T> DATA = new MDMData<T>();
    }

    public class MDMInfo<T>
    {
        public MDMEsb<T> ESB = new MDMEsb<T>();
    }

    public class MDMInput<T>
    {
        public MDMEsbInfo esbInfo = new MDMEsbInfo();
        public MDMInfo<T> requestInfo = new MDMInfo<T>();
    }

    public class MDMInputUser : MDMInput<MDMUser> { }

    public class MDMInputDept : MDMInput<MDMDept> { }

    public class MDMOutput
    {
        public MDMEsbInfo esbInfo = new MDMEsbInfo();
        public MDMInfo<ResInfo> resultInfo = new MDMInfo<ResInfo>();
    }

    /// <summary>The answer for one record: its code and id, and whether it was taken (SYNSTATUS) with why (SYNRESULT).</summary>
    public class ResInfo
    {
        public string CODE;
        public string UUID;
        public string SYNSTATUS;
        public string SYNRESULT;
    }

    /// <summary>A person of the master data; the DESCn fields are the bus's columns (see MDMUserController).</summary>
    public class MDMUser
    {
        public string CODE, UUID;
        public string DESC1, DESC2, DESC3, DESC4, DESC5, DESC6, DESC7, DESC8, DESC9, DESC10, DESC11, DESC12;
        public string DESC13, DESC14, DESC15, DESC16, DESC17, DESC18, DESC19, DESC20, DESC21, DESC22, DESC23, DESC24;
    }

    /// <summary>A department of the master data; the DESCn fields are the bus's columns (see MDMDeptController).</summary>
    public class MDMDept
    {
        public string CODE, UUID;
        public string DESC1, DESC2, DESC3, DESC4, DESC5, DESC6, DESC7, DESC8, DESC9, DESC10, DESC11, DESC12;
    }
}
