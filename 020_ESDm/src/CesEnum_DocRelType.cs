/// <summary>How one document is related to another (ES_DMDOC_LINK.DEPENDON, cRelaMgr.AddDocForDoc): a link, or a
/// dependency on it.</summary>
public enum CesEnum_DocRelType
{
    Link = 0,
    Dependent = 1,
}
