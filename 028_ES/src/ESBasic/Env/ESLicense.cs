namespace ESBasic.Env
{
    /// <summary>
    /// The licensed installation as the facade names files by it (CveltaVia's new attachment zip). No licence is held
    /// here (the licence check refuses), so its domain id is empty.
    /// </summary>
    public static class ESLicense
    {
        public static string DomainId { get { return ""; } }
    }
}
