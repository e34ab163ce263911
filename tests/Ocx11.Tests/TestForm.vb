Imports System.Linq
Imports System.Reflection

' The tests show real forms, one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Shows a control on a form, as a dialog would, reaches the protected input handlers that a
''' mouse or keyboard would call, and answers modal dialogs from a timer.
''' </summary>
Friend Module TestForm
    Private m_oHostForm As Form

    Friend Function Host(Of T As Control)(ctl As T, Optional width As Integer = 500, Optional height As Integer = 300) As T
        If m_oHostForm IsNot Nothing Then m_oHostForm.Dispose()
        m_oHostForm = New Form() With {.Width = width + 20, .Height = height + 40, .ShowInTaskbar = False}
        ctl.SetBounds(0, 0, width, height)
        m_oHostForm.Controls.Add(ctl)
        m_oHostForm.Show()
        Application.DoEvents()
        Return ctl
    End Function

    ''' <summary>
    ''' Calls a protected On... handler of the control, as its window's input would.
    ''' </summary>
    Friend Sub Raise(ctl As Object, handler As String, e As EventArgs)
        Dim m As MethodInfo = ctl.GetType().GetMethod(handler, BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, New Type() {e.GetType()}, Nothing)
        m.Invoke(ctl, New Object() {e})
    End Sub

    Friend Sub Click(ctl As Control, x As Integer, y As Integer)
        Dim e As New MouseEventArgs(MouseButtons.Left, 1, x, y, 0)
        Raise(ctl, "OnMouseDown", e)
        Raise(ctl, "OnMouseUp", e)
        Raise(ctl, "OnMouseClick", e)
    End Sub

    ''' <summary>
    ''' Once a modal form is open, answers it with the action; the form is closed afterwards in any
    ''' case, so a test never waits for a person.
    ''' </summary>
    Friend Sub AnswerModal(answer As Action(Of Form))
        Dim t As New Timer() With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               Dim f As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x.Modal AndAlso x.Visible)
                               If f Is Nothing Then Return
                               t.Stop()
                               t.Dispose()
                               Try
                                   answer(f)
                               Finally
                                   If f.Visible Then f.Close()
                               End Try
                           End Sub
        t.Start()
    End Sub

    Friend Function Find(Of T As Control)(parent As Control, name As String) As T
        Return CType(parent.Controls.Find(name, True)(0), T)
    End Function

    Friend Function People() As DataTable
        Dim dt As New DataTable()
        dt.Columns.Add("Name", GetType(String))
        dt.Columns.Add("Age", GetType(Integer))
        dt.Rows.Add("Ann", 30)
        dt.Rows.Add("Bob", 25)
        dt.Rows.Add("Cid", 41)
        dt.Rows.Add("Dan", 25)
        Return dt
    End Function
End Module
