' Exports one or more templates to a chosen folder, either spreadsheet templates (cTmp) or word
' templates (ESTmpWord). The caller passes one id or a comma-separated list through ShowAndReturn.
' Loading fills the combo with both kinds and builds a dependency grid with TmpDepend, which walks
' dependencies recursively and visits each id once. On OK, cmdOk_Click queues the ids. For each
' one it creates a folder named after the template and builds a Description element from TmpSpec
' or TmpWordSpec, covering the template and its checked dependencies. It then adds workflow actor
' names, encrypts the XML and writes it to a file. m_oXml is a scratch document shared by every
' builder, and m_sTruePath must be set before a builder runs because the builders write files
' under it.
Option Compare Text
Option Strict Off
Option Explicit On

Imports CLDBCommon.DBTypeConst
Imports ESCore.ModuleBase.Consts.DB
Imports System.Collections.Generic


Friend Class frmDgn_TmpExport
	Inherits BaseDialogForm
	'导出模板
	
	'对话框
	Private cstH0 As Integer = 272 * ResourceControl.m_fDpi
	''' <summary>
	''' Expanded height, used while the result area is shown. cstH0 above is the collapsed height,
	''' and both are scaled by the DPI factor.
	''' </summary>
	Private cstH1 As Integer = 501 * ResourceControl.m_fDpi
	''' <summary>
	''' Toggled by cmdMore_Click; cmdOk_Click forces it to True so the export log is visible.
	''' </summary>
	Private m_bFormExpand As Boolean
	''' <summary>
	''' Starts as the caller's folder and is replaced by txtDir when OK is pressed. It is handed
	''' back through ShowAndReturn's ByRef path only on OK.
	''' </summary>
	Private m_sPath As String
	''' <summary>
	''' Set only when a single id is passed; for a comma list, m_sRtIds is filled instead and this
	''' stays empty.
	''' </summary>
	Private m_sRtId As String
    ''' <summary>
    ''' 多个Id
    ''' </summary>
    ''' <remarks></remarks>
    Private m_sRtIds As String()
	
	''' <summary>
	''' Scratch document for every XML fragment. Each LoadXml replaces its root, but AppendChild
	''' first moves the previous root into the detached spec element, so fragments already collected
	''' survive the next load.
	''' </summary>
	Private m_oXml As New Xml.XmlDocument
	'导出的文件夹
	
	'模板
	Private m_oTmps As New cTmps
	''' <summary>
	''' Repository for spreadsheet templates; it is connected in InitTmpList and used for lookups,
	''' dependency walks and template file export.
	''' </summary>
	Private m_oRtRepo As New cTmpRepo
    ''' <summary>
    ''' Filled in InitTmpList; IsWordTmp classifies an id by whether it is a key of this collection.
    ''' </summary>
    Private m_oWordTmps As New ESTmpWords
    Private m_oWordRepo As New ESTmpWordRepo
    ''' <summary>
    ''' Supplies the print-property XML that TmpSpec adds for each spreadsheet template.
    ''' </summary>
    Private m_oPrtPropRepo As New ESSheetPropRepo
	
	''' <summary>
	''' Per-template output folder (chosen path plus template name), reset for each id in the
	''' cmdOk_Click loop before any builder writes into it.
	''' </summary>
	Private m_sTruePath As String
	
	Private m_sLocPath As String = ""
	''' <summary>
	''' If rtId contains a comma it is split, so "12,15" gives m_sRtIds = {"12","15"} and
	''' multi-export mode. Otherwise it is kept as the single preselected id.
	''' </summary>
	Public Function ShowAndReturn(ByVal rtId As String, ByRef path As String) As DialogResult
		If rtId.Contains(",") Then
			m_sRtIds = rtId.Split(","c)
		Else
			m_sRtId = rtId
		End If
		m_sPath = path
		' Blocks until the dialog closes. Cancel or close leaves the caller's path untouched.
		ShowAndReturn = ShowDialog()
		If ShowAndReturn = DialogResult.OK Then
			path = m_sPath
		End If
	End Function
	
	Private Sub cboTmp_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cboTmp.SelectedIndexChanged
		'获取所依赖的模板
		
		grdDepend.Rows.Clear()
		
		' The selected id seeds the visited list, so the root is never listed as its own
		' dependency and cycles back to it stop.
		Dim rtIds As String = CType(cboTmp.ItemData, String)
		' The root id is also passed as rootRtId, so every row records which export it belongs to
		' in column 4.
		TmpDepend(CType(cboTmp.ItemData, String), rtIds, CType(cboTmp.ItemData, String))
		
		' Reapplies the current automatic check rule to the rows just built.
		Call SelectDepend()
	End Sub
	
	''' <summary>
	''' Any id not loaded as a word template is treated as a spreadsheet template.
	''' </summary>
	Private Function IsWordTmp(ByVal rtId As String) As Boolean
		Return m_oWordTmps.ContainsKey(rtId)
	End Function
	
	''' <summary>
	''' Entry point of the dependency walk at level 0; rtIds is the running comma list of ids
	''' already seen, shared across the whole recursion.
	''' </summary>
	Private Sub TmpDepend(ByVal rtId As String, ByRef rtIds As String, Optional ByVal rootRtId As String = "")
		'获取一个模板所依赖的所有模板
		If IsWordTmp(rtId) Then
			TmpDependWord(rtId, 0, rtIds, rootRtId)
		Else
			TmpDependRt(rtId, 0, rtIds, rootRtId)
		End If
	End Sub
	
	''' <summary>
	''' Adds one grid row per new direct dependency of a word template, then recurses into it.
	''' tmpstr holds colon-separated ids and layerstr holds comma-separated display names, paired by
	''' index.
	''' </summary>
	Private Sub TmpDependWord(ByVal rtId As String, ByVal dependLevel As Integer, ByRef rtIds As String, Optional ByVal rootRtId As String = "")
		Dim oTmp As New ESTmpWord
		Dim tmps As String()
		Dim dependOn As String()
		Dim dependOnExpLev As String()
		Dim i As Integer
		
		i = 0
        oTmp = m_oWordRepo.GetOne(rtId, CESEnum_KeyName.ByPrimaryKey)
        If oTmp Is Nothing Then
            ' This routine has no handler, so a missing template raises straight to the caller.
            Err.Raise(m_oWordRepo.ErrNumber, , m_oWordRepo.ErrDescription)
        End If
        Dim tmpstr As String = ""
        Dim layerstr As String = ""
        If Not m_oWordRepo.GetDependTmps(oTmp, tmpstr, layerstr) Then
            Err.Raise(m_oWordRepo.ErrNumber, , m_oWordRepo.ErrDescription)
        End If
        ' No dependencies: nothing is added.
        If tmpstr = "" Then Exit Sub
        tmps = Split(tmpstr, ":")
        dependOnExpLev = Split(layerstr, ",")

        ReDim dependOn(0)

        ' First pass: every new id is registered in rtIds before any recursion, so a sibling
        ' reached again deeper down is not listed twice. With rtIds "5" and tmpstr "7:9:5", rtIds
        ' becomes "5,7,9" and dependOn becomes {0,0,1}.
        For i = 0 To UBound(tmps)
            ReDim Preserve dependOn(i)
            ' Wrapping both sides in commas makes the match exact: ",17,3," does not contain
            ' ",7,".
            If InStr(1, "," & rtIds & ",", "," & tmps(i) & ",") <= 0 Then
                PubFunc.AppItemToList(tmps(i), rtIds, ",", False)
                dependOn(i) = 0
            Else
                dependOn(i) = 1
                '已经存在
            End If
        Next i

        ' Second pass: only ids marked 0 get a row and are expanded one level deeper. The
        ' recursion continues through TmpDependRt for every kind of dependency.
        For i = 0 To UBound(tmps)
            If dependOn(i) = 0 Then
                Call AddExportDepend(dependOnExpLev(i), dependLevel, tmps(i), rootRtId)
                TmpDependRt(tmps(i), dependLevel + 1, rtIds, rootRtId)
            End If
        Next i
	End Sub
	
	''' <summary>
	''' Same two-pass walk as TmpDependWord, but for spreadsheet templates. An id that isn't found
	''' ends this branch quietly. Other errors are shown here rather than raised, so rows added
	''' before the failure remain.
	''' </summary>
	Private Sub TmpDependRt(ByVal rtId As String, ByVal dependLevel As Integer, ByRef rtIds As String, Optional ByVal rootRtId As String = "")
		'获取一个模板所依赖的所有模板
		On Error GoTo ErrorHandler
		
		Dim oTmp As New cTmp
		Dim tmps As String()
		Dim dependOn As String()
        Dim dependOnExpLev As String()
		Dim i As Integer
		
		i = 0
        oTmp = m_oRtRepo.GetOne(rtId, CESEnum_KeyName.ByPrimaryKey)
        If oTmp Is Nothing Then
            Exit Sub
        End If
		
        Dim tmpstr As String = ""
        Dim layerstr As String = ""
        If Not m_oRtRepo.GetDependTmps(oTmp, tmpstr, layerstr) Then
            Err.Raise(m_oRtRepo.ErrNumber, , m_oRtRepo.ErrDescription)
        End If

        If tmpstr = "" Then
            Exit Sub
        End If

        tmps = Split(tmpstr, ":")
        dependOnExpLev = Split(layerstr, ",")

        ReDim dependOn(0)

        For i = 0 To UBound(tmps)
            ReDim Preserve dependOn(i)
            If InStr(1, "," & rtIds & ",", "," & tmps(i) & ",") <= 0 Then

                PubFunc.AppItemToList(tmps(i), rtIds, ",", False)
                dependOn(i) = 0
            Else
                dependOn(i) = 1
                '已经存在
            End If
        Next i

        For i = 0 To UBound(tmps)
            If dependOn(i) = 0 Then
                Call AddExportDepend(dependOnExpLev(i), dependLevel, tmps(i), rootRtId)
                TmpDependRt(tmps(i), dependLevel + 1, rtIds, rootRtId)
            End If
        Next i
		
ErrorExit: 
		oTmp = Nothing
		Exit Sub
		
ErrorHandler: 
		Call ErrorControl.EchoError(Err.Number, Err.Description, Me.Text)
		Resume ErrorExit
	End Sub
	
	''' <summary>
	''' CInt of the check state turns Unchecked (0) into False and any other state into True. The
	''' same flag drives both option buttons and the grid's checkbox mode.
	''' </summary>
	Private Sub chkDepend_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkDepend.CheckStateChanged
		'当选择依赖的时候设置依赖类型的可用性
		
		_optDepend_0.Enabled = CInt(chkDepend.CheckState)
		_optDepend_1.Enabled = _optDepend_0.Enabled
		grdDepend.MultiSelect = _optDepend_0.Enabled
        grdDepend.MultiSelectChecked = _optDepend_0.Enabled

        ' The grid can only be used while dependency export is on; the first column's width is
        ' adjusted with the mode.
        If grdDepend.MultiSelectChecked Then
            grdDepend.Columns(0).Width = 40
            grdDepend.Enabled = True
        Else
            grdDepend.Columns(0).Width = 44
            grdDepend.Enabled = False
        End If
		
		Call SelectDepend()
		
	End Sub
	
	''' <summary>
	''' Sets the grid checks from the chosen option. Option 0 checks only rows whose level (column
	''' 2) is 0, that is direct dependencies. Option 1 checks every row. When dependency export is
	''' off, checks are left alone because cmdOk_Click ignores them.
	''' </summary>
	Private Sub SelectDepend()
		'选择依赖
		Dim i As Integer
		
		If grdDepend.RowCount = 0 Then Exit Sub
		If chkDepend.Checked Then
			For i = 0 To grdDepend.RowCount - 1
				If _optDepend_0.Checked Then
                    grdDepend.Checked(i) = grdDepend.Text(i, 2) = 0
				Else
                    grdDepend.Checked(i) = True
				End If
			Next 
		End If
	End Sub
	
	Private Sub cmdBrowse_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdBrowse.Click
		'选择文件夹
        Dim oFind As Ocx11.ESFolderBrowserDialog
		' Prefills the text box with the saved default folder, then opens the browser there. If
		' the dialog is cancelled, the default stays in the box.
		Dim sPath As String = SettingXmlHelper.GetDftPath(CESEnum_pathType.ExportTmpPath)
		
		If sPath <> "" Then
			txtDir.Text = sPath
		End If
		
        oFind = New Ocx11.ESFolderBrowserDialog
		oFind.DirectoryPath = sPath
		If oFind.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
			txtDir.Text = oFind.DirectoryPath
		End If
	End Sub
	
	''' <summary>
	''' Switches between the collapsed and expanded heights and swaps the button caption to match.
	''' </summary>
	Private Sub cmdMore_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdMore.Click
		'扩展按钮
		m_bFormExpand = Not m_bFormExpand
		If m_bFormExpand Then
            Me.Height = cstH1
            cmdMore.Text = ResourceControl.LoadResString(5395)
		Else
            Me.Height = cstH0
            cmdMore.Text = ResourceControl.LoadResString(5396)
		End If
	End Sub
	
	Private Sub cmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOk.Click
		'导出
		Dim tmp As New cTmp
		Dim wordTmp As New ESTmpWord
		Dim oSpec As Xml.XmlElement
		
		On Error GoTo ErrorHandler
		
		' The folder from the text box is required; an empty value stops here before anything is
		' written.
		m_sPath = txtDir.Text
        If m_sPath = "" Then
            Call ErrorControl.EchoMsg(ResourceControl.LoadResString(5397), ResourceControl.LoadResString(5398))
            Exit Sub
        End If

        ' Saved as the default before the export starts, so it is kept even if the export later
        ' fails.
        SettingXmlHelper.SetDftPath(CESEnum_pathType.ExportTmpPath, m_sPath)
		
		If Not System.IO.Directory.Exists(m_sPath) Then
			System.IO.Directory.CreateDirectory(m_sPath)
		End If
		
		'删除上次的记录
		grdResult.RowCount = 0
		
		'扩展结果
		If Not m_bFormExpand Then
            ' Forces the expanded layout so the log in grdResult can be seen while the export
            ' runs.
            Call cmdMore_Click(cmdMore, New System.EventArgs())
		End If
		
		Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
		' Disabled during the export and re-enabled only at ErrorExit, which every path reaches.
		cmdOk.Enabled = False
		
		Dim encryptStr As String
		Dim descript As String
		
		Dim rtId As String
		Dim rtIds As New Generic.Queue(Of String)
		Dim rtName As String
		Dim isWord As Boolean
		' Multi mode exports the ids passed in; single mode exports the combo's current item.
		If Not m_sRtIds Is Nothing Then
			For Each rtId In m_sRtIds
				rtIds.Enqueue(rtId)
			Next
        Else
            rtIds.Enqueue(CStr(cboTmp.ItemData))
		End If
		
        Dim i As Integer
        Dim j As Integer
		Dim rec As Xml.XmlElement
		Dim ron As Xml.XmlNodeList
		Dim userRepo As ESUserRepo
		Dim users As Generic.List(Of ESUser)
		Dim ids As String
		Dim names As String
		Dim xmlPath As String
		
        Dim descriptXml As Xml.XmlElement
		' One folder, one encrypted XML file and any data workbooks are produced per queued id.
		While rtIds.Count > 0
			rtId = rtIds.Dequeue
			isWord = IsWordTmp(rtId)
			If isWord Then
				wordTmp = m_oWordRepo.GetOne(rtId, CESEnum_KeyName.ByPrimaryKey, True, "", True)
				If wordTmp Is Nothing Then
					Err.Raise(m_oWordRepo.ErrNumber, , m_oWordRepo.ErrDescription)
				End If
				rtName = wordTmp.Name
			Else
				tmp = m_oRtRepo.GetOne(rtId, CESEnum_KeyName.ByPrimaryKey)
				If tmp Is Nothing Then
					Err.Raise(m_oRtRepo.ErrNumber, , m_oRtRepo.ErrDescription)
				End If
				rtName = tmp.Name
			End If
			' Avoids a doubled separator: "C:\Out" and "C:\Out\" both give "C:\Out\Name". The
			' template name goes through ReplaceFileName before being used as a folder name.
			m_sTruePath = m_sPath & IIf(Microsoft.VisualBasic.Right(m_sPath, 1) = "\", "", "\") & ModPubFunc.ReplaceFileName(rtName)

			If Not System.IO.Directory.Exists(m_sTruePath) Then
				System.IO.Directory.CreateDirectory(m_sTruePath)
			End If
			
			xmlPath = m_sTruePath & "\" & ModPubFunc.ReplaceFileName(rtName) & ".xml"
			
			'生成一个XML文件
			descriptXml = m_oXml.CreateElement("Description")
			' CStr of the CheckState enum stores its numeric value, such as "1" when checked.
			descriptXml.SetAttribute("exportData", CStr(chkData.CheckState))
			
			If isWord Then
				oSpec = TmpWordSpec(wordTmp)
			Else
				oSpec = TmpSpec(tmp)
			End If
			' A Nothing spec means the builder has already reported an error. Jumping to ErrorExit
			' abandons the remaining queued ids and skips the completion message.
			If oSpec Is Nothing Then
				GoTo ErrorExit
			Else
				descriptXml.AppendChild(oSpec)
			End If
			'依赖
			If chkDepend.Checked Then
				j = 0
				For i = 0 To grdDepend.RowCount - 1
					If grdDepend.Checked(i) Then
						' A row with a root id belongs only to that root's export, so in multi
						' mode each template carries just the dependencies found under it.
						If grdDepend.Text(i, 4) <> "" AndAlso grdDepend.Text(i, 4) <> rtId Then
							Continue For
						End If
						' Both are cleared so a failed lookup cannot reuse the object from the
						' previous row.
						tmp = Nothing
						wordTmp = Nothing
						isWord = IsWordTmp(grdDepend.Text(i, 3))
						If isWord Then
							wordTmp = m_oWordRepo.GetOne(grdDepend.Text(i, 3), CESEnum_KeyName.ByPrimaryKey, True, "", True)
							If wordTmp Is Nothing Then
								Err.Raise(m_oWordRepo.ErrNumber, , m_oWordRepo.ErrDescription)
							End If
						Else
							tmp = m_oRtRepo.GetOne(grdDepend.Text(i, 3), CESEnum_KeyName.ByPrimaryKey)
							If tmp Is Nothing Then
								Err.Raise(m_oRtRepo.ErrNumber, , m_oRtRepo.ErrDescription)
							End If
						End If
						' j numbers the exported dependencies in the log, and the heading line is
						' written once before the first one.
						j = j + 1
						If j = 1 Then
							Call AddExportResult(ResourceControl.LoadResString(5399))
						End If
						If IsWordTmp(grdDepend.Text(i, 3)) Then
							Call AddExportResult(Space(4) & j & ". " & wordTmp.RtName)
							oSpec = TmpWordSpec(wordTmp)
						Else
							Call AddExportResult(Space(4) & j & ". " & tmp.RtName)
							oSpec = TmpSpec(tmp)
						End If
						If oSpec Is Nothing Then
							GoTo ErrorExit
						Else
							descriptXml.AppendChild(oSpec)
						End If
					End If
				Next i
			End If
			
			If descriptXml Is Nothing Then
				GoTo ErrorExit
			End If
			
			userRepo = New ESUserRepo
			
			ids = ""
			names = ""
            userRepo.Connect(g_newConnState)
			' Each workflow node's actorId value is used as an id filter for the user list. The
			' matching user names are joined with commas into actorNames, so the file carries
			' names beside the ids.
			ron = descriptXml.SelectNodes("/Description/Workflow/Wf/Node")
			If Not ron Is Nothing Then
				For Each rec In ron
					ids = rec.GetAttribute("actorId")
					If String.IsNullOrEmpty(ids) Then Continue For

					users = userRepo.GetList("", 0, -1, "", False, ids)

					names = ""
                    For i = 0 To users.Count - 1
						PubFunc.AppItemToList(users(i).Name, names, ",", False)
                    Next i

                    rec.SetAttribute("actorNames", names)
				Next rec
			End If
			
			' The whole Description element, including dependency specs, is serialized and
			' encrypted with a fixed key before writing.
			descript = descriptXml.OuterXml
			encryptStr = ModEncrypt.EncryptMessage(descript, "企业智能化工作平台的企业")
			
			' File number 1 opened for Output creates or overwrites the file, which receives the
			' encrypted text as one line.
			FileOpen(1, xmlPath, OpenMode.Output)
			PrintLine(1, encryptStr)
			FileClose(1)
            ' If an AutoId folder exists under the login work directory, it is merged into this
            ' template's AutoId folder with overwrite, and moving it leaves nothing behind for the
            ' next template.
            If FileIO.FileSystem.DirectoryExists(g_newConnState.loginInfo.workDir & "\AutoId") Then
                If FileIO.FileSystem.DirectoryExists(m_sTruePath & "\AutoId") = False Then
                    FileIO.FileSystem.CreateDirectory(m_sTruePath & "\AutoId")
                End If
                FileIO.FileSystem.MoveDirectory(g_newConnState.loginInfo.workDir & "\AutoId", m_sTruePath & "\AutoId", True)
            End If
		End While
		'添加记录
		Call ErrorControl.EchoMsg(ResourceControl.LoadResString(5400))
		
		
' Reached both on success and after errors. It restores the cursor and OK button, then unlocks and
' shows the results tab.
ErrorExit: 
		tmp = Nothing
		wordTmp = Nothing
		descriptXml = Nothing
		oSpec = Nothing
		Me.Cursor = System.Windows.Forms.Cursors.Arrow
		cmdOk.Enabled = True
		
		'强制转换到导出结构的页
		SSTab1.TabPages(1).Enabled = True
		SSTab1.SelectedIndex = 1
		Exit Sub
		
ErrorHandler: 
		Call ErrorControl.EchoError(Err.Number, Err.Description, Me.Text)
		Resume ErrorExit
	End Sub
	
	''' <summary>
	''' Appends one log row. DoEvents lets the grid repaint during a long export, and it also
	''' processes any other pending window messages.
	''' </summary>
	Private Sub AddExportResult(ByVal resultDesc As String, Optional ByVal result As String = "")
		'添加导出日志
		
        grdResult.RowCount = grdResult.RowCount + 1
        grdResult.SetRow(grdResult.RowCount - 1, resultDesc, result)
		System.Windows.Forms.Application.DoEvents()
	End Sub
	
	
	''' <summary>
	''' Adds a dependency row indented four spaces per level, so level 2 gets eight spaces. The row
	''' holds name, level, id and root id, which SelectDepend and cmdOk_Click read as columns 2, 3
	''' and 4.
	''' </summary>
	Private Sub AddExportDepend(ByVal rtName As String, ByRef dependLevel As Integer, ByVal rtId As String, Optional ByVal dependRtId As String = "")
		'添加依赖
		Dim prifix As String = ""
        For i As Integer = 1 To dependLevel
            prifix = prifix & Space(4)
        Next
        grdDepend.RowCount = grdDepend.RowCount + 1
        grdDepend.SetRow(grdDepend.RowCount - 1, prifix & rtName, dependLevel, rtId, dependRtId)
     
	End Sub
	
	
	''' <summary>
	''' Builds a tmp element for one spreadsheet template. Its children are added in this order: the
	''' template XML, print properties, sheets, the workflow if present, tables, views if any,
	''' rules, and, when the feature level is 2 or higher, parameters. Along the way it writes the
	''' template file and, optionally, data and AutoId workbooks under m_sTruePath. Returns Nothing
	''' after reporting any error.
	''' </summary>
	Private Function TmpSpec(ByVal oTmp As cTmp) As Xml.XmlElement
		'导出一个模板(模板ID,模板数据表ID,模板数据表字段ID,过滤ID,周期过滤ID)
		Dim oSpec As Xml.XmlElement
		Dim oXml As Xml.XmlElement
		Dim oXms As Xml.XmlElement
		
		Dim oView As ESDBView
		Dim oViews As ESDBViews
		
		Dim oWf As cWorkflow = New cWorkflow
		Dim oWfRepo As cWorkflowRepo = New cWorkflowRepo
		Dim oTabRepo As ESRtTableRepo = New ESRtTableRepo
		Dim oRuleRepo As cRuleBaseRepo = New cRuleBaseRepo
		Dim xml As String
		Dim xmls As String
		Dim i As Integer
		Dim oTab As ESRtTable
		Dim strXml As String = Nothing
		Dim oTabs As ESRtTables = New ESRtTables
		Dim oRules As cRules = New cRules
		Dim oViewRepo As ESDBViewRepo
		Dim oTmpRepo As cTmpRepo
		Dim rootViewIds As String
		Dim oViewsXml As Xml.XmlElement
		Dim viewsXml As String = ""
		Dim sTablesXml As String = ""
		
		Dim oFilts As CESType_FilterRule = New CESType_FilterRule
		Dim oGetAll As ESMbCore.EsMbFuncs = New ESMbCore.EsMbFuncs
		
		Dim sParams As String
		Dim oParams As Xml.XmlElement
		Dim sFilePath As String
		
		On Error GoTo ErrorHandler
		
		xml = oTmp.ToXml(m_sTruePath)
		' An empty template XML returns Nothing without a message, and the caller then abandons
		' the export.
		If xml = "" Then GoTo ErrorExit
		
		oSpec = m_oXml.CreateElement("tmp")
		oSpec.SetAttribute("name", oTmp.RtName)
		
		m_oXml.LoadXml(xml)
		oXml = m_oXml.DocumentElement
		oSpec.AppendChild(oXml)
        ' Print properties are loaded by template id with a second argument of 0, and their XML
        ' becomes the next child.
        m_oPrtPropRepo.Init(oTmp.RtId, 0)
        m_oPrtPropRepo.Load()
        m_oXml.LoadXml(m_oPrtPropRepo.Prop)
        oSpec.AppendChild(m_oXml.DocumentElement)
		'添加记录
        AddExportResult(ResourceControl.LoadResString(5401))
		
		'导出文件
		sFilePath = m_sTruePath & "\" & ModPubFunc.ReplaceFileName(oTmp.RtName)
        ' The repository writes the template file to this base path in the configured spreadsheet
        ' format.
        If Not m_oRtRepo.GetTmpFile(oTmp.RtId, sFilePath, "", g_oEMnew.xlFileFormat) Then
			Err.Raise(m_oRtRepo.ErrNumber,  , m_oRtRepo.ErrDescription)
        End If
        AddExportResult(ResourceControl.LoadResString(5402), ResourceControl.LoadResString(5403))
		
		'工作表
		If Not m_oRtRepo.GetSheets(oTmp) Then Err.Raise(m_oRtRepo.ErrNumber, , m_oRtRepo.ErrDescription)
		
		xmls = oTmp.Sheets.ToXml(True)
		m_oXml.LoadXml(xmls)
		oXml = m_oXml.DocumentElement
		oSpec.AppendChild(oXml)
        AddExportResult(ResourceControl.LoadResString(5404), ResourceControl.LoadResString(5405))
		
		'工作流
        oWfRepo.Connect(g_newConnState)
		' hasWf records 0 or 1 so the file states whether a Workflow child follows.
		If Not oWfRepo.HasWorkflow(oTmp.RtId) Then
			oSpec.SetAttribute("hasWf", 0)
		Else
			oWf = oWfRepo.GetOne(oTmp.RtId, False, True)
			If oWf Is Nothing Then Err.Raise(oWfRepo.ErrNumber, , oWfRepo.ErrDescription)
			
			oSpec.SetAttribute("hasWf", 1)
			
            If Not oWf.ToXml(strXml) Then Err.Raise(oWf.ErrNumber, , oWf.ErrDescription)
            m_oXml.LoadXml(strXml)
            oXml = CType(m_oXml.DocumentElement, Xml.XmlElement)
            oSpec.AppendChild(oXml)
			
            AddExportResult(ResourceControl.LoadResString(5406), ResourceControl.LoadResString(5407))
		End If
		
		oTabRepo.Connect(g_newConnState)
        oTabs = oTabRepo.GetAll(oTmp.RtId, True, False, True)
		If oTabs Is Nothing Then Err.Raise(oTabRepo.ErrNumber, , oTabRepo.ErrDescription)
		
		oXml = m_oXml.CreateElement("Tables")
		
		If oTabs.Count > 0 Then
            AddExportResult(ResourceControl.LoadResString(5408), ResourceControl.LoadResString(5409))
            For i = 0 To oTabs.Count - 1
				oTab = oTabs.Item(i)
				If Not oTab.ToXml(sTablesXml) Then Err.Raise(oTab.ErrNumber, , oTab.ErrDescription)
				m_oXml.LoadXml(sTablesXml)
				oXms = CType(m_oXml.DocumentElement, Xml.XmlElement)
				
				' CStr of a Boolean gives "True" or "False". Data is flagged only when data export
				' is checked and the table has fields.
				oXms.SetAttribute("hasData", CStr(chkData.Checked And (oTab.Fields.Count > 0)))
				
				oXml.AppendChild(oXms)
                AddExportResult(Space(4) & i & ". " & oTab.Name, ResourceControl.LoadResString(5410))
            Next i
			oSpec.AppendChild(oXml)
			' Data and AutoId workbooks are written only when there is at least one table and the
			' data box is checked.
			If chkData.Checked Then
				'导出数据,默认不导出控件(ESBuildActiveX,字段ID,map,数据存储位置)
				
				Call ExportExl(oTabs, oTmp.RtName, oTmp.RtId)
				
				'导出数据的ID.
				Call ExportAutoId(oTabs, oTmp.RtName)
			End If
		End If
		
		oViewRepo = New ESDBViewRepo
		oTmpRepo = New cTmpRepo
        oTmpRepo.Connect(g_newConnState)
        oViewRepo.Connect(g_newConnState)
		' GetDependViews returns an id list; an empty list means no Views element is added.
		rootViewIds = oTmpRepo.GetDependViews(oTmp.RtId)
		If Not String.IsNullOrEmpty(rootViewIds) Then
            oViews = oViewRepo.GetAll(rootViewIds)
            oViewsXml = m_oXml.CreateElement("Views")
            For i = 0 To oViews.Count - 1
                oView = oViews.Item(i)
                oView.ToXml(viewsXml)
                m_oXml.LoadXml(viewsXml)
                oXml = CType(m_oXml.DocumentElement, Xml.XmlElement)
                oViewsXml.AppendChild(oXml)
            Next
            oSpec.AppendChild(oViewsXml)
        End If
		
		oRuleRepo.Connect(g_newConnState)
		' Rules are fetched for all custom rule types, restricted to this template's id.
		oFilts.SuperRuleType = CustRuleType.RULE_ALL_CUST
		oFilts.rtIds = oTmp.RtId
		oRules = oRuleRepo.GetAll(oFilts)
		If oRules Is Nothing Then Err.Raise(oRuleRepo.ErrNumber, , oRuleRepo.ErrDescription)
		
		Dim sFiltXml As String = ""
		If Not oRuleRepo.ToXml(oRules, sFiltXml) Then Err.Raise(oRuleRepo.ErrNumber, , oRuleRepo.ErrDescription)
		m_oXml.LoadXml(sFiltXml)
		oXml = m_oXml.DocumentElement
		oSpec.AppendChild(oXml)
        AddExportResult(ResourceControl.LoadResString(5411), ResourceControl.LoadResString(5412))

		'添加记录
        If DMConst.g_iFeature >= 2 Then
            oGetAll.Connect(g_newConnState)
            oGetAll.InitWhere(oTmp.RtId)
            If Not oGetAll.GetAll() Then Err.Raise(oGetAll.ErrNumber, , oGetAll.ErrDescription)

            sParams = ""
            If Not oGetAll.ToXml2(sParams) Then Err.Raise(oGetAll.ErrNumber, , oGetAll.ErrDescription)
            ' An empty parameter string adds no element and no log line.
            If sParams <> "" Then
                m_oXml.LoadXml(sParams)
                oParams = m_oXml.DocumentElement
                oSpec.AppendChild(oParams)

                AddExportResult(ResourceControl.LoadResString(5413), ResourceControl.LoadResString(5414))
            End If
        End If


		' The return value is assigned before ErrorExit clears the local oSpec, so clearing the
		' local does not affect what is returned.
		TmpSpec = oSpec
		
ErrorExit: 
		oSpec = Nothing
		oXml = Nothing
		oXms = Nothing
		oWf = Nothing
		oTabs = Nothing
		oTab = Nothing
		oRules = Nothing
		Exit Function
		
ErrorHandler: 
		TmpSpec = Nothing
		Call ErrorControl.EchoError(Err.Number, Err.Description, Me.Text)
		Resume ErrorExit
	End Function
	
	
	''' <summary>
	''' Word-template counterpart of TmpSpec. It marks the element with type 1, adds the template's
	''' parameters, moves the template file into the folder, and adds table, word-table, view and
	''' rule XML. It adds no workflow, print properties or data workbooks.
	''' </summary>
	Private Function TmpWordSpec(ByVal oTmp As ESTmpWord) As Xml.XmlElement
		'导出一个模板(模板ID,模板数据表ID,模板数据表字段ID,过滤ID,周期过滤ID)
		Dim oSpec As Xml.XmlElement
		Dim oXml As Xml.XmlElement
		Dim oXms As Xml.XmlElement
		
		Dim oView As ESDBView
		Dim oViews As ESDBViews
		
		Dim oTabRepo As ESRtTableRepo = New ESRtTableRepo
		Dim oRuleRepo As cRuleBaseRepo = New cRuleBaseRepo
		Dim xml As String
		Dim i As Integer
		Dim oTab As ESRtTable
		Dim strXml As String = ""
		Dim oTabs As ESRtTables = New ESRtTables
		Dim oRules As cRules = New cRules
		Dim oViewRepo As ESDBViewRepo
		Dim oTmpRepo As ESTmpWordRepo
		Dim rootViewIds As String
		Dim oViewsXml As Xml.XmlElement
		
		Dim oFilts As CESType_FilterRule = New CESType_FilterRule
		
		Dim sParams As String
		Dim sFilePath As String
		
		On Error GoTo ErrorHandler
		
		xml = oTmp.ToXml(m_sTruePath)
		If xml = "" Then GoTo ErrorExit
		
		oSpec = m_oXml.CreateElement("tmp")
		oSpec.SetAttribute("name", oTmp.RtName)
        oSpec.SetAttribute("type", 1)
		
		m_oXml.LoadXml(xml)
		oXml = m_oXml.DocumentElement
		oSpec.AppendChild(oXml)
		
		'添加记录
        AddExportResult(ResourceControl.LoadResString(5415), ResourceControl.LoadResString(5416))
		
		sParams = oTmp.Params.ToXml()
		m_oXml.LoadXml(sParams)
		oXml = m_oXml.DocumentElement
		oSpec.AppendChild(oXml)
		AddExportResult(ResourceControl.LoadResString(5417), ResourceControl.LoadResString(5418))
		
		sFilePath = m_sTruePath & "\" & ModPubFunc.ReplaceFileName(oTmp.RtName) & ".doc"
		' File.Delete does nothing if the file is absent, so the move below never collides with an
		' older export.
		System.IO.File.Delete(sFilePath)
		
		' The file is moved, not copied, so it is no longer at oTmp.TmpFile after the export.
		FileIO.FileSystem.MoveFile(oTmp.TmpFile, sFilePath, True)
		
        AddExportResult(ResourceControl.LoadResString(5419), ResourceControl.LoadResString(5420))
		
		oTabRepo.Connect(g_newConnState)
        oTabs = oTabRepo.GetAll(oTmp.RtId, True, False, True)
		If oTabs Is Nothing Then Err.Raise(oTabRepo.ErrNumber, , oTabRepo.ErrDescription)
		
		oXml = m_oXml.CreateElement("Tables")
		If oTabs.Count > 0 Then
            AddExportResult(ResourceControl.LoadResString(5421), ResourceControl.LoadResString(5422))
            For i = 0 To oTabs.Count - 1
				oTab = oTabs.Item(i)
				If Not oTab.ToXml(strXml) Then Err.Raise(oTab.ErrNumber, , oTab.ErrDescription)
				m_oXml.LoadXml(strXml)
				oXms = CType(m_oXml.DocumentElement, Xml.XmlElement)
				
                ' Data is never exported for word templates, so every table is flagged "False".
                oXms.SetAttribute("hasData", CStr(False))
				
				oXml.AppendChild(oXms)
                AddExportResult(Space(4) & i & ". " & oTab.Name, ResourceControl.LoadResString(5423))
            Next i
            oSpec.AppendChild(oXml)
		End If
		
		Dim oTabView As CESType_FilterTable = New CESType_FilterTable
		Dim oGetAllTable As ESDBTablesWord
		Dim oWordTableRepo As ESDBTableWordRepo
		oTabView.rtId = oTmp.RtId
		oWordTableRepo = New ESDBTableWordRepo
		oWordTableRepo.Connect(g_newConnState)
		oGetAllTable = oWordTableRepo.GetAll(oTabView, True, False, True)
		' The word-table section is included only when the repository returns a collection.
		If Not oGetAllTable Is Nothing Then
			Dim tableXml As String = oGetAllTable.ToXml_Std
			m_oXml.LoadXml(tableXml)
			oXml = CType(m_oXml.DocumentElement, Xml.XmlElement)
			oSpec.AppendChild(oXml)
		End If
		
		'视图
		oTmpRepo = New ESTmpWordRepo
		oViewRepo = New ESDBViewRepo
		Dim sViewXml As String = ""
        oTmpRepo.Connect(g_newConnState)
        oViewRepo.Connect(g_newConnState)
		rootViewIds = oTmpRepo.GetDependViews(oTmp.RtId)
		If Not String.IsNullOrEmpty(rootViewIds) Then
            oViews = oViewRepo.GetAll(rootViewIds)
            oViewsXml = m_oXml.CreateElement("Views")
            For i = 0 To oViews.Count - 1
                oView = oViews.Item(i)
                oView.ToXml(sViewXml)
                m_oXml.LoadXml(sViewXml)
                oXml = CType(m_oXml.DocumentElement, Xml.XmlElement)
                oViewsXml.AppendChild(oXml)
            Next
            oSpec.AppendChild(oViewsXml)
        End If
		
		oRuleRepo.Connect(g_newConnState)
		oFilts.SuperRuleType = CustRuleType.RULE_ALL_CUST
		oFilts.rtIds = oTmp.RtId
		oRules = oRuleRepo.GetAll(oFilts)
		If oRules Is Nothing Then Err.Raise(oRuleRepo.ErrNumber, , oRuleRepo.ErrDescription)
		
		Dim sFiltXml As String = ""
		If Not oRuleRepo.ToXml(oRules, sFiltXml) Then Err.Raise(oRuleRepo.ErrNumber, , oRuleRepo.ErrDescription)
		m_oXml.LoadXml(sFiltXml)
		oXml = m_oXml.DocumentElement
		oSpec.AppendChild(oXml)
        AddExportResult(ResourceControl.LoadResString(5411), ResourceControl.LoadResString(5412))
		
		TmpWordSpec = oSpec
		
