/// <summary>
/// Priority (ES_SmQSend.Pri) of a queued text message as cProcInstRepo names it: a work item's message, queued
/// with SmType smWi, has priority 1 as cESM's other work-item messages do.
/// </summary>
public enum CESEnum_flagNotice
{
    flagSmsWi = 1
}
