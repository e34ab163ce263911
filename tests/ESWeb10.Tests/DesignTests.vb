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
    ''' built-in role), each with his rights on it. (Its OK posts the grid back, which fails on this Mono: README.)</summary>
    <Fact>
    Public Sub TheDesignersOfATemplateAreListed()
        Dim table As Lorsario.Zenvaro.Core.ESRtTable = Nothing
        Dim t As CLDBCommon.cTmp = m_site.NewTemplate("Contracts", table)
        m_site.Pages.LogIn(AppSite.AppDb, 1)
        Dim page As String = m_site.Pages.Open("ESWeb10/ESWeb10/sysTmpDesigner.aspx?rtId=" & t.RtId & "&rtName=Contracts")
        Assert.True(page.Contains(">Admin<") AndAlso Regex.Matches(page, "type=""checkbox""").Count = 4, page)
    End Sub
End Class
