' Collects the cells whose formulas must be recalculated into mhFormulaCells and then evaluates
' them through moCalculator. Cells are gathered in several ways: after load, for one formula range
' node, for a rectangle, or for a row or column span chosen in a table. Every path keys cells with
' joinId, skips ids already present, and lets getNeedCalCellsByParam add dependent cells.
' CalFormulas passes the accumulated set to doCalculate, writing into mhResult, then clears it, so
' collection must come first. Before saving, auto ids are created through cESM and written back
' into cells. LoadTables builds y3ASUkfBhP and then attaches trigger rules and field
' authorizations to it.
Option Strict Off
Option Explicit On
Imports System.Xml
Imports ESCal3
Imports System.Web
Imports VBCalc
Imports ESCore
Imports CLDBCommon

Imports ESMbCore12



Imports System.Math
Imports ESOakLibProj.CoESOakLib


Imports ESCalCln10
Namespace ESWeb10.ESWeb10
    Partial Public Class BaseBook

        ''' <summary>
        ''' Rule queries cached by LoadRuleQrys; a non-Nothing value means they are already loaded,
        ''' so the query runs only once.
        ''' </summary>
        Private VdVSf7VBOK As cRuleQrys
        ''' <summary>
        ''' Insert-detail rules filled by the second query in LoadRuleQrys.
        ''' </summary>
        Private EJaSNdGJVJ As cRuleInsDetails
        ''' <summary>
        ''' Read only after InitExtData; its OoIcSO2ODt string drives both auto-id routines before
        ''' save, which return early when it is empty.
        ''' </summary>
        Private PZFSQxFnY5 As KBJVyKepT43RIRBbCL

#Region "计算公式"


        ''' <summary>
        ''' 如果需要计算公式
        ''' </summary>
        ''' <remarks>因为涉及规则,前台处理,写到WEB控制器中,所以只有一个 mhFormulaCells变量,没有数组. </remarks>
        Private Sub pvGetAllNeedCalCellsAfterLoad()
            ' Without child nodes in moFsRoot there is no formula definition, so nothing is
            ' collected.
            If moFsRoot Is Nothing OrElse moFsRoot.ChildNodes.Count = 0 Then Exit Sub

            ' Selects which of the two strategies below is used once the first pass is done.
            Dim bHasIkfm3calOnTable As Boolean = bHasIkfm3calOnLoad()

            ' Each y node under moCsRoot names a cell by its y and x attributes, and the parent's
            ' i attribute gives its table index.
            Dim oNodes As XmlNodeList = moCsRoot.SelectNodes("//y")
            Dim oRcNode As XmlElement
            Dim oCell As XmlElement
            Dim lRow As Integer
            Dim lCol As Integer, lTableIndex As Integer

            Dim sCellId As String
            For Each oRcNode In oNodes
                With oRcNode
                    lTableIndex = CInt((CType(.ParentNode, Xml.XmlElement)).GetAttribute("i"))
                    lRow = CInt(.GetAttribute("y"))
                    lCol = CInt(.GetAttribute("x"))
                    ' All collectors use the same joinId key, so a cell already gathered by any
                    ' path is not gathered again.
                    sCellId = joinId(lTableIndex, lRow, lCol)

                    If Not mhFormulaCells.ContainsKey(sCellId) Then

                        ' Looks up this cell's formula element in moFsRoot; when nothing matches,
                        ' only its dependents are gathered.
                        oCell = moFsRoot.SelectSingleNode("//t[@i=" & lTableIndex.ToString & "]/y[@y=" & lRow.ToString & "]/x[@x=" & lRow.ToString & "" & lCol.ToString & "" & lCol.ToString & "]")
                        If oCell IsNot Nothing Then
                            mhFormulaCells.Add(sCellId, ESCalculator.getFormulaDeep(lRow, lCol, oCell))
                        End If
                        ' When the flag is set, dependents are gathered in the second pass
                        ' instead, after the range cells have been added.
                        If bHasIkfm3calOnTable = False Then moCalculator.getNeedCalCellsByParam(lTableIndex, lRow, lCol, mhFormulaCells)

                    End If

                End With
            Next

            ' Flagged case: first add the range cells of tables carrying ikfm3cal, then walk every
            ' y node again and gather dependents unconditionally, so they also see the newly added
            ' cells.
            If bHasIkfm3calOnTable Then
                oNodes = moFsRoot.SelectNodes("//t[x[@ikfm3cal]]/r")
                For Each oCell In oNodes
                    GetNeedCalOnRCNode(oCell)
                Next
                oNodes = moCsRoot.SelectNodes("//y")
                For Each oRcNode In oNodes
                    With oRcNode
                        lTableIndex = CInt((CType(.ParentNode, Xml.XmlElement)).GetAttribute("i"))
                        lRow = CInt(.GetAttribute("y"))
                        lCol = CInt(.GetAttribute("x"))
                        moCalculator.getNeedCalCellsByParam(lTableIndex, lRow, lCol, mhFormulaCells)
                    End With


                Next

            Else
                ' Unflagged case: dependents are already in the set, so only the matching range
                ' nodes are expanded, with the default that keeps blank cells only.
                oNodes = moFsRoot.SelectNodes("//r[t/x[@ikfm3cal]]")
                For Each oCell In oNodes
                    GetNeedCalOnRCNode(oCell)
                Next
            End If

        End Sub


        ''' <summary>
        ''' 为新单元格获取满足要求的计算公式所在单元格
        ''' </summary>
        ''' <param name="oRcNode"></param>
        ''' <remarks>使用f操作添加一行或一列时(合并工作簿调用该程序时),可能涉及到引用区域的扩大,工作表中的计算公式和图表对此非常敏感. 
        ''' 如果不是刷新,再次调用calnew时需要刷新所有 计算公式.(必须大范围调用)</remarks>
        ''' <param name="onlyCalBlank">Table的代码已经扩大了引用区域,所以判断时只用计算空行，而不用判断整表</param>
        Public Sub GetNeedCalOnRCNode(ByVal oRcNode As XmlElement, Optional ByVal onlyCalBlank As Boolean = True)


            With oRcNode
                Dim lCurCCol As Integer
                Dim lCurCRow As Integer
                Dim lTableIndex As Integer
                Dim lHigh As Integer
                Dim lWide As Integer
                Dim aRows As System.Collections.ArrayList = Nothing
                Dim aCols As System.Collections.ArrayList = Nothing

                Dim hRowData As Hashtable = Nothing

                Dim lCurCol As Integer
                Dim lCurRow As Integer
                Dim sCellId As String

                ' The table index is 1-based, which is why moArrV is read at lTableIndex - 1
                ' below.
                lTableIndex = CInt(.GetAttribute("ri"))
                lCurCRow = CInt(.GetAttribute("fy"))
                lCurCCol = CInt(.GetAttribute("fx"))
                ' f_rs and f_cs serve as inclusive end row and end column, not counts; for
                ' example, fy=2, f_rs=4, fx=1, f_cs=1 visits rows 2 to 4 of column 1, three cells.
                lHigh = CInt(.GetAttribute("f_rs"))
                lWide = CInt(.GetAttribute("f_cs"))


                ' moArrV holds one list of rows per table, and each row is a list of cell
                ' hashtables; rows and columns are indexed directly by number.
                aRows = CType(moArrV(lTableIndex - 1), ArrayList)

                For lCurRow = lCurCRow To lHigh
                    If onlyCalBlank Then aCols = CType(aRows(lCurRow), ArrayList)
                    For lCurCol = lCurCCol To lWide
                        sCellId = joinId(lTableIndex, lCurRow, lCurCol)
                        If Not mhFormulaCells.ContainsKey(sCellId) Then
                            If onlyCalBlank Then hRowData = CType(aCols(lCurCol), Hashtable)
                            ' With onlyCalBlank, only cells whose "v" value is empty receive the
                            ' formula, so filled cells keep their value; with False, every cell in
                            ' the rectangle is added.
                            If onlyCalBlank = False OrElse hRowData("v") = "" Then

                                mhFormulaCells.Add(sCellId, ESCalculator.getFormulaDeep(lCurRow, lCurCol, oRcNode))
                                moCalculator.getNeedCalCellsByParam(lTableIndex, lCurRow, lCurCol, mhFormulaCells)

                            End If
                        End If
                    Next
                Next

            End With

        End Sub


        ''' <summary>
        ''' 需要计算公式的矩形,刷新
        ''' </summary>
        ''' <param name="rowBegin"></param>
        ''' <param name="lTableIndex"></param>
        ''' <param name="colBegin"></param>
        ''' <param name="rowEnd"></param>
        ''' <param name="colEnd"></param>
        ''' <remarks></remarks>
        Private Sub addCells(ByVal lTableIndex As Integer, ByVal rowBegin As Integer, ByVal colBegin As Integer, ByVal rowEnd As Integer, ByVal colEnd As Integer)
            Dim lRow As Integer, lCol As Integer
            Dim sCellId As String
            For lRow = rowBegin To rowEnd
                For lCol = colBegin To colEnd
                    sCellId = joinId(lTableIndex, lRow, lCol)
                    ' Only dependents of cells not yet keyed are gathered; the rectangle's own
                    ' cells are not added to mhFormulaCells here.
                    If Not mhFormulaCells.ContainsKey(sCellId) Then
                        moCalculator.getNeedCalCellsByParam(lTableIndex, lRow, lCol, mhFormulaCells)
                    End If
                Next
            Next

        End Sub

#Region "在Table事件中使用,由前台驱动"

        Private Sub AddAllNeedCalFmlCellsAfterInvokeSelectTable(ByVal sSelChoice As String, ByVal lTableIndex As Integer, ByVal lBegin As Integer, ByVal lEnd As Integer)
            ''指定了全部要保存的结果Cells
            '防止条件计算公式需要一些条件单元格
            Dim sFlt As String = If(sSelChoice = "y", "@fy<=" & lEnd.ToString & " and (@f_re>=" & lBegin.ToString & " or (not(@f_re) and @fy>=" & lBegin.ToString & "))", "@fx<=" & lEnd.ToString & " and (@f_ce>=" & lBegin.ToString & " or (not(@f_ce) and @fx>=" & lBegin.ToString & "))")
            Dim oNodes As XmlNodeList = Me.moFsRoot.SelectNodes("//t[@i=" & lTableIndex.ToString & "]/r[" & sFlt & "]")
            If oNodes.Count = 0 Then Exit Sub
            Dim lCurCRow As Integer, lCurCCol As Integer, lHigh As Integer, lWide As Integer
            Dim sCellId As String
            Dim lCurRow As Integer, lCurCol As Integer
            For Each oRcNode As XmlElement In oNodes
                With oRcNode
                    lCurCRow = CInt(.GetAttribute("fy"))
                    lCurCCol = CInt(.GetAttribute("fx"))

                    ' A missing end attribute makes the range a single row or column.
                    lHigh = CInt(IIf(.HasAttribute("f_re"), .GetAttribute("f_re"), lCurCRow))
                    lWide = CInt(IIf(.HasAttribute("f_ce"), .GetAttribute("f_ce"), lCurCCol))
                    ' Clamps only the chosen axis to the span and keeps the other axis whole; in
                    ' the example above, fy=3 f_re=6 becomes rows 5 to 6.
                    If sSelChoice = "y" Then
                        lCurCRow = Max(lCurCRow, lBegin)
                        lHigh = Min(lHigh, lEnd)
                    Else
                        lCurCCol = Max(lCurCCol, lBegin)
                        lWide = Min(lWide, lEnd)

                    End If

                    For lCurRow = lCurCRow To lHigh
                        For lCurCol = lCurCCol To lWide
                            sCellId = joinId(lTableIndex, lCurRow, lCurCol)
                            If Not mhFormulaCells.ContainsKey(sCellId) Then
                                mhFormulaCells.Add(sCellId, ESCalculator.getFormulaDeep(lCurRow, lCurCol, oRcNode))
                                moCalculator.getNeedCalCellsByParam(lTableIndex, lCurRow, lCurCol, mhFormulaCells)
                            End If
                        Next
                    Next

                End With
            Next
        End Sub

#End Region

        Public Sub CalFormulas()
            ' An empty set skips the calculator entirely.
            If mhFormulaCells.Count = 0 Then Exit Sub
            moCalculator.doCalculate(Me.mhFormulaCells, mhResult)
            ' Clearing lets the next collection start fresh, while the results stay in mhResult.
            mhFormulaCells.Clear()
        End Sub

        ''' <summary>
        ''' 在保存之前,根据FormulaExt 中的自动编码规则，创建Id, 然后计算有关的计算公式和规则
        ''' </summary>
        ''' <param name="resArrV"></param>
        ''' <remarks></remarks>
        Public Sub CalFormulasOnAutoIdsBeforeSave(ByRef resArrV As System.Collections.ArrayList)
            ' Read-only books never create ids, and in that case resArrV is left untouched.
            If BookProp.IsReadOnly Then Exit Sub
            ' Must run before PZFSQxFnY5 is read.
            InitExtData()
            If String.IsNullOrEmpty(Me.PZFSQxFnY5.OoIcSO2ODt) Then Exit Sub
            Dim dCellIds As New Dictionary(Of String, Integer)
            Me.moCalculator.getNeedCalCellsByFlds(PZFSQxFnY5.OoIcSO2ODt, dCellIds)


            Dim i As Integer
            Dim aFlds() As String = Split(Me.PZFSQxFnY5.OoIcSO2ODt, ",")
            ' For each listed field that belongs to an HTML-style table, that table's data is
            ' reloaded through getHtmlTableData before ids are created; unknown field names are
            ' skipped.
            For i = 0 To UBound(aFlds)
                Dim fld1 As xlField = y3ASUkfBhP.GetFld(aFlds(i))
                If fld1 Is Nothing Then Continue For
                Dim tab1 As xlTable = fld1.Parent
                If tab1.Style = CESEnum_TabStyle.esTStyHTML Then
                    Me.getHtmlTableData(tab1, "")
                End If
            Next


            Dim sCreatedAutoIds As String
            sCreatedAutoIds = ""
            Dim esM1 As New cESM
            esM1.Connect(Me.UdiSM0F8q5.m_stateForEsCore3, "", UdiSM0F8q5.localDBKey)
            ' The created ids come back through the ByRef sCreatedAutoIds; on failure, cESM's
            ' error number and description are raised to the caller.
            If esM1.CreAutoIdBeforeSave(Me.sgWSKCfx6A.kk, Me.sgWSKCfx6A.RtId, Me.sgWSKCfx6A.wftId, Me.sgWSKCfx6A.RcId, Me.sgWSKCfx6A.WiId, sCreatedAutoIds, "", 0) = False Then
                Err.Raise(esM1.ErrNumber, , esM1.ErrDescription)
                Exit Sub
            End If
            ' When no ids were created there is nothing to set, and resArrV stays as passed in.
            If String.IsNullOrEmpty(sCreatedAutoIds) Then Exit Sub
            '设置Cell值
            Me.smartParseAndSetCellValue(sCreatedAutoIds, False, True, True, False, False)
            If Me.NeedCalFormulas Then Me.CalFormulas()

            ' resArrV is replaced only when ids were created and written.
            resArrV = Me.ArrVResult
        End Sub


        ''' <summary>
        ''' Follows the same sequence as CalFormulasOnAutoIdsBeforeSave up to setting the cell
        ''' values, but runs no formula pass and returns no array.
        ''' </summary>
        Public Sub ApplyRulesOnAutoIdsBeforeSave()
            If BookProp.IsReadOnly Then Exit Sub
            InitExtData()
            If String.IsNullOrEmpty(PZFSQxFnY5.OoIcSO2ODt) Then Exit Sub

            Dim i As Integer
            Dim aFlds() As String = Split(Me.PZFSQxFnY5.OoIcSO2ODt, ";")
            For i = 0 To UBound(aFlds)
                Dim fld1 As xlField = y3ASUkfBhP.GetFld(aFlds(i))
                If fld1 Is Nothing Then Continue For
                Dim tab1 As xlTable = fld1.Parent
                If tab1.Style = CESEnum_TabStyle.esTStyHTML Then
                    Me.getHtmlTableData(tab1, "")
                End If
            Next

            Dim sCreatedAutoIds As String
            sCreatedAutoIds = ""
            Dim esM1 As New cESM
            esM1.Connect(Me.UdiSM0F8q5.m_stateForEsCore3, "", UdiSM0F8q5.localDBKey)
            If esM1.CreAutoIdBeforeSave(Me.sgWSKCfx6A.kk, Me.sgWSKCfx6A.RtId, Me.sgWSKCfx6A.wftId, Me.sgWSKCfx6A.RcId, Me.sgWSKCfx6A.WiId, sCreatedAutoIds, "", 0) = False Then
                Err.Raise(esM1.ErrNumber, , esM1.ErrDescription)
                Exit Sub
            End If
            If String.IsNullOrEmpty(sCreatedAutoIds) Then Exit Sub
            '设置Cell值,并且计算有关规则
            Me.smartParseAndSetCellValue(sCreatedAutoIds, False, True, True, False, False)
        End Sub


        Private Sub LoadTables()
            ' When the tables are already loaded, only AfterTablesLoaded runs again.
            If Mg6Sx2cRpg IsNot Nothing Then
                AfterTablesLoaded()
                Exit Sub
            End If
            Mg6Sx2cRpg = New ESRtTables
            Dim i As Integer, j As Integer, lCount As Integer
            Dim oRepo As New ESRtTableRepo
            oRepo.Connect(UdiSM0F8q5.m_stateForEsCore3, "", UdiSM0F8q5.localDBKey)
            ' Replaces the instance created just above with the normal-style tables read for the
            ' current RtId.
            Mg6Sx2cRpg = oRepo.GetAll_Local(sgWSKCfx6A.RtId, DBHelper.CreateDba2Local(UdiSM0F8q5.localDBKey, ""), CESEnum_TabStyle.esTStyNormal, False)
            y3ASUkfBhP = New xlTables
            Dim oRtTable As ESRtTable
            Dim oRtTables As ESRtTables = Mg6Sx2cRpg
            lCount = oRtTables.Count
            Dim sAuthInfo As String = ""
            ' The field authorization string is cached in m_sFldsHasAuth, so sAuthInfo is filled
            ' only on the first call and stays empty afterwards.
            If m_sFldsHasAuth Is Nothing Then
                m_sFldsHasAuth = GetFldsHasAuth(sgWSKCfx6A.RtId, sgWSKCfx6A.wftId, sAuthInfo)
            End If
            Dim sFldsHasAuth As String = m_sFldsHasAuth
            Dim oTable As xlTable
            Dim aIndexes() As String
            For i = 0 To lCount - 1
                oRtTable = oRtTables.Item(i)
                ' Each non-multi table becomes one xlTable; a multi-style table yields one xlTable
                ' per entry of aIndexes, and that index is passed to FillXlTable.
                If oRtTable.Style <> CESEnum_TabStyle.esTStyMulti Then
                    oTable = New xlTable
                    FillXlTable(oTable, oRtTable, sFldsHasAuth, -1, sAuthInfo)
                    y3ASUkfBhP.Add(oTable)
                Else
                    aIndexes = Split("", "")
                    For j = 0 To UBound(aIndexes)
                        oTable = New xlTable
                        FillXlTable(oTable, oRtTable, sFldsHasAuth, CInt(aIndexes(j)), sAuthInfo)
                        y3ASUkfBhP.Add(oTable)
                    Next
                End If
            Next
            ' Must follow the loop, because trigger rules are attached by looking up fields in
            ' y3ASUkfBhP.
            LoadTriggerRules()
            ApplyFldsHasAuth(sFldsHasAuth)
            ApplyFldsHasAuthToCells(sFldsHasAuth)
            AfterTablesLoaded()
        End Sub


