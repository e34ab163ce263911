using System;

namespace EsWeb.Models
{
    /// <summary>One run of a scheduled task as the task log lists it (and as the client posts it back to run again).</summary>
    public class ESAutoTaskModel
    {
        public string Id { get; set; }
        public int SchNo { get; set; }
        public string Name { get; set; }
        public int TaskType { get; set; }
        public DateTime CTime { get; set; }
        public string PTime { get; set; }
        public string Description { get; set; }
        public string AppName { get; set; }
        public string RunName { get; set; }
        public string Msg { get; set; }
        public int State { get; set; }
    }
}
