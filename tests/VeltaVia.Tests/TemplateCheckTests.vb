''' <summary>The field-range checks a template's table passes before the designer saves it (ModMain_CBase).</summary>
Public Class TemplateCheckTests
    Private Shared Function Field(name As String, headMark As Integer, rf As Integer, rt As Integer, cf As Integer, ct As Integer) As ESRtField
        Return New ESRtField With {.Name = name, .HeadMark = headMark, .Rf = rf, .Rt = rt, .Cf = cf, .Ct = ct}
    End Function

    ''' <summary>A cross table's values must cover the rows of its row heads and the columns of its column heads.</summary>
    <Fact>
    Public Sub CrossTableValuesLineUpWithTheirHeads()
        Dim t As New ESRtTable With {.Style = Global.CESEnum_TabStyle.cross}
        Dim values = Field("Amount", 0, 3, 5, 3, 5)
        t.Fields.Add(values)
        t.Fields.Add(Field("Item", 1, 3, 5, 1, 1))
        t.Fields.Add(Field("Month", 2, 2, 2, 3, 5))
        Assert.True(ModMain_CBase.ValidFldsRng(t))
        values.Rt = 6
        Assert.ThrowsAny(Of Exception)(Function() ModMain_CBase.ValidFldsRng(t))
    End Sub

    ''' <summary>The fields of a by-row table stand side by side on the same rows, each in columns of its own.</summary>
    <Fact>
    Public Sub ByRowFieldsStandSideBySide()
        Dim t As New ESRtTable With {.Style = Global.CESEnum_TabStyle.byRow}
        t.Fields.Add(Field("Name", 0, 3, 9, 1, 2))
        Dim price = Field("Price", 0, 3, 9, 3, 3)
        t.Fields.Add(price)
        Assert.True(ModMain_CBase.ValidFldsRng(t))
        price.Cf = 2
        Assert.ThrowsAny(Of Exception)(Function() ModMain_CBase.ValidFldsRng(t))
    End Sub
End Class
