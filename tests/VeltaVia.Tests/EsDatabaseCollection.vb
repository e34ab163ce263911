''' <summary>The ES database of ES.Tests (EsDatabase), made once for this assembly's tests.</summary>
<CollectionDefinition("ES database")>
Public Class EsDatabaseCollection
    Implements ICollectionFixture(Of EsDatabase)
End Class