ErrorExit: 
		oSpec = Nothing
		oXml = Nothing
		oXms = Nothing
		oTabs = Nothing
		oTab = Nothing
		oRules = Nothing
		Exit Function
		
ErrorHandler: 
		TmpWordSpec = Nothing
		Call ErrorControl.EchoError(Err.Number, Err.Description, Me.Text)
		Resume ErrorExit
	End Function
	
	''' <summary>
	''' Collects the StdId of every AutoId-type field across the tables into one comma list. It
	''' fetches their records and writes them to a single "AutoId" sheet in the template's AutoId
	''' folder.
	''' </summary>
	Private Sub ExportAutoId(ByVal tabs As ESRtTables, ByVal rtName As String)
		'导出感应数据的AutoId对应表
		
		Dim data As Array = Nothing
		Dim fields As Array = Nothing
		Dim oTab As ESRtTable
		Dim oFld As ESRtField
		Dim strids As String = ""
		Dim oRecordset As CLDBCommon.IESRecordset
		Dim oIdRepo As ESStdAutoIdRepo
		Dim sheetNames As New Generic.List(Of String)
		Dim res As ArrayList = New ArrayList
		
		Dim idQueues As Generic.Dictionary(Of Integer, String)
		
		oIdRepo = New ESStdAutoIdRepo
        oIdRepo.Connect(g_newConnState)
		strids = ""
		
		'尽量保持顺序和速度
		idQueues = New Generic.Dictionary(Of Integer, String)
		For i As Integer = 0 To tabs.Count - 1
			oTab = tabs.Item(i)
            For Each oFld In oTab.Fields
                If oFld.StdType = CESEnum_StdType.AutoId Then
                    PubFunc.AppItemToList(oFld.StdId, strids, ",", False)
                End If
            Next
        Next
		
		oRecordset = oIdRepo.GetIdRecRecords(strids)
        ' Record2Arr splits the recordset into a header array and a data array; res holds them as
        ' consecutive pairs.
        ExportData.Record2Arr(oRecordset, fields, data)
        sheetNames.Add("AutoId")
		
		res.Add(fields)
		res.Add(data)
		
		Dim expPath As String = m_sTruePath & "\AutoId\" & ModPubFunc.ReplaceFileName(rtName) & ".xls"
		
		
		If res.Count > 0 Then
			CesControl.PopExportExl(expPath, sheetNames, res)
        End If
	End Sub
	
	''' <summary>
	''' Writes one sheet per table into Data\name.xls. GetRtData fills the accessor with recordsets
	''' for the template's tables.
	''' </summary>
	Private Sub ExportExl(ByVal tabs As ESRtTables, ByVal rtName As String, ByVal rtId As String)
		'导出数据到Excel，每个表对应一个Sheet
		Dim data As Array = Nothing
		Dim fields As Array = Nothing
		
        Dim oDataAccessor As CLDBCommon.IDBAccessor
		Dim oRecordset As CLDBCommon.IESRecordset
        Dim filePath As String = m_sTruePath & "\Data\" & ModPubFunc.ReplaceFileName(rtName) & ".xls"
		Dim oTmpRepo As ESRtTableRepo
		Dim rtTable As ESRtTable
        oTmpRepo = New ESRtTableRepo
        oTmpRepo.Connect(g_newConnState)
        oDataAccessor = New CLDBCommon.IDBAccessor
		If Not oTmpRepo.GetRtData(oDataAccessor, rtId, tabs, False) Then Err.Raise(oTmpRepo.ErrNumber, , oTmpRepo.ErrDescription)
		
		Dim i As Integer
		Dim iIndex As Integer
		Dim iCount As Integer
		
		Dim sheetNames As New Generic.List(Of String)
		Dim res As ArrayList = New ArrayList

		iCount = tabs.Count
        iIndex = -1
        For i = 0 To iCount - 1
            rtTable = tabs.Item(i)
            ' Only tables that are created and have fields take a recordset, and iIndex advances
            ' only for them. With A (created, 3 fields), B (not created) and C (created, 2
            ' fields), A reads recordset 0 and C reads recordset 1.
            If rtTable.Created And (rtTable.Fields.Count > 0) Then
                iIndex = iIndex + 1
                oRecordset = oDataAccessor.get_rsListItem(iIndex)

                ExportData.Record2Arr(oRecordset, fields, data, 0)

                ' sheetNames and the fields/data pairs in res stay parallel: sheet k uses res
                ' items 2k and 2k+1.
                sheetNames.Add(rtTable.Name)
                res.Add(fields)
                res.Add(data)
            End If
        Next

		If res.Count > 0 Then
            CesControl.PopExportExl(filePath, sheetNames, res)
        End If

        oDataAccessor = Nothing
		oRecordset = Nothing
		rtTable = Nothing
		res = Nothing
		Exit Sub
	End Sub
	
	''' <summary>
	''' Closing returns a non-OK result, so ShowAndReturn leaves the caller's path unchanged.
	''' </summary>
	Private Sub cndCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cndCancel.Click
		'取消
		Me.Close()
	End Sub
	
	''' <summary>
	''' Grid columns must exist before InitTmpList can add dependency rows. The caller's path takes
	''' precedence over the saved default. The results tab stays locked until an export runs, and
	''' errors here are shown as a message.
	''' </summary>
	Private Sub frmDgn_TmpExport_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		'导出模板定义功能
		
		On Error GoTo ErrorHandler
		
		Call InitGrid()
		
		Dim sPath As String = SettingXmlHelper.GetDftPath(CESEnum_pathType.ExportTmpPath)
		
		If m_sPath = "" Then
			txtDir.Text = sPath
		Else
			txtDir.Text = m_sPath
		End If
		
		Me.Height = cstH0
		SSTab1.TabPages(1).Enabled = False
		
		Call InitTmpList()
		Exit Sub
		
ErrorHandler: 
		Call ErrorControl.EchoMsg(Err.Description, False, Me.Text)
	End Sub
	
	''' <summary>
	''' Connects the three shared repositories that the rest of the dialog relies on, then lists
	''' templates. Administrators see every spreadsheet template, other users see the
	''' designer-filtered set for their user id, and all word templates are added after them.
	''' </summary>
	Private Sub InitTmpList()
		Dim i As Integer
		Dim tmpWord As ESTmpWord
		'初始化模板列表
		
		m_oRtRepo.Connect(g_newConnState)
		m_oWordRepo.Connect(g_newConnState)
        m_oPrtPropRepo.Connect(g_newConnState)
		If goUser.IsAdministrator Then
			m_oTmps = m_oRtRepo.GetAll
			If m_oTmps Is Nothing Then
				Err.Raise(m_oRtRepo.ErrNumber, , m_oRtRepo.ErrDescription)
			End If
		Else
            m_oTmps = m_oRtRepo.GetAllForDesigner(g_newConnState.loginInfo.userId, True, False, False, False, False, False)
            If m_oTmps Is Nothing Then
                Err.Raise(m_oRtRepo.ErrNumber, , m_oRtRepo.ErrDescription)
            End If
        End If

        Dim count As Integer = m_oTmps.Count
		For i = 0 To m_oTmps.Count - 1
			cboTmp.AddItem(m_oTmps.Item(i).RtId, m_oTmps.Item(i).RtName, True)
		Next
		
		m_oWordTmps = m_oWordRepo.GetAll()
		For i = 0 To m_oWordTmps.Count - 1
			tmpWord = m_oWordTmps.Item(i)
            cboTmp.AddItem(tmpWord.RtId, tmpWord.Name, True)
		Next
		count = count + m_oWordTmps.Count
		' With no templates of either kind, the dialog stays open but export and browsing are
		' disabled.
		If count = 0 Then
			cboTmp.Enabled = False
			cmdOk.Enabled = False
			cmdBrowse.Enabled = False
			
			Call ErrorControl.EchoMsg(ResourceControl.LoadResString(5424), ResourceControl.LoadResString(5425))
			Exit Sub
		End If
		
		' Multi mode hides the combo and lists the names in a text box. Each id found among the
		' combo items gets its own dependency walk, seeded with and rooted at that id.
		If Not m_sRtIds Is Nothing Then
			cboTmp.Visible = False
			txtTmps.Visible = True
			Dim rtName As String
			For Each rtId As String In m_sRtIds
				For Each tmp In cboTmp.Items
					' Each combo item's string form is compared with the id, and the first match
					' ends the inner search.
					If tmp.ToString = rtId Then
						txtTmps.Text = txtTmps.Text & cboTmp.GetItemText(tmp) & ","
						' Each root starts a fresh visited list, so a dependency shared by two
						' roots is listed once under each.
						rtName = rtId
						Call TmpDepend(rtId, rtName, rtId)
						GoTo loopLast
					End If
				Next
