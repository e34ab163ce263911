Option Compare Text

Imports ESCore.Barcode
Imports ESCore.DB
Imports ESCore.DataElement
Imports ESCore.DocModel
Imports ESCore.Digest
Imports ESCore.TaskFlow
Imports ESCore.Category
Imports ESCore.Operation
Imports ESCore.Server
Imports ESMetaDef.HzDm

Imports ESDm
Imports ESMbCore12
Imports ESFpCore
Imports ESSignPad
Imports ESPrinter3
Imports CLDBCommon
Imports Spire.Xls

Imports System.Xml
Partial Friend Class XlCaseBook
    Inherits XlBook

    ''' <summary>
    ''' 批量解析时，调用此方法
    ''' </summary>
    ''' <param name="datasNode"></param>
    ''' <remarks></remarks>
    Friend Sub SaveNodeData2LocalDB(ByVal datasNode As XmlElement)
        If datasNode Is Nothing Then
            Return
        End If

        If datasNode.HasChildNodes = False Then
            Return
        End If

        Dim t_inTrans As Boolean = m_oDbaLocal.inTrans
        If t_inTrans = False Then
            m_oDbaLocal.BeginTrans()
        End If
        Try

            For Each xlTable As XlTable In Me.m_oXlTabs
                Dim t_hasNodeData = New Hashtable()
                Dim t_fldNum As Integer = 0
                Dim iRow As Integer
                Dim iCol As Integer
                Dim t_sSenVls() As Object        '值

                Dim t_fieldNum = xlTable.FieldNum
                Dim t_localTabName = xlTable.LocalName
                Dim t_tableNode As XmlElement = datasNode.SelectSingleNode("Table[@name='" & xlTable.TabName & "']")
                If t_tableNode Is Nothing Then
                    Continue For
                End If
                If t_tableNode.HasChildNodes = False Then
                    Continue For
                End If

                Dim t_rowsNode As XmlElement = t_tableNode.SelectSingleNode("Rows")
                If t_rowsNode Is Nothing Then
                    Continue For
                End If
                If t_rowsNode.HasChildNodes = False Then
                    Continue For
                End If

                Dim t_rowNode As XmlElement
                Select Case xlTable.Style
                    Case CESEnum_TabStyle.simple
                        For Each t_rowNode In t_rowsNode.ChildNodes
                            t_hasNodeData.Add(t_rowNode.GetAttribute("fldName"), t_rowNode.GetAttribute("values"))     '默认单值都存在valueNodes下面
                        Next

                    Case CESEnum_TabStyle.byRow, CESEnum_TabStyle.byCol, CESEnum_TabStyle.cross
                        For Each t_rowNode In t_rowsNode.ChildNodes
                            If t_localTabName.IndexOf("_mt_") > -1 Then '多行表 有多行数据重复插入的时候，要求保证顺序一致
                                '保证前面的列名称一直，否则会出现在第二行：例如XX_1 XX_2存在的时候，XX_1不存在只有XX_2
                                Dim t_bIsHase As Boolean = False
                                For index As Integer = 1 To xlTable.FieldNum
                                    Dim t_FieldT = xlTable.Item(index)
                                    If t_rowNode.GetAttribute("fldName") = t_FieldT.FldName Then
                                        t_bIsHase = True
                                        Exit For
                                    End If
                                    t_FieldT = Nothing
                                Next
                                If Not t_bIsHase Then
                                    Continue For
                                End If
                            End If
                            Dim t_theValues = New Object(t_rowNode.ChildNodes.Count - 1) {}
                            Dim i As Integer = 0
                            t_fldNum = ModESClient.Max(t_fldNum, t_rowNode.ChildNodes.Count)

                            For Each t_valueNode As XmlElement In t_rowNode
                                t_theValues(i) = t_valueNode.GetAttribute("value")          '列名？
                                i = i + 1
                            Next
                            t_hasNodeData.Add(t_rowNode.GetAttribute("fldName"), t_theValues)
                        Next


                        If t_localTabName.IndexOf("_mt_") > -1 Then
                            iCol = t_fldNum
                        ElseIf t_localTabName.IndexOf("_tm_") > -1 Then
                            iRow = t_fldNum
                        End If

                        If xlTable.Style = CESEnum_TabStyle.cross Then
                            t_sSenVls = New Object(iCol * iRow - 1) {}
                        Else
                            t_sSenVls = New Object(t_fldNum - 1) {}
                        End If
                End Select


                Dim t_sSql As String = ""
                Dim t_sSenFld As String = ""        '敏感字段（字段全名）
                Dim t_sSens2TabName As String = ""       '插入到XX敏感数据表
                Dim t_senArr() As Object = New Object() {}
                For t_fldIndex As Integer = 1 To t_fieldNum
                    Dim t_Field As XlField = xlTable.Item(t_fldIndex)
                    If t_hasNodeData.ContainsKey(t_Field.FldName) = False Then
                        Continue For
                    End If

                    Select Case xlTable.Style
                        Case CESEnum_TabStyle.simple
                            PubFunc.AppItemToList(t_Field.LocalName & ":" & t_hasNodeData(t_Field.FldName), t_sSens2TabName, ";", True)

                        Case CESEnum_TabStyle.byRow, CESEnum_TabStyle.byCol
                            ''一维表多行的，取顺序一致sen_fld、sen_nv
                            PubFunc.AppItemToList(t_Field.LocalName, t_sSenFld, ",", False)
                            t_senArr = t_hasNodeData(t_Field.FldName)
                            For iSen As Integer = 0 To t_fldNum - 1
                                If iSen > UBound(t_senArr) Then
                                    PubFunc.AppItemToList(":", t_sSenVls(iSen), ";", True)
                                Else
                                    PubFunc.AppItemToList("(" & t_senArr(iSen) & "):", t_sSenVls(iSen), ";", True)
                                End If
                            Next

                        Case CESEnum_TabStyle.cross
                            PubFunc.AppItemToList(t_Field.LocalName, t_sSenFld, ",", False)
                            t_senArr = t_hasNodeData(t_Field.FldName)
                            For iSen As Integer = 0 To iRow * iCol - 1
                                If iSen > UBound(t_senArr) Then
                                    PubFunc.AppItemToList(":", t_sSenVls(iSen), ";", True)
                                Else
                                    PubFunc.AppItemToList("(" & t_senArr(iSen) & "):", t_sSenVls(iSen), ";", True)
                                End If
                            Next
                    End Select

                    t_Field = Nothing
                Next

                Select Case xlTable.Style
                    Case CESEnum_TabStyle.simple
                        If Len(t_sSens2TabName) <= 0 Then
                            Continue For
                        End If
                        t_sSql = "insert into ${_mt_tb}_sen(fields,${_ka}) values('$fields','$senvalue')"

                        t_sSql = Replace(t_sSql, ESConst.NewSignString.ESMainValueExp, t_localTabName, , , CompareMethod.Text)
                        t_sSql = Replace(t_sSql, "$fields", Replace(t_sSens2TabName, "'", "''"), , , CompareMethod.Text)
                        t_sSql = Replace(t_sSql, "$senvalue", Replace(m_sKk, "'", "''"), , , CompareMethod.Text)
                        m_oDbaLocal.ExecSql(t_sSql)

                    Case CESEnum_TabStyle.byRow, CESEnum_TabStyle.byCol
                        Dim t_bIsSplit As Boolean = False       '保证字段名码值对应上，不能出现

                        If Len(t_sSenFld) <= 0 Then
                            Continue For
                        End If


                        If xlTable.Style = CESEnum_TabStyle.byRow Then          '原来的结构用原来的插入方式，新的用新的插入方式
                            t_bIsSplit = True
                        ElseIf t_localTabName.EndsWith("_mt") Then
                            t_bIsSplit = True
                        Else
                            t_bIsSplit = False
                        End If
                        '对多行表进行拆分并插入
                        '多行的去掉重复字段值的排序
                        For iSen As Integer = 0 To t_sSenVls.Length - 1
                            PubFunc.AppItemToList("fields,${_ka}]）", t_sSenFld, ",", False)
                            PubFunc.AppItemToList(CStr(IIf(t_bIsSplit, "（insert into ${_mt_tb}_sen(", "（insert into ${_tm_tb}_sen(")), t_sSenFld, ",", False)

                            t_sSql = "insert into ${_mt_tb}_sen(field0${_ka},field2${_ka},senv1 ${_ka} ) values(${_mv_0_}, ${_mv_2_},${_mv_1_})"
                            t_sSql = Replace(t_sSql, ESConst.NewSignString.ESMainValueExp, t_localTabName, , , CompareMethod.Text)           '可能不存在,()内的
                            t_sSql = Replace(t_sSql, "$fields", t_sSenFld, , , CompareMethod.Text)
                            t_sSql = Replace(t_sSql, ESConst.NewSignString.ESKey, Replace(m_sKk, "'", "''"), , , CompareMethod.Text)
                            t_sSql = Replace(t_sSql, ESConst.NewSignString.ESValue & "0" & ESConst.NewSignString.ESValue, Replace(CStr(t_sSenVls(iSen)), "'", "''"), , , CompareMethod.Text)
                            t_sSql = Replace(t_sSql, ESConst.NewSignString.ESValue & "1" & ESConst.NewSignString.ESValue, CStr(iSen + 1), , , CompareMethod.Text)
                            t_sSql = Replace(t_sSql, ESConst.NewSignString.ESValue & "2" & ESConst.NewSignString.ESValue, CStr(IIf(t_bIsSplit, "0", "0#1")), , , CompareMethod.Text)
                            m_oDbaLocal.ExecSql(t_sSql)
                        Next

                    Case CESEnum_TabStyle.cross
                        If Len(t_sSenFld) > 0 Then
                            For iSen As Integer = 0 To t_sSenVls.Length - 1
                                PubFunc.AppItemToList("fields,${_ka}]）", t_sSenFld, ",", False)

                                t_sSql = "insert into ${_mt_tb}_sen(field0${_ka},field2${_ka},senv1 ${_ka} ) values(${_mv_0_}, ${_mv_2_},${_mv_1_})"
                                t_sSql = Replace(t_sSql, ESConst.NewSignString.ESMainValueExp, t_localTabName, , , CompareMethod.Text)
                                t_sSql = Replace(t_sSql, "$fields", t_sSenFld, , , CompareMethod.Text)
                                t_sSql = Replace(t_sSql, ESConst.NewSignString.ESKey, Replace(m_sKk, "'", "''"), , , CompareMethod.Text)
                                t_sSql = Replace(t_sSql, ESConst.NewSignString.ESValue & "0" & ESConst.NewSignString.ESValue, Replace(CStr(t_sSenVls(iSen)), "'", "''"), , , CompareMethod.Text)
                                t_sSql = Replace(t_sSql, ESConst.NewSignString.ESValue & "1" & ESConst.NewSignString.ESValue, CStr(iSen \ iCol + 1), , , CompareMethod.Text)
                                t_sSql = Replace(t_sSql, ESConst.NewSignString.ESValue & "2" & ESConst.NewSignString.ESValue, CStr(iSen Mod iCol + 1), , , CompareMethod.Text)
                                m_oDbaLocal.ExecSql(t_sSql)
                            Next
                        End If

                    Case Else
                End Select
            Next

            If t_inTrans = False Then
                If m_oDbaLocal.inTrans Then
                    m_oDbaLocal.CommitTrans()
                End If
            End If

        Catch ex As Exception
            If t_inTrans = False Then
                If m_oDbaLocal.inTrans Then
                    m_oDbaLocal.RollbackTrans()
                End If
            End If
            Throw New Exception(ex.Message)
        End Try
    End Sub


    Private Function Xl_2_Db(Optional ByVal inBatchImport As Boolean = False) As Boolean
        Dim i As Integer
        Dim t_iCount As Integer
        Dim t_sTabIdList As String

        t_iCount = m_oTabs.Count

        If t_iCount = 0 Then
            Return True
        End If

        t_sTabIdList = ""
        Dim t_oRtTabRepo As New ESRtTableRepo

        t_oRtTabRepo.Connect(gModule.g_newConnState, "", "")
        For i = 0 To t_iCount - 1
            Dim t_oRtTable As ESRtTable = m_oTabs.Item(i)
            If t_oRtTable.Style = Global.CESEnum_TabStyle.cross Then
                If CheckCrossTableDataNum() = False Then
                    If t_oRtTabRepo.CreateBigCrossTable(t_oRtTable) = False Then
                        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, t_oRtTabRepo.ErrNumber, t_oRtTabRepo.ErrDescription, "创建大交叉大表出错 ", True)
                        Return False
                    End If
                    PubFunc.AppItemToList(CStr(t_oRtTable.Id), t_sTabIdList, "#", False)  '为了区分Eltuser
                End If
            ElseIf (t_oRtTable.Style = Global.CESEnum_TabStyle.cols OrElse t_oRtTable.Style = Global.CESEnum_TabStyle.rows) Then
                If CheckDetailTableDataNum(Me.XlTables.ItemById(t_oRtTable.Id)) = False Then
                    If t_oRtTabRepo.CreateBigDetailTable(t_oRtTable) = False Then
                        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, t_oRtTabRepo.ErrNumber, t_oRtTabRepo.ErrDescription, "创建大明细表出错 ", True)
                        Return False
                    End If
                    PubFunc.AppItemToList(CStr(t_oRtTable.Id), t_sTabIdList, "#", False)  '为了区分Eltuser
                End If
            End If
        Next i

        t_iCount = m_oXlTabs.Count()
        For i = 1 To t_iCount
            Dim t_oXlTable As XlTable
            t_oXlTable = m_oXlTabs.Item(i)
            If PubFunc.ItemExists(CStr(t_oXlTable.TabId), t_sTabIdList, "#") = True Then
                If Xl_2_Db_n(t_oXlTable, inBatchImport) = False Then
                    ErrorControl.EchoError(AppInstance.ExcelAppHwnd, m_err.ErrNumber, m_err.ErrDescription, "以下错误在 XlCaseBook.Xl_2_Db_n中引起：", True)
                    Return False
                End If
            End If
        Next i
        Return True
    End Function

    Private Function Xl_2_Db_n(ByVal t As XlTable, Optional ByVal inBatchImport As Boolean = False) As Boolean

        Try
            Dim n As Integer            '参数列的使用个数；
            Dim Kh As Boolean           '是否是关键字

            Dim sEltTabName As String
            Dim t_sVerTabName, t_sSql As String
            Dim r As CLDBCommon.IESRecordset
            Dim t_arrValue() As Object
            Dim t_arrType() As Object
            Dim t_oParams As CLDBCommon.cESParams
            Dim t_dba As CLDBCommon.IDBAccessor     '用于执行動態SQL且有多個上下文


            sEltTabName = "_" & gModule.g_newConnState.loginInfo.sesId
            t_sVerTabName = sEltTabName & "_" & t.LocalName
            t_sSql = ""
            If t.FieldNum <= 0 Then
                Return True
            End If

            Dim t_arrCrossV(,) As Object = Nothing
            Dim t_sKVs() As String = Nothing

            ReDim t_arrType(t.FieldNum)
            ReDim t_arrValue(t.FieldNum)

            '%%% 注意，此处不要检查状态，因为多行表有些列有可能选择不导入!!!!!!!!!!!! %%%

            n = 0       '从0行开始
            For i As Integer = 1 To t.FieldNum
                Dim t_field As XlField
                t_field = t.Item(i)             ''一个字段；
                If t_field Is Nothing Then
                    Err.Raise(-1, , ResourceControl.LoadResString(StringId.ST0000904_dbItemNoExists))
                End If
                If t_field.Status = True Then       '只有在表单定义中未被标记为选择的列才进入

                    n = n + 1

                    '1.2 将值和类型放到数组中 ----
                    Kh = (t_field.BaseType = CESEnum_BaseType.f_KeyWord)
                    Xl_getFldValue2Arr_(t_field, t_arrValue, t_arrType, n, False, Nothing, t.Style, Kh, inBatchImport)
                End If
            Next i

            t_dba = DBHelper.CreateDba(gModule.g_newConnState)
            If Not t.Style = CESEnum_TabStyle.cross Then
                Xl_getArrVForBatchIns1_2DB(t_arrValue, t_arrType, t)
            Else
                Xl_getArrVForBatchIns_x_(t_sVerTabName, t_arrValue(1), t(1), t_dba, False)
            End If


            t_sSql = "select max(" & ESConst.RowId & ") from " & t_sVerTabName & " where " & ESConst.RowId & ">=0"
            t_oParams = New cESParams
            t_oParams.SetText(0, ESConst.MainFieldName, m_sKk)


            r = t_dba.ExecQuery(t_sSql, t_oParams)
            Using r
                t.MaxRn = CInt(r.fields(0, 0))
            End Using
            Return True

        Catch ex As Exception
            m_err.SetError(ex, -1)
        End Try
        Return False
    End Function

    ''判断是否要拆分明细表
    Private Function CheckDetailTableDataNum(ByVal xlTable As XlTable) As Boolean
        If xlTable Is Nothing Then
            Return True
        End If
        If xlTable.Status = False Then
            Return True
        End If
        If xlTable.Style = CESEnum_TabStyle.simple Then
            Return True
        End If
        '交叉表单独做处理
        If xlTable.Style = CESEnum_TabStyle.cross Then
            Return True
        End If

        '副表不能拆分
        If xlTable.IsCross Then
            Return True
        End If
        '数据量大于10M的
        Return xlTable.RecNum * xlTable.FieldCount < 400000
    End Function

    ''判断是否要拆分交叉表
    Private Function CheckCrossTableDataNum() As Boolean
        Dim tableNum As Integer = 0
        Dim t_params As cESParams = New cESParams()
        t_params.SetText(0, ESConst.MainFieldName, m_sKk)
        t_params.SetText(1, ESConst.MainFieldName, m_sKk)
        Dim sSql As String
        Dim rs As IESRecordset
        Dim tRtTab As ESRtTable
        Dim i As Integer
        For i = 0 To m_oTabs.Count() - 1
            tRtTab = m_oTabs.Item(i)
            If tRtTab.Style = Global.CESEnum_TabStyle.cross Then
                sSql = "select max(countv) from ("
                sSql = sSql & "select Nvl(max(" & ESConst.RowId & "),0) as countv from (" & "select Nvl(max(" & ESConst.RowId & "),0) + 1 as " & ESConst.RowId & " from " & ESConst.SignString.ESMainValueExpTemplate.Replace(ESConst.MainValue, tRtTab.Id) & " where " & ESConst.MainFieldName & "=" & ESConst.SignString.ESKey & ")"
                sSql = sSql & " union all" & " select Nvl(max(" & ESConst.RowId & "),0) + 1 as countv from " & ESConst.SignString.ESMainValueExpTemplate.Replace(ESConst.MainValue, tRtTab.Id) & " where " & ESConst.MainFieldName & "=" & ESConst.SignString.ESKey & ")"

                rs = m_oDbaLocal.ExecQuery(sSql, t_params)
                Using rs
                    If rs.fields(0, 0) > tableNum Then
                        tableNum = rs.fields(0, 0)
                    End If
                End Using
            End If
        Next


        If tableNum < 65535 Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' 删除大表
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub RemoveBigTable()
        ''一个关键字表有一或多个表

        Dim i As Integer
        Dim t_iCount As Integer

        t_iCount = m_oTabs.Count

        If t_iCount = 0 Then
            Return
        End If

        Dim t_oRtTabRepo As New ESRtTableRepo

        t_oRtTabRepo.Connect(gModule.g_newConnState, "", "")
        For i = 0 To t_iCount - 1
            Dim t_oRtTable As ESRtTable = m_oTabs.Item(i)
            If t_oRtTable.Style = Global.CESEnum_TabStyle.cross Then
                t_oRtTabRepo.RemoveBigCrossTable(t_oRtTable)
            ElseIf (t_oRtTable.Style = Global.CESEnum_TabStyle.cols OrElse t_oRtTable.Style = Global.CESEnum_TabStyle.rows) Then
                t_oRtTabRepo.RemoveBigDetailTable(t_oRtTable)
            End If
        Next i
        Return
    End Sub
    ''' <summary>
    ''' 从剪贴板中粘贴图片
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub PastePicFromClipboard()
        Dim t_iWidth As Integer
        Dim t_iTop As Integer
        Dim t_iLeft As Integer
        Dim t_sFileName As String = ""
        Dim bResult = m_oOperator.PasteFromClipboard(t_sFileName, t_iLeft, t_iTop, t_iWidth)
        If bResult Then
            Me.AddPicture(t_sFileName, t_iLeft, t_iTop, t_iWidth, ActF.FileSizeLimit)
        End If
    End Sub

    ''' <summary>
    ''' 副本相关变量
    ''' </summary>
    ''' <remarks></remarks>
    Partial Friend Class RuleNameMatch
        Public RuleName As String
    End Class
End Class
