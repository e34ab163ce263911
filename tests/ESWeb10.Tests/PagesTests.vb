Imports System.IO
Imports Xunit

''' <summary>The site's pages behind the login, opened in-process (PageHost) as the administrator.</summary>
<Collection("site")>
Public Class PagesTests
    Private ReadOnly m_site As AppSite

    Public Sub New(site As AppSite)
        m_site = site
    End Sub

    ''' <summary>Every page's markup compiles against its class and the page answers.</summary>
    <Fact>
    Public Sub EveryPageOpens()
        m_site.Pages.LogIn(AppSite.AppDb, 1)
        Dim failed As New List(Of String)
        For Each f As String In Markup(m_site.Root)
            Dim page As String = m_site.Pages.Open(f)
            If page.Contains("ParseException") OrElse page.Contains("CompilationException") OrElse page.Contains("HttpCompileException") Then failed.Add(f & ": " & page.Substring(0, Math.Min(600, page.Length)))
        Next
        Assert.True(failed.Count = 0, String.Join(vbLf & vbLf, failed))
    End Sub

    ''' <summary>The pages' markup (path from the web root) in the web root and its folders, a folder linked under a second
    ''' name (main, Sa) and a page's second name (Appfunc/doing.aspx …) counted once.</summary>
    Private Shared Function Markup(root As String) As List(Of String)
        Dim pages As New List(Of String)
        For Each dir As String In {root}.Concat(Directory.GetDirectories(root))
            If dir <> root AndAlso (File.GetAttributes(dir).HasFlag(FileAttributes.ReparsePoint) OrElse {"bin", "obj", "ESWeb10"}.Contains(Path.GetFileName(dir))) Then Continue For
            For Each f As String In Directory.GetFiles(dir, "*.aspx")
                If Not File.GetAttributes(f).HasFlag(FileAttributes.ReparsePoint) Then pages.Add(f.Substring(root.Length + 1))
            Next
        Next
        Return pages
    End Function

    ''' <summary>Every link and redirect of the site (Links.txt: the code that writes it, the page that opens it, the targets as
    ''' written) resolves, from that page's folder and in the link's own case, to a markup file: Mono 6.8 keeps the paths
    ''' case-sensitive under the start script's MONO_IOMAP=all.</summary>
    <Fact>
    Public Sub EveryLinkOpensAPage()
        Dim failed As New List(Of String)
        For Each line As String In File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Links.txt"))
            If line.StartsWith("#") OrElse line = "" Then Continue For
            Dim cells As String() = line.Split(vbTab(0))
            Dim code As String = File.ReadAllText(Path.Combine(m_site.Root, "ESWeb10", "ESWeb10", cells(0)))
            Dim cls As String = Text.RegularExpressions.Regex.Match(code, "Class (\w+)").Groups(1).Value
            Dim from As String = Path.Combine(m_site.Root, cells(1))
            If Not File.Exists(from) OrElse (code.Contains("Inherits ESBasePage") AndAlso Not File.ReadAllText(from).Contains("ESWeb10.ESWeb10." & cls & """")) Then failed.Add(cells(1) & " is not the markup of " & cls)
            For Each target As String In cells.Skip(2)
                Dim url As New Uri(New Uri("http://site/" & cells(1)), target.Replace("~/", "/"))
                If Not Text.RegularExpressions.Regex.IsMatch(code, "[""'=]" & Text.RegularExpressions.Regex.Escape(target)) Then failed.Add(cells(0) & " writes no " & target)
                If Not File.Exists(m_site.Root & url.AbsolutePath) Then failed.Add(cells(1) & ": " & target & " opens no markup")
            Next
        Next
        Assert.True(failed.Count = 0, String.Join(vbLf, failed))
    End Sub

    ''' <summary>createPdfFile.aspx turns an exported spreadsheet of the site's chart folder into a PDF (dropping the
    ''' spreadsheet for a PDF-only export), and leaves a folder outside the chart folder as it is.</summary>
    <Fact>
    Public Sub AnExportIsTurnedIntoAPdfInTheChartFolderOnly()
        m_site.Pages.LogIn(AppSite.AppDb, 1)
        Dim outside As String = Path.Combine(Path.GetDirectoryName(m_site.Root), "exports")
        For Each dir As String In {Path.Combine(m_site.Root, "chart", "pdf"), outside}
            Directory.CreateDirectory(dir)
            Using book As New NPOI.HSSF.UserModel.HSSFWorkbook(), f As FileStream = File.Create(Path.Combine(dir, "Orders(1).xls"))
                book.CreateSheet("Orders").CreateRow(0).CreateCell(0).SetCellValue("Item")
                book.Write(f)
            End Using
            m_site.Pages.Open("createPdfFile.aspx?name=Orders&num=1&fileType=1&userPath=" & Uri.EscapeDataString(dir), xhr:=True)
        Next
        Assert.True(File.Exists(Path.Combine(m_site.Root, "chart", "pdf", "Orders(1).pdf")) AndAlso Not File.Exists(Path.Combine(m_site.Root, "chart", "pdf", "Orders(1).xls")))
        Assert.True(File.Exists(Path.Combine(outside, "Orders(1).xls")) AndAlso Not File.Exists(Path.Combine(outside, "Orders(1).pdf")))
    End Sub

    ''' <summary>createExcelFile.aspx fills the template's workbook of the chart folder into the user's export folder and
    ''' moves the files of the form's links (named by their place in the chart folder) beside it.</summary>
    <Fact>
    Public Sub AnExportTakesItsLinkedFilesIntoTheExportFolder()
        m_site.Pages.LogIn(AppSite.AppDb, 1)
        Using book As New NPOI.HSSF.UserModel.HSSFWorkbook(), f As FileStream = File.Create(Path.Combine(m_site.Root, "chart", "OrdersTmp.xls"))
            book.CreateSheet("Orders").CreateRow(0).CreateCell(0).SetCellValue("Item")
            book.Write(f)
        End Using
        Dim link As String = Path.Combine(m_site.Root, "chart", "links", "L8_Terms.txt")
        Directory.CreateDirectory(Path.GetDirectoryName(link))
        File.WriteAllText(link, "Terms")
        Dim answer As String = m_site.Pages.Open("RequestUrl/createExcelFile.aspx?tmpFileName=OrdersTmp.xls&name=Orders&num=1&fileType=0&picFiles=&rcSpec=" &
            Uri.EscapeDataString(Uri.EscapeDataString("<rc><d/></rc>")) & "&tpSpec=" & Uri.EscapeDataString(Uri.EscapeDataString("<tp><ts/></tp>")) & "&linkFiles=" & Uri.EscapeDataString(link), xhr:=True)
        Assert.True(answer.Contains("""isOk"":true"), answer)
        Assert.False(File.Exists(link))
        Assert.Single(Directory.GetFiles(Path.Combine(m_site.Root, "chart"), "L8_Terms.txt", SearchOption.AllDirectories))
    End Sub

    ''' <summary>FileUpload.aspx deletes a cell's uploaded file from the chart folder.</summary>
    <Fact>
    Public Sub AnUploadedFileIsDeleted()
        m_site.Pages.LogIn(AppSite.AppDb, 1)
        File.WriteAllText(Path.Combine(m_site.Root, "chart", "r9_Terms.txt"), "Terms")
        Dim answer As String = m_site.Pages.Open("RequestUrl/FileUpload.aspx?k=kk9", "file=r9_Terms.txt&OpType=DeleteFile&ExtraParas=r9%7C0-1-2", xhr:=True)
        Assert.True(answer.Contains("""isOk"":true") AndAlso Not File.Exists(Path.Combine(m_site.Root, "chart", "r9_Terms.txt")), answer)
    End Sub

    ''' <summary>delFile.aspx deletes the file of the chart folder that it is given.</summary>
    <Fact>
    Public Sub AChartFileIsDeleted()
        m_site.Pages.LogIn(AppSite.AppDb, 1)
        File.WriteAllText(Path.Combine(m_site.Root, "chart", "d9_Terms.txt"), "Terms")
        Dim answer As String = m_site.Pages.Open("RequestUrl/delFile.aspx?sfN=d9_Terms.txt", xhr:=True)
        Assert.True(answer.Contains("""isOk"":true") AndAlso Not File.Exists(Path.Combine(m_site.Root, "chart", "d9_Terms.txt")), answer)
    End Sub

    ''' <summary>FilesView.aspx shows a file of the chart folder (a link's file, as ExcelView.GetPicFileToLocal names it) by
    ''' unpacking it into the user's folder of the cell, and unpacks no file from outside the chart folder.</summary>
    <Fact>
    Public Sub FilesViewUnpacksFilesOfTheChartFolderOnly()
        m_site.Pages.LogIn(AppSite.AppDb, 1)
        File.WriteAllText(Path.Combine(m_site.Root, "chart", "L7_Orders.txt"), "Item")
        File.WriteAllText(Path.Combine(m_site.Root, "Orders.txt"), "Item")
        m_site.Pages.Open("Appfunc/FilesView.aspx?k=fv1&ps=0-1-1&p=../chart/L7_Orders.txt")
        m_site.Pages.Open("Appfunc/FilesView.aspx?k=fv2&ps=0-1-1&p=../Orders.txt")
        Dim unpacked = Function(kk As String) Directory.GetFiles(Path.Combine(m_site.Root, "chart"), "Orders.txt", SearchOption.AllDirectories).Any(Function(f) f.Contains(kk & "_0-1-1"))
        Assert.True(unpacked("fv1"))
        Assert.False(unpacked("fv2"))
    End Sub

    ''' <summary>The network disk's folders (NfsWrapper, as netdisk.aspx makes it from the user's folders) take a relative part
    ''' with or without its leading separator as the same path inside the folder.</summary>
    <Fact>
    Public Sub ANetDiskPathWithoutALeadingSeparatorStaysInItsFolder()
        Dim share As String = "D:\esweb10-" & Guid.NewGuid().ToString("N").Substring(0, 8) & "\share"
        Directory.CreateDirectory(ClESNfs.NFS_Cmd.LocalPath(share & "\sub"))
        File.WriteAllText(Path.Combine(ClESNfs.NFS_Cmd.LocalPath(share & "\sub"), "a.txt"), "a")
        Dim nfs As New Global.ESWeb10.ESWeb10.NfsWrapper(New CESTypeConnState With {.server = "127.0.0.1", .port = 1})
        nfs.InitServerList("<folders><folder name='docs' path='" & share & "' server='127.0.0.1' port='1' winUser='' winUserPwd='' listSub='1'/></folders>")
        For Each p As String In {"docs|\sub", "docs|sub"}
            Dim list = nfs.List(p)
            Assert.True(list IsNot Nothing AndAlso list.Single()("path") = "docs|\sub\a.txt", p)
        Next
        Directory.Delete(Path.GetDirectoryName(ClESNfs.NFS_Cmd.LocalPath(share)), True)
    End Sub

    ''' <summary>The main page's menu: its head (head.aspx) shows the banners granted to the user, each opening its menu tree
    ''' (left_begin1.aspx), which begins with the user's work items to do, done and being done.</summary>
    <Fact>
    Public Sub TheMainPagesMenuShowsTheGrantedBannersAndTheWorkItems()
        m_site.AppSql("delete from ES_Acl where ObjId in (91, 92); delete from ES_Banner where BannerId in (91, 92); delete from ES_BO where ObjId in (91, 92)")
        m_site.AppSql("insert into ES_BO (ObjId, ObjName, ObjType) values (91, 'Sales', 4), (92, 'Audit', 4)")
        m_site.AppSql("insert into ES_Banner (BannerId, BannerName, BuiltIn, BuiltInId, OrdNo, ShowLeftTree) values (91, 'Sales', 0, 0, 1, 1), (92, 'Audit', 0, 0, 2, 1)")
        m_site.AppSql("insert into ES_Acl (AuthId, ObjId, UserId, RoleId, R) values (9191, 91, 1, 0, 1)")
        m_site.Pages.LogIn(AppSite.AppDb, 1)
        Dim head As String = m_site.Pages.Open("Main/head.aspx")
        Assert.Matches("href=""left_begin1.aspx\?bannerId=91""[^<]*<img[^>]*/>Sales", head)
        Assert.DoesNotContain("Audit", head)
        Dim menu As String = m_site.Pages.Open("Main/left_begin1.aspx?bannerId=91")
        Assert.Matches("href=""../main/todolist.aspx""[^>]*>待办工作</a>[\s\S]*href=""../Appfunc/havedone.aspx""[^>]*>已办工作</a>[\s\S]*href=""../Appfunc/doing.aspx""[^>]*>在办工作</a>", menu)
    End Sub

    ''' <summary>The head shows a banner's name as text, markup and all, among the first two banners and in the dropdown of
    ''' the rest.</summary>
    <Fact>
    Public Sub TheHeadShowsABannersNameAsText()
        Dim clean As String = "delete from ES_Acl where ObjId between 93 and 95; delete from ES_Banner where BannerId between 93 and 95; delete from ES_BO where ObjId between 93 and 95"
        m_site.AppSql(clean)
        m_site.AppSql("insert into ES_BO (ObjId, ObjName, ObjType) values (93, 'One', 4), (94, 'Two', 4), (95, 'Three', 4)")
        m_site.AppSql("insert into ES_Banner (BannerId, BannerName, BuiltIn, BuiltInId, OrdNo, ShowLeftTree) values (93, '<i>One</i>', 0, 0, 11, 1), (94, 'Two', 0, 0, 12, 1), (95, '<i>Three</i>', 0, 0, 13, 1)")
        m_site.AppSql("insert into ES_Acl (AuthId, ObjId, UserId, RoleId, R) values (9393, 93, 1, 0, 1), (9494, 94, 1, 0, 1), (9595, 95, 1, 0, 1)")
        Try
            m_site.Pages.LogIn(AppSite.AppDb, 1)
            Dim head As String = m_site.Pages.Open("Main/head.aspx")
            Assert.True(head.Contains("&lt;i&gt;One&lt;/i&gt;") AndAlso head.Contains("&lt;i&gt;Three&lt;/i&gt;") AndAlso Not head.Contains("<i>"), head)
        Finally
            m_site.AppSql(clean)
        End Try
    End Sub
End Class
