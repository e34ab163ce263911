Imports System.Reflection
Imports System.Windows.Forms
Imports ESClientAuto
Imports Xunit

''' <summary>
''' No spreadsheet host answers in this test, so DealWi takes the path where the host can't be
''' started.
''' </summary>
Public Class ConnectTests
    <Fact>
    Public Sub DealWi_WithoutHostTellsTheStartFailedAndReturns()
        Dim shown As New List(Of String)
        Dim t As New Timer With {.Interval = 200}
        AddHandler t.Tick,
            Sub()
                For Each f In Application.OpenForms.Cast(Of Form)().ToArray()
                    ' Mono's message box keeps its text in this field.
                    shown.Add(CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)?.GetValue(f)))
                    f.Close()
                Next
            End Sub
        t.Start()
        Dim c As IConnect = New Connect()
        c.DealWi("127.0.0.1", 8080, "ES", "admin", "", "1", "2")
        t.Dispose()
        Assert.Equal({"Excel启动失败，请检查系统环境！"}, shown)
    End Sub
End Class
