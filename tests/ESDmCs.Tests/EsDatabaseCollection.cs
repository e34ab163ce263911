using ES_Tests;
using Xunit;

namespace ESDmCs.Tests
{
    /// <summary>The ES database of ES.Tests (EsDatabase), made once for this assembly's tests.</summary>
    [CollectionDefinition("ES database")]
    public class EsDatabaseCollection : ICollectionFixture<EsDatabase> { }
}
