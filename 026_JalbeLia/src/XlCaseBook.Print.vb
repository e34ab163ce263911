' Adjusts print-related XML for the XlCaseBook workbook and handles case actions on the active
' cell. Some of this XML is held in m_oXml and some is passed in by the caller. The XML side keeps
' Prop bounds in step with inserted or deleted rows and columns, and copies each sheet's print
' area from m_oSheetsPageSetup into a Prop under the sheet's node. It also strips unwanted sheets
' from a template, and gathers table data from m_oOperator into a single <d> element. The case
' side stamps the print time, resolves the local picture for the active cell from the local
' case_pic table, and writes a captured fingerprint into the active cell.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml
Imports ADODB
Imports CLDBCommon.CDBCommon
Imports ClESNfs.ESNfs
Imports JalbeLia.XlPrintAdj
Imports JalbeLia.XlFunc
Imports Newtonsoft.Json.Linq
Imports ESCore3
Imports CLDBCommon
Imports ESDm

Partial Friend Class XlCaseBook
    Inherits XlBook

#Region "参数"

#End Region

#Region "Print"
    ''' <summary>
    ''' Shifts the insertAt-prefixed "1" and "2" bounds of the Prop children of propNode after
    ''' insertRowNum rows or columns were inserted (positive) or deleted (negative) at lOldR2. A
    ''' Prop without the "2" attribute covers one row or column. Insert example with 2 inserted at
    ''' 10: a Prop 12–15 becomes 14–17, a single Prop at 10 moves to 12, and a Prop 5–10 stretches
    ''' to 5–12.
    ''' </summary>
    Private Sub ExpandTable0_print(ByVal propNode As XmlElement, ByVal insertAt As String, _
                      ByVal sh As String, ByVal lOldR2 As Integer, ByVal insertRowNum As Integer)
        '表格0的扩展逻辑
        Dim oNl As XmlNodeList
        Dim oItem As XmlElement
        If insertRowNum > 0 Then
            ' Props that start at or past the insertion point move as a whole. VB turns the
            ' attribute text into a number here, so + adds instead of concatenating.
            oNl = propNode.SelectNodes("Prop[@" & insertAt & "1>=" & CStr(lOldR2) & "]")
            '修改起点
            For Each oItem In oNl
                oItem.SetAttribute(insertAt & "1", oItem.GetAttribute(insertAt & "1") + insertRowNum)
                If Not (oItem.Attributes.GetNamedItem(insertAt & "2") Is Nothing) Then
                    oItem.SetAttribute(insertAt & "2", oItem.GetAttribute(insertAt & "2") + insertRowNum)
                End If
            Next oItem
            '再修改终点
            oNl = propNode.SelectNodes("Prop[(@" & insertAt & "1<=" & CStr(lOldR2) & " and @" & insertAt & "2>=" & CStr(lOldR2) & ")" & " and @" & insertAt & "1!=@" & insertAt & "2]")
            ' This query runs after the first loop, so a Prop that started at lOldR2 has already
            ' moved past it. Only spans that begin before the insertion point and reach it are
            ' stretched here, and single Props whose start equals their end are left out.
            For Each oItem In oNl
                oItem.SetAttribute(insertAt & "2", oItem.GetAttribute(insertAt & "2") + insertRowNum)
            Next
        Else
            ' In the deletion branch, the count is made positive and the deleted band runs from
            ' lOldR2 to lOldR2+insertRowNum-1 (10–12 for 3 deleted at 10). The following queries
            ' run in order on the already edited XML. Each edit moves its Props out of the reach
            ' of the later queries, so no Prop is adjusted twice.
            insertRowNum = Math.Abs(insertRowNum) '命令里的插入行数
            '对自身进行了插入删除----------问题
            ' PropertyLabel[{RC}1>=N and {RC}1<N+insertRowNum and (not({RC}2) or {RC}2>=N and {RC}2<N+insertRowNum)]
            oNl = propNode.SelectNodes("Prop[@" & insertAt & "1>=" & CStr(lOldR2) & " and @" & insertAt & "1<" & CStr(lOldR2 + insertRowNum) & " and (not(@" & insertAt & "2) or @" & insertAt & "2>=" & CStr(lOldR2) & " and @" & insertAt & "2<" & CStr(lOldR2 + insertRowNum) & " ) ]")
            ' Props lying wholly inside the deleted band are dropped first, whether they are
            ' single or spans.
            For Each oItem In oNl
                oItem.ParentNode.RemoveChild(oItem)
            Next
            ' while we delete , we got the left , which locate in PropertyNal[RC]1<N and RC2>=N 
            ' PropertyLabel[{RC}1<N  and {RC}2>=N 
            oNl = propNode.SelectNodes("Prop[@" & insertAt & "1<" & CStr(lOldR2) & " and @" & insertAt & "2>=" & CStr(lOldR2) & "]")
            ' Spans that start above the band and reach into or past it keep their start; only
            ' their end is pulled in.
            If oNl.Count > 0 Then
                DelRc_procNode(oNl, insertAt, lOldR2, insertRowNum, "up")
            End If
            ' PropertyLabel[{RC}1>=N as the right and and{RC}1<N+insertRowNum as the left  and{RC}2>=N+insertRowNum  right ]
            oNl = propNode.SelectNodes("Prop[@" & insertAt & "1>=" & CStr(lOldR2) & " and @" & insertAt & "1<" & CStr(lOldR2 + insertRowNum) & " and @" & insertAt & "2>=" & CStr(lOldR2 + insertRowNum) & "]")
            ' Spans that start inside the band but end at or below its last row.
            If oNl.Count > 0 Then
                DelRc_procNode(oNl, insertAt, lOldR2, insertRowNum, "middle")
            End If
            ' Props wholly below the band only slide back by the deleted count.
            oNl = propNode.SelectNodes("Prop[@" & insertAt & "1>=" & CStr(lOldR2 + insertRowNum) & "]")
            If oNl.Count > 0 Then
                DelRc_procNode(oNl, insertAt, lOldR2, insertRowNum, "down")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Applies one deletion adjustment to every Prop in oNl, chosen by flag: "up" for spans
    ''' starting above the deleted band, "middle" for spans starting inside it and ending below it,
    ''' and "down" for Props starting below it. Whenever an end falls to or before its start, the
    ''' end attribute is removed so the Prop becomes single. Down example with 3 deleted at 10: a
    ''' Prop 15–18 becomes 12–15.
    ''' </summary>
    Private Sub DelRc_procNode(ByRef oNl As XmlNodeList, ByVal insertAt As String, ByVal lOldR2 As Integer, ByVal insertRowNum As Integer, ByVal flag As String)

        'the left terminal locate left in the insert area ,and move up
        'the left terminal locate between the right insert area  and the right remove area

        Dim oItem As XmlElement
        '' PropertyLabel[{RC}1<N and {RC}2>=N + insertRowNum ]
        If oNl.Count < 0 Then
            Return
        End If

        Select Case flag
            Case "up"
                For Each oItem In oNl
                    ' Example with lOldR2=10 and 3 deleted: a Prop from 5 to 20 becomes 5 to 17. A
                    ' Prop from 5 to 11 has its end set to 9.
                    If CDbl(oItem.GetAttribute(insertAt & "2")) >= lOldR2 + insertRowNum - 1 Then
                        oItem.SetAttribute(insertAt & "2", CDbl(oItem.GetAttribute(insertAt & "2")) - insertRowNum)
                    Else '<lOldR2 + insertRowNum - 1 and >=iShRow 
                        ' The end fell inside the band, so it is clipped to the last row or column
                        ' before the band. With 3 deleted at 10, a Prop 9–11 gets end 9, which
                        ' equals its start, so it becomes a single Prop at 9.
                        oItem.SetAttribute(insertAt & "2", lOldR2 - 1)
                        If CDbl(oItem.GetAttribute(insertAt & "2")) <= CDbl(oItem.GetAttribute(insertAt & "1")) Then
                            oItem.RemoveAttribute(insertAt & "2")
                        End If
                    End If
                Next oItem
            Case "middle"
                For Each oItem In oNl
                    ' if the top in central area , then the whole delete ,and else adjust it
                    If CDbl(oItem.GetAttribute(insertAt & "2")) < lOldR2 + insertRowNum Then
                        oItem.ParentNode.RemoveChild(oItem)
                        GoTo passTo
                    End If
                    ' Example with lOldR2=10 and 3 deleted: a Prop from 11 to 20 becomes 10 to 17.
                    oItem.SetAttribute(insertAt & "1", CDbl(lOldR2))
                    oItem.SetAttribute(insertAt & "2", CDbl(oItem.GetAttribute(insertAt & "2")) - insertRowNum)
                    ' With 3 deleted at 10, a Prop 11–13 gets start 10 and end 10, so its end is
                    ' removed and it stays as a single Prop at 10.
                    If CDbl(oItem.GetAttribute(insertAt & "2")) <= CDbl(oItem.GetAttribute(insertAt & "1")) Then
                        oItem.RemoveAttribute(insertAt & "2")
                    End If
                    Continue For
