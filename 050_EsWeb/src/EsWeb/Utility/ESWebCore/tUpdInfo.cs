namespace EsWeb.Utility.ESWebCore
{
    /// <summary>
    /// One update of a shared document's stack (ES_ShareDocUpdStack.UpdStack, a JSON list), in the shape the Excel
    /// client writes and reads it (its XlCaseBook.tUpdInfo): the web adds its pictures and links to the stack and
    /// keeps the entries other clients wrote as they are.
    /// </summary>
    public class tUpdInfo
    {
        public XlRng Rng;
        public object[,] Val;
        public int UpdOp;
        public int NofInsOrDel;
        public CESEnum_BaseType Bt;
        public CESEnum_TabStyle tSty;
        public int fId;
        public bool Lock;
    }
}
