Imports System.Reflection
Imports System.Xml

''' <summary>
''' The case book's rules on its local tables and on its print XML (XlCaseBook). A book gets its own local SQLite file
''' through XlBook.Init, as the facade's RegNewBook gives it one; no cell operator is handed in, so only what runs
''' without the sheet is driven here.
''' </summary>
Public Class CaseBookTests
    Private Shared Function NewBook(kk As String) As XlCaseBook
        Dim book As New XlCaseBook()
        book.Init("casebook-" & Guid.NewGuid().ToString("N"), Nothing)
        book.KK = kk
        Return book
    End Function

    Private Shared Function LocalDb(book As XlCaseBook) As IDBAccessor
        Return CType(GetType(XlBook).GetField("m_oDbaLocal", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(book), IDBAccessor)
    End Function

    Private Shared Sub Exec(db As IDBAccessor, sql As String)
        Assert.True(db.ExecSql(sql), db.errDescription)
    End Sub

    ''' <summary>Calls one of the book's private steps; an error it raises comes out as itself.</summary>
    Private Shared Function CallStep(book As XlCaseBook, name As String, ParamArray args() As Object) As Object
        Try
            Return GetType(XlCaseBook).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(book, args)
        Catch ex As TargetInvocationException
            Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
            Throw
        End Try
    End Function

    ''' <summary>A picture value that three records share is copied twice, so each record has a row of its own (DumpPic).</summary>
    <Fact>
    Public Sub SharedPictureGetsOneCopyPerExtraRecord()
        Dim book = NewBook("K1")
        Dim db = LocalDb(book)
        Exec(db, "create table cam2 (ChK1_c7img varchar(50), ChK1_c7no varchar(50))")
        Exec(db, "insert into cam2 values ('img-1', 'N1')")
        CallStep(book, "DumpPic", New XlField With {.fldId = 7, .BaseType = CESEnum_BaseType.cePic}, "N1", 2)
        Assert.Equal(3L, CLng(db.ExecQuery("select count(*) from cam2 where ChK1_c7no = 'N1'").fields(0)))
    End Sub

    ''' <summary>A cross table's rows come with their row number first and their column number second, as the fill reads
    ''' them (ShowData_getRs for ShowData_match).</summary>
    <Fact>
    Public Sub CrossTableRowsLeadWithRowThenColumn()
        Dim book = NewBook("K1")
        Dim db = LocalDb(book)
        Exec(db, "create table ESTAB_5 (card varchar(50), fldRn int, fldCn int, f1 varchar(50))")
        Exec(db, "insert into ESTAB_5 values ('K1', 3, 2, 'a')")
        Dim t As New XlTable With {.LocalName = "ESTAB_5", .Style = CESEnum_TabStyle.cross, .FldsList = "f1"}
        Dim rs = CType(CallStep(book, "ShowData_getRs", t, "f1", False, True, 0, 0, ""), IESRecordset)
        Dim rows = CType(rs.GetRows(), Object(,))
        Assert.Equal(3, CInt(rows(0, 0)))
        Assert.Equal(2, CInt(rows(1, 0)))
    End Sub

    ''' <summary>A cross table's filled cells are stored, one row each with its rn and cn, and its empty cells are not
    ''' (Xl_getArrVForBatchIns_x_, as Xl_2_localDb_nx writes a cross table).</summary>
    <Fact>
    Public Sub CrossTableStoresItsFilledCells()
        Dim book = NewBook("K1")
        Dim db = LocalDb(book)
        Exec(db, "create table ESTAB_6 (kk varchar(50), rn int, cn int, f1 varchar(50))")
        Dim vs(2, 2) As Object
        vs(1, 1) = "a" : vs(1, 2) = "" : vs(2, 1) = Nothing : vs(2, 2) = "b"
        CallStep(book, "Xl_getArrVForBatchIns_x_", "ESTAB_6", vs, New XlField With {.LocalName = "f1", .BaseType = CESEnum_BaseType.E_BT_text}, db, False)
        Dim rows = CType(db.ExecQuery("select rn, cn, f1 from ESTAB_6 where kk = 'K1' order by rn").GetRows(), Object(,))
        Assert.Equal(2, rows.GetLength(1))
        Assert.Equal({"1", "1", "a", "2", "2", "b"}, {rows(0, 0), rows(1, 0), rows(2, 0), rows(0, 1), rows(1, 1), rows(2, 1)}.Select(Function(o) CStr(o)))
    End Sub

    ''' <summary>Hashing a field's zipped files leaves the archive free to be opened alone again (ComputeMd5, as
    ''' PreSave hashes a multi-file field).</summary>
    <Fact>
    Public Sub HashedArchiveIsReleased()
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".zip")
        Using zs As New ICSharpCode.SharpZipLib.Zip.ZipOutputStream(IO.File.Create(path))
            zs.PutNextEntry(New ICSharpCode.SharpZipLib.Zip.ZipEntry("a.txt"))
            zs.Write({1, 2, 3}, 0, 3)
        End Using
        Assert.Equal(32, NewBook("K1").ComputeMd5(path, True).Length)
        IO.File.Open(path, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None).Dispose()
    End Sub

    ''' <summary>Rows may not be deleted where a by-column table's field lies inside the deleted block (CanDeleteRC).</summary>
    <Fact>
    Public Sub DeletingRowsAroundAByColumnFieldIsRefused()
        Dim book = NewBook("K1")
        Dim t As New XlTable With {.LocalName = "ESTAB_1", .TabName = "Items", .Style = CESEnum_TabStyle.byCol, .SheetId = 1}
        Dim f As New XlField With {.LocalName = "f1", .Rng = New XlRng()}
        f.Rng.SetRng(5, 2, 5, 9, 1)
        t.AddFld(f)
        book.XlTables.Add(t)
        ' Rows 3 to 7 hold the field's row 5 in their middle; rows 6 and 7 miss it.
        Assert.ThrowsAny(Of Exception)(Sub() CallStep(book, "CanDeleteRC", CESEnum_TabStyle.byRow, 1, 3, 5))
        CallStep(book, "CanDeleteRC", CESEnum_TabStyle.byRow, 1, 6, 2)
    End Sub

    ''' <summary>Deleting the rows after row 4 keeps the print entry that stands on row 4 (ExpandTable0_cs).</summary>
    <Fact>
    Public Sub DeletingRowsKeepsTheEntryOnTheRowBefore()
        Dim book = NewBook("K1")
        Dim doc As New XmlDocument()
        doc.LoadXml("<css><cs r=""4"" r_Type=""r""/><cs r=""5"" r_Type=""r""/></css>")
        CallStep(book, "ExpandTable0_cs", doc.DocumentElement, "r", "", 4, -2, Nothing)
        Dim kept = doc.SelectNodes("//cs")
        Assert.Equal(1, kept.Count)
        Assert.Equal("4", CType(kept(0), XmlElement).GetAttribute("r"))
    End Sub

    ''' <summary>A sheet's print template keeps only that sheet's layout (Print_cutSheet).</summary>
    <Fact>
    Public Sub PrintTemplateKeepsTheSheetsOwnLayout()
        Dim book = NewBook("K1")
        Dim doc As New XmlDocument()
        doc.LoadXml("<tp><SHEET sh=""1"" tpshidx=""1""/><SHEET sh=""2"" tpshidx=""2""/></tp>")
        CallStep(book, "Print_cutSheet", doc.DocumentElement, 1)
        Dim kept = doc.SelectNodes("/tp/SHEET")
        Assert.Equal(1, kept.Count)
        Assert.Equal("1", CType(kept(0), XmlElement).GetAttribute("tpshidx"))
    End Sub

    ''' <summary>An old prompt setting with status 1 and neither colour nor font formats nothing and raises nothing
    ''' (SetWorkSectionPromptStyle_).</summary>
    <Fact>
    Public Sub PlainOldPromptSettingFormatsNothing()
        Dim book = NewBook("K1")
        CallStep(book, "SetWorkSectionPromptStyle_", "", "1,0,0", "")
    End Sub

    ''' <summary>A table whose name begins another listed table's name is not taken for it: its local rows are not
    ''' rewritten before the barcodes are made (CreBarcodeByBindChg).</summary>
    <Fact>
    Public Sub BarcodeTablesMatchWholeNamesOnly()
        Dim book = NewBook("K1")
        Dim db = LocalDb(book)
        Exec(db, "create table ESTAB_1 (kk varchar(50), f1 varchar(50))")
        Exec(db, "insert into ESTAB_1 values ('K1', 'kept')")
        Dim t As New XlTable With {.LocalName = "ESTAB_1", .Style = CESEnum_TabStyle.byRow, .SheetId = 1}
        Dim f As New XlField With {.LocalName = "f1", .Rng = New XlRng()}
        f.Rng.SetRng(3, 1, 4, 1, 1)
        t.AddFld(f)
        book.XlTables.Add(t)
        ' Only ESTAB_12 is listed. Making its barcodes stops at the core's cESM, which no test opens.
        Assert.ThrowsAny(Of Exception)(Sub() CallStep(book, "CreBarcodeByBindChg", "ESTAB_12" & vbTab & "f1", "ESTAB_12", False, Nothing))
        Assert.Equal(1L, CLng(db.ExecQuery("select count(*) from ESTAB_1 where kk = 'K1'").fields(0)))
    End Sub

    ''' <summary>The file-field list ("category:field" pairs, as the book reads it from Rt_FillProp) names whole field
    ''' ids: with "5:12" field 12 is a file field and field 1 stays a plain one, whose value the local update writes
    ''' (FldIsBase64).</summary>
    <Fact>
    Public Sub FileFieldListNamesWholeFieldIds()
        Dim book = NewBook("K1")
        book.RtId = "R1"
        book.WftId = 3
        Dim db = LocalDb(book)
        Exec(db, "create table Rt_FillProp (rtId varchar(20), fldsHasAuth varchar(50), fldsHasAutoIdBefsave varchar(50), " &
             "IndexSpec varchar(50), fldIdsHasAutoIdBeforeSave varchar(50), fldsHasBarcodeBefSave varchar(50), TId int, FldsBase64 varchar(50))")
        Exec(db, "insert into Rt_FillProp values ('R1', '*', '', '', '', '', 3, '5:12')")
        CallStep(book, "Case_FillPropFromLocal_")
        Assert.True(CBool(CallStep(book, "FldIsBase64", 12)))
        Assert.False(CBool(CallStep(book, "FldIsBase64", 1)))
    End Sub

    ''' <summary>Rows inserted at a print table's origin shift the entries after the origin, never the origin's own
    ''' (ExpandTable0's start, handed back in insertBase).</summary>
    <Fact>
    Public Sub InsertionAtTheOriginStartsAfterIt()
        Dim book = NewBook("K1")
        Dim doc As New XmlDocument()
        doc.LoadXml("<tp><canvas><cell tabName=""T"" rBegin=""5""/></canvas><tab tabId=""1"" tabName=""T"" layoutType=""1"" rBegin=""5"" rEnd=""5"" rMax=""6""/></tp>")
        Dim insertBase = 6
        Assert.True(book.ExpandTable0(doc.DocumentElement, CType(doc.SelectSingleNode("/tp/tab"), XmlElement), Nothing, 1, "r", insertBase), book.ErrDescription)
        Assert.Equal(6, insertBase)
    End Sub
End Class
