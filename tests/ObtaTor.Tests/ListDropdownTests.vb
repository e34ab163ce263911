Imports System.Reflection
Imports System.Windows.Forms
Imports ECLBO
Imports ES_Tests
Imports Xunit

''' <summary>The ES database of ES.Tests (EsDatabase), made once for this assembly's tests.</summary>
<CollectionDefinition("ES database")>
Public Class EsDatabaseCollection
    Implements ICollectionFixture(Of EsDatabase)
End Class

''' <summary>
''' The list drop-down of a cell (frmRun_ListDropdown) over a standard list whose rows the rule engine reads from the
''' application database: the user narrows the rows by typing and picks; the list fill's fields come back.
''' </summary>
<Collection("ES database")>
Public Class ListDropdownTests
    Private ReadOnly db As EsDatabase

    Public Sub New(db As EsDatabase)
        Me.db = db
        VeltaVia.ObtaTor.AppState.ConnState = db.App
        If db.Dba().ExecQuery("select 1 from ES_DataTable where DtId = 7601").rowCount = 0 Then
            EsDatabase.Exec(db.Dba(), "insert into ES_DataTable (DtId, DtName) values (7601, 'ES_Dept')")
            EsDatabase.Exec(db.Dba(), "insert into ES_Dept (DeptNo, DeptName, DeptId, SuperId) values ('D1', 'Sales', 7601, 0), ('D2', 'Service', 7602, 0), ('D3', 'Stores', 7603, 0)")
        End If
    End Sub

    Private Shared Function DeptList() As ESStdList
        Dim l As New ESStdList() With {.ExpSpec = "<spec sql=""select DeptNo as [No], DeptName as [Name] from ES_Dept where DeptId between 7601 and 7603 order by DeptNo"" />"}
        l.Ds.DtId = 7601
        l.AddListFld(New CESType_ListFld() With {.FldId = 1, .FldName = "DeptNo", .DispName = "No"})
        l.AddListFld(New CESType_ListFld() With {.FldId = 2, .FldName = "DeptName", .DispName = "Name"})
        Return l
    End Function

    Private Shared ReadOnly Messages As New List(Of String)

    Private Shared Function Find(Of T As Control)(f As Form, name As String) As T
        Return DirectCast(f.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>Shows the drop-down as a cell shows it and runs act on it once it is on screen.</summary>
    Private Shared Function Drop(listFill As String, multi As Boolean, act As Action(Of Form), ByRef items As String(,),
                                 Optional mergeFill As Boolean = False, Optional separator As String = "",
                                 Optional list As ESStdList = Nothing) As DialogResult
        Dim f As New ObtaTor.frmRun_ListDropdown()
        Dim t As New Timer() With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               ' A message the dialog shows first (an error on loading) is kept and closed.
                               For Each other In Application.OpenForms.Cast(Of Form)().Where(Function(o) o IsNot f).ToArray()
                                   Messages.Add(other.Text & ":" & String.Join("|", other.Controls.Cast(Of Control)().Select(Function(c) c.Text)))
                                   other.Close()
                               Next
                               If Not (f.Modal AndAlso f.Visible) Then Return
                               t.Stop()
                               Try
                                   act(f)
                               Finally
                                   If f.Visible Then f.Close()
                               End Try
                           End Sub
        t.Start()
        Return f.ShowAndReturn(100, 100, 120, 20, "", "", "", "", "", listFill, multi, "", "", If(list, DeptList()), items, -1, mergeFill, separator)
    End Function

    Private Shared Sub ClickRow(grd As Ocx11.MyGrid, row As Integer)
        Dim e As New DataGridViewCellMouseEventArgs(1, row, 1, 1, New MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0))
        GetType(DataGridView).GetMethod("OnCellMouseClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(grd, {e})
    End Sub

    <Fact>
    Public Sub TypingNarrowsTheRowsAndAClickPicksOne()
        Dim items As String(,) = Nothing
        Dim shownRows As Integer
        Dim r = Drop("2->9", False,
                     Sub(f)
                         Dim grd = Find(Of Ocx11.MyGrid)(f, "grd")
                         Find(Of Control)(f, "txtFilter").Text = "Se"
                         shownRows = grd.RowCount
                         ClickRow(grd, 0)
                     End Sub, items)
        Assert.Empty(Messages)
        Assert.Equal(DialogResult.OK, r)
        Assert.Equal(1, shownRows)
        Assert.Equal({"Service"}, items.Cast(Of String)())
    End Sub

    <Fact>
    Public Sub CheckedRowsComeBackMergedWhenTheCellTakesOne()
        Dim items As String(,) = Nothing
        Dim r = Drop("1->5", True,
                     Sub(f)
                         Dim grd = Find(Of Ocx11.MyGrid)(f, "grd")
                         grd.Checked(0) = True
                         grd.Checked(2) = True
                         GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Find(Of Control)(f, "btnOk"), {EventArgs.Empty})
                     End Sub, items, True, ";")
        Assert.Equal(DialogResult.OK, r)
        Assert.Equal({"D1;D3"}, items.Cast(Of String)())
    End Sub

    <Fact>
    Public Sub ANumberTypedWithAGroupSeparatorNarrowsTheRowsAsText()
        Dim l As New ESStdList() With {.ExpSpec = "<spec sql=""select DeptId as [Id], DeptName as [Name] from ES_Dept where DeptId between 7601 and 7603"" />"}
        l.Ds.DtId = 7601
        l.AddListFld(New CESType_ListFld() With {.FldId = 1, .FldName = "DeptId", .DispName = "Id", .BaseType = CESEnum_BaseType.esBaseTypeNum})
        l.AddListFld(New CESType_ListFld() With {.FldId = 2, .FldName = "DeptName", .DispName = "Name"})
        Dim items As String(,) = Nothing
        Dim shownRows As Integer = -1
        Dim err As Exception = Nothing
        Drop("2->9", False,
             Sub(f)
                 Try
                     Find(Of Control)(f, "txtFilter").Text = "7,602"
                     shownRows = Find(Of Ocx11.MyGrid)(f, "grd").RowCount
                 Catch ex As Exception
                     err = ex
                 End Try
             End Sub, items, list:=l)
        Assert.Null(err)
        Assert.Equal(0, shownRows)
    End Sub
End Class