passTo:
                Next
            Case "down"
                For Each oItem In oNl
                    ' Both the start and, when present, the end move back by the deleted count.
                    oItem.SetAttribute(insertAt & "1", CDbl(oItem.GetAttribute(insertAt & "1")) - insertRowNum)
                    If Not (oItem.Attributes.GetNamedItem(insertAt & "2") Is Nothing) Then
                        oItem.SetAttribute(insertAt & "2", CDbl(oItem.GetAttribute(insertAt & "2")) - insertRowNum)
                    End If
                Next oItem
        End Select

    End Sub

    ''' <summary>
    ''' Writes the print area of every sheet in m_oSheetsPageSetup, or only of sheet iSh when iSh is
    ''' not -1, into a Prop named gaPrintPropName(9) under propRoot's RT/Sheet node with the same
    ''' index. The Prop keeps the raw text in PropValue1 and the bounds of the first area in r1, c1,
    ''' r2 and c2. An empty print area deletes any existing Prop.
    ''' </summary>
    Private Sub Print_getCasePrintProp(ByRef propRoot As XmlElement, Optional ByVal iSh As Integer = -1)
        '获取案件的打印区域(因为两者都从XRoot中读取,所有就不通过参数传入打印区域了)
        '修改自原来的GetPrintRng1.vb
        'propRoot 传入, 为工作表属性结点:  RT/app/sh[@i='1']
        '        传出,现在其下已经加好  <Prop PropName="打印区域" r1="r1" c1="c1" r2="r2" c2="c2">
        '打印区域的值用逗号分隔,每段区域是"r1,c1,r2,c2"的形式   
        Dim iR1 As Integer, iC1 As Integer, iR2 As Integer, iC2 As Integer
        Dim iSheet As Integer
        Dim oPp As XmlElement
        Dim oPr As XmlElement
        Dim svRng As String
        Dim sSplit() As String
        Dim oPrintPropElem As XmlElement
        ' Without page-setup data there is nothing to copy, and propRoot is left as it is.
        If m_oSheetsPageSetup Is Nothing Then
            Return
        End If
        For Each oPrintPropElem In m_oSheetsPageSetup.ChildNodes
            iSheet = CInt(oPrintPropElem.GetAttribute("i"))
            ' 单页取打印区域，非工作表结点直接报错并退出
            If iSh = -1 OrElse iSh = iSheet Then
                ' Each page-setup sheet element must hold a gaPrintPropName(9) child with a v
                ' attribute, and propRoot must already have the matching Sheet node. Otherwise
                ' these lookups end in a null reference.
                svRng = oPrintPropElem.GetElementsByTagName(gaPrintPropName(9)).Item(0).Attributes.GetNamedItem("v").Value
                oPp = propRoot.SelectSingleNode("RT/Sheet[@sh='" & oPrintPropElem.GetAttribute("i") & "']")
                oPr = oPp.SelectSingleNode("Prop[@PropName='" & gaPrintPropName(9) & "']")
                If svRng <> "" Then '要设置打印区域
                    If oPr Is Nothing Then '没有属性则添加一个属性
                        oPr = m_oXml.CreateElement("Prop")
                        oPp.AppendChild(oPr)
                        oPr.SetAttribute("PropName", gaPrintPropName(9))
                    End If
                    With oPr
                        .SetAttribute("PropValue1", svRng)
                        sSplit = svRng.Split(",")
                        If sSplit.Length = 1 Then ' 单段或者没有打印区域
                            ' If RngBound cannot parse a single area, the half-built Prop is
                            ' removed and an error is raised. Because this Sub has no handler,
                            ' that error reaches the caller.
                            If RngBound(svRng, iR1, iC1, iR2, iC2, "") Then
                                .SetAttribute("r1", iR1)
                                .SetAttribute("c1", iC1)
                                .SetAttribute("r2", iR2)
                                .SetAttribute("c2", iC2)
                            Else
                                oPp.RemoveChild(oPr)
                                Err.Raise(-1, , GetErrMsg(LoadResString("R28628", "不识别的打印区域 @ "), svRng))
                            End If
                        Else ' 多段打印区域
                            Dim srcRngs As String = ""
                            Dim i As Integer
                            ' Each area's bounds are added to srcRngs as r1,c1,r2,c2 with ";"
                            ' between areas. For example, areas parsed as 1,1,10,5 and 12,1,20,5
                            ' give PropValue2 "1,1,10,5;12,1,20,5" and r1..c2 of the first area.
                            For i = 0 To sSplit.Length - 1
                                RngBound(sSplit(i), iR1, iC1, iR2, iC2, "")
                                If i = 0 Then
                                    .SetAttribute("r1", iR1)
                                    .SetAttribute("c1", iC1)
                                    .SetAttribute("r2", iR2)
                                    .SetAttribute("c2", iC2)
                                End If
                                AppItemToList(CStr(iR1) & "," & CStr(iC1) & "," & CStr(iR2) & "," & CStr(iC2), srcRngs, ";", False)
                            Next
                            .SetAttribute("PropValue2", srcRngs)
                        End If
                    End With
                Else
                    If Not oPr Is Nothing Then
                        oPp.RemoveChild(oPr)
                    End If
                End If
                ' A specific iSh stops the loop once its sheet is done; with -1 the loop goes on
                ' to the remaining sheets.
                If iSh <> CDbl(oPrintPropElem.GetAttribute("i")) Then
                    Continue For
                Else
                    Return
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Removes sheets from the template tpRoot: every sheet other than sh when sh is not -1, plus
    ''' every sheet marked hide=1. For each collected index, the sheet's ts/t specs, its
    ''' WebContent/bk/sh node and its WebContent/cs/cssh node are deleted.
    ''' </summary>
    Private Sub Print_cutSheet(ByRef tpRoot As XmlElement, ByVal sh As Integer)
        '清理无用表单：(删除/隐藏)
        '通常由指令参数指定要删除的表单,但读取时也支持删除隐藏表单
        Dim oNl As XmlNodeList
        Dim oItem As XmlElement
        Dim sShList As String = ""
        Dim sTmp As String '用于定义xpath
        If sh > -1 Then '如果指定要删除其他表单iSh=-1
            oNl = tpRoot.SelectNodes("WebContent/bk/sh[@i!=" & sh & "]")
            If oNl.Count > 0 Then
                For Each oItem In oNl
                    AppItemToList(oItem.GetAttribute("i"), sShList, ",", False)
                Next
            End If
        End If
        oNl = tpRoot.SelectNodes("WebContent/bk/sh[@hide=1]")
        If oNl.Count > 0 Then
            For Each oItem In oNl
                AppItemToList(oItem.GetAttribute("i"), sShList, ",", False)
            Next
        End If
        If sShList <> "" Then
            ' Wrapping both the list and each attribute in commas makes the match exact. The list
            ' "2,11" becomes ",2,11,", which contains ",11," but not ",1,".
            sTmp = "[contains('," & sShList & ",',concat(',',@sh,','))]"
            oNl = tpRoot.SelectNodes("ts/t" & sTmp)
            For Each oItem In oNl
                oItem.ParentNode.RemoveChild(oItem)
            Next
            sTmp = "[contains('," & sShList & ",',concat(',',@i,','))]"
            oNl = tpRoot.SelectNodes("WebContent/bk/sh" & sTmp)
            For Each oItem In oNl
                oItem.ParentNode.RemoveChild(oItem)
            Next
            oNl = tpRoot.SelectNodes("WebContent/cs/cssh" & sTmp)
            For Each oItem In oNl
                oItem.ParentNode.RemoveChild(oItem)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Fetches data for each table spec in tsNl through m_oOperator, choosing the call by the
    ''' spec's s style. On success it returns True and sets dataSpec to a &lt;d&gt; element holding
    ''' each non-empty reply as a child. An empty tsNl returns True with dataSpec untouched. A
    ''' failed call, or any error, returns False and leaves dataSpec as it was; errors are also
    ''' shown through ErrorControl.
    ''' </summary>
    Private Function GetData(ByRef dataSpec As String, ByRef tsNl As XmlNodeList) As Boolean
        '根据数据规格，从表里或服务器取数，返回ADORecordset
        '输入 dataSpec - 取数规格字符串
        '输出 如名返回, FALSE为出错
        '注意：表模板对话框、Xl操作对象的getData都有类似代码，需同步修改！！！！！！！！！
        Dim bRet As Boolean
        Dim iSh As Integer
        Dim eStyle As CESEnum_TabStyle
        Dim m_oTmpDataNode As XmlElement = Nothing
        Dim dataNode As XmlElement
        Dim strData As String = String.Empty
        GetData = True
        On Error GoTo L2
        ' 执行Url取数，返回刷新后的模板
        If tsNl.Count = 0 Then '报表是有表头附件表单，却没有设置select,没有取数那么tsNl为0，导致不加载附件表单。
            Exit Function
        End If
        dataNode = m_oXml.CreateElement("d")
        For Each oItem As XmlElement In tsNl
            iSh = CInt(oItem.GetAttribute("i"))
            eStyle = CInt(oItem.GetAttribute("s"))
            strData = String.Empty
            m_oTmpDataNode = Nothing
            ' A style outside these three makes no call, so bRet keeps the value from the previous
            ' spec, which is False before the first one.
            Select Case eStyle
                Case CESEnum_TabStyle.typeMulti
                    bRet = m_oOperator.getData_1(oItem.OuterXml, strData)
                Case CESEnum_TabStyle.typePosition, CESEnum_TabStyle.typeSum
                    bRet = m_oOperator.getData_rc(oItem.OuterXml, strData)
                Case CESEnum_TabStyle.typeCustom
                    bRet = m_oOperator.getData_x(oItem.OuterXml, strData)
            End Select
            If Not bRet Then
                GetData = False
                GoTo L1
            End If
            If Not String.IsNullOrEmpty(strData) Then
                Dim oDataDoc As New XmlDocument
                ' Setting XmlResolver to Nothing keeps LoadXml from fetching external DTDs or
                ' entities named in the reply.
                oDataDoc.XmlResolver = Nothing
                ' The returned text is loaded into its own document, and its root is imported into
                ' m_oXml, because dataNode was created from m_oXml and AppendChild only takes
                ' nodes owned by that document.
                oDataDoc.LoadXml(strData)
                m_oTmpDataNode = CType(m_oXml.ImportNode(oDataDoc.DocumentElement, True), XmlElement)
            End If
            ' A spec with an empty reply adds nothing. m_oTmpDataNode is reset on each pass so an
            ' earlier reply is not appended twice.
            If Not m_oTmpDataNode Is Nothing Then dataNode.AppendChild(m_oTmpDataNode)
        Next
        dataSpec = dataNode.OuterXml
        GetData = True
