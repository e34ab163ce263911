' Option Compare Text makes string comparisons such as = and InStr ignore case. The code is a
' dialog that edits the field standards attached to field m_oRf of table m_oRt. Load connects
' m_oRepo and reads the field's current standards into the shared members m_iStdType, m_sStdNames
' and m_sStdIds before the controls are shown. cmdSelStd replaces those members through
' CMControl.SelectStds and AddData reloads the controls for the new type. cmdOk reads the controls
' back into a new ESRtFldStds, stores it on m_oRf, saves it through m_oRepo and closes only when
' every save step succeeds.
Option Compare Text

Imports System.Math
Imports Ocx11.MyGrid
Imports Ocx11.MyTree
Imports ESMbCore12
Imports ESSignPad
Imports PribeVo
Imports Spire.Xls
Imports ESCore3

Partial Friend Class frmDgn_FldStds
    Inherits BaseDialogForm

    ''' <summary>
    ''' Builds one or more ESRtFldStd objects, shaped by m_iStdType, into a new collection that
    ''' replaces m_oRf.FldStdList. Any RaiseError, Err.Raise or thrown exception jumps to ErrHand,
    ''' which shows the error and leaves the dialog open with no DialogResult set.
    ''' </summary>
    Private Sub cmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOk.Click
        Dim i As Integer
        Dim iStdLastIndex As Integer
        Dim bCanSave As Boolean
        Dim oStds As ESRtFldStds
        Dim oStd As ESRtFldStd
        Dim oOpCondStd As ESRtFldStd

        oStds = New ESRtFldStds
        oOpCondStd = New ESRtFldStd

        bCanSave = False
        On Error GoTo ErrHand

        GetValue()
        ' An empty id list after GetValue means nothing is saved and the dialog is not closed.
        If m_sStdIds = "" Then
            GoTo ExitHand
        End If

        '如果是多类型，只显示固定的标签，不能编辑，
        '由字段自己动态控制显示哪个标签，此时不能添加
        If m_iStdType < CESEnum_StdType.StdType_List Then
            ' Types ordered below StdType_List hold exactly one standard built from the shared
            ' members, and only Enum, SeriaNumber and YesNo add their own options.
            bCanSave = True
            oStd = New ESRtFldStd
            With oStd
                .StdId = m_sStdIds
                .StdName = m_sStdNames
                .StdType = m_iStdType
                If m_iStdType = CESEnum_StdType.StdType_Enum Then
                    .StdValRefresh = chkRefresh.Checked
                End If
                If m_iStdType = CESEnum_StdType.StdType_SeriaNumber Then
                    ' Interaction.Switch returns the value paired with the first checked option,
                    ' or Nothing if no option is checked.
                    .AutoIdGen = Interaction.Switch(_optAutoIdGen_0.Checked, CesEnum_AutoIdGen.AutoIdGen_DBTrigger, _
                                           _optAutoIdGen_1.Checked, CesEnum_AutoIdGen.AutoIdGen_InitMAX, _
                                           _optAutoIdGen_2.Checked, CesEnum_AutoIdGen.AutoIdGen_BindInc)
                    .NoBindNoId = chkNoBindNoId.Checked
                    .NewIdBindChg = chkNewIdBindChg.Checked
                End If
                If m_iStdType = CESEnum_StdType.StdType_YesNo Then
                    .StdMia = chkDropDownMia.Checked
                End If
            End With
            oStds.Add(oStd)

            If m_iStdType = CESEnum_StdType.StdType_SeriaNumber And m_oRf.HasBindFld Then
                Dim oBind As ESRtFldStd_BindTo
                ' Grid row i updates the existing bind at index i of m_oRf.FldIdBinds, so the grid
                ' rows must match that list in order and count. Only rows whose part type in
                ' column 4 is a related field take the id from column 6 and the name from column
                ' 3. An empty id aborts the save with 25684, and every other row's bind is added
                ' unchanged.
                For i = 0 To grdAutoId.RowCount - 1
                    oBind = m_oRf.FldIdBinds.Item(i)
                    If grdAutoId.Text(i, 4) = CESEnum_IdPartType.EsIdPartRtfFld Then '关联字段的填充
                        If grdAutoId.Text(i, 6) = "" Then '没有关联的字段
                            RaiseError(25684, "")
                        End If
                        With oBind
                            .BindRtfId = grdAutoId.Text(i, 6)
                            .BindRtfName = grdAutoId.Text(i, 3)
                        End With
                    End If
                    oStd.BindList.Add(oBind)
                Next i
            End If

        ElseIf m_iStdType = CESEnum_StdType.StdType_2DBarcode Then
            bCanSave = True
            oStd = New ESRtFldStd
            With oStd
                .StdId = m_sStdIds
                .StdName = m_sStdNames
                .StdType = m_iStdType
                .UseTypeOf2dBarcode = IIf(optUseType1.Checked, 1, 2)
                .StdValRefresh = chkRefresh.Checked
                .BarcodeMia = IIf(chkInputStr.Checked, 1, 0)
            End With
            oStds.Add(oStd)


            Dim oBind As ESRtFldStd_BindTo
            Dim sCurrFlds As String
            Dim bHaveCheck As Boolean

            ' Each row's column 2 name is searched in sCurrFlds, wrapped in braces, and a hit
            ' raises 58800. Names of rows with a nonzero field id in column 4 are appended to
            ' sCurrFlds, so each later row is checked against the bound rows before it.
            sCurrFlds = ResourceControl.LoadResString(-42969)
            bHaveCheck = False
            For i = 0 To grd2dBarcodeBind.RowCount - 1
                oBind = m_oRf.FldIdBinds.Item(i)
                If InStr(sCurrFlds, "{" & grd2dBarcodeBind.Text(i, 2) & "}") > 0 Then
                    RaiseError(58800, ResourceControl.LoadResString(ResourceControl.LoadResString(-41), ""))
                End If
                If grd2dBarcodeBind.Text(i, 4) <> 0 Then '关联字段的填充
                    sCurrFlds = sCurrFlds & grd2dBarcodeBind.Text(i, 2) & ResourceControl.LoadResString(-42958)
                End If
                If grd2dBarcodeBind.Text(i, 4) <> 0 Then '关联字段的填充
                    bHaveCheck = True
                End If
                With oBind
                    .BindRtfId = grd2dBarcodeBind.Text(i, 4)
                    .BindRtfName = grd2dBarcodeBind.Text(i, 2)
                End With
                oStd.BindList.Add(oBind)
            Next i
            ' At least one row must have a bound field id, otherwise the save stops with 25684.
            If bHaveCheck = False Then
                RaiseError(25684, "")
            End If

        ElseIf m_iStdType = CESEnum_StdType.StdType_InfoCollection Then
            bCanSave = True
            oStd = New ESRtFldStd
            With oStd
                .StdId = m_sStdIds
                .StdName = m_sStdNames
                .StdType = m_iStdType
            End With
            oStds.Add(oStd)

            Dim oBind As ESRtFldStd_BindTo
            Dim sCurrFlds As String
            Dim bHaveCheck As Boolean

            sCurrFlds = ""
            bHaveCheck = False
            For i = 0 To grdInfoCollection.RowCount - 1
                oBind = m_oRf.FldIdBinds.Item(i)
                ' Duplicates are checked with ItemExists against a list built by AppItemToList
                ' using a resource separator. A row whose name equals one specific resource value
                ' is never added to that list, so such rows can repeat.
                If ItemExists(grdInfoCollection.Text(i, 2), sCurrFlds, ResourceControl.LoadResString(-41054)) Then
                    RaiseError(58800, ResourceControl.LoadResString(ResourceControl.LoadResString(-41), ""))
                End If
                If grdInfoCollection.Text(i, 2) <> ResourceControl.LoadResString(-41055) Then
                    AppItemToList(grdInfoCollection.Text(i, 2), sCurrFlds, ResourceControl.LoadResString(-41054), True)
                End If
                If grdInfoCollection.Text(i, 4) <> 0 Then '关联字段的填充
                    bHaveCheck = True
                End If

                ' The row at index 10, the eleventh row, may stay unbound, but if it is bound its
                ' field's base type must be TextType, otherwise 29448 is raised.
                If i = 10 Then
                    If grdInfoCollection.Text(i, 4) <> 0 And FldBaseType(grdInfoCollection.Text(i, 4)) <> CESEnum_BaseType.TextType Then
                        RaiseError(29448, ResourceControl.LoadResString(ResourceControl.LoadResString(-41056), ResourceControl.LoadResString(-41057)))
                    End If
                End If

                With oBind
                    .BindRtfId = grdInfoCollection.Text(i, 4)
                    .BindRtfName = grdInfoCollection.Text(i, 2)
                End With
                oStd.BindList.Add(oBind)
            Next i
            If bHaveCheck = False Then
                RaiseError(25684, "")
            End If

        ElseIf m_iStdType = CESEnum_StdType.StdType_Signature Then
            bCanSave = True
            oStd = New ESRtFldStd
            With oStd
                .StdId = m_sStdIds
                .StdName = m_sStdNames
                .StdType = m_iStdType
            End With

            Dim oNode As TreeNode
            Dim oSubNode As TreeNode
            Dim arlList As ArrayList
            Dim vItem As Object
            Dim sValue As String

            arlList = New ArrayList
            ' Only checked second-level nodes count. TrimStart removes every leading "T" from the
            ' parent key and every leading "F" from the child key, so keys "T12" and "F7" yield
            ' "12" and "7" joined by KEY_JOIN.
            For Each oNode In tvSign.Nodes
                For Each oSubNode In oNode.Nodes
                    If oSubNode.Checked = True Then
                        arlList.Add(tvSign.GetKeyByNode(oNode).TrimStart("T") & KEY_JOIN & tvSign.GetKeyByNode(oSubNode).TrimStart("F"))
                    End If
                Next oSubNode
            Next oNode
            If arlList.Count > 0 Then
                ' ArrayList.Sort compares the strings as text, so an entry starting with "12"
                ' sorts before one starting with "3". This gives the saved list a stable order
                ' whatever order the tree is in.
                arlList.Sort()
            End If

            ' The list is rebuilt from scratch, so unchecking every node saves an empty binding
            ' list.
            m_sBindSignFlds = ""
            For Each vItem In arlList
                sValue = vItem
                AppItemToList(sValue, m_sBindSignFlds, ResourceControl.LoadResString(-41060), False)
            Next vItem

            oStd.FldSign.BindRtfIds = m_sBindSignFlds
            oStd.FldSign.UseSignPad = chkSignPad.Checked
            oStd.FldSign.UseHW = chkHW.Checked

            oStds.Add(oStd)
        Else
            ' Each grdDynamic row becomes one standard. Columns 15 to 18 become 0 or 1 by
            ' comparing them with resource strings, and CheckDescendant is 1 for any value except
            ' its resource string.
            For i = 0 To grdDynamic.RowCount - 1
                oStd = New ESRtFldStd
                With oStd
                    .StdId = grdDynamic.Text(i, 5)
                    .StdName = grdDynamic.Text(i, 1)
                    .StdType = grdDynamic.Text(i, 6)
                    .StdFilter = grdDynamic.Text(i, 3)
                    .StdFilterSpec = grdDynamic.Text(i, 8)
                    .ListGrpSpec = grdDynamic.Text(i, 9)
                    .DtName = grdDynamic.Text(i, 7)
                    .TreeSeparateFill = grdDynamic.Text(i, 10)
                    .MultiSel = IIf(grdDynamic.Text(i, 11), 1, 0)
                    .ListFill = grdDynamic.Text(i, 12)
                    .FilterNoMatch = IIf(grdDynamic.Text(i, 15) = ResourceControl.LoadResString(-42960), 1, 0)
                    .TreeRtnType = IIf(grdDynamic.Text(i, 16) = ResourceControl.LoadResString(-42961), 1, 0)
                    .DistinctFromSelf = IIf(grdDynamic.Text(i, 17) = ResourceControl.LoadResString(-42959), 1, 0)
                    .CheckDescendant = IIf(grdDynamic.Text(i, 18) <> ResourceControl.LoadResString(-42962), 1, 0)
                    .StdMia = grdDynamic.Text(i, 19)
                    ' For operation-condition types, an empty condition in column 4 marks the
                    ' default row. If the default row is the only row, a message is shown and the
                    ' sub exits without saving. A second default row raises 25685.
                    If m_iStdType = CESEnum_StdType.StdType_OpCond Then
                        oStd.OpCond = grdDynamic.Text(i, 4)
                        If oStd.OpCond = "" Then ' no 条件
                            If grdDynamic.RowCount = 1 Then
                                EchoMsg(ResourceControl.LoadResString(29444, ResourceControl.LoadResString(-42963)))
                                Exit Sub
                            End If
                            iStdLastIndex = iStdLastIndex + 1
                            If iStdLastIndex > 1 Then
                                RaiseError(25685, "")
                            End If
                            ' The default row gets No = RowCount and conditional rows get i -
                            ' iStdLastIndex, so the conditional rows are numbered without a gap.
                            ' With three rows and the default at index 1, the numbers are 0, 3 and
                            ' 1.
                            .No = grdDynamic.RowCount
                        Else
                            .No = i - iStdLastIndex
                            ' A conditional row with empty column 13 sets bCanSave, which later
                            ' clears OpCondSpec.
                            If grdDynamic.Text(i, 13) = "" Then '绑定的字段明细
                                bCanSave = True
                            End If
                        End If
                    Else
                        bCanSave = True
                        .No = i
                    End If
                End With
                '把没有条件的放在最后，不能紧跟绑定字段，因为绑定字段的ID不固定，有可能是下拉框中下划菜单的ID，当删除字段的是就要变化

                If oStd.OpCond = "" And m_iStdType = CESEnum_StdType.StdType_OpCond Then
                    ' The default row is held back and appended after the loop so it is the last
                    ' item in the collection. iStdLastIndex is above 0 only when such a row was
                    ' seen, so the empty oOpCondStd created at the start is never saved otherwise.
                    oOpCondStd = oStd
                Else
                    oStds.Add(oStd)
                End If
            Next i
            If iStdLastIndex > 0 Then
                oStds.Add(oOpCondStd)
            End If
        End If

        With m_oRf
            .FldStdList = oStds
            If bCanSave = True Then '删除字段标准时，修改操作条件的内容
                .OpCondSpec = ""
            End If
        End With

        '保存
        If Not m_oRepo.SaveStds(m_oRf) Then
            ' A failed save becomes an error, so ErrHand reports it and the dialog stays open.
            Err.Raise(m_oRepo.ErrNumber,,m_oRepo.ErrDescription)
        End If

        ' The standards are already saved at this point, so a failure in InitMax is reported
        ' through ErrHand but leaves the saved standards in place.
        If Not m_oStdAutoId Is Nothing Then
            m_oStdAutoIdRepo.Connect(g_newConnState, "", "")
            If Not m_oStdAutoIdRepo.InitMax(m_oStdAutoId) Then
                Throw New Exception(m_oStdAutoIdRepo.ErrDescription)
            End If
        End If

        ' The OK result is set only after both repository steps have succeeded.
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
ExitHand:
        oStds = Nothing
        Exit Sub
ErrHand:
        ErrorControl.EchoError(Err.Number, Err.Description, "", True, 0)
        Resume ExitHand
    End Sub

    Private Sub cmdSelStd_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSelStd.Click
        Dim bSel As Boolean
        Dim sTemp As String

        On Error GoTo ErrHand

        ' For list and multi types the grid is read back through GetValue first, so edits made in
        ' the grid feed into the selection call.
        If m_iStdType >= CESEnum_StdType.StdType_List Then
            GetValue()
            m_iRow = -1
        End If

        sTemp = m_sStdIds
        ' The ids go through sTemp, so m_sStdIds changes only when SelectStds returns True. A
        ' cancelled selection leaves the controls as they are.
        bSel = CMControl.SelectStds(m_oRf.Is2dBarcode, m_oRf.IsSignature, sTemp, m_sStdNames, m_iStdType, m_sStdTypes, m_sStdDtName)
        If bSel = False Then Exit Sub
        m_sStdIds = sTemp
        txtStdName.Text = m_sStdNames

        ShowControl(m_iStdType)
        AddData()
ExitHand:
        Exit Sub
ErrHand:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        ' After an error in selection, OK is disabled so a partly loaded state cannot be saved.
        cmdOk.Enabled = False
        Resume ExitHand
    End Sub

    ''' <summary>
    ''' Refreshes the type-specific controls for the standard now in m_iStdType. Enum and YesNo only
    ''' need the refresh box cleared, while the other types load their parts from m_oRepo into m_oRf
    ''' before showing them.
    ''' </summary>
    Private Sub AddData()
        If m_iStdType = CESEnum_StdType.StdType_Enum OrElse m_iStdType = CESEnum_StdType.StdType_2DBarcode Then  '下拉框的刷新界面
            chkRefresh.Checked = False
        End If

        If m_iStdType = CESEnum_StdType.StdType_Enum Then Exit Sub
        If m_iStdType = CESEnum_StdType.StdType_YesNo Then Exit Sub

        Dim asID() As String, asName() As String, siNum As Integer, adtName() As String, iRow As Integer
        Dim i As Integer
        Dim bHasSelRow As Boolean '如果需要显示子界面
        Dim asStdType() As String
        Dim sDtName As String
        Dim hasSelRow As Integer

        hasSelRow = -1

        If m_iStdType = CESEnum_StdType.StdType_SeriaNumber Then
            If Not m_oRepo.GetIdPart(m_oRf, m_sStdIds) Then
                Err.Raise(m_oRepo.ErrNumber,,m_oRepo.ErrDescription)
            End If

            ' A field with bound fields defaults to the InitMAX option and disables the DBTrigger
            ' option. It also shows BindInc and checks and enables NoBindNoId. Without bound
            ' fields the reverse applies.
            If m_oRf.HasBindFld Then
                _optAutoIdGen_1.Checked = True
            Else
                _optAutoIdGen_0.Checked = True
            End If

            chkNoBindNoId.Checked = m_oRf.HasBindFld
            _optAutoIdGen_2.Visible = m_oRf.HasBindFld ' 关联自动增加标示
            _optAutoIdGen_0.Enabled = Not m_oRf.HasBindFld
            chkNoBindNoId.Enabled = m_oRf.HasBindFld

            ShowBindChg()
            ShowIdBinds()
        ElseIf m_iStdType = CESEnum_StdType.StdType_2DBarcode Then
            If Not m_oRepo.Get2dBarcodePart(m_oRf, m_sStdIds) Then
                Err.Raise(m_oRepo.ErrNumber,,m_oRepo.ErrDescription)
            End If
            ShowFldBindsOf2dBarcode()
        ElseIf m_iStdType = CESEnum_StdType.StdType_InfoCollection Then
            If Not m_oRepo.GetInfoCollectionPart(m_oRf, m_sStdIds) Then
                Err.Raise(m_oRepo.ErrNumber,,m_oRepo.ErrDescription)
            End If
            ShowFldBindsOfIdCardReader()
        ElseIf m_iStdType = CESEnum_StdType.StdType_Signature Then
            ' Existing signature settings are read from the first standard only when the field
            ' already has a signature type, otherwise m_sBindSignFlds keeps its current value.
            If m_oRf.StdType = CESEnum_StdType.StdType_Signature Then
                m_sBindSignFlds = m_oRf.FldStdList.Item(0).FldSign.BindRtfIds
                chkSignPad.Checked = m_oRf.FldStdList(0).FldSign.UseSignPad
                chkHW.Checked = m_oRf.FldStdList(0).FldSign.UseHW
            End If
            ShowFldBindsOfSignature(m_sBindSignFlds)
        Else

            '添加相关的数据
            '最后求出成对的标准与类型，LIST控件可能只选择其中一个，下拉框的值也要添加到网格
            asID = Split(m_sStdIds, KEY_JOIN)
            asName = Split(m_sStdNames, KEY_JOIN)
            adtName = Split(m_sStdDtName, KEY_JOIN)
            asStdType = Split(m_sStdTypes, KEY_JOIN)

            ' The four split arrays are parallel, so index i in each describes the same standard.
            ' adtName is indexed only when m_sStdDtName is not empty.
            siNum = UBound(asID)
            ShowOpCond()

            ' Rows are removed from the end so RemoveAt does not shift rows not yet visited.
            ' Wrapping in commas makes an id match only as a whole item. With ids "1,12", row id
            ' "2" looks for ",2," in ",1,12," and is removed.
            For i = grdDynamic.RowCount - 1 To 0 Step -1
                If InStr(1, "," & m_sStdIds & ",", "," & grdDynamic.Text(i, 5) & ",") <= 0 Then
                    grdDynamic.Rows.RemoveAt(i)
                End If
            Next

            '添加没有的记录
            For i = 0 To siNum
                ' Only ids with no existing row get a new row. A List standard in a
                ' VerticalTable-style table is added with bHasSelRow False.
                iRow = grdDynamic.FindRow(5, asID(i), 0) '按ID查找是否存在，不存在则iRow =-1
                If iRow = -1 Then        '不存在添加
                    grdDynamic.RowCount = grdDynamic.RowCount + 1
                    iRow = grdDynamic.RowCount - 1
                    If m_sStdDtName = "" Then
                        sDtName = ""
                    Else
                        sDtName = adtName(i)
                    End If
                    bHasSelRow = True
                    If CInt(asStdType(i)) = CESEnum_StdType.StdType_List And m_oRt.Style = CESEnum_TabStyle.VerticalTable Then
                        bHasSelRow = False
                    End If
                    SetDynamicRow(iRow, asStdType(i), asID(i), asName(i), sDtName, "", "", "", "", 1, bHasSelRow, "", "", 0, 0, 1, 0, 0)

                    If hasSelRow = -1 Then
                        hasSelRow = iRow
                    End If
                End If
            Next i

            ' The first newly added row is selected so its detail controls show. If no row was
            ' added, the current row is refreshed instead.
            If hasSelRow > -1 Then
                grdDynamic.SelectedRow(hasSelRow)
                RowColChanged(hasSelRow)
            Else
                RowColChanged(grdDynamic.CurrentRowIndex)
            End If

        End If
    End Sub

    Private Sub frmDgn_FldStds_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        On Error GoTo ErrHand
        ' The repository is connected before the controls are filled. Any failure during load
        ' disables OK.
        m_oRepo.Connect(g_newConnState, "", "")
        SetLocation()
        InitGrd()

        InitData()
        Exit Sub
ErrHand:
        cmdOk.Enabled = False
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
    End Sub

    Private Sub InitData()
        Dim oStd As ESRtFldStd

        '初始化对象显示
        txtFld.Text = m_oRt.Name & "." & m_oRf.Name
        '标准和类型
        txtStdName.Text = m_oRf.StdName
        m_iStdType = m_oRf.StdType
        m_sStdNames = m_oRf.StdName
        For Each oStd In m_oRf.FldStdList
            ' AppItemToList appends to the current m_sStdIds, so each existing standard id of the
            ' field is added in FldStdList order. The shared members are set before ShowControl
            ' and ShowData, which display the controls for this type.
            AppItemToList(oStd.StdId, m_sStdIds, ResourceControl.LoadResString(-41054), False)
        Next oStd
        '显示相关的
        ShowControl(m_iStdType)
        'List类型多选，要以互斥单选，必须显示
        ShowListMulti()

        '添加相关的内容
        ShowData()
    End Sub

End Class
