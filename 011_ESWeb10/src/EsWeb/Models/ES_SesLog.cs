namespace EsWeb.Models
{
    /// <summary>A session of the session log that the client selects to end: its id and application.</summary>
    public class ES_SesLog
    {
        public string Id { get; set; }
        public string AppName { get; set; }
    }
}
