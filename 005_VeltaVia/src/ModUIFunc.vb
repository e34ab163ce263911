' Shared Windows Forms helpers and the rule-editing screens' helpers. Some work at the window
' level: one raises a window through Win32 calls, one pauses a control's painting, and one forces
' a text box to accept a transparent background by calling the protected SetStyle through
' reflection. Others read delimited strings to fill menu items, combo boxes and a checked task
' grid, and they count string length in bytes of the default encoding. The second module saves a
' rule under a new name with rollback on failure, paints an XML rule description into a
' RichTextBox with coloured keywords, and opens the expression editor. SuspendDrawing must be
' followed by a ResumeDrawing call, or the control stays unpainted.
Option Compare Text
Option Explicit On

Imports Ocx11

Module ModUIFunc

    ''' <summary>
    ''' 提高当前进程,并将获取进程主窗体句柄后调用此函数置前
    ''' </summary>
    ''' <param name="hwnd">所获取的当前进程主窗体句柄</param>
    ''' <remarks></remarks>
    Public Sub ActiveProcByHwnd(ByVal hwnd As Integer)
        ' Pending messages are handled before the window's style bits are read and its z-order is
        ' changed.
        System.Windows.Forms.Application.DoEvents()
        Dim winStyle As Integer = NativeMethods.GetWindowLong(hwnd, (-16))
        ' The window is restored first only when this style bit is set.
        If (winStyle And &H20000000) = &H20000000 Then
            NativeMethods.ShowWindow(hwnd, NativeMethods.ShowWindowCommands.Restore)
        End If
        Dim HWND_TOPMOST = -1
        Dim HWND_NOTOPMOST = -2
        ' Making the window topmost and then at once non-topmost brings it to the top of the
        ' z-order without leaving it pinned above other windows.
        NativeMethods.SetWindowPos(hwnd, HWND_TOPMOST, 0, 0, 0, 0, &H3)
        NativeMethods.SetWindowPos(hwnd, HWND_NOTOPMOST, 0, 0, 0, 0, &H3)
        NativeMethods.SetForegroundWindow(hwnd)
    End Sub

    ''' <summary>
    ''' 返回字符串所占的字节数
    ''' </summary>
    ''' <param name="stringName"></param>
    ''' <returns>字符串所占的字节数</returns>
    ''' <remarks>Len函数返回的是字符串所占的人看到的字符数,而DB中的定义一般是用字节数来定义的,
    ''' 所以在判断输入的字符串是否大于定义时应该使用LenReal函数;按系统默认编码计算字符串所占的字节数</remarks>
    Public Function LenReal(ByVal stringName As String) As Integer
        ' A Nothing or empty string gives 0 without calling the encoder. Otherwise the result
        ' depends on the system code page: where CJK characters take two bytes, "ab中" gives 4
        ' while Len gives 3.
        If Len(stringName) = 0 Then
            Return 0
        End If
        Return System.Text.Encoding.Default.GetByteCount(stringName)
    End Function

    ''' <summary>
    ''' 将菜单按钮的标题与标题分隔符分离,显示消息菜单
    ''' </summary>
    ''' <param name="captions">菜单字符串,菜单按钮标题用MenuItemSeq分开</param>
    ''' <param name="menuItem">Menu组件变量</param>
    ''' <remarks></remarks>
    Public Sub AdjustMenu(ByVal captions As String, _
                          ByVal menuItem() As Windows.Forms.ToolStripMenuItem, ByVal count As Integer)
        Dim arStr() As String
        Dim i As Integer
        Dim iGo As Integer
        Dim sMsg As String

        ' Nothing, or a value equal to this resource caption, is treated as having no menu text.
        ' After that, the help-menu entry (with its leading separator) and the close caption are
        ' cut out of the string.
        sMsg = IIf(captions Is Nothing Or captions = ResourceControl.LoadResString(rptForm_Caption, rptForm_CaptionExpl), _
                    "", captions)
        sMsg = sMsg.Replace(MenuItemSeq & ResourceControl.LoadResString(errMsg_SystemCtl, _
                           errMsg_FormHelpMenu), "")

        sMsg = sMsg.Replace(msg_Close, "")


        ' Starting at -1 makes the hide loop below start at item 0, so an empty string hides every
        ' item. Example: "A", separator, "B" with count 4 shows items 0 and 1 as A and B and hides
        ' items 2 and 3. The array must hold at least as many items as there are parts and as
        ' count says.
        iGo = -1
        If sMsg <> "" Then
            arStr = Split(sMsg, MenuItemSeq, , vbTextCompare)
            iGo = UBound(arStr)
            For i = 0 To iGo
                menuItem(i).Enabled = True
                menuItem(i).Text = arStr(i)
                menuItem(i).Visible = True
            Next
        End If
        For i = iGo + 1 To count - 1
            menuItem(i).Visible = False
        Next
    End Sub

    ''' <summary>
    ''' Fills the combo with an all-fields entry whose value is -1, then one entry per column index
    ''' in cols, using the grid's trimmed header text. Example: "2", separator, "5" gives three
    ''' entries with values -1, 2 and 5. Each part must convert with CInt, or an exception is
    ''' raised.
    ''' </summary>
    Public Sub InitCboSelectAll(ByRef grd As MyGrid, _
                                ByRef cbo As MyCbo, ByVal cols As String)
        Dim arSelCols() As String
        Dim i As Integer
        If cbo.Items.Count > 0 Then cbo.Clear()
        arSelCols = Split(cols, errMsg_ElementSplit, , vbTextCompare)
        cbo.Items.Add(New CboItem(ResourceControl.LoadResString(Gen_AllFields), -1))
        For i = 0 To UBound(arSelCols)
            cbo.Items.Add(New CboItem(Trim(grd.HeaderText(CInt(arSelCols(i)))), _
                                                    CInt(arSelCols(i))))
        Next
    End Sub

    ''' <summary>
    ''' WM_SETREDRAW with wParam 0 stops the target from repainting, and 1 lets it repaint again, so
    ''' many changes can be made with only one paint at the end.
    ''' </summary>
    Public Class DrawingControl

        'API function for locking window
        Private Const WM_SETREDRAW As Int32 = &HB

        Private Declare Function SendMessage _
           Lib "user32" Alias "SendMessageA" (ByVal hWnd As Int32, _
           ByVal wMsg As Int32, ByVal wParam As Int32, _
           ByVal lParam As Int32) As Int32

        ''' <summary>
        ''' Turning redraw back on does not repaint what changed while it was off, so Refresh is
        ''' called when Redraw is True.
        ''' </summary>
        Public Shared Sub ResumeDrawing(ByVal Target As Control, ByVal Redraw As Boolean)

            'Resume drawing
            SendMessage(Target.Handle, WM_SETREDRAW, 1, 0)

            If Redraw Then

                Target.Refresh()

            End If

        End Sub

        Public Shared Sub SuspendDrawing(ByVal Target As Control)
            SendMessage(Target.Handle, WM_SETREDRAW, 0, 0)
        End Sub

        'Overload for the function assumes that the 
        'control should be redrawn
        Public Shared Sub ResumeDrawing(ByVal Target As Control)

            ResumeDrawing(Target, True)

        End Sub

    End Class


    ''' <summary>
    ''' The style must be turned on before the colour is set, because a WinForms control rejects
    ''' Color.Transparent as BackColor with an ArgumentException unless SupportsTransparentBackColor
    ''' is enabled.
    ''' </summary>
    Public Sub SetTxtboxTransparent(ByVal txtControl As TextBox)
        SetStyle(txtControl, System.Windows.Forms.ControlStyles.SupportsTransparentBackColor, True)
        txtControl.BackColor = Color.Transparent
    End Sub

    ''' <summary>
    ''' Returns True only when the protected Control.SetStyle was found and c is not Nothing. Any
    ''' exception that Invoke raises goes back to the caller.
    ''' </summary>
    Private Function SetStyle(ByVal c As Control, ByVal Style As ControlStyles, ByVal value As Boolean) As Boolean
        Dim ret As Boolean = False

        Dim m As Reflection.MethodInfo
        'Get the type of System.Windows.Forms.Control. Type kind of proxies the class Control, so
        'you can access all non public members of it.
        Dim t As Type = GetType(System.Windows.Forms.Control)
        'Get the SetStyle Method which is inurse protected.
        m = t.GetMethod("SetStyle", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        If m IsNot Nothing AndAlso c IsNot Nothing Then
            m.Invoke(c, New Object() {Style, value})
            ret = True
        End If

        Return ret
    End Function


End Module

Module ModUiExpFunc
    ''' <summary>Separates the names of the update rules the rule picker gives (frmRun_RuleSel), as XlCaseBook.ExecURule splits them.</summary>
    Public ReadOnly TMP_SPLIT_CHR As String = Chr(1)

    ''' <summary>
    ''' Asks for a new name, then saves the rule as a new record under that name through
    ''' cRuleQryRepo. On success the form closes with DialogResult.OK; on any failure the form stays
    ''' open.
    ''' </summary>
    Public Sub ClickBtn_RuleSaveAs(ByRef f As Form, ByRef rule As cRuleQry, _
                                   ByVal txtName As String)
        Dim msg As String, msgTitle As String, defaultV As String
        Dim newName As String
        Dim v As String, multi As Boolean, clearOnCancel As Boolean, validName As Boolean
        Dim Repo As cRuleQryRepo
        Dim errMsg As String, s_Name As String, s_Id As String
        Dim isMultiSelect As Boolean
        msg = ResourceControl.LoadResString(rptRuleProp_hint4Name, _
                                            rptRuleProp_hint4NameExpl)
        msgTitle = ResourceControl.LoadResString(PromptText_RuleProp_NameCapti)
        ' The default text gets the save-as suffix only when the box still shows the current rule
        ' name. Example: txtName "Sales" equal to RuleName gives "Sales" plus
        ' rptRuleProp_saveAsName.
        defaultV = txtName & IIf(txtName = rule.RuleName, rptRuleProp_saveAsName, "")
        v = "" : multi = False : clearOnCancel = False
        newName = PubSelectFunc.InputText(msg, msgTitle, defaultV, v, multi, clearOnCancel, isMultiSelect)
        ' An empty or unchanged name leaves the rule and the form untouched.
        If Len(newName) = 0 Then Exit Sub
        If newName = rule.RuleName Then Exit Sub
        '先设置为空，为了避免跟已经存在的双重校验到。兼容另存为
        s_Id = rule.RuleId
        rule.RuleId = ""
        s_Name = rule.RuleName
        ' The rule object is changed in place. If the uniqueness check or the add fails, the name
        ' and id are put back.
        rule.RuleName = newName
        Repo = New cRuleQryRepo
        Call Repo.Connect(g_newConnState)
        errMsg = ""
        validName = Repo.CheckUnique(rule, errMsg)
        If Not validName Then
            Call ErrorControl.EchoMsg(errMsg)
            rule.RuleName = s_Name
            rule.RuleId = s_Id
            GoTo errH
        End If
        If Not Repo.Add(rule) Then
            Call ErrorControl.EchoError(Repo.ErrNumber, Repo.ErrDescription, f.Text)
            rule.RuleName = s_Name
            rule.RuleId = s_Id
            GoTo errH
        End If
        f.DialogResult = DialogResult.OK
        f.Close()
        Exit Sub
' Both failure paths restore RuleName and RuleId before jumping here.
errH:
        Exit Sub
    End Sub

    ''' <summary>
    ''' ruleDesc is an XML element. With no child elements, its RTF attribute is loaded, and the
    ''' plain-text attribute is used if that fails. With children, the plain text is shown and each
    ''' child names a keyword and an RGB colour to apply.
    ''' </summary>
    Public Sub ShowRuleDescription(ByRef rtx As RichTextBox, ByVal ruleDesc As String)
        Dim xmlDoc As New Xml.XmlDocument, xmlElmt As Xml.XmlElement
        Dim txtSearch As String
        Dim startIndex, keyWordLen, R2, red As Integer
        Try
            If Len(ruleDesc) = 0 Then
                rtx.Rtf = ""
                Exit Sub
            End If
            ' A "<BR>" marker is put in front of every tab and CRLF before the text is parsed.
            ruleDesc = Replace(ruleDesc, vbTab, "<BR>" + vbTab, 1, , CompareMethod.Text)
            ruleDesc = Replace(ruleDesc, vbCrLf, "<BR>" + vbCrLf, 1, , CompareMethod.Text)
            xmlDoc.LoadXml(ruleDesc)
            xmlElmt = xmlDoc.DocumentElement()
            If xmlElmt.ChildNodes.Count = 0 Then
                Try
                    rtx.Rtf = xmlElmt.GetAttribute(rptRuleProp_RTFDesc)
                Catch ex As Exception
                    rtx.Text = xmlElmt.GetAttribute(rptRuleProp_TxtDesc)
                End Try
                xmlDoc = Nothing
                Exit Sub
            Else
                rtx.Text = xmlElmt.GetAttribute(rptRuleProp_TxtDesc)
            End If

            txtSearch = rtx.Text
            ' Only the first match of each keyword in the original text is coloured, and a keyword
            ' that is not found is skipped.
            For Each aNode As Xml.XmlElement In xmlElmt.ChildNodes
                startIndex = InStr(txtSearch, aNode.GetAttribute(rptRuleProp_KeyWord), CompareMethod.Text)
                keyWordLen = Len(aNode.GetAttribute(rptRuleProp_KeyWord))
                If startIndex = 0 Then Continue For
                ' InStr is 1-based and Select is 0-based, so 1 is taken off, along with the shift
                ' collected in red from earlier keywords.
                rtx.Select(startIndex - 1 - red, keyWordLen)
                R2 = 0
                ' If the control gives back a selection of another length, the length is cut by
                ' the difference and half of it is added to red. Example: asked for 4 and got 6,
                ' so R2 is 2, the length is set to 2 and red grows by 1.
                If rtx.SelectionLength <> keyWordLen Then
                    R2 = rtx.SelectionLength - keyWordLen
                    rtx.SelectionLength = keyWordLen - R2
                    red = (red + R2 / 2)     ' 改变颜色会增加被选中字符串长度
                End If
                ' The attributes are strings converted to Integer on the fly. A value outside 0 to
                ' 255 raises ArgumentException, which shows ruleDesc as plain text; a non-numeric
                ' value falls to the last handler.
                rtx.SelectionColor = Color.FromArgb(aNode.GetAttribute(rptRuleProp_SRed), _
                                        aNode.GetAttribute(rptRuleProp_SGre), _
                                        aNode.GetAttribute(rptRuleProp_SBlu))
                If R2 > 0 Then
                    rtx.SelectionLength = Len(txtSearch)
                    rtx.SelectionFont = rtx.Font
                End If
                rtx.SelectionLength = 0
            Next
        Catch err As Xml.XmlException
            rtx.Rtf = ruleDesc
            Exit Sub
        Catch eArg As ArgumentException
            rtx.Text = ruleDesc
            Exit Sub
        Catch exp As Exception
            Call ErrorControl.EchoError(-1, exp.Message)
            Exit Sub
        Finally
            xmlDoc = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Walks the rows in order and joins the column 2 values of checked rows with
    ''' g_strCharSeparate, and their column 1 names with g_strCharSeparateDispRaw. Example: rows 0
    ''' and 2 checked gives id0, separator, id2. With nothing checked, errMsg is set and "" is
    ''' returned.
    ''' </summary>
    Public Function GetRuleProp_Tids(ByRef grd As MyGrid, ByRef tNames As String, _
                                     ByRef errMsg As String) As String
        Dim strTids As String
        Dim i As Integer
        tNames = ""
        strTids = ""
        For i = 0 To grd.RowCount - 1 Step 1
            If grd.Checked(i) = True Then
                If Len(strTids) > 0 Then
                    strTids = strTids + g_strCharSeparate
                    tNames = tNames + g_strCharSeparateDispRaw
                End If
                strTids = strTids + grd.Text(i, 2)
                tNames = tNames + grd.Text(i, 1)
            End If
        Next
        If Len(strTids) = 0 Then
            errMsg = ResourceControl.LoadResString(errMsg_PleaseSelectTask)
        End If
        GetRuleProp_Tids = strTids
    End Function
    Public Sub SetForm_RuleTasks(ByVal rule_tNames As String, _
                                 ByRef wfTasks As cWfTasks, ByRef grd As MyGrid)
        grd.ClearCols()
        grd.AddCol(ResourceControl.LoadResString(dBOuterCol_TaskTName, dBOuterCol_TaskTNameExpl), grd.Width - 120)
        ' The zero-width second column keeps the task id out of sight.
        grd.AddCol("", 0)
        grd.ChkMultiSelect = True
        grd.MultiSelectChecked = True
        grd.RowCount = wfTasks.Count
        Dim arT As cWfTask
        Dim ii As Integer, i As Integer, tmpArr As String()
        Dim tCounter As Integer, tLen As Integer
        Dim blnAdd As Boolean   ' 需要Add状态
        ' Tasks named in rule_tNames fill the top rows in that order and are checked. A name
        ' missing from wfTasks still takes up its row index.
        If Len(rule_tNames) > 0 Then
            tmpArr = Split(rule_tNames, g_strCharSeparateDispRaw)
            For i = 0 To UBound(tmpArr)
                arT = wfTasks.Item(tmpArr(i))
                If Not arT Is Nothing Then
                    grd.SetRow(i, arT.TName, arT.TId)
                    grd.Checked(i) = True
                End If
            Next
        End If
        ' After the loop, i equals the number of names, or 0 when rule_tNames is empty, so the
        ' remaining tasks start right after the listed ones.
        tLen = i
        blnAdd = True
        tCounter = wfTasks.Count
        ' Example: tasks A to E with rule names B and D give rows B, D (checked), then A, C, E.
        ' The loop stops once the row count reaches wfTasks.Count.
        For ii = 0 To tCounter - 1
            arT = wfTasks.Item(ii)
            If Len(rule_tNames) > 0 Then
                blnAdd = Not PubFunc.ItemExists(arT.TName, rule_tNames, g_strCharSeparateDispRaw)
            End If
            If blnAdd Then
                tLen = tLen + 1
                grd.SetRow(tLen - 1, arT.TName, arT.TId)
                If tLen = tCounter Then Exit For
            End If
            arT = Nothing
        Next
    End Sub

    ''' <summary>
    ''' 打开frmDgn_Exp编辑表达式
    ''' </summary>
    Public Function InputExp(ByRef exp As String, Optional ByRef expIsFld As Boolean = False, _
                                    Optional ByRef expType As Enum_ExpDataType = Enum_ExpDataType.实到数, Optional ByVal useFor As Enum_esExpUseFor = Enum_esExpUseFor.基础过滤, _
                                    Optional ByVal typeRequried As Enum_ExpDataType = Enum_ExpDataType.逻值 Or Enum_ExpDataType.实到数, _
                                    Optional ByVal sourceTables As String = "", _
                                    Optional ByVal hostRtId As String = "", _
                                    Optional ByVal formTitle As String = "", _
                                    Optional ByVal createOnly As Boolean = False, _
                                    Optional ByVal caxDocType As Integer = 0, _
                                    Optional ByVal caxXmlStr As String = "", _
                                    Optional ByVal enumXml As String = "") As Boolean
        ' Returns True only when the editor reports success. The ByRef arguments go to the editor
        ' so it can change them, and any error is shown and gives False.
        On Error GoTo L1


        Dim frm_Exp As frmDgn_Exp
        frm_Exp = New frmDgn_Exp()
        If frm_Exp.ShowAndReturn(exp, expIsFld, expType, useFor, typeRequried, sourceTables, _
                             hostRtId, formTitle, createOnly, caxDocType, caxXmlStr, enumXml) Then
            InputExp = True
        End If
L0:
        frm_Exp = Nothing
        Exit Function
L1:
        InputExp = False
        Call ErrorControl.EchoError(Err().Number, Err().Description, Gen_PromptText(ExpEditBox_TMS_MN_CODE))
        Resume L0
    End Function

End Module
