Imports Xunit

''' <summary>The work item pages behind the login: dealing a batch of work items (todoBatch.aspx).</summary>
<Collection("site")>
Public Class WorkItemTests
    Private ReadOnly m_site As AppSite

    Public Sub New(site As AppSite)
        m_site = site
    End Sub

    ''' <summary>Dealing work items in a batch (todoBatch.aspx, as the to-do list opens it on the cases that it checked out):
    ''' the cases stay checked out while the page is open; the task's editable fields are offered, and an OK that fills the
    ''' required field 1802 is not refused for the empty optional field 802; it hands the work items to
    ''' cESM.DealWis, which stops where the core's case handling is blocked (README): cESM's table of the case's work items is
    ''' hidden (an empty name), and the page shows the core's error.</summary>
    <Fact>
    Public Sub ABatchOfWorkItemsIsDealt()
        Dim table As Lorsario.Zenvaro.Core.ESRtTable = Nothing
        Dim t As CLDBCommon.cTmp = m_site.NewTemplate("Purchase orders", table)
        m_site.AppSql("insert into ES_DataField (FldId, DtId, FldName, BaseType, L) select 1802, DtId, 'Amount', BaseType, L from ES_DataField where FldId = (select FldId from ES_Rtfs where RtId = '" & t.RtId & "')")
        m_site.AppSql("update ES_Rtfs set RtfId = 802 where RtId = '" & t.RtId & "'")
        m_site.AppSql("insert into ES_Rtfs (RtfId, RtId, SheetId, FldId, RttId, ""notnull"") select 1802, RtId, SheetId, 1802, RttId, 1 from ES_Rtfs where RtfId = 802")
        m_site.AppSql("update ES_Rtts set Style = " & CInt(CESEnum_TabStyle.Tab_Horiz) & " where RtId = '" & t.RtId & "'")
        m_site.AppSql("insert into ES_WftFld (TId, RtfId, Editable, Hidden, ClearAtBack, DelData) values (802, 802, 1, 0, 0, 0), (802, 1802, 1, 0, 0, 0)")
        m_site.AppSql("insert into ES_WfTask (TId, RtId, TName) values (802, '" & t.RtId & "', 'Check')")
        m_site.AppSql("insert into ES_RepCase (RcId, RtId, RcDesc, FillDate, fillUser, HidState) values ('RC802', '" & t.RtId & "', 'Order 802', localtimestamp, 1, 0)")
        m_site.AppSql("insert into ES_WorkItem (WiId, State, TId, RcId, CreBy, CreByName, CreDate, WiDesc) values ('WT802', 0, 802, 'RC802', 1, 'Admin', localtimestamp, 'Check order 802')")
        m_site.AppSql("insert into ES_WiTodo (WiId, UserId, HaveRead) values ('WT802', 1, 0)")
        m_site.AppSql("update ES_RepCase set OpenState = 1, OpenBy = 1, OpenByName = 'Admin', OpenBySesId = '' where RcId = 'RC802'")
        m_site.Pages.LogIn(AppSite.AppDb, 1)
        Dim url As String = "Main/todoBatch.aspx?tid=802&rtid=" & t.RtId & "&swiIds=WT802&srcIds=RC802"
        Dim form As Dictionary(Of String, String) = Site.FormFields(m_site.Pages.Open(url))
        Assert.Equal("1", m_site.AppValue("select OpenState from ES_RepCase where RcId = 'RC802'"))
        Dim amount As String = form.Keys.First(Function(k) k.EndsWith("hltxt1802"))
        form(amount) = "5"
        form(amount.Replace("hltxt", "chk")) = "on"
        form("btnOk") = "OK"
        form.Remove("btnCancel")
        Dim answer As String = m_site.Pages.Open(url, String.Join("&", form.Select(Function(kv) kv.Key & "=" & Uri.EscapeDataString(kv.Value))))
        Assert.Contains("Error in cESM.DealWis: Field 'tid' not defined in table ''", Uri.UnescapeDataString(answer.Replace("+", " ")))
    End Sub

    ''' <summary>A work item's process state page (ProcStateTree_.aspx) opens without a referrer, as when its address is typed in.</summary>
    <Fact>
    Public Sub TheProcessStatePageOpensWithoutAReferrer()
        m_site.Pages.LogIn(AppSite.AppDb, 1)
        Dim page As String = m_site.Pages.Open("Appfunc/ProcStateTree_.aspx")
        Assert.True(page.StartsWith("200"), page)
    End Sub
End Class
