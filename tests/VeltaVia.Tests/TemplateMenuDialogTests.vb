''' <summary>The template, table and dictionary dialogs that CMControl's menus open, each through the CMControl call the
''' menu makes, on a saved template, as the signed-in designer.</summary>
<Collection("ES database")>
Public Class TemplateMenuDialogTests
    Private ReadOnly db As EsDatabase

    Public Sub New(db As EsDatabase)
        Me.db = db
    End Sub

    ''' <summary>Each dialog opens (its designer and its Load run), and a timer closes it again as a user would; the
    ''' forms it saw are noted, an error box with its text.</summary>
    <Fact>
    Public Sub MenuDialogsOpenOnASavedTemplate()
        Dim st As CESTypeConnState = DocumentDialogTests.SignIn(db)
        Dim table As ESRtTable = Nothing
        Dim tmp As cTmp = db.NewTemplate(st, table)
        Dim seen As New List(Of String)
        Dim closer As New Timer With {.Interval = 300}
        AddHandler closer.Tick, Sub()
                                    For Each f As Form In Application.OpenForms.Cast(Of Form).Reverse().ToList()
                                        seen.Add(f.GetType().Name & If(f.GetType().Name.StartsWith("frmPub_Echo"), ": " & String.Join(" | ", f.Controls.Find("txtDesc", True).Select(Function(c) c.Text)), ""))
                                        f.Close()
                                    Next
                                End Sub
        Dim opened = Function(open As Action) As String
                         seen.Clear()
                         Try
                             open()
                         Catch ex As Exception
                             seen.Add(ex.GetType().Name & ": " & ex.Message)
                         End Try
                         Return String.Join(", ", seen.Distinct())
                     End Function
        closer.Start()
        Dim name As String = tmp.Name, rtId As String = tmp.RtId, isNew As Boolean, file As String = ""
        Dim classId, superId As Integer, className As String = "", ids As String = "", names As String = "", kind As Integer
        Dim opens As New Dictionary(Of String, String) From {
            {"TmpSaveAs", opened(Sub() CMControl.TmpSaveAs(tmp.RtId, ""))},
            {"TmpOpen", opened(Sub() CMControl.TmpOpen(isNew, rtId, name, file, CESEnum_fileFormat.Xlsx))},
            {"TmpSaveChoice", opened(Sub() CMControl.TmpSaveChoice(tmp.Name, False, 16, "", False, "", False, CESEnum_fileFormat.Xlsx, Enum_ESCBase.CESEnum_SaveChoice.eChoiceCancel))},
            {"EditClass", opened(Sub() CMControl.EditClass(classId, superId, className))},
            {"EditStdClass", opened(Sub() CMControl.EditStdClass(0, 0, CESEnum_StdType.stdDropdown))},
            {"EditAutoId", opened(Sub() CMControl.EditAutoId())},
            {"EditDropdown", opened(Sub() CMControl.EditDropdown())},
            {"EditTree", opened(Sub() CMControl.EditTree())},
            {"EditList", opened(Sub() CMControl.EditList())},
            {"SelectTmpClass", opened(Sub() CMControl.SelectTmpClass(classId, className, className, False))},
            {"SelectTable", opened(Sub() CMControl.SelectTable())},
            {"SelectStds", opened(Sub() CMControl.SelectStds(False, False, ids, names, kind, "", ""))}
        }
        closer.Stop()
        Assert.Equal(New Dictionary(Of String, String) From {
{"TmpSaveAs", "frmDgn_TmpSaveAs"}, {"TmpOpen", "frmDgn_TmpOpen"},
            {"TmpSaveChoice", "frmDgn_TmpSave"}, {"EditClass", "frmDgn_TmpClass"}, {"EditStdClass", "frmAdm_StdClass"},
            {"EditAutoId", "frmAdm_StdAutoId"}, {"EditDropdown", "frmAdm_StdDropdown"}, {"EditTree", "frmAdm_StdTree"},
            {"EditList", "frmAdm_StdList"}, {"SelectTmpClass", "frmDgn_selectTmpClass"},
            {"SelectTable", "frmAdm_StdDropDown_SelTable"}, {"SelectStds", "frmDgn_SelectStd"}}, opens)
    End Sub
End Class
