''' <summary>The document dialogs on a repository of ESDm (files on the ClESNfs stand-in under ESNFS_ROOT), as the signed-in user
''' of gModule.g_newConnState.</summary>
<Collection("ES database")>
Public Class DocumentDialogTests
    Private ReadOnly db As EsDatabase

    Public Sub New(db As EsDatabase)
        Me.db = db
        Environment.SetEnvironmentVariable("ESNFS_ROOT", IO.Path.Combine(IO.Path.GetTempPath(), "VeltaVia.Tests.nfs"))
    End Sub

    ''' <summary>Signs a new user in: gModule.g_newConnState, goUser and the rights g_oAclRule, as the client's login sets them.</summary>
    Friend Shared Function SignIn(db As EsDatabase) As CESTypeConnState
        Static n As Integer = 990000 + New Random().Next(9999) * 10
        n += 1
        gModule.goUser = New ESUser With {.Id = n, .Login = db.Unique("u"), .Name = "User " & n}
        gModule.g_oAclRule = New CESType_AclRule()
        gModule.g_newConnState = db.As(gModule.goUser)
        Return gModule.g_newConnState
    End Function

    ''' <summary>Signs a new user in and gives a repository of theirs with one document checked out.</summary>
    Private Function CheckedOutDocument(ByRef work As String) As DmDoc
        Dim doc As DmDoc = AddedDocument(work)
        Assert.True(doc.CheckOut(IO.Path.Combine(work, "out").Replace("/", "\")), doc.ErrDescription)
        Return doc
    End Function

    ''' <summary>Signs a new user in and gives a repository of theirs with one document added from the folder work.</summary>
    Private Function AddedDocument(ByRef work As String) As DmDoc
        Dim st As CESTypeConnState = SignIn(db)
        IO.Directory.CreateDirectory(ClESNfs.NFS_Cmd.LocalPath("D:\dm"))
        Dim repo As New DmRepository(st)
        repo.Init(0, 0, db.Unique("Repo"), "127.0.0.1", 7777, "nfs", "", "D:\dm\" & db.Unique("repo"))
        Assert.True(repo.Save(), repo.ErrDescription)
        work = IO.Path.Combine(IO.Path.GetTempPath(), db.Unique("VeltaVia.Tests.work"))
        IO.Directory.CreateDirectory(work)
        IO.File.WriteAllText(IO.Path.Combine(work, "spec.txt"), "first")
        Dim doc As New DmDoc(st)
        doc.Init(0, 0, repo.repositoryId, repo.folderId, "Spec", "spec.txt")
        Assert.True(doc.Add(IO.Path.Combine(work, "spec.txt").Replace("/", "\")), doc.ErrDescription)
        Assert.True(doc.GetOne(doc.docId), doc.ErrDescription)
        Return doc
    End Function

    <Fact>
    Public Sub CancellingACheckOutMakesTheDocumentReadOnlyAgain()
        Dim work As String = Nothing
        Dim doc As DmDoc = CheckedOutDocument(work)
        Dim dlg As New frmDm_CancelCheckOut()
        AddHandler dlg.Shown, Sub() CType(dlg.Controls.Find("btnOk", True).Single(), Button).PerformClick()
        Assert.Equal(DialogResult.OK, dlg.ShowAndReturn(0, CStr(doc.docId)))

        Dim after As New DmDoc(gModule.g_newConnState)
        Assert.True(after.GetOne(doc.docId), after.ErrDescription)
        Assert.Equal(CInt(CESENUM_DMDOC_STATE.kDmDocStateReadonly), after.state)
        Assert.True(New IO.FileInfo(IO.Path.Combine(work, "out", "spec.txt")).IsReadOnly)
    End Sub

    <Fact>
    Public Sub CheckingInListsTheUsersCheckOutAndStoresTheNextRevision()
        Dim work As String = Nothing
        Dim doc As DmDoc = CheckedOutDocument(work)
        IO.File.WriteAllText(doc.localPath.Replace("\", "/"), "second")
        Dim listed As Integer
        Dim dlg As New frmDm_CheckIn()
        AddHandler dlg.Shown, Sub()
                                  listed = CType(dlg.Controls.Find("grdCheckInDocs", True).Single(), DataGridView).Rows.Count
                                  dlg.Controls.Find("txtCheckInMessage", True).Single().Text = "second draft"
                                  CType(dlg.Controls.Find("btnOk", True).Single(), Button).PerformClick()
                              End Sub
        Assert.Equal(DialogResult.OK, dlg.ShowAndReturn(0, CStr(doc.docId), doc.repositoryId))
        Assert.Equal(1, listed)

        Dim after As New DmDoc(gModule.g_newConnState)
        Assert.True(after.GetOne(doc.docId), after.ErrDescription)
        Assert.Equal(doc.revision + 1, after.revision)
        Assert.Equal(CInt(CESENUM_DMDOC_STATE.kDmDocStateReadonly), after.state)
        Dim copy As String = IO.Path.Combine(work, "copy")
        Assert.True(after.DownLoad(copy.Replace("/", "\"), False, True), after.ErrDescription)
        Assert.Equal("second", IO.File.ReadAllText(IO.Path.Combine(copy, "spec.txt")))
    End Sub

    ''' <summary>Checking out listed documents (frmDm_DmCheckOut) with every row unticked: the dialog says there is nothing to
    ''' check out, and OK can be pressed again.</summary>
    <Fact>
    Public Sub CheckOutWithNoRowTickedLeavesOkUsable()
        Dim work As String = Nothing
        Dim doc As DmDoc = AddedDocument(work)
        Assert.True(DMConst.g_oDmsetting.SetWorkDir(work), DMConst.g_oDmsetting.errDescription)
        Dim dlg As New frmDm_DmCheckOut()
        Dim said As String = Nothing, okEnabled As Boolean
        AddHandler dlg.Shown, Sub()
                                  dlg.grdDepend.Checked(0) = False
                                  said = DesignerDialogTests.AnswerBox(Sub() dlg.btnOk.PerformClick(), DialogResult.OK)
                                  okEnabled = dlg.btnOk.Enabled
                                  dlg.Close()
                              End Sub
        Dim watch As New DialogWatch()
        dlg.ShowAndReturn(2, 0, CStr(doc.docId))
        Assert.Empty(watch.Seen)
        Assert.Contains("没有可检出的文档", said)
        Assert.True(okEnabled)
    End Sub

    ''' <summary>A repository's description (frmDm_DMRepositoryProp) at its 500 characters takes no more typed characters, while
    ''' its name is short.</summary>
    <Fact>
    Public Sub RepositoryDescriptionTakesNoMoreThan500Characters()
        Dim work As String = Nothing
        Dim doc As DmDoc = AddedDocument(work)
        Dim dlg As New frmDm_DMRepositoryProp()
        Dim typed As Char
        AddHandler dlg.Shown, Sub()
                                  dlg.txtDMDesc.Text = New String("d"c, 500)
                                  Dim key As New KeyPressEventArgs("x"c)
                                  GetType(Control).GetMethod("OnKeyPress", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(dlg.txtDMDesc, {key})
                                  typed = key.KeyChar
                                  dlg.Close()
                              End Sub
        Dim watch As New DialogWatch()
        dlg.ShowAndReturn(doc.repositoryId, "")
        Assert.Empty(watch.Seen)
        Assert.Equal(Convert.ToChar(0), typed)
    End Sub

    ''' <summary>Choosing the program to open a document with (frmDm_SelectOpenApp, on the file utility's list as DMCode
    ''' hands it on): the programs under the recommended and the other heading; the one picked gives its kind and command.</summary>
    <Fact>
    Public Sub ChosenProgramGivesItsKindAndCommand()
        Dim apps As String = "<Items><Item sAppName=""/opt/draw"" iAppType=""3"" iAppIsOpen=""1""/>" &
                             "<Item sAppName=""/opt/edit"" iAppType=""0"" iAppIsOpen=""0""/></Items>"
        Dim dlg As New frmDm_SelectOpenApp()
        Dim headings As New List(Of String)
        Dim t As New Timer() With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               If Not dlg.Visible Then Return
                               t.Stop()
                               headings.Add(dlg.tvw.GetNode("Other0").Parent.Name)
                               headings.Add(dlg.tvw.GetNode("Other1").Parent.Name)
                               dlg.tvw.SelectedNode = dlg.tvw.GetNode("Other0")
                               CType(dlg.Controls.Find("btnOk", True).Single(), Button).PerformClick()
                           End Sub
        t.Start()
        Dim watch As New DialogWatch()
        Dim docType As CESEnum_CaxDocType = CESEnum_CaxDocType.kCaxTypeUnknown, command As String = ""
        Assert.True(dlg.ShowAndReturn("plan.dwg", apps, docType, command))
        Assert.Empty(watch.Seen)
        Assert.Equal({"Recommended", "Other"}, headings)
        Assert.Equal(3, CInt(docType))
        Assert.Equal("/opt/draw", command)
    End Sub

    ''' <summary>A program whose icon file (sAppIcon) holds an image of the tree's icon size with fewer colours than an image
    ''' of another size: the tree shows the image of its own size.</summary>
    <Fact>
    Public Sub ProgramsIconOfTheTreesSizeIsShown()
        Dim dlg As New frmDm_SelectOpenApp()
        Dim size As Integer = dlg.img.ImageSize.Width
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), db.Unique("draw") & ".ico")
        IO.File.WriteAllBytes(file, Ico({size * 2, 32, Drawing.Color.Red.ToArgb()}, {size, 4, Drawing.Color.Blue.ToArgb()}))
        Dim apps As String = "<Items><Item sAppName=""/opt/draw"" iAppType=""3"" iAppIsOpen=""1"" sAppIcon=""" & file & """/></Items>"
        Dim shown As Drawing.Color
        AddHandler dlg.Shown, Sub()
                                  shown = CType(dlg.img.Images("icon0"), Drawing.Bitmap).GetPixel(size \ 2, size \ 2)
                                  dlg.Close()
                              End Sub
        Dim watch As New DialogWatch()
        dlg.ShowAndReturn("plan.dwg", apps, CESEnum_CaxDocType.kCaxTypeUnknown, "")
        Assert.Empty(watch.Seen)
        Assert.Equal(Drawing.Color.Blue.ToArgb(), shown.ToArgb())
    End Sub

    ''' <summary>An .ico file of square images, each given as {size, the bit count its directory entry names, an ARGB colour
    ''' filling it}; the pixels themselves are 32-bit.</summary>
    Private Shared Function Ico(ParamArray images As Integer()()) As Byte()
        Dim head As New IO.MemoryStream(), data As New IO.MemoryStream()
        Dim w As New IO.BinaryWriter(head), d As New IO.BinaryWriter(data)
        w.Write(CShort(0)) : w.Write(CShort(1)) : w.Write(CShort(images.Length))
        For Each image As Integer() In images
            Dim size As Integer = image(0), start As Long = data.Length
            d.Write(40) : d.Write(size) : d.Write(size * 2) : d.Write(CShort(1)) : d.Write(CShort(32))
            d.Write(New Byte(23) {})
            For p As Integer = 1 To size * size
                d.Write(image(2))
            Next
            d.Write(New Byte(((size + 31) \ 32) * 4 * size - 1) {})
            w.Write(CByte(size)) : w.Write(CByte(size)) : w.Write(CByte(If(image(1) < 8, 1 << image(1), 0))) : w.Write(CByte(0))
            w.Write(CShort(1)) : w.Write(CShort(image(1))) : w.Write(CInt(data.Length - start)) : w.Write(CInt(start))
        Next
        Dim offset As Integer = 6 + 16 * images.Length
        Dim bytes As Byte() = head.ToArray()
        For i As Integer = 0 To images.Length - 1
            BitConverter.GetBytes(BitConverter.ToInt32(bytes, 6 + 16 * i + 12) + offset).CopyTo(bytes, 6 + 16 * i + 12)
        Next
        Return bytes.Concat(data.ToArray()).ToArray()
    End Function
End Class
