Imports ES_Tests
Imports JalbeLia
Imports Xunit

''' <summary>The ES database of ES.Tests (EsDatabase), made once for this assembly's tests.</summary>
<CollectionDefinition("ES database")>
Public Class EsDatabaseCollection
    Implements ICollectionFixture(Of EsDatabase)
End Class

''' <summary>
''' The add-in's look-ups (SimpleQry) on the session its login leaves in the client's globals (g_newConnState).
''' </summary>
<Collection("ES database")>
Public Class LookupTests
    Private ReadOnly db As EsDatabase

    Public Sub New(db As EsDatabase)
        Me.db = db
        VeltaVia.gModule.g_newConnState = db.App
    End Sub

    <Fact>
    Public Sub DepartmentIsFoundByItsNumberAndAnUnknownOneFails()
        Dim no As String = db.Unique("D")
        EsDatabase.Exec(db.Dba(), "insert into ES_Dept (DeptNo, DeptName, DeptId, SuperId, IsOuter) values ('" & no & "', 'Sales', 7401, 0, 1)")
        Dim name As String = "", outer As Boolean
        Assert.Equal(7401, DeptIdByNo(no, name, outer))
        Assert.Equal("Sales", name)
        Assert.True(outer)

        Assert.ThrowsAny(Of Exception)(Function() DeptIdByNo(no & "x", name, outer))
        Assert.Equal("", name)
        Assert.False(outer)
    End Sub
End Class
