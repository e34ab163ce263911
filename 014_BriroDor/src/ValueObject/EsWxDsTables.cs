using System.Collections.Generic;

namespace BriroDor.ValueObject
{
    /// <summary>
    ///     微信数据源表集合
    /// </summary>
    public class EsWxDsTables : List<EsWxDsTable>
    {
    }
}
