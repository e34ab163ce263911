''' <summary>Template export and import (the template opener's Export and Import: PubSelectFunc.ExportTmps' dialog
''' frmDgn_TmpExport, ImportTmps' frmDgn_TmpImport) on a saved template, as a signed-in administrator.</summary>
<Collection("ES database")>
Public Class TemplateExportTests
    Private ReadOnly db As EsDatabase

    Public Sub New(db As EsDatabase)
        Me.db = db
    End Sub

    ''' <summary>Shows dlg through show; once it is up, act drives it, and it closes. Each other window that opens meanwhile
    ''' (a message, an error) waits until it is answered: it is closed, its kind and error text kept in seen.</summary>
    Private Shared Sub Drive(dlg As Form, show As Action, act As Action, seen As List(Of String))
        Dim t As New Timer() With {.Interval = 200}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms.Cast(Of Form).Where(Function(x) x IsNot dlg).ToList()
                                   seen.Add(String.Join(": ", {f.GetType().Name}.Concat(f.Controls.Find("txtDesc", True).Select(Function(c) c.Text))))
                                   f.Close()
                               Next
                           End Sub
        AddHandler dlg.Shown, Sub()
                                  Try
                                      act()
                                  Finally
                                      dlg.Close()
                                  End Try
                              End Sub
        t.Start()
        Try
            show()
        Finally
            t.Stop()
        End Try
    End Sub

    ''' <summary>Exporting a template writes its workbook and its spec (the core's, encrypted by ESDm's ModEncrypt) into a
    ''' folder of its name; the import decrypts that spec and stops where it reads another version's spec (its template
    ''' element ESRtTable, which this version's export doesn't write).</summary>
    <Fact>
    Public Sub ExportWritesTheTemplateAndTheImportStopsAtAnotherVersionsSpec()
        Dim admin As ESUser = db.NewUserInRole("Pw-12345", "Administrators")
        Dim st As CESTypeConnState = db.As(admin)
        gModule.g_newConnState = st
        Dim users As New ESUserRepo()
        users.Connect(st, "", "")
        gModule.goUser = users.GetOne(admin.Id, Nothing, True)
        gModule.g_oEMnew = New cESM()
        gModule.g_oEMnew.Connect(st, "", "")
        Dim table As ESRtTable = Nothing
        Dim tmp As cTmp = db.NewTemplate(st, table)
        ' The template's workbook, as the designer's save stores it.
        Dim bytes As Byte() = {80, 75, 5, 6, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0}
        Dim book As String = IO.Path.Combine(IO.Path.GetTempPath(), db.Unique("book") & ".xlsx")
        IO.File.WriteAllBytes(book, bytes)
        Dim tmpRepo As New cTmpRepo()
        tmpRepo.Connect(st, "", "")
        Assert.True(tmpRepo.SaveFile(tmp.RtId, book, "", CESEnum_fileFormat.Xlsx), tmpRepo.ErrDescription)

        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), db.Unique("export")), seen As New List(Of String)
        Dim export As New frmDgn_TmpExport()
        Drive(export, Sub() export.ShowAndReturn(tmp.RtId, dir),
              Sub() CType(export.Controls.Find("cmdOk", True).Single(), Button).PerformClick(), seen)
        ' Only the export's closing message (its text is the string table's 5400).
        Assert.Equal({"MessageBoxForm"}, seen)
        Dim folder As String = IO.Path.Combine(dir, tmp.Name)
        Assert.Equal(bytes, IO.File.ReadAllBytes(IO.Path.Combine(folder, tmp.Name & ".xlsx")))
        Dim spec As String = IO.Path.Combine(folder, tmp.Name & ".xml")

        seen.Clear()
        Dim import As New frmDgn_TmpImport()
        Dim result As DialogResult
        Drive(import, Sub() result = import.ShowAndReturn(path:=spec), Sub() Return, seen)
        ' The spec was decrypted (an undecrypted one is no XML: "Root element is missing"); its template element isn't there.
        Assert.Equal({"frmPub_EchoError: Object reference not set to an instance of an object"}, seen)
        Assert.Equal(DialogResult.Cancel, result)
    End Sub
End Class
