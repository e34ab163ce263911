/// <summary>
/// Table layouts are numbered from one, so zero matches no member.
/// </summary>
public enum CESEnum_RtTableLayout
    {
        Simple = 1,
        ByRow,
        ByCol,
        Cross
    };
