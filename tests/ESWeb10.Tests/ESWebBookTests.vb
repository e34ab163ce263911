Imports Lorsario.Zenvaro.Core
Imports Xunit

''' <summary>012's ESWebBook, the COM class through which another program (049's scheduler) creates a case on ESWeb10's forms.</summary>
<Collection("site")>
Public Class ESWebBookTests
    Private ReadOnly m_site As AppSite

    Public Sub New(site As AppSite)
        m_site = site
    End Sub

    ''' <summary>NewCase opens the template's form (a file stored for it) and stops where the core's case creation is blocked
    ''' (README): cESM's table of the template's locked and hidden fields is hidden (an empty name); the core's error comes back.</summary>
    <Fact>
    Public Sub NewCaseStopsAtTheCoresCaseCreation()
        Dim table As ESRtTable = Nothing
        Dim t As CLDBCommon.cTmp = m_site.NewTemplate("Requests", table)
        m_site.AppSql("update ES_TmpAdd set TmpFile = decode('504b0304', 'hex') where RtId = '" & t.RtId & "'")
        Dim book As New ESWebbook8.ESWeb10.ESWebBook()
        Assert.True(book.conn("127.0.0.1", 7777), book.errDesc())
        Dim wiMsg As String = ""
        Assert.False(book.NewCase(AppSite.AppDb, t.RtId, 1, wiMsg))
        Assert.Contains("CaseNew: Field 'rtid' not defined in table ''", book.errDesc())
        Assert.Equal(-1, book.errNumber())
    End Sub
End Class
