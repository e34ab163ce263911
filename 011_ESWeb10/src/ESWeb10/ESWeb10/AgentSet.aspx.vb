' Lets the logged-in user keep a list of agent users, each limited to all or to chosen templates,
' plus a start date and an optional end date. Page_Load checks the session; on the first request
' InitData sets defaults and showData loads the stored ESAgentSet. SetTableData turns its
' AgentUsers XML into table rows and into parallel delimited hidden fields. Client script edits
' those hidden fields, and btn_save_Click rebuilds the XML from them position by position and
' saves it. tbn_revoke_Click revokes the setting and redisplays.
Imports ES.DBAccess
Imports ES.BusinessObjects
Imports CLDBCommon
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json.Linq
Imports System.Xml

Namespace ESWeb10.ESWeb10
Partial Public Class AgentSet
    Inherits ESBasePage


    Private thisstyle As inc.styleInfo
    Private KeyNameStyle As inc.esKeyNameForGet

    ''' <summary>
    ''' Without Session("conn") the page reports error 3859 and does nothing more. Only the first
    ''' request resets and loads data. Postbacks keep the hidden-field values the client posted,
    ''' which is what the save handler reads.
    ''' </summary>
    Private Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        If Session("conn") Is Nothing Then
            errWindow.errDebug(Me, 3859, mRm.GetString("S00272"), True)
            Exit Sub
        End If
        If mRm Is Nothing = False Then
            Page.DataBind()
        End If

        If Not IsPostBack Then
            ViewState("CurrentPageIndex") = 0
            InitData()
            showData()
        End If
    End Sub

#Region "function"

    ''' <summary>
    ''' Sets the defaults: the seven hidden list fields are emptied, "no end date" is selected, both
    ''' dates are today, and only the begin calendar icon shows. It runs before showData on first
    ''' load, so these values stay whenever no stored setting exists.
    ''' </summary>
    Private Sub InitData()

        Me.hidIds.Value = ""
        Me.hidNames.Value = ""
        Me.hidDepts.Value = ""
        Me.hidDeptNames.Value = ""
        Me.hidTmpIds.Value = ""
        Me.hidTmps.Value = ""
        Me.hidSphere.Value = ""

        Me.rdoNoDate.Checked = True
        Me.txtBeginDate.Text = Now.Date
        Me.txtEndDate.Text = Now.Date

        SetImg()

        Me.CalendarBegin.Style.Add("display", "")
        Me.CalendarEnd.Style.Add("display", "none")

    End Sub

    ''' <summary>
    ''' Each calendar icon calls the client calendarInit on mouseover with its textbox ID and its
    ''' own ID, which ties each picker to its date box.
    ''' </summary>
    Private Sub SetImg()

        With Me.CalendarBegin
            .Src = "../images/date.ico"
            .Border = 0
            .Style.Add("cursor", "pointer")
            .Attributes.Add("onmouseover", "javascript:calendarInit(""" & Me.txtBeginDate.ID & """, """ & .ID & """)")
        End With

        With Me.CalendarEnd
            .Src = "../images/date.ico"
            .Border = 0
            .Style.Add("cursor", "pointer")
            .Attributes.Add("onmouseover", "javascript:calendarInit(""" & Me.txtEndDate.ID & """, """ & .ID & """)")
        End With

    End Sub

    ''' <summary>
    ''' Loads the current user's stored setting by login user id. SetTableTitle runs first, so the
    ''' header-only table is placed in divAgents even when no record or no agents exist. With no
    ''' record, the defaults from InitData remain. With an empty agent list, the revoke button is
    ''' disabled.
    ''' </summary>
    Private Sub showData()
        Dim rep As New ESAgentSetRepo
        Dim obj As ESAgentSet = New ESAgentSet

        With rep
            .Connect(Me.thisConn.m_stateForEsCore3, "", "")
            Dim table As New HtmlTable
            Dim AgentSet As String

            Try
                SetTableTitle(table)
                obj = .GetCurrent(Me.thisConn.m_stateForEsCore3.loginInfo.userId, False)

                If obj Is Nothing Then
                    Exit Sub
                End If

                AgentSet = obj.AgentUsers

                If AgentSet = "" Then
                    Me.tbn_revoke.Enabled = False
                    Exit Sub
                End If

                Dim endRdoText As String
                With obj
                    Me.txtBeginDate.Text = .BeginTime
                    ' A DueTime of 1900/1/1 means no end date, so the end textbox keeps its
                    ' earlier value (today after InitData).
                    If .DueTime <> CDate("1900/1/1") Then
                        Me.txtEndDate.Text = .DueTime
                    End If
                    Me.CalendarBegin.Visible = False
                    ' style 1 is "no end date" and style 0 is "auto". The end calendar is hidden
                    ' only for style 1. Any other style leaves both radios unchecked and the end
                    ' calendar visible.
                    Me.rdoNoDate.Checked = (.style = 1)
                    Me.rdoAuto.Checked = (.style = 0)

                    If Me.rdoNoDate.Checked = True Then
                        endRdoText = "none"
                    Else
                        endRdoText = ""
                    End If

                    Me.CalendarEnd.Style.Add("display", endRdoText)
                End With

                SetTableData(AgentSet, table)

            Catch ex As Exception
                ' Every failure is rethrown as a plain Exception whose message holds the full
                ' original text, including the stack trace.
                Throw New Exception(ex.ToString)
            Finally
                obj = Nothing
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Builds the header row with seven cells. Cells 0 and 1 are hidden and carry the id columns,
    ''' cells 2–5 get resource captions, and cell 6 stays empty above the delete buttons. The table
    ''' is added to divAgents here, so the rows SetTableData adds later land in the same table.
    ''' </summary>
    Private Sub SetTableTitle(ByRef table As HtmlTable)

        With table
            .CellPadding = 0
            .CellSpacing = 0
            .Width = "100%"
            .ID = "tbAgent"
        End With

        Dim row As New HtmlTableRow
        row.ID = "AGTitle"
        For i As Integer = 0 To 6
            Dim cell As New HtmlTableCell
            row.Cells.Add(cell)
        Next

        row.Cells(0).InnerHtml = "AgentUserId"
        row.Cells(0).Style.Add("display", "none")
        row.Cells(1).InnerHtml = "AgentTmpIds"
        row.Cells(1).Style.Add("display", "none")

        row.Cells(2).InnerHtml = mRm.GetString("S00328")
        row.Cells(3).InnerHtml = mRm.GetString("S00321")
        row.Cells(4).InnerHtml = mRm.GetString("S00578")
        row.Cells(5).InnerHtml = mRm.GetString("S00589")

        row.BgColor = "#c9d7e4"
        row.Height = "24px"

        table.Rows.Add(row)
        divAgents.Controls.Add(table)

    End Sub

    ''' <summary>
    ''' Parses the stored XML. The root's children are read as one agent each, and their attributes
    ''' are read by position: 0 is the user id, 1 is the all/part flag, 2 is the comma-separated
    ''' template ids. This order must match what btn_save_Click writes.
    ''' </summary>
    Private Sub SetTableData(ByVal sAgentInfo As String, ByRef table As HtmlTable)

        Dim xmlDOM As XmlDocument = New XmlDocument
        Dim node As XmlElement
        Dim user As ESUser = New ESUser
        Dim userRepo As ESUserRepo = New ESUserRepo

        Try
            xmlDOM.LoadXml(sAgentInfo)
            node = xmlDOM.DocumentElement

            userRepo.Connect(Me.thisConn.m_stateForEsCore3, "", "")
            Dim nodeTotalCount As Integer = node.ChildNodes.Count
            Dim AgentUserId, AgentTmpIds, AgentUserName, AgentDeptName As String
            Dim AgentTmpNames, AgentSelect, AgentHasAll, BtnSelect As String
            Dim AgentIds, AgentName, AgentDepts, AgentAllTmpIds, AgentTmpName, AgentSphere As String
            Dim childNode As XmlNode

            For i As Integer = 0 To nodeTotalCount - 1
                childNode = node.ChildNodes(i)

                AgentUserId = childNode.Attributes(0).InnerText.Trim
                AgentHasAll = childNode.Attributes(1).InnerText.Trim
                AgentTmpIds = childNode.Attributes(2).InnerText.Trim
                AgentTmpNames = GetTmpNames(AgentTmpIds)

                childNode = Nothing

                ' CInt throws on a non-numeric id, and the outer Catch rethrows it. A repository
                ' error is reported and ends the loop early, so the hidden fields are not filled.
                user = userRepo.GetOne(CInt(AgentUserId), Nothing, False, False, False, False, Nothing)
                If userRepo.ErrNumber <> 0 Then
                    errWindow.errDebug(Me, userRepo.ErrNumber, userRepo.ErrDescription, True)
                    Exit Sub
                End If

                AgentUserName = user.Name
                AgentDeptName = user.DeptName

                Dim row As New HtmlTableRow
                ' Row IDs are "AG"+id and select IDs are "T"+id. These IDs are unique only while
                ' each agent id appears once.
                row.ID = "AG" + AgentUserId
                For j As Integer = 0 To 6
                    Dim cell As New HtmlTableCell
                    row.Cells.Add(cell)
                Next

                row.Cells(0).InnerHtml = AgentUserId
                row.Cells(0).Style.Add("display", "none")
                row.Cells(1).InnerHtml = HttpUtility.HtmlEncode(AgentTmpIds)
                row.Cells(1).Style.Add("display", "none")
                row.Cells(2).InnerHtml = HttpUtility.HtmlEncode(user.DeptName)
                row.Cells(3).InnerHtml = HttpUtility.HtmlEncode(user.Name)

                ' The header is row 0, so the i-th agent is table row i+1. For example, the second
                ' agent (i=1) calls OpenSeleteTmps(2,...). When the ids or names are empty, only
                ' the row index is passed.
                If AgentTmpIds = "" Or AgentTmpNames = "" Then
                    AgentSelect = "<select id='T" + AgentUserId + "' onchange='OpenSeleteTmps(" + CStr(i + 1) + ")'>"

                Else
                    AgentSelect = "<select id='T" + AgentUserId + "' onchange='OpenSeleteTmps(" + CStr(i + 1) + ",""" + ScriptArg(AgentTmpIds) + """,""" + ScriptArg(AgentTmpNames) + """)'>"
                End If

                ' Only "1" preselects "all". Any other value, including empty or "0", preselects
                ' "part".
                If AgentHasAll = "1" Then
                    AgentSelect += "<option value='all' selected>" + mRm.GetString("S00580") + "</option>" _
                                    + "<option value='part'>" + mRm.GetString("S00581") + "</option>" _
                                    + "</select>"
                Else
                    AgentSelect += "<option value='all'>" + mRm.GetString("S00580") + "</option>" _
                                    + "<option value='part' selected>" + mRm.GetString("S00581") + "</option>" _
                                    + "</select>"
                End If

                row.Cells(4).InnerHtml = AgentSelect

                BtnSelect = ""

                If AgentTmpIds = "" Or AgentTmpNames = "" Then
                    BtnSelect = "<input type='button' value='...' onclick='OpenSeleteTmps(" + CStr(i + 1) + ")'>"
                Else
                    BtnSelect = "<input type='button' value='...' onclick='OpenSeleteTmps(" + CStr(i + 1) + ",""" + ScriptArg(AgentTmpIds) + """,""" + ScriptArg(AgentTmpNames) + """)'>"
                End If

                row.Cells(5).InnerHtml = HttpUtility.HtmlEncode(AgentTmpNames) + BtnSelect

                ' The delete button passes this row's "AG"+id to the client DelAgent.
                row.Cells(6).InnerHtml = "<input type='button' value='" _
                    + mRm.GetString("S00087") + "' class='btn' onclick=DelAgent('" + row.ID + "')>"

                table.Rows.Add(row)

                ' The accumulators start as Nothing, which VB concatenates as empty, so each list
                ' begins with a stray delimiter that is stripped after the loop. Ids 5 and 9 give
                ' ",5,9" and then "5,9". Template lists use "|" because each entry already
                ' contains commas. "3,7" then "" gives "|3,7|" and then "3,7|", and the trailing
                ' empty entry keeps the second agent's position.
                AgentIds = AgentIds + "," + AgentUserId
                AgentName = AgentName + "," + AgentUserName
                AgentDepts = AgentDepts + "," + AgentDeptName
                AgentAllTmpIds = AgentAllTmpIds + "|" + AgentTmpIds
                AgentTmpName = AgentTmpName + "|" + AgentTmpNames
                AgentSphere = AgentSphere + "," + AgentHasAll

            Next i

            divAgents.Controls.Add(table)

            If AgentIds <> "" Then
                AgentIds = AgentIds.Substring(1)
            End If
            If AgentName <> "" Then
                AgentName = AgentName.Substring(1)
            End If
            If AgentDepts <> "" Then
                AgentDepts = AgentDepts.Substring(1)
            End If
            If AgentAllTmpIds <> "" Then
                AgentAllTmpIds = AgentAllTmpIds.Substring(1)
            End If
            If AgentTmpName <> "" Then
                AgentTmpName = AgentTmpName.Substring(1)
            End If
            If AgentSphere <> "" Then
                AgentSphere = AgentSphere.Substring(1)
            End If


            ' hidTmpIds and hidAllTmpIds get the same list. The save handler reads hidAllTmpIds.
            Me.hidIds.Value = AgentIds
            Me.hidNames.Value = AgentName
            Me.hidDepts.Value = AgentDepts
            Me.hidTmpIds.Value = AgentAllTmpIds
            Me.hidTmps.Value = AgentTmpName
            Me.hidSphere.Value = AgentSphere
            Me.hidAllTmpIds.Value = AgentAllTmpIds

        Catch ex As Exception
            Throw New Exception(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' JavaScript-encodes and then HTML-encodes the value. The result sits in a double-quoted
    ''' script string inside a single-quoted HTML attribute, and the browser decodes the entities
    ''' before the script parses the string.
    ''' </summary>
    Private Function ScriptArg(ByVal s As String) As String
        Return HttpUtility.HtmlEncode(HttpUtility.JavaScriptStringEncode(s))
    End Function

    ''' <summary>
    ''' Returns the template names for a comma-separated id list, joined with commas in the same
    ''' order. For example, "3,7" gives "name3,name7". Empty input, or a repository error after it
    ''' is reported, returns Nothing, which VB string comparison treats as "".
    ''' </summary>
    Private Function GetTmpNames(ByVal sTmpIds As String) As String

        If sTmpIds = "" Then
            Exit Function
        End If

        Dim tmps() As String

        Dim tmp As cTmp = New cTmp
        Dim repo As cTmpRepo = New cTmpRepo

        tmps = Split(sTmpIds, ",")

        Try
            Dim TmpNames As String

            repo.Connect(Me.thisConn.m_stateForEsCore3, "", "")

            For i As Integer = 0 To tmps.Length - 1

                tmp = repo.GetOne(tmps(i), CESEnum_KeyName.esById, False)
                If repo.ErrNumber <> 0 Then
                    errWindow.errDebug(Me, repo.ErrNumber, repo.ErrDescription, True)
                    Exit Function
                End If

                ' TmpNames starts as Nothing, which equals "" here, so the first name gets no
                ' leading comma.
                TmpNames = CType(IIf(TmpNames = "", tmp.RtName, TmpNames + "," + tmp.RtName), String)

            Next i

            Return TmpNames

        Catch ex As Exception
            GetTmpNames = ""
            Throw New Exception(ex.ToString)
        Finally
            tmp = Nothing
        End Try

    End Function

#End Region

#Region "actions"

    ''' <summary>
    ''' Builds a new ESAgentSet for the logged-in user from the posted controls. Auto gives style 0
    ''' with a DueTime, and "no end date" gives style 1 with no DueTime. If the id or name list is
    ''' empty, it alerts and returns without saving.
    ''' </summary>
    Private Sub btn_save_Click(sender As Object, e As System.EventArgs) Handles btn_save.Click
        Dim repo As New ESAgentSetRepo

        With repo

            Dim obj As New ESAgentSet
            Dim DOM As New XmlDocument
            Dim node, child As XmlElement

            Dim AgentUserName As String = Me.hidIds.Value
            Dim AgentName As String = Me.hidNames.Value
            Dim AgentTmpIds As String = Me.hidAllTmpIds.Value
            Dim AgentSphere As String = Me.hidSphere.Value

            Try
                .Connect(Me.thisConn.m_stateForEsCore3, "", "")

                With obj
                    .ClientID = Me.thisConn.m_stateForEsCore3.loginInfo.userId
                    .style = IIf(Me.rdoAuto.Checked = True, 0, 1)
                    .BeginTime = Me.txtBeginDate.Text
                    If .style = 0 Then
                        .DueTime = Me.txtEndDate.Text
                    End If
                    .CreateTime = Now.Date
                    .State = 0
                End With

                node = DOM.CreateElement("AgentUsers")
                If AgentUserName = "" Or AgentName = "" Then
                    Response.Write("<Script type='text/javascript' language='javascript'>alert('" + mRm.GetString("S00595") + "')</script>")
                    Exit Sub
                End If

                ' The lists are paired by index. Ids and flags are split on ",", and template
                ' lists are split on "|". For example, ids "5,9", flags "1,0" and templates "|3,7"
                ' give agent 5/"1"/"" and agent 9/"0"/"3,7". A shorter flag or template list makes
                ' the index fail, and Catch rethrows that error.
                Dim AgentUserNames = AgentUserName.Split(",")
                Dim AgentNames = AgentName.Split(",")
                Dim AgentTmpIdsList = AgentTmpIds.Split("|")
                Dim AgentSphereList = AgentSphere.Split(",")

                For i As Integer = 0 To UBound(AgentUserNames)
                    child = DOM.CreateElement("AgentUser")
                    With child
                        ' SetTableData reads these attributes by position, so they must be written
                        ' in this order.
                        .SetAttribute("AgentUserID", AgentUserNames(i))
                        .SetAttribute("AgentSphere", AgentSphereList(i))
                        .SetAttribute("TmpIDs", AgentTmpIdsList(i))
                    End With
                    node.AppendChild(child)
                Next

                obj.AgentUsers = node.OuterXml
                If .Save(obj) = False Then
                    errWindow.errDebug(Me, .ErrNumber, .ErrDescription, True)
                    Exit Sub
                End If

                ' The success alert goes straight into the response. The script then loads
                ' AgentSet.aspx as a new request, so Page_Load's first-load path shows the saved
                ' data.
                Response.Write("<Script type='text/javascript' language='javascript'>alert('" + mRm.GetString("S00554") + "')</script>")

                errWindow.innerScript(Me, "window.location='../Sa/AgentSet.aspx';", "JavaScript", "showMsgClientScript", True, 0)


            Catch ex As Exception
                Throw New Exception(ex.ToString)
            Finally
                obj = Nothing
                DOM = Nothing
                node = Nothing
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Revoke needs only the user id as ClientID. Success calls showData, and a failure is
    ''' reported. InitData runs after either outcome, so the hidden fields, date boxes and calendar
    ''' display end up at their defaults.
    ''' </summary>
    Private Sub tbn_revoke_Click(sender As Object, e As System.EventArgs) Handles tbn_revoke.Click
        Dim repo As ESAgentSetRepo = New ESAgentSetRepo
        Dim obj As ESAgentSet = New ESAgentSet

        repo.Connect(Me.thisConn.m_stateForEsCore3, "", "")

        With obj
            .ClientID = Me.thisConn.m_stateForEsCore3.loginInfo.userId

            If Not repo.Revoke(obj) Then
                errWindow.errDebug(Me, repo.ErrNumber, repo.ErrDescription, True)
            Else
                showData()
            End If
        End With

        InitData()

    End Sub

#End Region

End Class
End Namespace