loopLast: 
			Next
			' Drops the trailing comma left by the join.
			txtTmps.Text = txtTmps.Text.Substring(0, txtTmps.Text.Length - 1)
			
		Else
			If Not (m_sRtId = "") Then
				' Setting ItemData selects the matching item, and its SelectedIndexChanged handler
				' builds the dependency grid.
				cboTmp.ItemData = m_sRtId
			Else
				cboTmp.SelectedIndex = -1
			End If
		End If
		Exit Sub
		
ErrorHandler: 
		Call ErrorControl.EchoError(Err.Number, Err.Description, Me.Text)
		Resume ErrorExit
ErrorExit: 
	End Sub
	
	''' <summary>
	''' Defines the dependency grid (kept disabled until chkDepend is checked) and the two-column
	''' result log written by AddExportResult.
	''' </summary>
	Private Sub InitGrid()
		'初始化Grid
		With grdDepend
			.ClearCols()
            .AddCol(ResourceControl.LoadResString(5426), 380, Ocx11.MyGrid.CESEnum_GridColEditStyle.gECSTxt, Ocx11.MyGrid.CESEnum_GridColDataType.gCDTString, DataGridViewContentAlignment.MiddleCenter)
            .AddCol("依赖级别", 100, Ocx11.MyGrid.CESEnum_GridColEditStyle.gECSTxt, Ocx11.MyGrid.CESEnum_GridColDataType.gCDTString, DataGridViewContentAlignment.MiddleCenter)
            .AddCol("模板ID", 100, Ocx11.MyGrid.CESEnum_GridColEditStyle.gECSTxt, Ocx11.MyGrid.CESEnum_GridColDataType.gCDTString, DataGridViewContentAlignment.MiddleCenter)
            .AddCol("依赖基本ID", 100, Ocx11.MyGrid.CESEnum_GridColEditStyle.gECSTxt, Ocx11.MyGrid.CESEnum_GridColDataType.gCDTString, DataGridViewContentAlignment.MiddleCenter)
			.Enabled = False
		End With
		
		With grdResult
			.ClearCols()
            .AddCol(ResourceControl.LoadResString(5430), 240, Ocx11.MyGrid.CESEnum_GridColEditStyle.gECSTxt, Ocx11.MyGrid.CESEnum_GridColDataType.gCDTString, DataGridViewContentAlignment.MiddleCenter)
            .AddCol(ResourceControl.LoadResString(5431), 140, Ocx11.MyGrid.CESEnum_GridColEditStyle.gECSTxt, Ocx11.MyGrid.CESEnum_GridColDataType.gCDTString, DataGridViewContentAlignment.MiddleCenter)
		End With
	End Sub
	
    Private Sub _optDepend_0_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles _optDepend_0.CheckedChanged
        ' Reapplies the check rule after the option changes.
        Call SelectDepend()
    End Sub
    Private Sub _optDepend_1_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles _optDepend_1.CheckedChanged
        ' Same as above for the other option.
        Call SelectDepend()
    End Sub
End Class
