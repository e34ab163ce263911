''' <summary>A recordset of the data layer turned into the DataTable that the pop-up lists show (TransData.TransRs).</summary>
<Collection("ES database")>
Public Class TransDataTests
    Private ReadOnly db As EsDatabase

    Public Sub New(db As EsDatabase)
        Me.db = db
    End Sub

    <Fact>
    Public Sub RecordsetBecomesATableWithDayDatesAsTextAndTheRowColumnsFound()
        Dim rs As IESRecordset = db.Dba().ExecQuery(
            "select 7 as ""$ROWCID"", 'Alice' as name, cast(12.50 as numeric(10,2)) as amount, " &
            "timestamp '2024-03-05 14:07:09' as made, date '2024-03-06' as due, cast(null as date) as closed, 3 as ""$ROWNUMBER""")
        Dim rcIdCol As Integer, rnCol As Integer
        Dim dt As DataTable = TransData.TransRs(rs, "", Nothing, rcIdCol, rnCol)

        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal(1, rcIdCol)
        Assert.Equal(7, rnCol)
        Assert.Equal("Alice", dt.Rows(0)("name"))
        Assert.Equal(12.5D, CDec(dt.Rows(0)("amount")))
        Assert.Equal(".00", dt.Columns("amount").Caption)
        Assert.Equal(New Date(2024, 3, 5, 14, 7, 9), CDate(dt.Rows(0)("made")))
        Assert.Equal("2024-03-06 00:00:00", dt.Rows(0)("due"))
        Assert.True(IsDBNull(dt.Rows(0)("closed")))
    End Sub
End Class
