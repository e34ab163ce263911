''' <summary>The client's settings.xml (SettingXmlHelper): a dialog's place and size kept for each user of a server and
''' application, the default folders of the file dialogs kept for the machine.</summary>
<Collection("ES database")>
Public Class SettingsTests
    Private ReadOnly db As EsDatabase

    Public Sub New(db As EsDatabase)
        Me.db = db
    End Sub

    <Fact>
    Public Sub DialogSizeIsRestoredForItsUserOnlyAndFoldersForAll()
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), db.Unique("VeltaVia.Tests.settings"))
        IO.Directory.CreateDirectory(dir)
        IO.File.WriteAllText(IO.Path.Combine(dir, "settings.xml"), "<Settings/>")
        SettingXmlHelper.SetAppPath(dir)

        DocumentDialogTests.SignIn(db)
        Dim frm As New frmRun_PrePrint() With {.Width = 517, .Height = 333}
        SettingXmlHelper.SaveFormSettingsXml(frm, "rt1")
        SettingXmlHelper.SetDftPath(CESEnum_pathType.ExportTmpPath, "/srv/exports")
        Dim again As New frmRun_PrePrint()
        SettingXmlHelper.LoadFormSettingsXml(again, "rt1")
        Assert.Equal(517, again.Width)
        Assert.Equal(333, again.Height)

        DocumentDialogTests.SignIn(db)
        Dim other As New frmRun_PrePrint()
        Dim width As Integer = other.Width
        SettingXmlHelper.LoadFormSettingsXml(other, "rt1")
        Assert.Equal(width, other.Width)
        Assert.Equal("/srv/exports", SettingXmlHelper.GetDftPath(CESEnum_pathType.ExportTmpPath))
        Assert.Equal("", SettingXmlHelper.GetDftPath(CESEnum_pathType.ImportTmpPath))
    End Sub

    <Fact>
    Public Sub ListTreeExpandStatusIsReadBack()
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), db.Unique("VeltaVia.Tests.settings"))
        IO.Directory.CreateDirectory(dir)
        IO.File.WriteAllText(IO.Path.Combine(dir, "settings.xml"), "<Settings/>")
        SettingXmlHelper.SetAppPath(dir)
        Dim st As CESTypeConnState = DocumentDialogTests.SignIn(db)

        SettingXmlHelper.SetStdListTreeExpandStatus(st.loginInfo.userId, 7, 1)
        SettingXmlHelper.SetStdListTreeExpandStatus(st.loginInfo.userId, 7, 1)
        Assert.Equal(1, SettingXmlHelper.GetStdListTreeExpandStatus(st.loginInfo.userId, 7))
        Dim saved As New System.Xml.XmlDocument()
        saved.Load(IO.Path.Combine(dir, "settings.xml"))
        Assert.Equal(1, saved.SelectNodes("//Std").Count)
    End Sub
End Class
