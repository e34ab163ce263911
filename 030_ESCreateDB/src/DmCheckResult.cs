/// <summary>
/// Carries one check outcome: a result kind, message, failed-object count, matched text and three
/// banner or phrase flags. New instances start as Unknown with empty strings and a count of -1, and
/// IsSuccess holds only for Success.
/// </summary>
public sealed class DmCheckResult
{
    public DmCheckResult()
    {
        Kind = DmResultKind.Unknown;
        Message = string.Empty;
        FailedObjectCount = -1;
        MatchedText = string.Empty;
    }

    public DmResultKind Kind { get; set; }

    public string Message { get; set; }

    public int FailedObjectCount { get; set; }

    public bool HasSuccessBanner { get; set; }

    public bool HasWarningBanner { get; set; }

    public bool HasNoWarningPhrase { get; set; }

    public string MatchedText { get; set; }

    public bool IsSuccess
    {
        get { return Kind == DmResultKind.Success; }
    }
}
