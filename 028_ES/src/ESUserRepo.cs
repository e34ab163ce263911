using System;

public partial class ESUserRepo : BOSet
{
    private const Int32 DefaultLimit = 1100;
    /// <summary>
    /// Starts null, so the set has no home context until one is assigned.
    /// </summary>
    private ESHome home = null;
}
