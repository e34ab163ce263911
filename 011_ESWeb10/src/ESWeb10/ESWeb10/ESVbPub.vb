' Static helpers for the web pages. A shared constructor fills three lookup tables once: column
' captions, default column lists per view type, and operator text mapped to comparison values.
' GetShowField reads the user's saved column-choice XML and picks the field element for a view
' type. It then either relabels that element's columns through ReplaceCol and GetColName, or
' builds a default list through SetDefaultCol and GetDefaultCol. GetHiddenColsNew scans recordset
' field names to record system-column positions and collect the indexes to hide, and
' setGridHiddenCols applies such an index list to a rendered DataGrid.
Imports System.Exception
Imports System.Collections.Generic
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Text
Imports ESWeb10.ESWeb10.inc
Imports ESWeb10.Resources
Imports CLDBCommon.CLDBCommonCls
Imports CLDBCommon
Imports System.Xml

Namespace ESWeb10.ESWeb10
Public Class ESVbPub

    Public Const WiIsFist As String = "2"
    Public Const esById As Short = 1
    ''' <summary>
    ''' Keys are lowercase column names. GetColName falls back to these captions for columns outside
    ''' its six resource-backed names.
    ''' </summary>
    Private Shared colNameDic As Dictionary(Of String, String)
    ''' <summary>
    ''' Keys are view types such as "report" or "works", and values are comma-separated column
    ''' names. The type lookup is case-sensitive.
    ''' </summary>
    Private Shared defaultCol As Dictionary(Of String, String)
    ''' <summary>
    ''' Maps the operator text shown to the user, four entries of which come from resources, to a
    ''' comparison value. GetOp uses it.
    ''' </summary>
    Private Shared opDic As Dictionary(Of String, CESEnum_CompOp)

    ''' <summary>
    ''' Runs once before the class is first used. The locals shadow the shared fields and are
    ''' assigned only after they are filled. Dictionary.Add throws on a duplicate key, so two equal
    ''' resource strings among the operators would make type initialization fail.
    ''' </summary>
    Shared Sub New()
        Dim colNameDic As New Dictionary(Of String, String)
        colNameDic.Add("datatable", "数据表")
        colNameDic.Add("lockstate", "锁状态")

        colNameDic.Add("lstfillername", "最后修改")
        colNameDic.Add("filldate", "填报时间")
        colNameDic.Add("fillusername", "填报人")
        colNameDic.Add("filldeptname", "填报部门")
        colNameDic.Add("rcdesc", "说明")
        colNameDic.Add("printtime", "打印时间")
        colNameDic.Add("lstfilldate", "最后修改时间")
        colNameDic.Add("replacername_lstfill", "代理人")

        colNameDic.Add("tname", res.S00048)
        colNameDic.Add("crebyname", res.S00050)
        colNameDic.Add("credate", res.S00051)
        colNameDic.Add("widesc", res.S00091)
        colNameDic.Add("dldate", res.S00052)
        colNameDic.Add("comdate", res.S00092)

        colNameDic.Add("combyname_a", "代理人")
        colNameDic.Add("printfrequency", "打印次数")

        ESVbPub.colNameDic = colNameDic

        Dim defaultCol As New Dictionary(Of String, String)
        defaultCol.Add("report", "lockstate,datatable")
        defaultCol.Add("works", "tName,CreByName,CreDate,wiDesc,dlDate,ComDate,ComByName_A")
        defaultCol.Add("work", "CreByName,CreDate,ComDate,datatable")
        defaultCol.Add("workings", "tName,CreByName,CreDate,wiDesc,dlDate")
        defaultCol.Add("working", "CreByName,CreDate,dlDate,datatable")
        ESVbPub.defaultCol = defaultCol


        Dim opDic As New Dictionary(Of String, CESEnum_CompOp)
        opDic.Add("=", CESEnum_CompOp.opEqual)
        opDic.Add("<>", CESEnum_CompOp.opNotEqual)
        opDic.Add(">", CESEnum_CompOp.opGT)
        opDic.Add(">=", CESEnum_CompOp.opGE)
        opDic.Add("<", CESEnum_CompOp.opLT)
        opDic.Add("<=", CESEnum_CompOp.opLE)
        opDic.Add(res.S00287, CESEnum_CompOp.opBetween)
        opDic.Add(res.S00073, CESEnum_CompOp.opLike)
        opDic.Add(res.S00285, CESEnum_CompOp.opNotNull)
        opDic.Add(res.S00286, CESEnum_CompOp.opNull)

        ESVbPub.opDic = opDic
    End Sub
    Sub New()

    End Sub
    ''' <summary>
    ''' The port must parse as an Integer or CType throws. The new state is marked as web and stored
    ''' on the caller's connInfo.
    ''' </summary>
    Public Shared Sub GetThisConn(ByRef thisconn As connInfo, ByVal server As String, ByVal port As String, ByVal db As String)
        Dim state As CESTypeConnState = DBHelper.GetConnBeforeLogin(server, CType(port, Integer), db, "")
        state.isWeb = True
        thisconn.m_stateForEsCore3 = state
    End Sub
    ''' <summary>
    ''' The page's connection is cleared after the session logout, so the page no longer holds it.
    ''' </summary>
    Public Shared Sub logout(ByRef page As ESBasePage)
        EsWebCore.logout(page.Session)
        page.thisConn = Nothing
    End Sub
    Public Shared Sub checkInBook(ByRef thisConn As connInfo, ByRef thisBook As BookProp, Optional ByVal removeBookFromSession As Boolean = True)
        EsWebCore.checkInBook(thisConn, thisBook, removeBookFromSession)
    End Sub
    Public Shared Sub AfterLoginOnUI(ByRef thisConn As connInfo, ByVal addLog As Boolean, ByRef page As System.Web.UI.Page, Optional ByVal path As String = "")
        EsWebCore.AfterLogin(thisConn, addLog, page.Session, path, True)
        publicCls.ReturnStr(thisConn, page) '处理退单的问题
    End Sub
    ''' <summary>
    ''' Returns whatever GetClients writes for the logged-in user id, or "" if it writes nothing.
    ''' </summary>
    Public Shared Function GetAgentUsers(ByRef thisConn As connInfo) As String
        Dim objESAgentSetRepo As New ESAgentSetRepo
        objESAgentSetRepo.Connect(thisConn.m_stateForEsCore3, "", "")
        Dim retStr As String = ""
        objESAgentSetRepo.GetClients(thisConn.m_stateForEsCore3.loginInfo.userId, retStr)
        objESAgentSetRepo = Nothing
        Return retStr
    End Function
    <CLSCompliant(False)>
    Public Shared Function GetTabs_new_(ByVal page As System.Web.UI.Page, ByRef tabs As ESRtTables, ByRef thisConn As connInfo, ByVal rtId As String, Optional ByVal tId As Integer = 0) As Boolean
        ' Any incoming reference is dropped first. An empty or Nothing rtId returns an empty table
        ' set and True without touching the database.
        If (Not tabs Is Nothing) Then tabs = Nothing
        If rtId Is Nothing OrElse rtId.Length = 0 Then
            tabs = New ESRtTables
            Return True
        End If

        Dim m1 As New cESM
        m1.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)
        If Not m1.GetBenchTmpTable(tabs, rtId, thisConn.m_stateForEsCore3.loginInfo.userId, tId) Then
            ' Shows the error with vbObjectError subtracted from its number and returns False.
            ' tabs is left as GetBenchTmpTable set it.
            errWindow.errDebug(page, m1.ErrNumber - vbObjectError, m1.ErrDescription, True)
            Return False
        End If

        Return True
    End Function
    Public Shared Function GetShowField(ByRef page As Page, ByRef thisConn As connInfo, ByVal sType As String) As String
        Dim objUser As New ESUser
        Dim objRepo As New ESUserRepo
        Dim xmlDoc As New XmlDocument
        Dim fieldNode As XmlElement
        Dim fieldsNode As XmlElement
        Dim optionStr As String

        objUser = Nothing
        objRepo.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)
        objUser = objRepo.GetOne(thisConn.m_stateForEsCore3.loginInfo.userId, Nothing, False, False, False, True, Nothing) '会话中有用户信息了
        ' If the user cannot be loaded, the error is shown and "" is returned.
        If objUser Is Nothing Then
            errWindow.errDebug(page, objRepo.ErrNumber - vbObjectError, objRepo.ErrDescription, True)
            Return ""
        End If

        optionStr = objUser.Options.ShowField
        ' With no saved options, a detached empty "fields" element is used, so the lookup below
        ' finds nothing and the defaults apply.
        If optionStr = "" Then
            fieldsNode = xmlDoc.CreateElement("fields")
        Else
            xmlDoc.LoadXml(optionStr)
            fieldsNode = xmlDoc.DocumentElement
        End If

        ' The name match is exact, so sType must match the stored name's case.
        fieldNode = CType(fieldsNode.SelectSingleNode("field[@name='" & sType & "']"), System.Xml.XmlElement)
        If fieldNode Is Nothing Then
            ' For a type not in defaultCol, Split of "" yields one empty item, so the result is a
            ' field element with a single empty "c" child.
            xmlDoc.LoadXml(SetDefaultCol(res.ResourceManager, sType, True))
            fieldNode = xmlDoc.DocumentElement
        Else
            ' ReplaceCol rebinds fieldNode to a newly built element that has no name attribute, so
            ' the name is set again here before OuterXml is taken.
            ReplaceCol(res.ResourceManager, fieldNode)
            fieldNode.SetAttribute("name", sType)
        End If

        Return fieldNode.OuterXml
    End Function
    ''' <summary>
    ''' Only "c" children are copied into a new element, each given a fldName caption. Other
    ''' children and attributes are dropped, and the ByRef Node is replaced by the new element.
    ''' </summary>
    Private Shared Sub ReplaceCol(ByRef mRm As System.Resources.ResourceManager, ByRef Node As XmlElement)
        Dim colNode As XmlElement
        Dim newColNode As XmlElement
        Dim newFieldNode As XmlElement
        Dim xmlDoc As New XmlDocument

        newFieldNode = xmlDoc.CreateElement("field")
        For Each colNode In Node.ChildNodes
            If colNode.Name = "c" Then
                newColNode = xmlDoc.CreateElement("c")
                newColNode.InnerText = colNode.InnerText
                newColNode.SetAttribute("fldName", GetColName(mRm, colNode.InnerText))
                newFieldNode.AppendChild(newColNode)
            End If
        Next

        Node = Nothing
        Node = newFieldNode
    End Sub
    ''' <summary>
    ''' The six standard columns read their captions from the supplied resource manager. Other
    ''' columns are looked up in colNameDic by lowercase name, and unknown names give "". For
    ''' example, "CreDate" becomes "credate" and returns S00051.
    ''' </summary>
    Private Shared Function GetColName(ByRef mRm As System.Resources.ResourceManager, ByVal col As String) As String
        Select Case col.ToLower
            Case "tname" : Return mRm.GetString("S00048")
            Case "crebyname" : Return mRm.GetString("S00050")
            Case "credate" : Return mRm.GetString("S00051")
            Case "widesc" : Return mRm.GetString("S00091")
            Case "dldate" : Return mRm.GetString("S00052")
            Case "comdate" : Return mRm.GetString("S00092")
            Case Else
                Dim colName As String
                If Not colNameDic.TryGetValue(col.ToLower, colName) Then colName = ""

                Return colName
        End Select
    End Function
    ''' <summary>
    ''' For example, "work" splits into four names, which produce four "c" elements. "datatable"
    ''' gets its caption from colNameDic. With bName False, no fldName attributes are added.
    ''' </summary>
    Private Shared Function SetDefaultCol(ByRef mRm As System.Resources.ResourceManager, ByVal sType As String, ByVal bName As Boolean) As String
        Dim i As Long
        Dim iUB As Long
        Dim xmlDoc As New XmlDocument
        Dim node As XmlElement
        Dim newfieldNode As XmlElement
        Dim ArList() As String

        Dim defaultColStr As String = GetDefaultCol(sType)

        ArList = Split(defaultColStr, ",")
        iUB = UBound(ArList)

        newfieldNode = xmlDoc.CreateElement("field")
        newfieldNode.SetAttribute("name", sType)
        For i = 0 To iUB
            node = xmlDoc.CreateElement("c")
            node.InnerText = ArList(i)
            If bName Then
                node.SetAttribute("fldName", GetColName(mRm, ArList(i)))
            End If
            newfieldNode.AppendChild(node)
        Next

        If IsArray(ArList) Then Erase ArList
        Return newfieldNode.OuterXml
    End Function
    Private Shared Function GetDefaultCol(ByVal sType As String) As String
        Dim colStr As String = ""
        If Not defaultCol.TryGetValue(sType, colStr) Then colStr = ""
        Return colStr
    End Function

    ''' <summary>
    ''' System columns with a leading underscore record their index in thisColIndex only when
    ''' isFstTab is set, and they always go into the hidden list. Other columns are hidden only if
    ''' hiddenCols lists them. For example, fields "_rcid,name,_count" with hiddenCols "" set rcId
    ''' to 0 and list indexes 0 and 2.
    ''' </summary>
    Public Shared Function GetHiddenColsNew(ByRef rs As IESRecordset, ByRef thisColIndex As colIndex, Optional ByVal hiddenCols As String = "", Optional ByVal isFstTab As Boolean = True, Optional ByRef recordNum As Long = 0) As String
        Dim bAddToList As Boolean
        Dim i As Integer
        Dim tmp As String
        Dim hiddenColsNew As String = ""


        For i = 0 To rs.fieldCount - 1
            tmp = rs.fieldName(i)
            bAddToList = True

            Select Case tmp.ToLower
                Case "_rcid" : If isFstTab Then thisColIndex.rcId = i
                Case "_lstfiller" : If isFstTab Then thisColIndex.lstFiller = i
                Case "_wiid" : If isFstTab Then thisColIndex.wiId = i
                Case "_lockstate" : If isFstTab Then thisColIndex.lockState = i
                Case "_dldate" : If isFstTab Then thisColIndex.dlDate = i
                Case "_state1" : If isFstTab Then thisColIndex.state1 = i
                Case "_upd" : If isFstTab Then thisColIndex.canUpdate = i
                Case "_del" : If isFstTab Then thisColIndex.CanDelete = i
                Case "_exp" : If isFstTab Then thisColIndex.canExport = i
                Case "_prt" : If isFstTab Then thisColIndex.canPrint = i
                Case "_first" : If isFstTab Then thisColIndex.isFirst = i
                Case "_noticestate" : If isFstTab Then thisColIndex.noticeState = i
                Case "_lock" : If isFstTab Then thisColIndex.canLock = i
                Case "_unlock" : If isFstTab Then thisColIndex.canUnlock = i
                Case "_lockdeletestate" : If isFstTab Then thisColIndex.lockDeleteState = i
                Case "_canwatchwfproc" : If isFstTab Then thisColIndex.canWatchWfProc = i
                Case "_dealprt" : If isFstTab Then thisColIndex.canPrintDeal = i
                Case "_readprt" : If isFstTab Then thisColIndex.canPrintRead = i
                Case "_rownum"
                Case "_credate"
                Case "_comdate"

                Case "_rn"
                Case "_cn"
                ' The total count is taken from the value in the first row of this column.
                Case "_count" : recordNum = rs.fields(i, 0)
                Case "_read" : If isFstTab Then thisColIndex.read = i
                Case "_tid" : If isFstTab Then thisColIndex.tId = i
                Case "_canreturn" : If isFstTab Then thisColIndex.canReturn = i
                Case "_saveretdata" : If isFstTab Then thisColIndex.saveRetData = i
                Case Else
                    If Not pubfunc.f_itemExists(tmp, hiddenCols, ",") Then bAddToList = False
            End Select
            If bAddToList Then pubfunc.f_appItemToList(i, hiddenColsNew, ",", False)
        Next

        ' If no _count value set recordNum and the recordset has rows, the fetched row count is
        ' used instead.
        If recordNum = 0 AndAlso Not rs.eof Then recordNum = rs.rowCount
        GetHiddenColsNew = hiddenColsNew
    End Function

    ''' <summary>
    ''' Late-bound: Style is resolved at runtime, so obj must expose it, as TableCell does.
    ''' </summary>
    Private Shared Sub SetStyleDisplyNone(ByRef obj As Object)
        obj.Style.Add("display", "none")
    End Sub
    ''' <summary>
    ''' 主要用在tabChgPage，设置tab的数据区域
    ''' 隐藏服务端处理的列
    ''' </summary>
    ''' <param name="hiddenCols">在特定HTML用户控件中是序号+1，在datagrid的0开始中是序号</param>
    Public Shared Sub setGridHiddenCols(ByVal g As DataGrid, ByVal hiddenCols As String, Optional ByVal fixCols As Integer = 0, Optional ByVal colsUsedByJavascript As Boolean = False)
        ' Nothing is done until the grid has created its child controls.
        If g.Controls.Count = 0 Then Exit Sub
        Dim i As Integer
        Dim aTr As TableRow

        ' Hidden indexes count from the first cell after the offset. An offset of 0 means the
        ' declared column count is used. For example, with 2 declared columns and hiddenCols "0",
        ' cell 2 of every row is hidden.
        Dim j As Integer = fixCols
        If j = 0 Then j = g.Columns.Count

        For Each aTr In g.Controls(0).Controls
            For i = j To aTr.Cells.Count - 1
                If pubfunc.f_itemExists(CStr(i - j), hiddenCols, ",") Then
                    ' display:none keeps the cell in the HTML for client script, while Visible
                    ' False leaves it out of the output.
                    If colsUsedByJavascript = True Then
                        SetStyleDisplyNone(aTr.Cells(i))
                    Else
                        aTr.Cells(i).Visible = False
                    End If
                End If
                ' Every cell from the offset onward gets nowrap, hidden or not.
                aTr.Cells(i).Attributes.Add("nowrap", "")
            Next
        Next
    End Sub
    ''' <summary>
    ''' Unknown operator text falls back to opEqual. A Nothing opTxt makes TryGetValue throw.
    ''' </summary>
    Public Shared Function GetOp(ByVal opTxt As String, ByRef mRm As System.Resources.ResourceManager) As CESEnum_CompOp
        Dim compareOp As CESEnum_CompOp

        If Not opDic.TryGetValue(opTxt, compareOp) Then
            compareOp = CESEnum_CompOp.opEqual
        End If

        Return compareOp
    End Function
End Class
End Namespace
