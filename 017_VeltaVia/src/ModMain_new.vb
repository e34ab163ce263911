' Shared helpers for the designer screens. They validate a template's number and name before
' saving, turn operation codes and default column lists into display text or XML, and open modal
' dialogs for workflow tasks, routes, field links and standards. GetDefaultCol supplies the
' comma-separated column ids that SetDefaultCol wraps in XML. Validation shows problems through
' ErrorControl and also returns a numeric code. Each dialog wrapper builds its form, shows it and
' returns True only when the form closes with OK.
Option Compare Text
Option Explicit On

Imports System.Windows.Forms
Imports ESBaseWinUI.Utils
Imports System.Xml

Module ModMain_new
    Public gsReportsHidden As String
    ''' <summary>The string-table id of the rule picker's "choose an operation" prompt (frmRun_RuleSel; its own name).</summary>
    Public Const gcEmptyChoose As String = "gcEmptyChoose"
    '//------模板数据验证(编码、名称存在性、唯一性)
    Function TmpInputValidation(tmpNo As String, tmpName As String, _
    Optional assignFile As Boolean = False, Optional fileName As String = "") As Integer
        TmpInputValidation = 0 '返回0 验证通过 , 1代表编号出错 , 2代表名称出错 , 3代表路径出错,4代表编号重复,5代表名称重复
        ' Every Err.Raise below jumps to ErrHandler, which shows the message and resumes at Over.
        ' The function therefore returns whatever code was set just before the raise, and later
        ' checks do not run. The order is: number empty or too long, name empty or too long, file
        ' missing when assignFile is set, then uniqueness.
        On Error GoTo ErrHandler
        Dim tmpRepo As New cTmpRepo
        If tmpNo = "" Then
            TmpInputValidation = 1
            Err.Raise(-2147184797, , ResourceControl.LoadResString(36707))
        End If

        ' Accepts at most 49 characters.
        If Len(tmpNo) > 49 Then
            TmpInputValidation = 1
            Err.Raise(-2147184792, , ErrorControl.GetErrMsg(ResourceControl.LoadResString(1156), 50))
        End If
        If tmpName = "" Then
            TmpInputValidation = 2
            Err.Raise(-2147184796, , ResourceControl.LoadResString(36708))
        End If

        If Len(tmpName) > 49 Then
            TmpInputValidation = 2
            Err.Raise(-2147184791, , ErrorControl.GetErrMsg(ResourceControl.LoadResString(1157), 50))
        End If
        If assignFile And fileName = "" Then
            TmpInputValidation = 3
            Err.Raise(-2147184795, , ResourceControl.LoadResString(36709))
        End If

        ' Uniqueness needs a live connection. A False from IsUnique is treated as a lookup failure
        ' and passes the repository's own error on with code 4.
        tmpRepo.Connect(g_newConnState)
        Dim numOk As Boolean
        Dim nameOk As Boolean
        If Not tmpRepo.IsUnique(tmpNo, tmpName, numOk, nameOk) Then
            TmpInputValidation = 4
            Err.Raise(tmpRepo.ErrNumber, , tmpRepo.ErrDescription)
        Else
            If Not numOk Then
                TmpInputValidation = 4
                '编号已存在:{0}
                ErrorControl.RaiseError(36710, "", tmpNo)
            End If

            If Not nameOk Then
                TmpInputValidation = 5
                '模板名称已存在:{0}
                ErrorControl.RaiseError(36711, "", tmpName)
            End If
        End If
' Over releases the repository reference on both the success and the error paths.
Over:
        tmpRepo = Nothing
        Exit Function
ErrHandler:
        ErrorControl.EchoError(Err.Number, Err.Description, Err.Source, True, 0)
        Resume Over
    End Function

    Public Function EditTaskAuths(ByRef roles As cWftRoles, ByRef jobName As String) As Boolean
        Dim dlg As New frmDgn_wfTaskAuth
        ' roles and jobName are ByRef, so edits the dialog makes to these variables reach the
        ' caller.
        EditTaskAuths = (dlg.ShowAndReturn(roles, jobName) = DialogResult.OK)
        dlg = Nothing
    End Function
    ''' <summary>
    ''' op is a space-separated list of numeric codes, because Split with no delimiter splits on
    ''' spaces. Each code is offset from string id 36303 and the texts are joined with commas, with
    ''' the leading comma removed by Mid. Example: "0 2" loads ids 36303 and 36305.
    ''' </summary>
    Public Function GetOpDisp(op As String) As String
        Dim arr() As String = Split(op)
        Dim i As Integer
        Dim dr = ""
        For i = 0 To UBound(arr)
            dr = dr & "," & ResourceControl.LoadResString(36303 + CDbl(arr(i)))
        Next
        If Len(dr) > 0 Then
            dr = Mid(dr, 2)
        End If

        GetOpDisp = dr
    End Function
    ''' <summary>
    ''' Wraps the default column ids for sType in a DefaultCols element with one Col child per id,
    ''' adding each column's display name as colName when bName is True. The element is never
    ''' attached to objDom; its OuterXml alone is returned. An unrecognised type still yields one
    ''' empty Col, since splitting an empty string gives one empty item.
    ''' </summary>
    Public Function SetDefaultCol(ByVal sType As String, ByVal bName As Boolean) As String
        Dim arr() As String
        Dim i As Integer, k As Integer
        Dim objDom As New XmlDocument
        Dim objElement1 As XmlElement, objElement As XmlElement
        Dim sCols As String = GetDefaultCol(sType)
        arr = Split(sCols, ",")
        k = UBound(arr)
        objElement = objDom.CreateElement("DefaultCols")
        objElement.SetAttribute("sType", sType)
        For i = 0 To k
            objElement1 = objDom.CreateElement("Col")
            objElement1.InnerText = arr(i)
            If bName = True Then
                objElement1.SetAttribute("colName", PubSelectFunc.GetColName(arr(i)))
            End If
            objElement.AppendChild(objElement1)
        Next
        SetDefaultCol = objElement.OuterXml
        objDom = Nothing
        objElement = Nothing
        objElement1 = Nothing
    End Function
    Public Function GetDefaultCol(ByVal sType As String) As String
        Dim s As String = ""
        ' Option Compare Text makes these Case matches ignore letter case, so "prcg" also matches.
        ' Any other type returns an empty string.
        Select Case sType
            Case "result"
                s = "100152,100102,100185"
            Case "scheme"
                s = "200800,200801,200802,200806,200803,200804,200815,200816,200020"
            Case "PRCG" '河道
                s = "200500,200501,200504,200502,200507,200532,200160"
            Case "PRCL" '湖泊
                s = "200600,200601,200603,200845,200602,200607,200603"
            Case "CHRD"
                s = "200700,200705,200702,200701,200707,200732,200160"
        End Select
        GetDefaultCol = s
    End Function

    Public Function EditTask(ByRef task As cWfTask, ByVal bNew As Boolean, Optional ByVal tasksExists As String = "", Optional ByVal inJoint As Boolean = False) As Boolean
        ' The choice of dialog relies on the enum order. Types below joint use the plain task
        ' form, joint uses the joint form (the only one given inJoint), and anything above joint
        ' uses frmDgn_wfIn.
        If task.TType < CESEnum_wfTaskType.joint Then
            Dim dlg As New frmDgn_wfTask
            EditTask = (dlg.ShowAndReturn(task, bNew, tasksExists) = DialogResult.OK)
            dlg = Nothing
        ElseIf task.TType = CESEnum_wfTaskType.joint Then
            Dim dlg As New frmDgn_wfJoint
            EditTask = (dlg.ShowAndReturn(task, bNew, tasksExists, inJoint) = DialogResult.OK)
            dlg = Nothing
        Else
            Dim dlg As New frmDgn_wfIn
            EditTask = (dlg.ShowAndReturn(task, bNew, tasksExists) = DialogResult.OK)
            dlg = Nothing
        End If
    End Function

    'rtid   连线正常情况下的 路由表 主键 当子样时也可以传整个字段的结构串进来
    'color  指定颜色
    'iType 1 入库线 2 传感器线
    'multiFill  1：多重线 0：单线
    '接口的作用是使用关系连接图形
    Public Function EditRoute(ByRef route As cWfLink, _
                              ByVal rtId As String, _
                              ByVal multiFill As Boolean, _
                              ByVal iType As Integer, _
                              ByRef color As System.Drawing.Color) As Boolean
        Dim dlg As New frmDgn_wfLine
        ' route and color are ByRef, so changes the dialog makes to these variables reach the
        ' caller.
        EditRoute = (dlg.ShowAndReturn(route, rtId, multiFill, iType, color) = DialogResult.OK)
        dlg = Nothing
    End Function
    Public Sub RefInfoFrm(ByVal objIds As String, bTab As Boolean, ByVal sName As String)
        Dim dlg As New frmDgn_refInfo
        ' The dialog's result is not returned; this only displays the information.
        dlg.ShowAndReturn(objIds, bTab, sName)
        dlg = Nothing
    End Sub
    ''' <summary>
    ''' rf is ByRef and the result is True only when the link dialog closes with OK.
    ''' </summary>
    Public Function SetLink(ByVal rt As ESRtTable, ByRef rf As ESRtField) As Boolean
        Dim dlg As New frmDgn_FldHpl
        SetLink = (dlg.ShowAndReturn(rt, rf) = DialogResult.OK)
        dlg = Nothing
    End Function
    ''' <summary>
    ''' Like SetLink, but the dialog also receives the whole table collection.
    ''' </summary>
    Public Function SetStd(ByVal rt As ESRtTable, ByVal tabs As ESRtTables, ByRef rf As ESRtField) As Boolean
        Dim dlg As New frmDgn_FldStds
        SetStd = (dlg.ShowAndReturn(rt, tabs, rf) = DialogResult.OK)
        dlg = Nothing
    End Function
End Module
