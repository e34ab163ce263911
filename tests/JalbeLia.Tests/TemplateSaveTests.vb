Imports System.Reflection
Imports System.Windows.Forms
Imports JalbeLia
Imports Lorsario.Zenvaro.Core
Imports Xunit

''' <summary>
''' Before a template is saved, fields of its tables that cover the same cells are listed and the designer chooses
''' whether to save anyway (ModMain_CBase.ValidFldsRngInAllTables).
''' </summary>
Public Class TemplateSaveTests

    Private Shared Function Table(name As String, rf As Integer, rt As Integer, cf As Integer, ct As Integer) As ESRtTable
        Dim t As New ESRtTable() With {.Name = name}
        Dim f As New ESRtField() With {.Name = name & "Amount", .RtId = "R1", .SheetId = 1, .Rf = rf, .Rt = rt, .Cf = cf, .Ct = ct, .DataRng = name}
        t.Fields.Add(f.Name, f, f.Id)
        Return t
    End Function

    ''' <summary>Answers each message box that act shows with the button whose text contains answer; returns the texts
    ''' shown. Other tests' forms (the facade's waiting message, its errors) may be open meanwhile: they are left alone.</summary>
    Private Shared Function Answering(answer As String, act As Func(Of Boolean), ByRef result As Boolean) As List(Of String)
        Dim shown As New List(Of String)
        Dim answered As New HashSet(Of Form)
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick,
            Sub()
                For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(o) o.GetType().Name = "MessageBoxForm" AndAlso Not o.InvokeRequired AndAlso Not answered.Contains(o)).ToArray()
                    ' A box that is still being built, or already closing, has no such button: a later tick answers it.
                    Dim button = f.Controls.OfType(Of Button)().FirstOrDefault(Function(b) b.Text.Contains(answer))
                    If button Is Nothing Then Continue For
                    answered.Add(f)
                    ' Mono's message box keeps its text in this field.
                    shown.Add(CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)?.GetValue(f)))
                    button.PerformClick()
                Next
            End Sub
        t.Start()
        result = act()
        t.Dispose()
        Return shown
    End Function

    <Fact>
    Public Sub OverlappingFieldsAreShownAndTheDesignerDecides()
        Dim ts As New ESRtTables()
        ts.Add(Table("Head", 2, 4, 1, 3))
        ts.Add(Table("Lines", 4, 9, 3, 5))
        Dim saved As Boolean
        Dim shown = Answering("No", Function() ValidFldsRngInAllTables(ts), saved)
        Assert.False(saved)
        Assert.Single(shown)
        Assert.Contains("Head.HeadAmount(Head) -- Lines.LinesAmount(Lines)", shown(0))

        Assert.Single(Answering("Yes", Function() ValidFldsRngInAllTables(ts), saved))
        Assert.True(saved)
    End Sub

    <Fact>
    Public Sub SeparateFieldsAreSavedWithoutAsking()
        Dim ts As New ESRtTables()
        ts.Add(Table("Head", 2, 4, 1, 3))
        ts.Add(Table("Lines", 5, 9, 1, 3))
        Dim saved As Boolean
        Assert.Empty(Answering("No", Function() ValidFldsRngInAllTables(ts), saved))
        Assert.True(saved)
    End Sub
End Class