#Region "载入运算规则"
        ''' <summary>
        ''' 展现Table时,获取所有相关的规则.
        ''' </summary>
        ''' <remarks></remarks>

        Private Sub LoadRuleQrys()
            If VdVSf7VBOK IsNot Nothing Then Exit Sub
            '首先载入和工作簿有关的所有触发规则信息
            Dim rtFilter As CESCoreWSFace.CESType_FilterRule
            rtFilter = New CESCoreWSFace.CESType_FilterRule
            rtFilter.rtIds = Me.sgWSKCfx6A.RtId
            rtFilter.RuleType = CStr(xlFormulaType_FsOtherRule0Tr)
            ' The workflow filter applies only when wftId is positive; otherwise rules are
            ' filtered by RtId and rule type alone.
            If Me.sgWSKCfx6A.wftId > 0 Then rtFilter.wftId = Me.sgWSKCfx6A.wftId
            VdVSf7VBOK = SimpleQry.GetRuleQrys(rtFilter, False, Me.UdiSM0F8q5.m_stateForEsCore3, UdiSM0F8q5.localDBKey)

            rtFilter = New CESCoreWSFace.CESType_FilterRule
            rtFilter.rtIds = Me.sgWSKCfx6A.RtId
            rtFilter.RuleType = CStr(CESCoreWSFace.CESEnum_RuleType.esRuleInsDetailRule3)
            rtFilter.Op = CStr(CESCoreWSFace.CESEnum_RuleIDRtOp_Ins)
            If Me.sgWSKCfx6A.wftId > 0 Then rtFilter.wftId = Me.sgWSKCfx6A.wftId
            EJaSNdGJVJ = SimpleQry.GetRuleInsDetails(rtFilter, Me.UdiSM0F8q5.m_stateForEsCore3)
        End Sub


        Private Sub LoadTriggerRules()
            ' Parameter positions depend on wftId: a positive value inserts an integer at index 2
            ' and shifts the later text parameters to indexes 3 to 5.
            Dim oParams As New CLDBCommon.cESParams
            oParams.SetText(0, "", sgWSKCfx6A.RtId, False, False, Nothing)
            oParams.SetText(1, "", "" & CStr(1) & "", False, False, Nothing)
            Dim oRs As CLDBCommon.IESRecordset
            Dim sSql As String = ""
            sSql &= ""
            sSql = sSql & "" & CStr(0) & ""
            sSql &= ""
            If sgWSKCfx6A.wftId > 0 Then
                oParams.SetInt(2, "", sgWSKCfx6A.wftId, False, Nothing)
                sSql &= ""
            End If
            sSql &= ""
            sSql &= ""
            sSql &= ""
            sSql &= ""
            sSql = sSql & "" & CStr(3)
            sSql &= ""
            sSql &= ""
            sSql &= ""
            If sgWSKCfx6A.wftId > 0 Then
                oParams.SetText(3, "", sgWSKCfx6A.RtId, False, False, Nothing)
                oParams.SetText(4, "", "" & CStr(5) & "", False, False, Nothing)
                oParams.SetInt(5, "", sgWSKCfx6A.wftId, False, Nothing)
                sSql &= ""
            Else
                oParams.SetText(2, "", sgWSKCfx6A.RtId, False, False, Nothing)
                oParams.SetText(3, "", "" & CStr(5) & "", False, False, Nothing)
            End If
            sSql = "" & sSql & ""
            sSql &= ""
            oRs = Y2SSopIHnn.ExecQuery(sSql, oParams, Nothing)
            Dim dRules As Dictionary(Of String, String)
            Dim sKey As String, sValue As String
            Using oRs
                ' An empty result leaves every field's triggerRule unchanged.
                If oRs.eof Then Exit Sub
                dRules = New Dictionary(Of String, String)
                Do While Not oRs.eof
                    ' The key combines fields 0 and 1, plus field 4 for multi-style tables; rows
                    ' that share a key have their field 2 values appended into one string.
                    sKey = "" & oRs.fields(0) & IIf(oRs.fields(3) = CESEnum_TabStyle.esTStyMulti, "" & oRs.fields(4), "") & "" & "" & oRs.fields(1)
                    If dRules.ContainsKey(sKey) Then
                        sValue = dRules(sKey) & "" & oRs.fields(2)
                        dRules(sKey) = sValue
                    Else
                        dRules.Add(sKey, CStr(oRs.fields(2)))
                    End If
                    oRs.MoveNext()
                Loop
                For Each sKey In dRules.Keys
                    ' The key is split back into parts, with the first two used as table and field
                    ' lookups; the field then receives the combined rule string.
                    Dim oFld As xlField = y3ASUkfBhP.item(Split(sKey, "")(0))(Split(sKey, "")(1))
                    oFld.triggerRule = dRules(sKey)
                Next
            End Using
        End Sub

#End Region

#End Region


    End Class
End Namespace
