namespace EsWeb.Models
{
    /// <summary>A form whose work items pass to another user (the client's hand-over list).</summary>
    public class HandOverJobModel
    {
        public string RtId { get; set; }
        public int ToUid { get; set; }
    }

    /// <summary>A designed object that passes to another designer: its kind (as shown), id, name and right.</summary>
    public class HandOverDesignModel
    {
        public string TmpType { get; set; }
        public string TmpId { get; set; }
        public string Name { get; set; }
        public string Acl { get; set; }
    }
}
