' Reads the rule rows of the current template (m_sRtId) over m_conn and writes the trigger lists
' they define onto the field objects in m_oXlTabs, and loads the template properties the case book
' needs. The three trigger routines share one shape: they query rule, group rows under a
' table.field key, merge values that share a key, then assign each merged string to the matching
' field. Template data comes through InstanceTmp_, which loads m_oTmp once so that InitTmpProp and
' the instance GetRtName share it. Option Compare Text makes = and <> on strings ignore case here,
' but Dictionary keys still compare with case.
Option Compare Text

Imports ESCore
Imports ESCore.FileFormat
Imports ESEDCore
Imports ES_LogicControl
Imports ADODB
Imports ESServerUtils
Imports CLDBCommon

Partial Friend Class XlCaseBook
    Inherits XlBook

    
    

    

    


    
    
    

    ''' <summary>
    ''' Builds the barcode trigger list for each field and, for rows with splits, records which
    ''' tables and fields receive split values.
    ''' </summary>
    Private Sub Rule_setFldPropTriggerBarcode(ByVal fldHasAuth As String)
        Dim prmCs As New cESParams
        Dim sSql As String = "select * from rule  where RtId=:RtId"
        sSql = sSql & " and RuType = " & 8
        sSql = sSql & "" & 1
        sSql &= ""
        sSql &= ""

        DBHelper.SetCol(prmCs, "RtId", Me.m_sRtId)

        ' Both barcode members are reset before the query runs, so an empty result leaves them
        ' empty rather than keeping values from an earlier call.
        m_hBarcodeTabs = New Dictionary(Of String, String)
        Me.m_sBarcodeTabs = ""

        Dim sTab As String = ""
        Dim sFld As String = ""
        Dim sValue As String = ""
        Dim rs As CLDBCommon.IESRecordset = Nothing
        rs = DBHelper.CreateDba2Local(m_conn).ExecQuery(sSql, prmCs)
        Using rs
            If rs.eof Then
                Exit Sub
            End If
            Dim hTmp As Dictionary(Of String, String)
            Dim sAuth As String
            hTmp = New Dictionary(Of String, String)
            Do While Not rs.eof
                ' The key is the Triggers column, with Op added only for cross-style tables; the
                ' value is the HasAuthSql text.
                sFld = CStr("" & rs.fields("Triggers") & IIf(rs.fields("TabStyle") = CESEnum_TabStyle.cross, _
                 "" & rs.fields("Op"), "") & "" & "" & rs.fields(""))
                sValue = CStr("" & rs.fields("HasAuthSql") & "" & rs.fields(""))
                ' A repeated key does not replace its value: AppItemToList adds the new value to
                ' the stored list, so two rows for one field give that field both values.
                If hTmp.ContainsKey(sFld) Then
                    sAuth = CStr(hTmp.Item(sFld))
                    AppItemToList(sValue, sAuth)
                    hTmp.Item(sFld) = sAuth
                Else
                    hTmp.Add(sFld, sValue)
                End If
                ' Only rows with a positive Splits count feed the split members: the trigger key
                ' is added to the comma-separated m_sBarcodeTabs, and SplitFldId is grouped under
                ' its SplitTabId in m_hBarcodeTabs.
                If rs.fields("Splits", 0) > 0 Then
                    AppItemToList(CStr("" & rs.fields("Trig") & _
                    IIf(rs.fields("TabStyle") = CESEnum_TabStyle.cross, _
                    "" & rs.fields("Op"), "")), Me.m_sBarcodeTabs, ",")

                    sTab = CStr("" & rs.fields("SplitTabId"))
                    sValue = CStr("" & rs.fields("SplitFldId"))
                    If m_hBarcodeTabs.ContainsKey(sTab) Then
                        sAuth = CStr(m_hBarcodeTabs.Item(sTab))
                        AppItemToList(sValue, sAuth)
                        m_hBarcodeTabs.Item(sTab) = sAuth
                    Else
                        m_hBarcodeTabs.Add(sTab, sValue)
                    End If

                End If
                rs.MoveNext()
            Loop
            For Each sFld In hTmp.Keys
                ' Each key is split at '.', and the first part selects the table and the second
                ' part the field in m_oXlTabs; a key without a dot has no second part and throws
                ' an index error.
                With Me.m_oXlTabs.Item(Split(sFld, ".")(0)).Item(Split(sFld, ".")(1))
                    .triggerBarcode = CStr(hTmp.Item(sFld))
                End With
            Next
        End Using

    End Sub

    ''' <summary>
    ''' 设置字段属性:触发自动编号
    ''' </summary>
    Private Sub Rule_setFldPropTriggerAutoId(ByVal fldHasAuth As String)
        ' Collects automatic-numbering triggers from rule rows with TriggerType 1, optionally
        ' narrowed to one HasAuthSql value.
        Dim prmCs As New cESParams
        Dim sSql As String = "select * from rule  where RtId=:RtId"
        sSql = sSql & " and  (RuType =" & 2
        sSql = sSql & " or RuType = " & 2
        sSql &= ")"
        ' An empty fldHasAuth adds no filter, so every matching rule of the template is read.
        If fldHasAuth <> "" Then
            sSql = sSql & " and HasAuthSql=:HasAuthSql"
            DBHelper.SetCol(prmCs, "HasAuthSql", fldHasAuth)
        End If
        sSql = sSql & " and TriggerType=1"
        DBHelper.SetCol(prmCs, "RtId", Me.m_sRtId)
        Dim rs As CLDBCommon.IESRecordset
        rs = DBHelper.CreateDba2Local(m_conn).ExecQuery(sSql, prmCs)

        Dim sFld As String
        Dim sValue As String

        Using rs
            If rs.eof Then
                Exit Sub
            End If
            Dim hTmp As Dictionary(Of String, String)
            Dim sAuth As String
            hTmp = New Dictionary(Of String, String)
            Do While Not rs.eof
                ' Columns are read by position, so the key and value depend on the column order
                ' that select * returns for rule: positions 0, 3 (and 4 for cross tables) and 1
                ' form the key, and positions 5 and 2 form the value.
                sFld = CStr("" & rs.fields(0) & IIf(rs.fields(3) = CESEnum_TabStyle.cross, "" & rs.fields(4), "") & "" & "" & rs.fields(1))
                sValue = CStr("" & rs.fields(5) & "" & rs.fields(2))

                If hTmp.ContainsKey(sFld) Then
                    sAuth = CStr(hTmp.Item(sFld))
                    AppItemToList(sValue, sAuth)
                    hTmp.Item(sFld) = sAuth
                Else
                    hTmp.Add(sFld, sValue)
                End If
                rs.MoveNext()
            Loop
            For Each sFld In hTmp.Keys
                With Me.m_oXlTabs.Item(Split(sFld, ".")(0)).Item(Split(sFld, ".")(1))
                    .triggerAutoId = CStr(hTmp.Item(sFld))

                End With
            Next
        End Using

    End Sub

    ''' <summary>
    ''' 设置字段属性:触发规则函数
    ''' </summary>
    Private Sub Rule_setFldPropTriggerRule()
        Dim prmCs As New cESParams
        Dim sSql As String = "select * from rule  where RtId=:RtId"
        sSql &= ""
        sSql &= ""
        sSql = sSql & " and TriggerType=" & 0 '0 代表检查点
        sSql &= ""
        sSql &= ""
        DBHelper.SetCol(prmCs, "RtId", Me.m_sRtId)
        DBHelper.SetCol(prmCs, "ExecMode", "" & 1 & "")
        ' The nWftId parameter and the ExecMode condition are added only when m_iWftId is
        ' positive; otherwise the query runs without them.
        If m_iWftId > 0 Then
            DBHelper.SetCol(prmCs, "nWftId", Me.m_iWftId, ESDataTypes.Number)
            sSql = sSql & " and  ExecMode = "
        End If
        sSql &= ""
        sSql &= ""
        sSql &= ""
        sSql &= ""
        sSql = sSql & "" & 3
        sSql &= ""
        sSql &= ""
        sSql = sSql & "" & ResourceControl.LoadResString("", "") & ""
        DBHelper.SetCol(prmCs, "RtId", Me.m_sRtId)
        DBHelper.SetCol(prmCs, "ExecMode", "" & 5 & "")
        If m_iWftId > 0 Then
            DBHelper.SetCol(prmCs, "nWftId", Me.m_iWftId, ESDataTypes.Number)
            sSql &= ""
        End If
        sSql = "" & sSql & ""
        sSql &= ""

        Dim rs As CLDBCommon.IESRecordset
        rs = DBHelper.CreateDba2Local(m_conn).ExecQuery(sSql, prmCs)
        Dim sFld As String
        Using rs
            If rs.eof Then
                Exit Sub
            End If
            Dim hTmp As Dictionary(Of String, String)
            Dim sAuth As String
            hTmp = New Dictionary(Of String, String)
            Do While Not rs.eof
                sFld = CStr("" & rs.fields(0) & IIf(rs.fields(3) = CESEnum_TabStyle.cross, "" & rs.fields(4), "") & "" & "" & rs.fields(1))

                ' Unlike the other trigger routines, values that share a key are joined by plain
                ' concatenation with no separator, so 'A' followed by 'B' gives 'AB'.
                If hTmp.ContainsKey(sFld) Then
                    sAuth = CStr(hTmp.Item(sFld) & "" & rs.fields(2))
                    hTmp.Item(sFld) = sAuth
                Else
                    hTmp.Add(sFld, CStr(rs.fields(2)))
                End If
                rs.MoveNext()
            Loop
            For Each sFld In hTmp.Keys
                With Me.m_oXlTabs.Item(Split(sFld, ".")(0)).Item(Split(sFld, ".")(1))
                    .triggerRule = CStr(hTmp.Item(sFld))

                End With
            Next
        End Using


    End Sub

    ''' <summary>
    ''' 处理规则
    ''' </summary>
    ''' <param name="op">规则类别,允许多个用选项分隔,双引号内容串</param>
    Private Sub GetQryRules(ByVal op As String)
        ' With no cached rule queries, nothing is appended to m_oRuleAgent.
        If m_oRuleQrys.Count = 0 Then
            Exit Sub
        End If
        Dim i As Integer
        For i = 0 To m_oRuleQrys.Count - 1
            ' A rule query is handed to m_oRuleAgent when SetsHasIntersection reports an overlap
            ' between its Op and op; matches are appended in collection order.
            If SetsHasIntersection(m_oRuleQrys(i).Op, op) Then
                m_oRuleAgent.AppendRuleObj(m_oRuleQrys(i))
            End If
        Next
    End Sub


    Private Function InstanceTmp_() As cTmp

        ' m_oTmp is loaded once and cached, so later calls, including the three in InitTmpProp,
        ' return it without reading again, and GetProp_Local runs only on the first load.
        If m_oTmp Is Nothing = False Then
            Return m_oTmp
        End If

        m_oTmp = m_oRtRepo.GetOne_Local(m_sRtId, m_conn)
        If m_oTmp Is Nothing = True Then
            ' A missing template raises the repository's own error number and description instead
            ' of returning Nothing.
            Err.Raise(m_oRtRepo.ErrNumber, , m_oRtRepo.ErrDescription)
        End If
        m_oRtRepo.GetProp_Local(m_conn, m_oTmp)
        Return m_oTmp

    End Function


    Public Shared Function GetRtName(ByVal rtId As String, ByVal conn As String) As String
        ' Unlike InstanceTmp_, this shared version uses a new repository and caches nothing, so
        ' each call reads the template again.
        Dim oTmp As New cTmp
        Dim oRts As New cTmpRepo
        oTmp = oRts.GetOne_Local(rtId, conn)
        If oTmp Is Nothing = True Then
            Err.Raise(oRts.ErrNumber, , oRts.ErrDescription)
        End If

        Return oTmp.RtName
    End Function

   
    Friend Sub InitTmpProp()


        m_oTmpProp = Me.InstanceTmp_.Prop
        m_bQryOnly = Me.InstanceTmp_.QryOnly
        m_iFileFormat = CType(Me.InstanceTmp_.FileFormat, CESEnum_fileFormat)

        ' A template without its own protect password takes the global g_sTmpPwd; a template that
        ' already has a password keeps it.
        If m_oTmpProp.ProtectPwd = "" And g_sTmpPwd <> "" Then
            m_oTmpProp.ProtectPwd = g_sTmpPwd
        End If
        Dim prmCs As New cESParams
        ' m_sProtectSheetIds is ':0' for whole-workbook protection and empty for
        ' NothingExpectChart; otherwise it holds the comma-joined ids of the template's default
        ' sheets from TmpSheetDirectory, so rows 3 and 7 give '3,7'.
        If m_oTmpProp.ProtectType = CESEnum_ProtectType.AllWorkBook Then
            m_sProtectSheetIds = ":0"

        ElseIf m_oTmpProp.ProtectType = CESEnum_ProtectType.NothingExpectChart Then
            m_sProtectSheetIds = ""
        Else
            m_sProtectSheetIds = ""
            DBHelper.SetCol(prmCs, "RtId", Me.m_sRtId)
            DBHelper.SetCol(prmCs, "msIsDefault", 1)
            Using rs As CLDBCommon.IESRecordset = DBHelper.CreateDba2Local(m_conn).SelectTable("TmpSheetDirectory", "id", prmCs)
                Do While Not rs.eof
                    ' The comma is written before every id except the first, so the list has no
                    ' leading or trailing separator.
                    If Len(m_sProtectSheetIds) > 0 Then m_sProtectSheetIds = m_sProtectSheetIds & ","
                    m_sProtectSheetIds = CStr(m_sProtectSheetIds & rs.fields(0))

                    rs.MoveNext()
                Loop
            End Using
        End If

        If m_oTmpProp.ProtectType = CESEnum_ProtectType.NothingExpectChart And m_oTmpProp.LockFormula = True Then
            '公式必须选保护表单,否则,莫名奇妙令人费解的必选动作
            m_oTmpProp.LockFormula = False
        End If

    End Sub
    ''' <summary>
    ''' Reads the name from the cached template, so it shares the loading and error behaviour of
    ''' InstanceTmp_.
    ''' </summary>
    Friend Function GetRtName() As String
        Dim rtName As String
        rtName = Me.InstanceTmp_.RtName

        Return rtName

    End Function


End Class
