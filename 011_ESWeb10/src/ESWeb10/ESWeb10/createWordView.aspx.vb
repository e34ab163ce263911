' Prepares the parameter input page for a Word template report whose id is in Session("repref").
' On the first load it loads the template and the template's database tables. It fills a grid when
' the template has parameters or any table field takes dropdown or fill input, then logs the
' opening. Each grid row stands for either a template parameter used by a processing-unit rule or
' such a database field. For dropdown rows, the option values are also sent to the browser as a
' newDl script call. GetDBTables must run before HasNeedInputFlds and bindGrid, because both read
' m_oTabs.
Option Strict Off
Option Explicit On
Imports System.Web
Imports CLDBCommon
Imports ESCore3
Namespace ESWeb10.ESWeb10
Public Class createWordView
    Inherits ESBasePage
    ''' <summary>
    ''' Set in Page_Load and stays Nothing when no template matches the session's repref.
    ''' </summary>
    Dim m_oTmpWord As ESTmpWord
    Dim m_oTmpWordRepo As New ESTmpWordRepo()
    ''' <summary>
    ''' Filled by GetDBTables; HasNeedInputFlds and bindGrid iterate it without a null check.
    ''' </summary>
    Dim m_oTabs As ESDBTablesWord '数据库表集合

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not Page.IsPostBack Then
            If (Session("conn") Is Nothing) Then '会话超时
                errWindow.errDebug(Me, 3859, mRm.GetString("S00272"), True)
                Exit Sub
            End If

            m_oTmpWordRepo.Connect(thisConn.m_stateForEsCore3, "", "")
            m_oTmpWord = m_oTmpWordRepo.GetOne(Session("repref"), CESEnum_KeyName.rtId, False, "", False)

            GetDBTables()


            ' AndAlso binds tighter than OrElse. The grid is built when the template exists with
            ' ParamNum above 0, or when any table field needs input.
            If Not m_oTmpWord Is Nothing AndAlso m_oTmpWord.ParamNum > 0 OrElse HasNeedInputFlds() Then
                bindGrid()
            End If
            ' The column headers are set even when no grid data was bound.
            Grid.Columns(0).HeaderText = mRm.GetString("S58561")
            Grid.Columns(1).HeaderText = mRm.GetString("S58562")
            Grid.Columns(2).HeaderText = mRm.GetString("S58563")
            Page.DataBind()

            If Not m_oTmpWord Is Nothing Then
            ' The default file name is the template name, a dash and today's date as yyyy-MM-dd.
            txtFileName.Value = m_oTmpWord.RtName & "-" & Now.ToString("yyyy-MM-dd")

            ' Each opening of this page with a found template is logged against its id and name.
            Dim oLog As ESLogItem = New ESLogItem(mRm.GetString("S58565"), mRm.GetString("S00649") & ":" & m_oTmpWord.RtName & "," & mRm.GetString("S58565"), CESEnum_AppNo.Web, CESEnum_LogType.Operation, "")
            oLog.RtId = m_oTmpWord.RtId
            oLog.RtName = m_oTmpWord.RtName
            Dim oLogRepo As New ESLogRepo()
            oLogRepo.Connect(thisConn.m_stateForEsCore3, "", "")
            oLogRepo.Add(oLog, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds one DataTable for the grid. Template parameters come first, then qualifying database
    ''' fields. TableName stays empty for parameter rows, which is how the two kinds are told apart.
    ''' </summary>
    Sub bindGrid()
        '新建DataTable
        Dim oDt As New DataTable()
        Dim oDr As DataRow
        Dim oDc As DataColumn
        oDc = New DataColumn("ParamName")
        oDt.Columns.Add(oDc)

        oDc = New DataColumn("ParamTypeId")
        oDt.Columns.Add(oDc)


        oDc = New DataColumn("ParamVal")
        oDt.Columns.Add(oDc)

        oDc = New DataColumn("ParamDesc")
        oDt.Columns.Add(oDc)

        oDc = New DataColumn("StdType")
        oDt.Columns.Add(oDc)

        oDc = New DataColumn("StdName")
        oDt.Columns.Add(oDc)

        oDc = New DataColumn("TableName")
        oDt.Columns.Add(oDc)
        Dim oDropdown As New ESStdDropdown

        Dim oDropdownRepo As New ESStdDropdownRepo()

        oDropdownRepo.Connect(thisConn.m_stateForEsCore3, "", "")
        Dim oFilter As New CESType_FilterDropdown
        Dim oStds As ESFillStds
        Dim oFillStdRepo As New ESFillStdRepo()

        oFillStdRepo.Connect(thisConn.m_stateForEsCore3, "", "")

        If Not m_oTmpWord Is Nothing Then
        For Each oParam As ESWordParam In m_oTmpWord.Params
            ' Collects the non-zero standard ids into the filter's comma-separated Id list, so
            ' every standard is fetched in one GetAll call.
            If oParam.StdId <> 0 Then f_appItemToList(oParam.StdId, oFilter.Id, ",", False)
        Next
        oStds = oFillStdRepo.GetAll(oFilter)
        Dim param_names As String = GetUsedParamNames()
        For Each oParam As ESWordParam In m_oTmpWord.Params
            ' A parameter not named as an input variable by any processing-unit rule gets no row.
            If Not f_itemExists(oParam.ParamName, param_names, ",") Then
                Continue For
            End If
            oDr = oDt.NewRow
            With oDr

                .Item("ParamName") = oParam.ParamName
                .Item("ParamTypeId") = oParam.ParamType
                .Item("ParamVal") = ""
                .Item("ParamDesc") = oParam.ParamDesc
                .Item("StdType") = CInt(oParam.StdType)
                '这是特殊处理是为了解决，下拉的值可以根据标准的值变化。
                If oStds.ContainsId(oParam.StdId) Then
                    .Item("StdName") = oStds.ItemById(oParam.StdId).Name
                Else
                    .Item("StdName") = ""
                End If
                Select Case oParam.StdType
                    Case CESEnum_StdType.Dropdown
                        oDropdown = oDropdownRepo.GetOne(oParam.StdId)
                        If oDropdownRepo.ErrNumber <> 0 Then
                            ' Continue For here moves to the next parameter, so a dropdown that
                            ' fails to load adds no row at all.
                            Continue For
                        End If
                        Dim oRs As CLDBCommon.IESRecordset = oDropdownRepo.Execute(oDropdown)
                        If oDropdownRepo.ErrNumber <> 0 Then
                            Continue For
                        End If

                        ' Builds a JavaScript array of one-item arrays from the first field of
                        ' each record. For example, records "A" and "B" give [['A'],['B']], and
                        ' zero records give [].
                        Dim sTableVal As String = "["
                        For idx = 1 To oRs.rowCount
                            If idx = oRs.rowCount Then
                                sTableVal = sTableVal + "['" + JsString(oRs.fields(0)) + "']"
                            Else
                                sTableVal = sTableVal + "['" + JsString(oRs.fields(0)) + "'],"
                            End If
                            oRs.MoveNext()

                        Next
                        sTableVal = sTableVal + "]"
                        Dim sScript As String = "newDl('" & JsString(oDropdown.Name) & "'," & sTableVal & ")"
                        ' The script is keyed by the parameter name, so each dropdown parameter
                        ' registers its own call.
                        innerScript(Me, sScript, "JavaScript", oParam.ParamName, True, 1)
                    Case CESEnum_StdType.Fill
                    ' Fill and Mul parameters get a row but no client script.
                    Case CESEnum_StdType.Mul
                        '暂时不处理
                End Select
            End With
            oDt.Rows.Add(oDr)
        Next
        End If

        '再处理数据库
        For Each tb As ESDBTableWord In m_oTabs
            For Each oFld As ESDBFieldWord In tb.Fields
                ' Only dropdown and fill fields get rows, with ParamTypeId 0 and their table name.
                If oFld.StdType = CESEnum_StdType.Dropdown OrElse oFld.StdType = CESEnum_StdType.Fill Then
                    oDr = oDt.NewRow
                    With oDr
                        .Item("ParamName") = oFld.Name
                        .Item("ParamTypeId") = 0
                        .Item("ParamVal") = ""
                        .Item("ParamDesc") = ""
                        .Item("StdType") = CInt(oFld.StdType)
                        .Item("StdName") = oFld.StdName
                        .Item("TableName") = tb.Name
                        Select Case oFld.StdType
                            Case CESEnum_StdType.Dropdown
                                oDropdown = oDropdownRepo.GetOne(oFld.StdId)
                                If oDropdownRepo.ErrNumber <> 0 Then
                                    ' This continues the field loop, so the field's row is
                                    ' skipped.
                                    Continue For
                                End If
                                Dim oRs As CLDBCommon.IESRecordset = oDropdownRepo.Execute(oDropdown)
                                If oDropdownRepo.ErrNumber <> 0 Then
                                    Continue For
                                End If

                                Dim sTableVal As String = "["
                                For idx = 1 To oRs.rowCount
                                    If idx = oRs.rowCount Then
                                        sTableVal = sTableVal + "['" + JsString(oRs.fields(0)) + "']"
                                    Else
                                        sTableVal = sTableVal + "['" + JsString(oRs.fields(0)) + "'],"
                                    End If
                                    oRs.MoveNext()

                                Next
                                sTableVal = sTableVal + "]"
                                Dim sScript As String = "newDl('" & JsString(oDropdown.Name) & "'," & sTableVal & ")"
                                innerScript(Me, sScript, "JavaScript", oFld.Name, True, 1)
                            Case CESEnum_StdType.Fill
                        End Select
                    End With
                    oDt.Rows.Add(oDr)
                End If
            Next
        Next

        With Grid
            ' The header colour comes from the application-level "thBgColor" setting.
            .HeaderStyle.BackColor = Drawing.Color.FromName(Application("thBgColor"))
            .DataSource = oDt
            Try
                ' On an HttpException the error is reported through errWindow and binding is tried
                ' once more.
                .DataBind()
            Catch ex As HttpException
                errWindow.errDebug(Me, ex.ErrorCode, ex.Message, True)
                .DataBind()
            End Try
        End With
    End Sub
    ''' <summary>
    ''' Returns a comma-separated list of input variable names used by the template's
    ''' processing-unit rules.
    ''' </summary>
    Private Function GetUsedParamNames() As String
        '根据取数规则，过滤掉不用的参数名
        Dim oFilter As New CESType_FilterRule
        oFilter.rtIds = Session("repref")
        ' Only rules of super type 1 (processing units) are considered.
        oFilter.SuperRuleType = 1 '1 表示处理单元; 0 - 表示其它规则
        Dim oQryRepo As New cRuleQryRepo
        oQryRepo.Connect(thisConn.m_stateForEsCore3, "", "")
        Dim oRules As cRuleQrys = oQryRepo.GetAll(oFilter)
        Dim oAgent As New cRuleAgent
        oAgent.Connect(thisConn.m_stateForEsCore3, "", "")
        Dim param_names As String
        For iRule = 0 To oRules.Count - 1
            Dim oRuleQry As cRuleQry = oRules(iRule)
            Dim sParams As String = oAgent.getInputVar(oRuleQry.RuleSpec)
            Dim arrInParams() As String
            If Len(sParams) > 0 Then
                arrInParams = sParams.Split(",")
                Dim sInItem As String
                For i = 0 To arrInParams.Length - 1
                    sInItem = arrInParams(i)
                    ' Each item is "name:…" and only the part before the colon is kept. For
                    ' example, "a:1,b:2" adds a and b.
                    f_appItemToList(sInItem.Split(":")(0), param_names, ",", False)
                Next
            End If

        Next
        Return param_names
    End Function
    Private Sub GetDBTables()
        '创建对象，Repo,然后传入过滤条件，调用GetAll方法，返回一个集合
        Dim oOwnDbTablesRepo As New ESDBTableWordRepo()
        oOwnDbTablesRepo.Connect(thisConn.m_stateForEsCore3, "", "")
        Dim oFilterTable As New CESType_FilterTable
        oFilterTable.rtId = Session("repref")
        m_oTabs = oOwnDbTablesRepo.GetAll(oFilterTable, True, False, False)
    End Sub
    Private Function JsString(ByVal value As Object) As String
        ' Convert.ToString turns Nothing or DBNull into an empty string. The encoding escapes
        ' quotes and backslashes, so the value fits inside the single-quoted literals built above.
        Return HttpUtility.JavaScriptStringEncode(Convert.ToString(value))
    End Function
    '判断是否需要输入界面
    Private Function HasNeedInputFlds() As Boolean
        ' Returns at the first dropdown or fill field. This must run after GetDBTables has set
        ' m_oTabs.
        For Each oTable As ESDBTableWord In m_oTabs
            For Each oFld As ESDBFieldWord In oTable.Fields
                If oFld.StdType = CESEnum_StdType.Dropdown OrElse oFld.StdType = CESEnum_StdType.Fill Then
                    Return True
                End If
            Next
        Next
        Return False
    End Function

End Class
End Namespace
