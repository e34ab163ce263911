''' <summary>Template export and import (the template opener's Export and Import: PubSelectFunc.ExportTmps' dialog
''' frmDgn_TmpExport, ImportTmps' frmDgn_TmpImport) on a saved template, as a signed-in administrator.</summary>
<Collection("ES database")>
Public Class TemplateExportTests
    Private ReadOnly db As EsDatabase

    Public Sub New(db As EsDatabase)
        Me.db = db
    End Sub

    ''' <summary>Exporting a template with its data writes its workbook, its spec (the core's, encrypted by ESDm's
    ''' ModEncrypt) and its records (through the add-in's operator on the host) into a folder of its name (the
    ''' administrator's template list: the user as the facade loads it); once the template is deleted, the import of that
    ''' spec with its data (picked, OK) makes it again: its number and name, its workbook, its table with its fields and
    ''' record, its rule and its workflow.</summary>
    <Fact>
    Public Sub ExportedTemplateIsImportedBackAfterItsDeletion()
        Dim admin As ESUser = db.NewUserInRole("Pw-12345", "Administrators")
        Dim st As CESTypeConnState = db.As(admin)
        ' The add-in loaded by its host, signed in behind the licence as the desktop client signs it in: the facade's
        ' operator is the add-in's xlOperator on that host.
        Dim addIn As Microsoft.Office.Core.COMAddIn = Nothing
        JalbeLia.Tests.AddinTests.StartHost(addIn)
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("Software\Microsoft\Office\Excel\Addins\JalbeLia.Connect")
        Assert.True(CType(addIn.Object, JalbeLia.Connect).outerLogin(New JalbeLia.Tests.AddinTests.SignedInClient(st)))
        Dim table As ESRtTable = Nothing
        Dim tmp As cTmp = db.NewTemplate(st, table)
        ' A record of its table, as a case's save writes it.
        EsDatabase.Exec(db.Dba(), String.Format("insert into {1} (ExcelServerRcId, ExcelServerRtId, ExcelServerRn, ExcelServerCn, Item) values ('rc{0}', '{0}', 1, 1, 'Bolts')", tmp.RtId, table.Name))
        ' The template's workbook, as the designer's save stores it.
        Dim bytes As Byte() = {80, 75, 5, 6, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0}
        Dim book As String = IO.Path.Combine(IO.Path.GetTempPath(), db.Unique("book") & ".xlsx")
        IO.File.WriteAllBytes(book, bytes)
        Dim tmpRepo As New cTmpRepo()
        tmpRepo.Connect(st, "", "")
        Assert.True(tmpRepo.SaveFile(tmp.RtId, book, "", CESEnum_fileFormat.Xlsx), tmpRepo.ErrDescription)
        ' A rule and a workflow of one task, as the rule dialog and the workflow designer save them.
        Dim rules As New cRuleInsDTRepo()
        rules.Connect(st, "", "")
        Assert.True(rules.Add(New cRuleInsDT With {.RtId = tmp.RtId, .RuleName = "Stamp", .Op = "1", .RuleType = ESBasic.RuleConfigExp.Enum_RuleType.eRuleUser}), rules.ErrDescription)
        Dim wf As New cWorkflow With {.RtId = tmp.RtId, .PName = "Approval", .Enable = True}
        wf.AddTask(New cWfTask With {.TType = cWfTask.LaunchTaskMode, .TName = "Fill in"})
        Dim wfRepo As New cWorkflowRepo()
        wfRepo.Connect(st, "", "")
        Assert.True(wfRepo.Save(wf), wfRepo.ErrDescription)

        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), db.Unique("export")), seen As New List(Of String)
        Dim export As New frmDgn_TmpExport()
        DesignerDialogTests.Drive(export, Sub() export.ShowAndReturn(tmp.RtId, dir),
              Sub()
                  CType(export.Controls.Find("chkData", True).Single(), CheckBox).Checked = True
                  CType(export.Controls.Find("cmdOk", True).Single(), Button).PerformClick()
              End Sub, seen)
        ' Only the export's closing message.
        Assert.Equal({": 导出完成。: OK"}, seen)
        Dim folder As String = IO.Path.Combine(dir, tmp.Name)
        Assert.Equal(bytes, IO.File.ReadAllBytes(IO.Path.Combine(folder, tmp.Name & ".xlsx")))

        ' Deleted as the template opener deletes a template.
        Assert.True(gModule.g_oEMnew.DelTmpData(tmp.RtId), gModule.g_oEMnew.ErrDescription)
        Assert.True(tmpRepo.Delete(tmp.RtId), tmpRepo.ErrDescription)
        seen.Clear()
        Dim import As New frmDgn_TmpImport()
        Dim result As DialogResult
        Dim failed As String = Nothing, results As New List(Of String)
        DesignerDialogTests.Drive(import, Sub() result = import.ShowAndReturn(path:=IO.Path.Combine(folder, tmp.Name & ".xml").Replace("/", "\")),
              Sub()
                  CType(import.Controls.Find("chkImportData", True).Single(), CheckBox).Checked = True
                  CType(import.Controls.Find("cmdOk", True).Single(), Button).PerformClick()
                  failed = import.Controls.Find("txtErr", True).Single().Text
                  Dim grd As Ocx11.MyGrid = CType(import.Controls.Find("grdResult", True).Single(), Ocx11.MyGrid)
                  results.AddRange(Enumerable.Range(0, grd.RowCount).Select(Function(i) CStr(grd.Rows(i).Cells(0).Value)))
              End Sub, seen)
        ' Its closing message only, and no step failed (the dialog's error page); the result lines name the template by
        ' its number.
        Assert.True(seen.SequenceEqual({": 图档导入完成。: OK"}), String.Join(" ## ", seen))
        Assert.Contains("导入图档 [" & tmp.No & "] 的工作流", results)
        Assert.Equal("", failed)
        Assert.Equal(DialogResult.OK, result)
        Dim back As cTmp = tmpRepo.GetOne(tmp.No, CESEnum_KeyName.No, False)
        Assert.True(back IsNot Nothing, tmpRepo.ErrDescription)
        Assert.Equal(tmp.Name, back.Name)
        Dim path As String = ""
        Assert.True(tmpRepo.GetTmpFile(back.RtId, path, "", CESEnum_fileFormat.Xlsx), tmpRepo.ErrDescription)
        Assert.Equal(bytes, IO.File.ReadAllBytes(path))
        Dim tables As New ESRtTableRepo()
        tables.Connect(st, "", "")
        Dim imported As ESRtTable = tables.GetAll(back.RtId).Item(table.Name)
        Assert.True(imported.Created)
        Assert.Equal({"Item"}, imported.Fields.Cast(Of ESRtField).Select(Function(f) f.Name))
        Dim data As New IDBAccessor()
        Assert.True(tables.GetRtData(data, back.RtId, tables.GetAll(back.RtId)), tables.ErrDescription)
        Dim rs As IESRecordset = data.get_rsListItem(0)
        Assert.Equal(1, rs.rowCount)
        Assert.Equal("Bolts", rs.fields(0, ""))
        Dim filter As New CESType_FilterRule With {.rtIds = back.RtId}
        Dim ruleRepo As New cRuleBaseRepo()
        ruleRepo.Connect(st, "", "")
        Assert.Equal({"Stamp"}, ruleRepo.GetAll(filter).Cast(Of cRuleBase).Select(Function(r) r.RuleName))
        Dim wfBack As cWorkflow = wfRepo.GetOne(back.RtId)
        Assert.Equal("Approval", wfBack.PName)
        Assert.Equal({"Fill in"}, wfBack.Tasks.Cast(Of cWfTask).Select(Function(t) t.TName))
    End Sub
End Class