L1:
        m_oTmpDataNode = Nothing
        dataNode = Nothing
        Exit Function
L2:
        Call ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, "", True, False)
        GetData = False
        ' Resume L1 clears the error and runs the shared cleanup before the function leaves with
        ' False.
        Resume L1
    End Function
#End Region

#Region "报表案件"

    ''' <summary>
    ''' Stamps the print time for this case, identified by m_sRcId, m_iWftId and m_sWiId, through a
    ''' new cRepCaseRepo connection. A False result is raised with the repo's own error so the Catch
    ''' shows it. The Sub then returns without rethrowing.
    ''' </summary>
    Friend Sub SetPrintTime()
        '设置打印时间
        Try
            Dim oDa As New cRepCaseRepo
            oDa.Connect(g_newConnState, "", "")
            If oDa.setPrintTime(m_sRcId, m_iWftId, m_sWiId) = False Then
                Err.Raise(oDa.ErrNumber, , oDa.ErrDescription)
            End If
            oDa = Nothing
        Catch ex As Exception
            Call ErrorControl.EchoError(AppInstance.ExcelAppHwnd, -1, Err.Description, "", True, False)
            Exit Sub
        End Try
    End Sub


#End Region

#Region "执行后规则"



#End Region


    '获取字段对应的图片路径
    '返回值：
    'null 报错
    '空 没有图片
    '非空 图片的本地全路径
    Friend Function GetPicPath(ByVal oEm As cESM) As String
        '自动填写的东西由服务端完成,本地只考虑:用户手工上传的图片,用户长按拍照取字段
        If m_oActF Is Nothing Then
            ' Without an active field there is no picture to look up, so "" (no picture) is
            ' returned.
            Return ""
        End If
        Dim iC As Integer, iR As Integer
        Dim iSh As Integer
        Dim oPs As New cESParams
        Dim sSql As String
        Dim oRs As IESRecordset
        Dim no As String
        Dim path As String
        On Error GoTo Err_Handle
        iSh = m_oOperator.activeSheetId
        iR = m_oOperator.activeRow
        iC = m_oOperator.activeColumn

        ' The picture row is keyed by case key, field id, and the active cell's row and column,
        ' all read from m_oOperator. Only the first matching row is used.
        sSql = "select no,path,fromNo from case_pic where kk=? and rtfId=? and r = ? and c = ?"

        oPs.SetText(0, "kk", m_sKk, False, False, Nothing)
        oPs.SetInt(1, "rtfId", m_oActF.fldId, False, Nothing)
        oPs.SetInt(2, "r", iR, False, Nothing)
        oPs.SetInt(3, "c", iC, False, Nothing)
        oRs = m_oDbaLocal.ExecQuery(sSql, oPs, Nothing)
        Using oRs
            If Not oRs.eof Then
                path = oRs.fields(1)
                ' A stored path is returned as is. An empty one is resolved to a local file by
                ' SrcPicToLocal: with fromNo and mode 1 when the picture is reused, otherwise with
                ' the row's own no and mode 0.
                If path = "" Then
                    If oRs.fields("fromNo", "") <> "" Then
                        '是复用
                        path = oEm.SrcPicToLocal(m_sKk, oRs.fields("fromNo", ""), 1)
                        If oEm.ErrNumber <> 0 Then
                            Err.Raise(oEm.ErrNumber, , oEm.ErrDescription)
                        End If
                    Else
                        '切到对应的图片路径
                        no = oRs.fields(0)
                        path = oEm.SrcPicToLocal(m_sKk, no, 0)
                        If oEm.ErrNumber <> 0 Then
                            Err.Raise(oEm.ErrNumber, , oEm.ErrDescription)
                        End If
                    End If

                End If
            Else
                path = ""
            End If
        End Using
        Return path
Nextstep:
        On Error Resume Next
        Exit Function
Err_Handle:
        ' Any error, including one raised from SrcPicToLocal, is shown. The function then exits
        ' without setting a value, so the caller gets Nothing rather than "".
        Call ErrorControl.EchoError(Err.Number, Err.Description, "getPicNo", True, 0)
        Resume Nextstep
    End Function

    ''' <summary>
    ''' Captures a fingerprint through ESFpCore and writes it into the active cell. The value is
    ''' sHnds, followed by "," and sFgs when sFgs is not empty. m_bOnGetFingerPrintValue is True
    ''' only while the value is written, so other code can tell this write apart.
    ''' </summary>
    Friend Sub GetFingerTemplate()
        On Error GoTo ErrorHandler
        Dim oldNoF As Boolean
        With m_oActF
            Dim oFpCore As ESFpCore.EsFpCore
            Dim rslt As Boolean

            Dim oTbl As XlTable
            Dim oField As XlField

            Dim oTab As ESRtTable
            Dim oFld As ESRtField

            oTbl = m_oActT
            oField = m_oActF

            oTab = m_oTabs.ItemById(oTbl.TabId)
            oFld = oTab.Fields.ItemById(oField.fldId)

            oFpCore = New ESFpCore.EsFpCore
            Dim sHnds As String = ""
            Dim sFgs As String = ""
            Dim sV As String = ""
            Dim iSheetIdx, iRow, iCol As Integer

            iSheetIdx = ActiveRng.sheetIdx
            iRow = ActiveRng.r1
            iCol = ActiveRng.c1
            ' A failed gather leaves sV empty, which ends the Sub before anything is written.
            rslt = oFpCore.GatherFpTemplate("", "", sHnds, sFgs)

            If rslt Then
                If sFgs = "" Then
                    sV = sHnds
                Else
                    sV = sHnds & "," & sFgs
                End If
            End If
            oFpCore = Nothing
            If sV = "" Then
                Return
            End If



            ' When the template property asks for it, Excel events are turned off for the write.
            ' DisableEvent's return value decides whether EnableEvent is called afterwards.
            If m_oTmpProp.DisableExlEventWhenGetFinger Then
                oldNoF = Me.DisableEvent()
            End If


            Dim sOldV As String
            sOldV = m_oOperator.value2

            m_bOnGetFingerPrintValue = True
            m_oOperator.value2 = sV
            m_bOnGetFingerPrintValue = False

            If m_oTmpProp.DisableExlEventWhenGetFinger Then
                If oldNoF Then
                    Me.EnableEvent()
                    oldNoF = False
                End If
                ' Because events were off during the write, the trigger tables for this field are
                ' found and run here when the value really changed, and m_oActV is set to the new
                ' value.
                If sOldV <> sV Then
                    Dim aTriggerTabLocalNames As New Dictionary(Of String, String)
                    Dim sTriggerTabNames As String = ""
                    Dim aLinkTrigTabLocalNames As New Dictionary(Of String, String)
                    Dim sLinkTrigTabNames As String = ""

                    Call GetTriggerObjs(oTbl.LocalName, oField, aTriggerTabLocalNames, _
                                        sTriggerTabNames, aLinkTrigTabLocalNames, sLinkTrigTabNames, "")

                    Call CreTriggerObjs(aTriggerTabLocalNames, sTriggerTabNames, aLinkTrigTabLocalNames, sLinkTrigTabNames, True, Me.ActiveRng, True)
                    m_oActV = sV
                    m_bOnGetFingerPrintValue = False
                    Return
                End If
            End If


        End With
        Return
ErrorHandler:
        ' The handler clears the write flag and restores events that were turned off here. oldNoF
        ' is cleared once events are back on, so they are not enabled a second time.
        m_bOnGetFingerPrintValue = False
        If oldNoF Then
            Me.EnableEvent()
        End If
        Call ErrorControl.EchoError(Err.Number, Err.Description, "GetFingerTemplate", True, 0)
    End Sub


End Class
