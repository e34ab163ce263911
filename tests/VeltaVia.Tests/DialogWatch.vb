''' <summary>Closes the forms still open after some seconds (a dialog that didn't close, an error box over it) and keeps
''' their texts, so that a test fails with what they said rather than waits. Reading what it saw ends the watch: one left
''' running would close the forms of a later test on the same thread.</summary>
Friend Class DialogWatch
    Private ReadOnly m_seen As New List(Of String)
    Private ReadOnly timer As New Timer With {.Interval = 10000}

    Public Sub New()
        AddHandler timer.Tick, Sub()
                                   timer.Stop()
                                   For Each f As Form In Application.OpenForms.Cast(Of Form).Reverse().ToList()
                                       m_seen.Add(f.Name & ": " & String.Join(" | ", f.Controls.Find("txtDesc", True).Select(Function(c) c.Text)))
                                       f.Close()
                                   Next
                               End Sub
        timer.Start()
    End Sub

    Public ReadOnly Property Seen As List(Of String)
        Get
            timer.Stop()
            Return m_seen
        End Get
    End Property
End Class
