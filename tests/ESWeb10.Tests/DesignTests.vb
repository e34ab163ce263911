Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>Template design behind the login: who may design a template (sysTmpDesigner.aspx).</summary>
<Collection("site")>
Public Class DesignTests
    Private ReadOnly m_site As AppSite

    Public Sub New(site As AppSite)
        m_site = site
    End Sub

    ''' <summary>The designers' page lists for a template the users who may design it (the administrator, a designer by his
    ''' built-in role); granting one the query, rewrite and map rights makes him its designer (ES_DesignAcl), and granting
    ''' nobody is refused.</summary>
    <Fact>
    Public Sub ADesignerIsGrantedATemplate()
        Dim table As Lorsario.Zenvaro.Core.ESRtTable = Nothing
        Dim t As CLDBCommon.cTmp = m_site.NewTemplate("Contracts", table)
        m_site.Pages.LogIn(AppSite.AppDb, 1)
        Dim url As String = "sys/sysTmpDesigner.aspx?rtId=" & t.RtId & "&rtName=Contracts"
        Dim page As String = m_site.Pages.Open(url)
        Assert.True(page.Contains(">Admin<"), page)
        Dim form As Dictionary(Of String, String) = Site.FormFields(page)
        form("btnOk") = "OK"
        form.Remove("btnCancel")
        Dim body As Func(Of String) = Function() String.Join("&", form.Select(Function(kv) kv.Key & "=" & Uri.EscapeDataString(kv.Value)))
        Dim refused As String = m_site.Pages.Open(url, body())
        Assert.True(refused.Contains("alert("), refused)
        For Each box As Match In Regex.Matches(page, "type=""checkbox"" name=""([^""]+)""")
            form(box.Groups(1).Value) = "on"
        Next
        Dim answer As String = m_site.Pages.Open(url, body())
        Assert.True(answer.Contains("closeAcl()"), answer)
        Assert.Equal(1, m_site.AppRows("select 1 from ES_DesignAcl where ObjId = " & t.ObjId & " and UserId = 1 and Dgn = 1"))
    End Sub
End Class
