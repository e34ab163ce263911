''' <summary>The system columns of a data list's recordset (dataGridHeader), on a query of this machine's database.</summary>
<Collection("ES database")>
Public Class DataGridHeaderTests
    Private ReadOnly db As EsDatabase

    Public Sub New(db As EsDatabase)
        Me.db = db
    End Sub

    ''' <summary>The print-while-in-progress flag (canPrintDeal) is hidden, and its position kept as the other flags' are.</summary>
    <Fact>
    Public Sub PrintDealFlagIsHiddenAndItsPositionKept()
        Dim rs As IESRecordset = db.Dba().ExecQuery("select 7 as rcId, 'Bolts' as title, 1 as canPrintDeal")
        Dim header As New dataGridHeader()
        header.Init()
        Assert.Equal("1,3", header.GetHiddenCols(rs))
        Assert.Equal(1, header.rcId)
        Assert.Equal(3, header.canPrintDeal)
    End Sub
End Class
