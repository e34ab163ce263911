' Imports an exported template package and shows its parts before anything is written. InitTmp
' decrypts and parses the package into m_oXml. The first child of the root becomes the main
' template, shown in the number and name boxes, and every later child becomes a row in grdDepend.
' On OK, CheckUnique validates the numbers and names, and ImportTmps writes the checked dependents
' first, then the main template, then each template's views, locks, field properties, auto-id
' data, rules, workflow and modules. Steps share m_oRoot, the export folder m_sFolder and the
' error text m_sErrText, and ShowAndReturn hands the resulting flags back to the caller. Option
' Compare Text makes every = and <> string comparison here case-insensitive, including the
' grid-name-to-node-name matching in ImportTmps.
Option Compare Text
Partial Friend Class frmDgn_TmpImport
	Inherits BaseDialogForm
	
	''' <summary>
	''' Holds the decrypted package. InitTmp loads it, and ImportTmps edits its nodes in place by
	''' setting rtNo, TmpId and ProcId and removing lock nodes, so later steps read values written
	''' by earlier ones.
	''' </summary>
	Private m_oXml As New System.Xml.XmlDocument
	Private m_oRoot As System.Xml.XmlElement
	''' <summary>
	''' Set only by ImportTmpFile or ImportTmpFileWord when the repository has no template with the
	''' imported number. ShowAndReturn reports Cancel while this stays False, even after an import
	''' that updated existing templates.
	''' </summary>
	Private m_bNewTmp As Boolean '标记是否新增了图档，用于判断是否更新缓存
	''' <summary>
	''' m_sErrText collects error lines from every import step and is cleared at the start of each
	''' OK. m_sFolder is the export file's directory including the trailing backslash, and the .xls,
	''' .doc, Report, AutoId and Data paths are built from it.
	''' </summary>
	Private m_sErrText, m_sFolder As String
	''' <summary>
	''' Used only by CheckUnique for the repository-wide name and number checks.
	''' </summary>
	Private m_oTmp As New cTmpRepo
	''' <summary>
	''' Dot-separated list of the main number and every checked dependent number so far. CheckUnique
	''' uses it to reject a number that appears twice in the same import.
	''' </summary>
	Private m_sTmpNos As String
	Private m_sRtId As String = "" '要打开的主表单rtid
	Private m_sRtName As String = "" '要打开的主表单名称
	''' <summary>
	''' Makes ShowAndReturn set authAfterImport. ImportTmpFile sets it only for the main template,
	''' while ImportTmpFileWord sets it for any new word template.
	''' </summary>
	Private m_bNewMainTmp As Boolean
	Private m_bOpenAfterImport As Boolean '标记导入后是否需要打开
	''' <summary>
	''' Column positions inside a grdDepend row, in the order InitTmp passes values to SetRow: check
	''' state first, then number, then name.
	''' </summary>
	Private Enum CESEnum_TmpCol
		RtNo = 1
		RtName = 2
	End Enum
	
	Private m_sPath As String
	''' <summary>
	''' Read from the "type" attribute of the root's first child only. It switches CheckUnique and
	''' ImportTmps between the word path and the workbook path.
	''' </summary>
	Private m_bWordTmp As Boolean	'标记是否wordTmp
	
	''' <summary>
	''' Written by SelFile on its worker thread and read by cmdBrowse_Click after Join. It is never
	''' cleared, so a cancelled browse leaves the previous name in place.
	''' </summary>
	Private m_sFileName As String = ""
	
	''' <summary>
	''' Runs the file dialog on its own thread and blocks on Join until it closes. If a name is
	''' present afterward, it is copied to txtSpec and the package is parsed again, which also
	''' happens after a cancelled browse that follows an earlier successful one.
	''' </summary>
	Private Sub cmdBrowse_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdBrowse.Click
        '如果利用openFileDialog控件不能初始化dll中的变量（m_sFileName），故通过线程
        '从另外一个线程中执行，避免调用API当中有可能出现的挂起动作。
        Dim thdTmp As New System.Threading.Thread(AddressOf SelFile)
        ' OpenFileDialog needs a single-threaded apartment. On a thread left in the default MTA
        ' state, ShowDialog throws a ThreadStateException.
        thdTmp.SetApartmentState(Threading.ApartmentState.STA) '把线程设置为STA模式
        thdTmp.Start()
        thdTmp.Join()
		If m_sFileName <> "" Then
			txtSpec.Text = m_sFileName
			InitTmp()
		End If
		' Always returns to the first tab, so the parsed template list is what the user sees after
		' browsing.
		Me.SSTab1.SelectedIndex = 0
	End Sub
	
	
	Private Sub SelFile()
		'不使用CommonDialog 控件
		Dim dlg As New System.Windows.Forms.OpenFileDialog
		
		' Starts in the folder that CmdOK_Click saved after the last import.
		dlg.InitialDirectory = SettingXmlHelper.GetDftPath(CESEnum_pathType.ImportTmpPath)
		dlg.Filter = "ESP图档(*.xml)|*.xml"
		If dlg.ShowDialog = Windows.Forms.DialogResult.OK Then
			m_sFileName = dlg.FileName
		End If
	End Sub
	
	''' <summary>
	''' Reads the file line by line into one string, decrypts it with one key, and falls back to a
	''' second key when the first yields an empty string. It then loads the XML and fills the main
	''' fields and the dependent grid. Any failure, including malformed XML thrown by LoadXml, goes
	''' to L1, shows the error and leaves through L0 with OK still disabled.
	''' </summary>
	Private Sub InitTmp()
		On Error GoTo L1
		Dim oNode As System.Xml.XmlElement
		Dim oNode1 As System.Xml.XmlElement
		Dim oNodeAttr As System.Xml.XmlElement
		Dim sXml As String
		
		Dim objReader As System.IO.StreamReader
		Dim szString As String = ""
		Dim iCount As Integer
		If Trim(txtSpec.Text) = "" Then GoTo L0
		' OK stays disabled unless the parse reaches the end, so a bad or unreadable file cannot
		' be imported.
		cmdOk.Enabled = False

        objReader = New System.IO.StreamReader(Trim(txtSpec.Text))
		' ReadLine strips line terminators, so the lines are joined without breaks before
		' decryption.
		Do While objReader.Peek() > -1
            szString = szString & objReader.ReadLine()
		Loop
        objReader.Dispose()
		
		' An empty result is treated as "not this key", and the text is decrypted again with the
		' other key before loading.
		sXml = DecryptMessage(szString, "企业智能化工作平台的企业")
		If Len(sXml) = 0 Then
			szString = DecryptMessage(szString, "企业智能化文档管理系统的鼻祖")
			m_oXml.LoadXml(szString)
		Else
			m_oXml.LoadXml(sXml)
		End If
		
		m_oRoot = m_oXml.documentElement
		' A document without a root element gets a message, and the method leaves with OK still
		' disabled.
		If m_oRoot Is Nothing Then
			Call EchoMsg(ResourceControl.LoadResString(27116), True)
			GoTo L0
		End If
		
		'读取关联图档列表
		grdDepend.Refresh()
		' Clears earlier rows so that parsing a second file does not append to the first file's
		' list.
		grdDepend.RowCount = 0
		iCount = 0
		' The first child of the root is always the main template and fills the text boxes. Every
		' later child becomes a checked row in grdDepend. A child without a TmpProp element
		' makes GetAttribute fail, which lands in the handler.
		For	Each oNode In m_oRoot.ChildNodes
			oNode1 = oNode.SelectSingleNode("TmpProp")
            oNodeAttr = oNode1
			
			iCount = iCount + 1
			If iCount = 1 Then
				txtRepName.Text = oNodeAttr.GetAttribute("rtName")
				txtRepNo.Text = oNodeAttr.GetAttribute("rtNo")
			Else
				grdDepend.RowCount = grdDepend.RowCount + 1
				grdDepend.SetRow(grdDepend.RowCount - 1, True, oNodeAttr.GetAttribute("rtNo"), oNodeAttr.GetAttribute("rtName"))
			End If
			oNodeAttr = Nothing
			' Only the first child decides the word flag. CBool accepts values such as "True" or
			' "1", and text it cannot convert raises an error that goes to L1.
			If iCount = 1 Then m_bWordTmp = (oNode.HasAttribute("type") AndAlso CBool(oNode.GetAttribute("type")))
		Next 
		' Data import is offered only when the root carries exportData with a true value. A missing
		' attribute disables it.
		If Not m_oRoot.Attributes.GetNamedItem("exportData") Is Nothing Then
			' CBool raises on text that is not boolean, which sends the parse to L1 and leaves OK
			' disabled.
			chkImportData.Enabled = CBool(m_oRoot.GetAttribute("exportData"))
		Else
			chkImportData.Enabled = False
		End If
		
		' The tabs and OK are enabled only after the whole package parsed without error.
		SSTab1.Enabled = True
		cmdOk.Enabled = True
		
L0: 
		oNode = Nothing
		oNode1 = Nothing
		Call grdDepend.Refresh()
		FileClose(1)
		Exit Sub
L1: 
		' Reports the error, then resumes at L0 to release the nodes and refresh the grid.
		Call EchoError(Err.Number, Err.Description, Me.Text, True, 0)
		Resume L0
	End Sub
	
	Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
		Me.Close()
	End Sub
	
	''' <summary>
	''' Does nothing unless both a file and a main number are present. It saves the browse folder,
	''' validates with CheckUnique, stages report files, runs ImportTmps, then shows either the
	''' result tab or the error tab. Errors raised in CheckUnique or ImportTmps, which have no
	''' handlers of their own, land in L1 here.
	''' </summary>
	Private Sub CmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOk.Click
		If Trim(txtSpec.Text) = "" Then Exit Sub
		If Trim(txtRepNo.Text) = "" Then Exit Sub
		On Error GoTo L1
		Dim lIdx As Integer
		Dim iBegSel As Short
		Dim sFldName As String

        '记录上一次浏览的目录
        lIdx = InStrRev(txtSpec.Text, "\", , CompareMethod.Text)
		If lIdx > 1 Then
			sFldName = Strings.Left(txtSpec.Text, lIdx)
			Call SettingXmlHelper.SetDftPath(CESEnum_pathType.ImportTmpPath, sFldName)
		End If
		
		Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
		cmdOk.Enabled = False
		cmdCancel.Enabled = False
		
		' A False result means the user declined a name conflict. Duplicate numbers raise instead
		' and reach L1.
		If Not CheckUnique Then GoTo L0
		'清除导入的结果
		grdResult.RowCount = 0
		txtErr.Text = ""
		m_sErrText = ""
		
		' For "D:\out\pkg.xml" iBegSel is 7, giving m_sFolder "D:\out\". A path without a
		' backslash, or one ending in a backslash, is used whole.
		iBegSel = InStrRev(txtSpec.Text, "\")
		If iBegSel > 0 And iBegSel < Len(txtSpec.Text) Then
			m_sFolder = Mid(txtSpec.Text, 1, iBegSel)
		Else
			m_sFolder = txtSpec.Text
		End If
		' When the export folder has a Report subfolder, its files are copied into the working
		' directory's Report folder so the import steps can reach them there.
		If FileIO.FileSystem.DirectoryExists(m_sFolder & "Report") Then
			If Not FileIO.FileSystem.DirectoryExists(g_newConnState.loginInfo.workDir & "Report") Then
				FileIO.FileSystem.CreateDirectory(g_newConnState.loginInfo.workDir & "Report")
			End If
			Call FileIO.FileSystem.CopyDirectory(m_sFolder & "Report\*.*", g_newConnState.loginInfo.workDir & "Report")
		End If
		
		' ImportTmps returns True whenever it reaches its end, so the success message also appears
		' when m_sErrText holds step failures.
		If ImportTmps() Then
			Call EchoMsg(ResourceControl.LoadResString(28))
		End If
		
		' Tab 2 shows the collected errors, and tab 1 shows the result grid filled by
		' AddImportResult.
		If m_sErrText <> "" Then
			txtErr.Text = m_sErrText
			Me.SSTab1.SelectedIndex = 2
		Else
			Me.SSTab1.SelectedIndex = 1
		End If
		
		' Removes the working directory's Report folder with all its contents whenever it exists
		' after the import.
		If FileIO.FileSystem.DirectoryExists(g_newConnState.loginInfo.workDir & "Report") Then
			Call FileIO.FileSystem.DeleteDirectory(g_newConnState.loginInfo.workDir & "Report", FileIO.DeleteDirectoryOption.DeleteAllContents)
		End If
		
L0: 
		' Every path, including errors and a declined check, passes here to restore the cursor and
		' the buttons.
		Me.Cursor = System.Windows.Forms.Cursors.Arrow
		cmdOk.Enabled = True
		cmdCancel.Enabled = True
		Exit Sub
L1: 
		Call EchoError(Err.Number, Err.Description, Me.Text, True, 0)
		Resume L0
	End Sub
	
	''' <summary>
	''' Cleans the main and checked dependent names and numbers, writing them back to the controls
	''' that later steps read. It then rejects duplicates inside the import and asks the repository
	''' about conflicts. It returns True only at the end. A declined name conflict returns False,
	''' and a duplicate number raises error 52968 to the caller's handler.
	''' </summary>
	Private Function CheckUnique() As Boolean
		Dim sRepName As String
		Dim sRepNo As String
		Dim sTmp As String = String.Empty
		
		Dim sSubRtno As String
		sSubRtno = ""
		
		' The cleaned text is written back because ImportTmps later copies txtRepNo.Text into the
		' main template's rtNo.
		txtRepName.Text = ClearSpecChar(txtRepName.Text)
		txtRepNo.Text = ClearSpecChar(txtRepNo.Text)
		
		' Seeds the duplicate list with the main number so that a dependent using the same number
		' is caught.
		m_sTmpNos = txtRepNo.Text
		
		' For a word template the main pair is not added here. It is checked by
		' ESTmpWordRepo.isUnique below instead.
		If m_bWordTmp = False Then
			sRepName = txtRepName.Text
			' Numbers and names are joined as pairs. For example, main A01/Order with dependent
			' B02/Line gives the lines cTmpRepo.checkUnique_No and checkUnique_Name read: sRepNo
			' "A01<LF>Order<CRLF>B02<LF>Line" and sRepName "Order<CRLF>Line".
			sRepNo = txtRepNo.Text & vbLf & txtRepName.Text
		End If
		Dim i As Integer
		' Only checked rows take part. Unchecked dependents are not imported, so they are not
		' validated.
		For i = 0 To grdDepend.RowCount - 1
			If grdDepend.Checked(i) Then
				grdDepend.Text(i, CESEnum_TmpCol.RtName) = ClearSpecChar(grdDepend.Text(i, CESEnum_TmpCol.RtName))
				
				sSubRtno = ClearSpecChar(grdDepend.Text(i, CESEnum_TmpCol.RtNo))
				grdDepend.Text(i, CESEnum_TmpCol.RtNo) = sSubRtno
				' With main A01 and a checked dependent also numbered A01, ItemExists finds A01 in
				' "A01", the row is selected and 52968 is raised naming A01.
				If ItemExists(sSubRtno, m_sTmpNos, ".") Then
					grdDepend.SelectedRow(i)
					Call RaiseError(52968, "", sSubRtno)
				End If
				
				' The number is appended only after the check, so each later row is compared
				' against the main number and all earlier checked rows.
				Call AppItemToList(sSubRtno, m_sTmpNos, ".", False)
				
				sRepName = sRepName & vbCrLf & grdDepend.Text(i, CESEnum_TmpCol.RtName)
				sRepNo = sRepNo & vbCrLf & sSubRtno & vbLf & grdDepend.Text(i, CESEnum_TmpCol.RtName)
			End If
		Next 
		'图档组验证
		If m_bWordTmp Then
			Dim sWordTmp As String = ""
			Dim mobjTmp As New ESTmpWordRepo
			Dim bNoExists As Boolean
			Dim bNoExistsNo As Boolean
			' The word repository reports the name and number separately. The message names the
			' template's name when the name is taken, otherwise its number.
			Call mobjTmp.Connect(g_newConnState, "", "")
			Call mobjTmp.isUnique(txtRepNo.Text, txtRepName.Text, bNoExistsNo, bNoExists, "")
			If Not bNoExists Or Not bNoExistsNo Then
				sWordTmp = txtRepNo.Text
				If Not bNoExists Then
					sWordTmp = txtRepName.Text
				End If
				' Answering No abandons the import without an error. Yes continues and lets the
				' word import overwrite.
				If EchoMsg(ErrorControl.GetErrMsg(ResourceControl.LoadResString(27139), sWordTmp), MessageBoxButtons.YesNo).Equals(System.Windows.Forms.DialogResult.No) Then GoTo L0
			End If
		End If
		
		m_oTmp.Connect(g_newConnState, "", "")
		' A name conflict is only a warning, and Yes continues. A repository error is raised
		' rather than treated as a conflict.
		If Not m_oTmp.checkUnique_Name(sRepName, sTmp) Then
			If m_oTmp.ErrNumber Then Err.Raise(m_oTmp.ErrNumber, , m_oTmp.ErrDescription)
			If EchoMsg(ErrorControl.GetErrMsg(ResourceControl.LoadResString(27139), sTmp), MessageBoxButtons.YesNo).Equals(System.Windows.Forms.DialogResult.No) Then GoTo L0
		End If
		
		'检查编号
		sTmp = ""
		' A number conflict cannot be overridden. RaiseError stops the import with the conflicting
		' number in the message.
		If Not m_oTmp.checkUnique_No(sRepNo, sTmp) Then
			If m_oTmp.ErrNumber Then Err.Raise(m_oTmp.ErrNumber, , m_oTmp.ErrDescription)
			Call RaiseError(52968, "", sTmp)
		End If
		
		CheckUnique = True
		
L0: 
		Exit Function
	End Function
	
	''' <summary>
	''' Removes lock nodes whose users map to no user in this application, then imports the checked
	''' dependents and then the main template. It fixes views and applies locks, field properties,
	''' auto-id data, rules, workflow and modules, with the main template's steps run last. TmpId
	''' attributes written by the template imports are what the later steps read.
	''' </summary>
	Private Function ImportTmps() As Boolean
		Dim iCount As Integer = 0
		Dim i As Integer
		Dim The_Count As Integer = 0
		Dim oTmpNode As System.Xml.XmlElement
		Dim oTmpNode1 As System.Xml.XmlElement
		Dim oRootNodeList As System.Xml.XmlNodeList
		Dim sTmpId As String = ""
		Dim oTmpDelNode As System.Xml.XmlNode
		' Each ESRtTable child of the root carries a LockByUser value. It is replaced by the
		' matching user ids in this application, or the node is removed when there are none. The
		' loop walks backward so removals do not shift the indexes still to be visited.
		oRootNodeList = m_oRoot.SelectNodes("ESRtTable")
		Dim oUserRepo As New ESUserRepo
		Dim sUserIds As String = ""
		Call oUserRepo.Connect(g_newConnState, "", "")
		Dim sNodeUserId As String
		If oRootNodeList IsNot Nothing Then
			For i = oRootNodeList.Count - 1 To 0 Step -1
				oTmpDelNode = oRootNodeList(i)
				sNodeUserId = oTmpDelNode.Attributes.GetNamedItem(CStr(CESEnum_xmlAttr.LockByUser)).InnerText
				sUserIds = oUserRepo.GetUserIdsInApp(sNodeUserId)
				If String.IsNullOrEmpty(sUserIds) Then
					oTmpDelNode.ParentNode.RemoveChild(oTmpDelNode)
				Else
					oTmpDelNode.Attributes.GetNamedItem(CStr(CESEnum_xmlAttr.LockByUser)).InnerText = sUserIds
				End If
			Next
		End If
		
		iCount = 0
		'导入图档文件
		For	Each oTmpNode In m_oRoot.ChildNodes
			iCount = iCount + 1
			If iCount <> 1 Then
				For i = 0 To grdDepend.RowCount - 1
					If grdDepend.Text(i, CESEnum_TmpCol.RtName) = oTmpNode.GetAttribute("name") Then
						If grdDepend.Checked(i) Then
							' The_Count numbers only the dependents actually imported. The header
							' line is added once, before the first of them.
							The_Count = The_Count + 1
							If The_Count = 1 Then AddImportResult(ResourceControl.LoadResString(33508))
							AddImportResult(ResourceControl.LoadResString(33509) & CStr(The_Count) & ResourceControl.LoadResString(33510) & oTmpNode.GetAttribute("name"))
							
							oTmpNode1 = oTmpNode.SelectSingleNode("TmpProp")
							' The grid's cleaned number replaces the exported one, so a dependent
							' can be imported under a number edited in the grid.
							oTmpNode1.SetAttribute("rtNo", grdDepend.Text(i, CESEnum_TmpCol.RtNo))
							' A dependent is imported as a word template when its own "type"
							' attribute is "1", independent of the main template's flag.
							If getNodeAttr(oTmpNode, "type", "") = "1" Then
								sTmpId = ImportTmpFileWord(oTmpNode)
							Else
								sTmpId = ImportTmpFile(oTmpNode, True)
							End If
							If getNodeAttr(oTmpNode, "ExistsESIP", "") = "1" Then
								Call ImportPrintProp(sTmpId, oTmpNode)
							End If
						End If
					End If
				Next 
				' Writes sTmpId as it stands after the row scan into the node, because the later
				' steps look the template up by this attribute.
				Call oTmpNode.SetAttribute("TmpId", sTmpId)
			End If
		Next 
		
		iCount = 0
		
		' Second pass handles only the first child, the main template, and Exit For stops after
		' it.
		For	Each oTmpNode In m_oRoot.ChildNodes
			oTmpNode1 = oTmpNode.SelectSingleNode("TmpProp")
			' The main template takes the number from txtRepNo, which CheckUnique has already
			' cleaned.
			oTmpNode1.SetAttribute("rtNo", txtRepNo.Text)
			If m_bWordTmp Then
				sTmpId = ImportTmpFileWord(oTmpNode)
			Else
				sTmpId = ImportTmpFile(oTmpNode)
				' Called unconditionally for the workbook main template. ImportPrintProp itself
				' returns when the node has no RTSheetProp.
				Call ImportPrintProp(sTmpId, oTmpNode)
			End If
			
			Dim sRtName As String = oTmpNode1.GetAttribute("rtName")
			If Not m_bWordTmp Then Call SaveInReccent(sTmpId, sRtName)
			m_sRtId = sTmpId
			m_sRtName = sRtName
			' These values are what ShowAndReturn hands back to decide which template the caller
			' opens.
			m_bOpenAfterImport = (oTmpNode1.HasAttribute("OpenAfterImport") AndAlso CBool(oTmpNode1.GetAttribute("OpenAfterImport")))
			oTmpNode.SetAttribute("TmpId", sTmpId)
			Exit For
		Next 

		'修正视图数据
		Dim oViewRepo As New ESDBViewRepo
		Dim oDBView As ESDBView
		Dim oTmpNode2 As System.Xml.XmlElement
		Call oViewRepo.Connect(g_newConnState, "", "")
		Call oUserRepo.Connect(g_newConnState, "", "")
		Dim oUsers As ESUsers = oUserRepo.GetAllDesigner(0, 0, 0)
		' Each child's Views element lists view definitions. A view already in the repository
		' under that name is updated, any other is created, and a failure only adds to m_sErrText.
		For	Each oTmpNode In m_oRoot.ChildNodes
			oTmpNode1 = oTmpNode.SelectSingleNode("Views")
			If oTmpNode1 Is Nothing Then Continue For
			For	Each oTmpNode2 In oTmpNode1.ChildNodes
				oDBView = oViewRepo.GetOne(oTmpNode2.GetAttribute(CStr(CESEnum_xmlAttr.ViewName)))
				If oDBView Is Nothing Then oDBView = New ESDBView
				If Not oViewRepo.FromXml(oTmpNode2, oDBView) Then m_sErrText = m_sErrText & ResourceControl.GetErrMsg(ResourceControl.LoadResString(28674, ResourceControl.LoadResString(28676)) & ResourceControl.LoadResString(28684), oTmpNode2.GetAttribute(CStr(CESEnum_xmlAttr.Name))) & oViewRepo.ErrDescription & ")"
			Next 
		Next 
		
		iCount = 0
		Dim bImported As Boolean
		' Starts as a detached ESRtTable element and is replaced by the first child in the loop
		' below. The main template's steps then run on it after the dependents.
		Dim oTmpNodeTmp As System.Xml.XmlElement = m_oXml.CreateElement("ESRtTable")
		For	Each oTmpNode In m_oRoot.ChildNodes
			bImported = False
			iCount = iCount + 1
			If iCount > 1 Then
				For i = 0 To grdDepend.RowCount - 1
					' A dependent gets its per-template steps only when a checked grid row has its
					' name.
					If grdDepend.Text(i, CESEnum_TmpCol.RtName) = oTmpNode.GetAttribute("name") AndAlso grdDepend.Checked(i) Then
						bImported = True
						Exit For
					End If
				Next 
			Else
				oTmpNodeTmp = oTmpNode
			End If
			If bImported Then
				ImportTmpLockExp(oTmpNode)
				ImportFldProp(oTmpNode)
				ImportStdAutoIdData(oTmpNode)
				ImportRules(oTmpNode)
				' When the workflow import fails, ProcId is set to 0 on the node.
				If Not ImportWorkFlow(oTmpNode) Then oTmpNode.SetAttribute("ProcId", CStr(0))
				ImportMbModule(oTmpNode)
			End If
		Next 
		'修复 合并主表单相关信息
		'本函数只合并主表单的相关信息
		ImportTmpLockExp(oTmpNodeTmp)
		'word图档只在初始化时清除历史字段
		If Not m_bWordTmp Then ImportFldProp(oTmpNodeTmp)
		' The main template always gets auto-id data, rules, workflow and modules. Field
		' properties are skipped for word templates.
		ImportStdAutoIdData(oTmpNodeTmp)
		ImportRules(oTmpNodeTmp)
		If Not ImportWorkFlow(oTmpNodeTmp) Then oTmpNodeTmp.SetAttribute("ProcId", CStr(0))
		
		'修复 合并主表单
		ImportMbModule(oTmpNodeTmp)
		
		' Word main templates additionally get their parameter standards and field standards.
		If m_bWordTmp Then
			Call ImportWordParamStd(oTmpNodeTmp)
			Call ImportWordFldStd(oTmpNodeTmp)
		End If

		' Reaching here means no step raised. Individual failures are only in m_sErrText and the
		' result grid.
		ImportTmps = True
		
		oTmpNode = Nothing
	End Function
	
	''' <summary>
	''' Loads the word template by the node's TmpId and applies the node's parameter standards to
	''' it. The outcome goes to m_sErrText or the result grid.
	''' </summary>
	Private Sub ImportWordParamStd(ByVal oNode As System.Xml.XmlElement)
		Dim oTmpId As String = oNode.GetAttribute("TmpId")
		Dim oRtName As String = oNode.GetAttribute("name")
		Dim oRtRepo As New ESTmpWordRepo
		Dim oRt As ESTmpWord
		Call oRtRepo.Connect(g_newConnState, "", "")
		oRt = oRtRepo.GetOne(oTmpId, CESEnum_KeyName.Id, False, "", False)
		If Not oRtRepo.FromXml_ParamStd(oNode, oRt) Then
			m_sErrText = m_sErrText & ErrorControl.GetErrMsg(ResourceControl.LoadResString(37634), oRtName) & vbCr & "错误为：" & oRtRepo.ErrDescription & vbCr
		Else
			Call AddImportResult(ErrorControl.GetErrMsg(ResourceControl.LoadResString(37635), oRtName), ResourceControl.LoadResString(37636))
		End If
	End Sub
	
	''' <summary>
	''' Loads every table of the word template identified by the node's TmpId and applies the node's
	''' field standards to them.
	''' </summary>
	Private Sub ImportWordFldStd(ByVal oNode As System.Xml.XmlElement)
		Dim oTmpId As String = oNode.GetAttribute("TmpId")
		Dim oRtName As String = oNode.GetAttribute("name")
		Dim oType As New CESType_FilterTable
		oType.rtId = oTmpId
		Dim oRtRepo As New ESDBTableWordRepo
		Dim oRts As ESDBTablesWord
		Call oRtRepo.Connect(g_newConnState, "", "")
		oRts = oRtRepo.GetAll(oType, True, False, False)
		
		If Not oRtRepo.FromXml_Std(oNode, oRts) Then
			m_sErrText = m_sErrText & ErrorControl.GetErrMsg(ResourceControl.LoadResString(37638), oRtName) & vbCr & "错误为：" & oRtRepo.ErrDescription & vbCr
		Else
			Call AddImportResult(ErrorControl.GetErrMsg(ResourceControl.LoadResString(37675), oRtName), ResourceControl.LoadResString(37676))
		End If

	End Sub
	
	'功能：导入标准自动编号
	Private Sub ImportStdAutoIdData(ByVal oNode As System.Xml.XmlElement)
		Dim sImportFile As String
		Dim aKeys As List(Of String) = Nothing
		Dim aVals As System.Array = Nothing
		Dim lSize As Integer
		If chkImportData.Checked Then
			' The file is "AutoId\<Name>.xls" in the export folder, as the export writes it, and is read only when
			' data import is checked.
			sImportFile = m_sFolder & "AutoId\" & ModPubFunc.ReplaceFileName(oNode.GetAttribute("name")) & ".xls"
			If My.Computer.FileSystem.FileExists(sImportFile) Then
				Dim oAutoIds As System.Xml.XmlNodeList
				Dim oAutoId As System.Xml.XmlElement
				oAutoIds = oNode.SelectNodes("ESStdAutoIds/ESStdAutoId")
				Dim sStdAutoIds As String = ""
				Dim i As Integer
				For i = 0 To oAutoIds.Count - 1
					oAutoId = oAutoIds.Item(i)
					Call AppItemToList(oAutoId.GetAttribute(CStr(CESEnum_xmlAttr.id)), sStdAutoIds)
				Next i
				
				' PopImportData fills the key list and value array from the workbook. A Nothing
				' array means nothing was read, and the method returns.
				Call CesControl.PopImportData(sImportFile, "", aKeys, aVals)
				If aVals Is Nothing Then Exit Sub
				lSize = aVals.Length
				' A value array of length 1 or 0 is not imported. Only arrays with more than one
				' element reach ImportData.
				If lSize > 1 Then
					Dim oAutoIdRepo As New ESStdAutoIdRepo
					Call oAutoIdRepo.Connect(g_newConnState, "", "")
					Call oAutoIdRepo.ImportData(aKeys.ToArray, aVals, sStdAutoIds)
				End If
			End If
		End If
		aVals = Nothing
	End Sub
	
	''' <summary>
	''' Records the template in the user's recent list, both stored and in memory, then refreshes
	''' the global variables.
	''' </summary>
	Private Sub SaveInReccent(ByVal rtId As String, ByVal rtName As String)
		Call g_oEMnew.SaveURecent(g_newConnState.loginInfo.userId, Enum_URecType.URecTmp, rtId)
		Call goUser.AddRecentTmp(Enum_URecType.URecTmp, rtId, rtName)
		Call UpdateGlobalVariable()
	End Sub
	
	''' <summary>
	''' Finds the already imported template by the number in TmpProp and copies the lock expressions
	''' for change and delete onto it. It saves only when at least one expression is non-empty. A
	''' failed save is recorded and raised, and with no handler in ImportTmps it ends the whole
	''' import in CmdOK_Click.
	''' </summary>
	Private Function ImportTmpLockExp(ByRef node As System.Xml.XmlElement) As Boolean
		Dim oTmpNode As System.Xml.XmlElement
		oTmpNode = node.SelectSingleNode("TmpProp") '设置【受控】锁定
		Dim sNo As String
		'取出锁定节点的属性
		Dim oTmpRepo As New cTmpRepo
		Dim oTmp As cTmp
		Call oTmpRepo.Connect(g_newConnState, "", "")
		oTmp = oTmpRepo.GetOne(oTmpNode.GetAttribute(CStr(CESEnum_xmlAttr.NO)), CESEnum_KeyName.No, False)
		'在  设置 中修改了锁定关系(只有有锁定关系节点的表单才作修改)
		'受控
		'对不能相加的合并
		sNo = oTmpNode.GetAttribute(CStr(CESEnum_xmlAttr.LockExpText))
		' The flag, dates and join condition are read only when an expression text is present. An
		' empty LockExpText leaves the existing change lock untouched.
		If sNo <> "" Then
			oTmp.LockExpText = sNo
			oTmp.IfLockByExp = CBool(oTmpNode.GetAttribute(CStr(CESEnum_xmlAttr.IfLockByExp)))
			If Not oTmpNode.Attributes.GetNamedItem("LockDts") Is Nothing Then
				oTmp.LockDts = oTmpNode.GetAttribute(CStr(CESEnum_xmlAttr.LockDts))
			End If
			If Not oTmpNode.Attributes.GetNamedItem("LockJoinCond") Is Nothing Then
				oTmp.LockJoinCond = oTmpNode.GetAttribute(CStr(CESEnum_xmlAttr.LockJoinCond))
			End If
		End If
		'删除受控
		Dim sNo1 As String = ""
		' The delete lock is optional in the package. Without the attribute, sNo1 stays "" and the
		' existing delete lock is kept.
		If Not oTmpNode.Attributes.GetNamedItem(CStr(CESEnum_xmlAttr.LockDeleteExpText)) Is Nothing Then
			sNo1 = oTmpNode.GetAttribute(CStr(CESEnum_xmlAttr.LockDeleteExpText))
			If sNo1 <> "" Then
				oTmp.LockDeleteExpText = sNo1
				oTmp.IfLockDeleteByExp = CBool(oTmpNode.GetAttribute(CStr(CESEnum_xmlAttr.IfLockDeleteByExp)))
				If Not oTmpNode.Attributes.GetNamedItem("LockDeleteDts") Is Nothing Then
					oTmp.LockDeleteDts = oTmpNode.GetAttribute(CStr(CESEnum_xmlAttr.LockDeleteDts))
				End If
				If Not oTmpNode.Attributes.GetNamedItem("LockDeleteJoinCond") Is Nothing Then
					oTmp.LockDeleteJoinCond = oTmpNode.GetAttribute(CStr(CESEnum_xmlAttr.LockDeleteJoinCond))
				End If
			End If
		End If
		If sNo <> "" OrElse sNo1 <> "" Then
			If Not oTmpRepo.UpdateProp(oTmp, False, False) Then
				m_sErrText = m_sErrText & ResourceControl.LoadResString(28685, ResourceControl.LoadResString(28687)) & vbCr & "错误为：" & oTmpRepo.ErrDescription & vbCr
				Call Err.Raise(oTmpRepo.ErrNumber, , oTmpRepo.ErrDescription)
			End If
		End If
		
	End Function
	
	'import fldProp
	Private Function ImportFldProp(ByRef tmpNode As System.Xml.XmlElement) As Boolean
		On Error GoTo L2
		Dim iTmp As Integer
		Dim oTmpNode1 As System.Xml.XmlElement
		Dim oRtTables As New ESRtTables
		Dim oRtRepo As New ESRtTableRepo
		Dim oRtTable As ESRtTable
		Dim oTmpNode As System.Xml.XmlElement
		Dim sTmpId As String
		Dim sINo As String
		sTmpId = tmpNode.GetAttribute("TmpId")
		sINo = CType(tmpNode.SelectSingleNode("TmpProp"), System.Xml.XmlElement).GetAttribute("rtNo")
		oTmpNode1 = tmpNode.SelectSingleNode("Tables")
		If oTmpNode1 IsNot Nothing AndAlso oTmpNode1.HasChildNodes Then
			iTmp = 0
			Call oRtRepo.Connect(g_newConnState, "", "")
			oRtTables = oRtRepo.GetAll(sTmpId, True, False, False)
			' Jumping to L1 skips the assignment of True, so the function returns False.
			If oRtTables Is Nothing Then m_sErrText = m_sErrText & oRtRepo.ErrDescription & vbCr : GoTo L1
			Call AddImportResult(ErrorControl.GetErrMsg(ResourceControl.LoadResString(28786), sINo))
			For	Each oTmpNode In oTmpNode1.ChildNodes
				iTmp = iTmp + 1
				oRtTable = oRtTables.Item(oTmpNode.GetAttribute(CStr(CESEnum_xmlAttr.RtTableName)))
				If oRtTable Is Nothing Then Continue For
				' m_sFolder is passed so the repository can resolve files stored beside the export
				' file.
				If Not oRtRepo.FldPropFromSXml(oTmpNode.OuterXml, m_sFolder, oRtTable) Then
					m_sErrText = m_sErrText & ErrorControl.GetErrMsg(ResourceControl.LoadResString(28801), oRtTable.Name) & vbCr & "错误为：" & oRtRepo.ErrDescription & vbCr
				Else
					Call AddImportResult(Space(4) & CStr(iTmp) & ResourceControl.LoadResString(28816) & ErrorControl.GetErrMsg(ResourceControl.LoadResString(28817), oRtTable.Name), ResourceControl.LoadResString(28818))
				End If
			Next 
		End If
		ImportFldProp = True
L1: 
		oTmpNode1 = Nothing
		oRtTables = Nothing
		oRtTable = Nothing
		oTmpNode = Nothing
		Exit Function
L2: 
		ImportFldProp = False
		Call EchoError(Err.Number, Err.Description, Me.Text, True, 0)
		Resume L1
	End Function
	
	'说明：导入关系表达式
	'  完成功能：(1)获取要关联的主表单，检查其中是否已经有重号，如果有,
	'  不能作关联,提示用户。（关系表达式中的其它特性可不分析）
	'  (2)对主表单进行分析，获取主表单的关系表达式，然后在关系表达式节点下，
	'  追加从表名表主键,将结果返回主表单的关系表达式，并更新。
	'  参数：tmpNode输入主表单信息
	'  测试点：关系表达式导入。
	Private Function ImportRules(ByRef tmpNode As System.Xml.XmlElement) As Boolean
		On Error GoTo L2
		Dim oTmpNode As System.Xml.XmlElement
		Dim oRegRepo As cRuleBaseRepo
		oTmpNode = tmpNode.SelectSingleNode("Rules")
		oRegRepo = New cRuleBaseRepo
		If oTmpNode IsNot Nothing AndAlso oTmpNode.HasChildNodes Then
			Dim sTmpId As String = tmpNode.GetAttribute("TmpId")
			Dim sINo As String = CType(tmpNode.SelectSingleNode("TmpProp"), System.Xml.XmlElement).GetAttribute("rtNo")
			'检查是否有重号
			If String.IsNullOrEmpty(sTmpId) Then
				m_sErrText = m_sErrText & ResourceControl.LoadResString(28882) & ResourceControl.LoadResString(28884) & ResourceControl.LoadResString(28886, ResourceControl.LoadResString(28887)) & vbCr
				GoTo L1
			End If
			Call oRegRepo.Connect(g_newConnState, "", "")
			' chkDelRule is passed through, letting the repository decide whether existing rules
			' not in the package are removed.
			If Not oRegRepo.FromXml(oTmpNode, sTmpId, chkDelRule.Checked) Then
				m_sErrText = m_sErrText & ResourceControl.LoadResString(28891) & vbCr & "错误为：" & oRegRepo.ErrDescription & vbCr
				GoTo L1
			Else
				Call AddImportResult(ErrorControl.GetErrMsg(ResourceControl.LoadResString(28900), sINo), ResourceControl.LoadResString(28901))
			End If
		End If
		ImportRules = True
L1: 
		oTmpNode = Nothing
		oRegRepo = Nothing
		Exit Function
L2: 
		ImportRules = False
		Call EchoError(Err.Number, Err.Description, Me.Text, True, 0)
		Resume L1
	End Function

	Private Function ImportWorkFlow(ByRef tmpNode As System.Xml.XmlElement) As Boolean
		On Error GoTo L1
		' A template without hasWf counts as success. Err.Raise below routes to L1, which
		' returns False and records the message.
		ImportWorkFlow = True
		Dim bWorkflow As Boolean
		' Workflow import runs only when hasWf is present and converts to True.
		bWorkflow = (tmpNode.HasAttribute("hasWf") AndAlso CBool(tmpNode.GetAttribute("hasWf")))
		If Not bWorkflow Then Exit Function
		Dim oNode1 As System.Xml.XmlElement
		Dim sTmpId, sTmpNO As String
		oNode1 = tmpNode.SelectSingleNode("workFlow")
		sTmpId = tmpNode.GetAttribute("TmpId")
		sTmpNO = CType(tmpNode.SelectSingleNode("TmpProp"), System.Xml.XmlElement).GetAttribute("rtNo")
		
		Dim oWfRepo As New cWorkflowRepo
		Call oWfRepo.Connect(g_newConnState, "", "")
		' The workflow is rebuilt from the workFlow element for this template. If that element is
		' missing, OuterXml raises and the handler returns False.
		If Not oWfRepo.FromSXml(oNode1.OuterXml, sTmpId, False) Then
			Call Err.Raise(oWfRepo.ErrNumber, , oWfRepo.ErrDescription)
		Else
			Call AddImportResult(ErrorControl.GetErrMsg(ResourceControl.LoadResString(26765), sTmpNO), ResourceControl.LoadResString(26766))
		End If
L0: 
		oNode1 = Nothing
		oWfRepo = Nothing
		Exit Function
L1: 
		ImportWorkFlow = False
		m_sErrText = m_sErrText & ResourceControl.LoadResString(26769) & ResourceControl.LoadResString(26770) & Err.Description & vbCr
		Resume L0
	End Function

	'import MbModule
	Private Function ImportMbModule(ByRef tmpNode As System.Xml.XmlElement) As Boolean
		
		If DMConst.g_iFeature < 2 Then Exit Function
		Dim oTmpNode As System.Xml.XmlElement

		Try
			Dim oRtRepo As ESRtTableRepo
			Dim oRtTables As ESRtTables
			Dim sMainNo As String

			oTmpNode = tmpNode.SelectSingleNode("MbModule")
			' Having no MbModule children counts as success.
			If oTmpNode Is Nothing OrElse Not oTmpNode.HasChildNodes Then Return True
			Dim oLikeMbs As New ESMbCore.EsMbFuncs(g_newConnState, "")

			sMainNo = tmpNode.GetAttribute("TmpId")
			If String.IsNullOrEmpty(sMainNo) Then
				m_sErrText = m_sErrText & ResourceControl.LoadResString(52969, "") & ResourceControl.LoadResString(52970, "") & vbCr
				' A missing TmpId is recorded and thrown. The Catch shows it and the function
				' returns False.
				Throw New Exception(m_sErrText)
			End If
			oRtRepo = New ESRtTableRepo
			Call oRtRepo.Connect(g_newConnState, "", "")
			oRtTables = oRtRepo.GetAll(sMainNo, True, False, False)
			If oRtTables Is Nothing Then Throw New Exception(oRtRepo.ErrDescription)
			' Module links are rebuilt against the template's current tables, so it runs after the
			' tables have been imported.
			If Not oLikeMbs.FromXml(oTmpNode, sMainNo, oRtTables) Then
				Throw New Exception(oLikeMbs.ErrDescription)
			End If
			
			AddImportResult(ResourceControl.LoadResString(53446, ""), ResourceControl.LoadResString(53447, ""))
			oLikeMbs = Nothing
			oRtTables = Nothing
			oTmpNode = Nothing

			ImportMbModule = True

		Catch ex As Exception
			Call EchoError(-1, ex.Message, ex.Source, True, 0)
			Exit Function
		End Try
		
	End Function
	
	''' <summary>
	''' Appends one row to the result grid. DoEvents lets the grid repaint between steps of a long
	''' import.
	''' </summary>
	Private Sub AddImportResult(ByVal resultDesc As String, Optional ByVal result As String = "")
		With grdResult
			.RowCount = .RowCount + 1
			.SetRow(.RowCount - 1, resultDesc, result)
		End With
		System.Windows.Forms.Application.DoEvents()
	End Sub
	
	''' <summary>
	''' Imports one workbook template. It creates or updates it by number, saves its file, syncs its
	''' tables and domains and, when chosen, its data. It returns the template's RtId only when the
	''' file was saved, and "" when the file is missing, the name or number is not unique, saving
	''' fails or an error is raised. depend marks a dependent so only the main template sets
	''' m_bNewMainTmp.
	''' </summary>
	Private Function ImportTmpFile(ByRef node As System.Xml.XmlElement, Optional ByVal depend As Boolean = False) As String
		ImportTmpFile = ""
		Dim bUnique As Boolean
		Dim i As Integer
		Dim oTmpNode1 As System.Xml.XmlElement
		Dim oTmpNode2 As System.Xml.XmlElement
		Dim sFileName As String
		Dim oTmpRepo As cTmpRepo
		Dim oTmp As New cTmp
		Dim oRtTableRepo As ESRtTableRepo
		Dim oRtTable As ESRtTable
		Dim oRtTables As ESRtTables
		oTmpRepo = New cTmpRepo
		oRtTables = New ESRtTables
		oRtTableRepo = New ESRtTableRepo
		On Error GoTo L1
		oTmpNode1 = node.SelectSingleNode("TmpProp")
		' The template's workbook is read from "<rtName>.<its format's extension>" next to the export file. If that file
		' is missing, only a message is shown and "" is returned.
		sFileName = m_sFolder & ModPubFunc.ReplaceFileName(oTmpNode1.GetAttribute("rtName")) & "." & ModPubFunc.GetExp(CInt(oTmpNode1.GetAttribute("fileFormat")))
		
		If Not My.Computer.FileSystem.FileExists(sFileName) Then
			Call EchoMsg(ErrorControl.GetErrMsg(ResourceControl.LoadResString(28729), sFileName), True)
			GoTo L0
		End If
		Call oTmpRepo.Connect(g_newConnState, "", "")
		' A template found by number is overwritten in place. Otherwise a new one is created and
		' the new-template flags are set.
		oTmp = oTmpRepo.GetOne(oTmpNode1.GetAttribute("rtNo"), CESEnum_KeyName.No, False)
		If oTmp Is Nothing Then
			'判断此次导入是否新增了主表单
			If depend = False Then m_bNewMainTmp = True
			m_bNewTmp = True '标记已经新增了图档，这样导入后才会更新缓存
			oTmp = New cTmp
		End If
		
		Dim sDesc As String = ""
		' Uniqueness is checked against the template being updated, so reusing its own name and
		' number passes.
		If Not oTmpRepo.IsUnique(oTmp, oTmpNode1.GetAttribute("rtName"), oTmpNode1.GetAttribute("rtNo"), sDesc) Then
			Call EchoMsg(sDesc, True)
			GoTo L0
		End If
		
		If Not oTmpRepo.FromXml(oTmpNode1, "", oTmp) Then
			m_sErrText = m_sErrText & ResourceControl.LoadResString(28729) & ResourceControl.LoadResString(28730) & oTmpRepo.ErrDescription & ResourceControl.LoadResString(28732)
		Else
			Call AddImportResult(ResourceControl.LoadResString(28744), ResourceControl.LoadResString(28745))
			oTmpNode1 = node.SelectSingleNode("bk")
			' The bk element's XML is stored with the workbook file under the template's RtId.
			If Not oTmpRepo.SaveFile(oTmp.RtId, sFileName, oTmpNode1.OuterXml, oTmp.FileFormat) Then
				m_sErrText = m_sErrText & ResourceControl.LoadResString(28747) & ResourceControl.LoadResString(28748) & oTmpRepo.ErrDescription & ResourceControl.LoadResString(28750)
			Else
				Call AddImportResult(ResourceControl.LoadResString(28751), ResourceControl.LoadResString(28752))
				'导入表([StdRtTable])
				Call oRtTableRepo.Connect(g_newConnState, "", "")
				oRtTables = oRtTableRepo.GetAll(oTmp.RtId, True, False, False)
				If oRtTables Is Nothing Then
					Err.Raise(oRtTableRepo.ErrNumber, , oRtTableRepo.ErrDescription)
				End If
				oTmpNode1 = node.SelectSingleNode("Tables")
				' With chkDelTab checked, every existing table that the package's Tables element
				' does not list is deleted.
				If chkDelTab.CheckState = CheckState.Checked Then
					For i = 0 To oRtTables.Count - 1
						oRtTable = oRtTables.Item(i)
						oTmpNode2 = Nothing
						If oTmpNode1 IsNot Nothing Then
							oTmpNode2 = oTmpNode1.SelectSingleNode(System_Renamed & oRtTable.Name & "']")
						End If
						If oTmpNode2 Is Nothing Then
							If Not oRtTableRepo.Delete(oRtTable) Then
								m_sErrText = m_sErrText & ErrorControl.GetErrMsg(ResourceControl.LoadResString(28753), oRtTable.Name) & ResourceControl.LoadResString(28754, "") & oRtTableRepo.ErrDescription & ")" & vbCr
							End If
						End If
						
					Next 
				End If
				' Stays True only when every imported table is new. ImportData receives it as bNew
				' and then skips reading existing data.
				bUnique = True
				' VB6问题：[2605]导入图档时，有同名的表，有的只导入结构。就可以了，有的字段表够要求。
				If oTmpNode1 IsNot Nothing AndAlso oTmpNode1.HasChildNodes Then
					Dim Tab_Idx As Integer
					Call AddImportResult(ResourceControl.LoadResString(28755, ResourceControl.LoadResString(28756)))
					Dim oDomainRepo As ESDataDomainRepo
					Dim oDomain As ESDataDomain
					Dim oDomains As ESDataDomains
					Dim oDomainNode As System.Xml.XmlElement
					
					' The known domains are loaded once per template so each field's data type can
					' be checked against them.
					oDomains = SimpleQry.GetDataDomains()
					oDomainRepo = New ESDataDomainRepo
					Call oDomainRepo.Connect(g_newConnState, "", "")
					
					For	Each oTmpNode2 In oTmpNode1.ChildNodes
						
						Tab_Idx = Tab_Idx + 1
						oRtTable = oRtTables.Item(oTmpNode2.GetAttribute("Name"))
						If oRtTable Is Nothing Then
							oRtTable = New ESRtTable
						Else
							'如果存在，删除以下代码 以下代码注销掉,可以使得字段hasLookup 更新（在从表需要修改字段类型时使用）
							Call oRtTables.Remove(oRtTable.Name)
							bUnique = False
						End If
						oRtTable.RtId = oTmp.RtId
						
						If Not oRtTableRepo.FromXml(oTmpNode2, oRtTable, True) Then
							m_sErrText = m_sErrText & ErrorControl.GetErrMsg(ResourceControl.LoadResString(28731, ResourceControl.LoadResString(28757)), oTmpNode2.GetAttribute("Name")) & ResourceControl.LoadResString(28732) & oRtTableRepo.ErrDescription & vbCr
						End If

						Dim oFld As ESRtField
						'!VB6BUG:改变域的长度为其它的域
						For	Each oFld In oRtTable.Fields
							' For a field whose data type is not a known domain, the domain
							' definition is read from the table node and saved as a new domain. It
							' is then cached so later fields of the same type reuse it.
							If Not oDomains.containsKey(oFld.DataType) Then
								oDomainNode = oTmpNode2.SelectSingleNode(System_Renamed & oFld.DataType & "']")
								If oDomainNode Is Nothing Then Continue For
								oDomain = New ESDataDomain
								oDomain.Name = oDomainNode.GetAttribute("Name")
								oDomain.DataLen = CInt(oDomainNode.GetAttribute("DataLen"))
								oDomain.DataDec = CInt(oDomainNode.GetAttribute("DataDec"))
								oDomain.BaseType = CInt(oDomainNode.GetAttribute("BaseType"))
								oDomain.MatchPattern = oDomainNode.GetAttribute("MatchPattern")
								oDomain.Description = oDomainNode.GetAttribute("Description")
								oDomain.CreUid = g_newConnState.loginInfo.userId
								oDomain.CreUName = g_newConnState.loginInfo.userName
								oDomain.CreTime = Now
								oDomain.OtherCanDesign = CBool(oDomainNode.GetAttribute("OtherCanDesign"))
								If Not oDomainRepo.Save(oDomain) Then
									m_sErrText = m_sErrText & ErrorControl.GetErrMsg(ResourceControl.LoadResString(28758, ResourceControl.LoadResString(28760)), oFld.DataType) & ResourceControl.LoadResString(28732) & oDomainRepo.ErrDescription & vbCr
								End If
								' The domain is cached even when Save failed, so the same type is
								' not attempted again for later fields.
								Call oDomains.Add(oFld.DataType, oDomain, oDomain.Id)
							End If
						Next 
						
						Call oRtTables.Add(oRtTable)
						Call AddImportResult(Space(4) & CStr(Tab_Idx) & ResourceControl.LoadResString(28754, "") & oRtTable.Name, ResourceControl.LoadResString(28758, ResourceControl.LoadResString(28761)))
					Next 
					
					If chkImportData.Checked Then
						' Data comes from "Data\<RtName>.xls", as the export writes it, and is imported
						' only when the checkbox is on and the file exists.
						sFileName = m_sFolder & "Data\" & ModPubFunc.ReplaceFileName(oTmp.RtName) & ".xls"
						If My.Computer.FileSystem.FileExists(sFileName) Then
							Call ImportData(oRtTables, sFileName, oTmp.RtId, bUnique, oTmp.RtName)
						End If
					End If
				End If
				' Only a template whose file was saved returns its RtId. Callers store it as
				' TmpId, which every later step depends on.
				ImportTmpFile = oTmp.RtId
			End If
		End If
L0: 
		oTmpNode1 = Nothing
		oTmp = Nothing
		oRtTables = Nothing
		oTmpNode2 = Nothing
		Exit Function
L1: 
		ImportTmpFile = ""
		Call EchoError(Err.Number, Err.Description, Me.Text, True, 0)
		Resume L0
	End Function
	
	''' <summary>
	''' Saves the node's RTSheetProp element as the print settings of template rtId. A node without
	''' it is skipped.
	''' </summary>
	Private Sub ImportPrintProp(ByVal rtId As String, ByRef node As System.Xml.XmlElement)
		If node.SelectSingleNode("RTSheetProp") Is Nothing Then Exit Sub
		Dim oSheetProp As ESSheetPropRepo
		oSheetProp = New ESSheetPropRepo
		
		Call oSheetProp.Connect(g_newConnState, "", "")
		Call oSheetProp.Init(rtId, 0)
		If Not oSheetProp.Save(node.SelectSingleNode("RTSheetProp").OuterXml, False) Then
			m_sErrText = m_sErrText & ResourceControl.LoadResString(28933, ResourceControl.LoadResString(28935)) & ")失败,结果为：" & oSheetProp.ErrDescription & vbCr
		End If
	End Sub

	''' <summary>
	''' Word counterpart of ImportTmpFile. It reads "&lt;rtName&gt;.doc" from the export folder,
	''' checks name and number separately, and rebuilds the tables. It handles no domains and no
	''' data, and sets m_bNewMainTmp for any new word template. It returns RtId on success and ""
	''' otherwise.
	''' </summary>
	Private Function ImportTmpFileWord(ByRef node As System.Xml.XmlElement) As String
		ImportTmpFileWord = ""
		Dim bUnique As Boolean
		Dim i As Integer
		Dim oTmpNode1 As System.Xml.XmlElement
		Dim oTmpNode2 As System.Xml.XmlElement
		Dim sFileName As String
		Dim oTmpRepo As ESTmpWordRepo
		Dim oTmp As New ESTmpWord
		Dim oRtTableRepo As ESRtTableRepo
		Dim oRtTable As ESRtTable
		Dim oRtTables As ESRtTables
		oTmpRepo = New ESTmpWordRepo
		oRtTables = New ESRtTables
		oRtTableRepo = New ESRtTableRepo
		On Error GoTo L1
		oTmpNode1 = node.SelectSingleNode("TmpProp")
		sFileName = m_sFolder & ModPubFunc.ReplaceFileName(oTmpNode1.GetAttribute("rtName")) & ".doc"
		
		If Not My.Computer.FileSystem.FileExists(sFileName) Then
			Call EchoMsg(ErrorControl.GetErrMsg(ResourceControl.LoadResString(37537), sFileName), True)
			GoTo L0
		End If
		Call oTmpRepo.Connect(g_newConnState, "", "")
		'FromXml中会调整保持与固定编号一致
		oTmp = oTmpRepo.GetOne(oTmpNode1.GetAttribute("rtNo"), CESEnum_KeyName.No, False, "", False)
		Dim bUniqueName As Boolean
		If oTmp Is Nothing Then
			m_bNewMainTmp = True '标记是否新增了主图档
			m_bNewTmp = True '标记已经新增了图档，这样导入后才会更新缓存
			oTmp = New ESTmpWord
		End If
		Dim sDesc As String = ""
		' The check excludes the template's own RtId, so updating an existing template does not
		' conflict with itself.
		Call oTmpRepo.isUnique(oTmpNode1.GetAttribute("rtNo"), oTmpNode1.GetAttribute("rtName"), bUniqueName, bUnique, oTmp.RtId)
		If Not bUniqueName Then
			Call EchoMsg(ErrorControl.GetErrMsg(ResourceControl.LoadResString(37540), oTmpNode1.GetAttribute("rtName")), True) : GoTo L0
		ElseIf Not bUnique Then
			Call EchoMsg(ErrorControl.GetErrMsg(ResourceControl.LoadResString(37541), oTmpNode1.GetAttribute("rtNo")), True) : GoTo L0
		End If
		
		' FromXml receives the whole node and the .doc path and saves both the template properties
		' and the document.
		If Not oTmpRepo.FromXml(node, oTmp, sFileName) Then
			m_sErrText = m_sErrText & ResourceControl.LoadResString(37542) & ResourceControl.LoadResString(37543) & oTmpRepo.ErrDescription & ResourceControl.LoadResString(37544)
		Else
			
			Call AddImportResult(ResourceControl.LoadResString(37545), ResourceControl.LoadResString(37546))
			'导入表([StdRtTable])
			Call oRtTableRepo.Connect(g_newConnState, "", "")
			oRtTables = oRtTableRepo.GetAll(oTmp.RtId, True, False, False)
			If oRtTables Is Nothing Then
				Err.Raise(oRtTableRepo.ErrNumber, , oRtTableRepo.ErrDescription)
			End If
			oTmpNode1 = node.SelectSingleNode("Tables")
			If chkDelTab.CheckState = CheckState.Checked Then
				For i = 0 To oRtTables.Count - 1
					oRtTable = oRtTables.Item(i)
					oTmpNode2 = Nothing
					If oTmpNode1 IsNot Nothing Then
						oTmpNode2 = oTmpNode1.SelectSingleNode(System_Renamed & oRtTable.Name & "']")
					End If
					If oTmpNode2 Is Nothing Then
						If Not oRtTableRepo.Delete(oRtTable) Then
							m_sErrText = m_sErrText & ErrorControl.GetErrMsg(ResourceControl.LoadResString(37549), oRtTable.Name) & ResourceControl.LoadResString(37550, "") & oRtTableRepo.ErrDescription & ")" & vbCr
						End If
					End If

				Next 
			End If
			bUnique = True
			Dim Tab_Idx As Integer
			If oTmpNode1 IsNot Nothing AndAlso oTmpNode1.HasChildNodes Then
				Tab_Idx = 0
				Call AddImportResult(ResourceControl.LoadResString(28755, ResourceControl.LoadResString(28756)))
				For	Each oTmpNode2 In oTmpNode1.ChildNodes
					Tab_Idx = Tab_Idx + 1
					oRtTable = oRtTables.Item(oTmpNode2.GetAttribute("Name"))
					If oRtTable Is Nothing Then
						oRtTable = New ESRtTable
					Else
						'如果存在，删除以下代码 以下代码注销掉,可以使得字段hasLookup 更新（在从表需要修改字段类型时使用）
						Call oRtTables.Remove(oRtTable.Name)
						bUnique = False
					End If
					oRtTable.RtId = oTmp.RtId

					If Not oRtTableRepo.FromXml(oTmpNode2, oRtTable, True) Then
						m_sErrText = m_sErrText & ErrorControl.GetErrMsg(ResourceControl.LoadResString(37552, ResourceControl.LoadResString(37554)), oTmpNode2.GetAttribute("Name")) & ResourceControl.LoadResString(37555) & oRtTableRepo.ErrDescription & vbCr
					End If
					'!VB6BUG:改变域的长度为其它的域
					Call oRtTables.Add(oRtTable)
					Call AddImportResult(Space(4) & CStr(Tab_Idx) & ResourceControl.LoadResString(37556, "") & oRtTable.Name, ResourceControl.LoadResString(37557, ResourceControl.LoadResString(37559)))
				Next 
			End If
			
			ImportTmpFileWord = oTmp.RtId
		End If
L0: 
		oTmpNode1 = Nothing
		oTmp = Nothing
		oRtTables = Nothing
		oTmpNode2 = Nothing
		Exit Function
L1: 
		ImportTmpFileWord = ""
		Call EchoError(Err.Number, Err.Description, Me.Text, True, 0)
		Resume L0
	End Function
	
	'合并主表单，仅合并主表单的数据。保持与不合并的情况一致
	Private Sub ImportData(ByVal tabs As ESRtTables, ByVal fileName As String, ByVal rtId As String, ByVal bNew As Boolean, ByVal rtName As String)
		Dim aKeys As List(Of String)
		Dim aVals As System.Array = Nothing
		Dim i As Integer
		Dim lSize As Integer
		Dim oRs As CLDBCommon.IESRecordset
		Dim iRow As Integer
		Dim tab As ESRtTable
		Dim sOldKeys As String = ""
		Dim oDB As New CLDBCommon.IDBAccessor
		Dim s_Keys() As String = Nothing
		Dim oRtTableRepo As New ESRtTableRepo
		Call g_oEMnew.DelTmpData(rtId, True, rtName)

		If Not bNew Then
			Call oRtTableRepo.Connect(g_newConnState, "", "")
			If Not oRtTableRepo.GetRtData(oDB, rtId, tabs, True) Then
				Err.Raise(oRtTableRepo.ErrNumber, , oRtTableRepo.ErrDescription)
			End If
			lSize = tabs.Count
			iRow = -1
			For i = 0 To lSize - 1
				tab = tabs.Item(i)
				' Only created tables with fields have a recordset in oDB's list, so iRow counts
				' just those to keep rsListItem aligned with them.
				If tab.Created And tab.Fields.Count > 0 Then
					iRow = iRow + 1
					oRs = oDB.rsListItem(iRow)
					Call Record2Arr1(oRs, sOldKeys)
				End If
			Next 
		End If
		'修复 合并主表单
		If sOldKeys.Length > 0 AndAlso sOldKeys.ToLower = DBPub.GetSysFldName(CESEnum_SysFld.SysRcId).ToLower Then
			sOldKeys = ""
		End If
		
		aKeys = Nothing
		aVals = Nothing
		' sOldKeys lets PopImportData align the workbook rows with records that already exist.
		Call CesControl.PopImportData(fileName, sOldKeys, aKeys, aVals)
		If aVals Is Nothing Then Exit Sub
		lSize = aVals.Length
		If lSize > 1 Then
			If Not g_oEMnew.ImportData15(tabs, aKeys.ToArray, CType(aVals, Object), rtId, Nothing) Then
				m_sErrText = m_sErrText & ErrorControl.GetErrMsg(ResourceControl.LoadResString(37561, ""), rtName) & ResourceControl.LoadResString(28732, "") & g_oEMnew.ErrDescription & ")" & vbCr
			End If
		End If
		aVals = Nothing
		tab = Nothing
		oRs = Nothing
	End Sub
	
	''' <summary>
	''' Appends the first column of a recordset to rcIds. With rcIds empty it starts at 0 and adds
	''' the column name first. For two rows r1 and r2 the list becomes name, r1, r2. With rcIds
	''' non-empty the name is skipped and only the row values are added.
	''' </summary>
	Private Sub Record2Arr1(ByRef oRs As CLDBCommon.IESRecordset, ByRef rcIds As String)
		Dim i As Integer
		Dim sKFld As String
		Dim iFli As Integer
		Dim iEnd As Integer
		Dim isEmpt As Boolean
		
		iEnd = oRs.rowCount
		isEmpt = (rcIds = "")
		iFli = IIf(isEmpt, 0, 1)
		For i = iFli To iEnd
			If i = 0 Then
				sKFld = oRs.fieldName(0)
			Else
				sKFld = oRs.fields(0, "")
			End If
			Call AppItemToList(sKFld, rcIds)
			' Only data rows advance the cursor, because position 0 read the column name, not a
			' row.
			If i > 0 Then oRs.MoveNext()
		Next 
	End Sub
	
	Private Sub frmDgn_TmpImport_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		' A path preset through ShowAndReturn is parsed right away, without the browse step.
		If Not String.IsNullOrEmpty(m_sPath) Then
			txtSpec.Text = m_sPath
			InitTmp()
		End If
		
		Call InitGrid()
	End Sub
	
	''' <summary>
	''' Defines the dependent grid as a checkbox column and a text column, and the result grid as a
	''' description column and a result column. Both start empty.
	''' </summary>
	Private Sub InitGrid()
		With Me.grdDepend
			.ClearCols()
			.AddCol(ResourceControl.LoadResString(28819), 120, Ocx11.MyGrid.CESEnum_GridColEditStyle.CheckBox_MyGrid, Ocx11.MyGrid.CESEnum_GridColDataType.String_MyGrid, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
			.AddCol(ResourceControl.LoadResString(28820), 180, Ocx11.MyGrid.CESEnum_GridColEditStyle.TextBox_MyGrid, Ocx11.MyGrid.CESEnum_GridColDataType.String_MyGrid, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
			.RowCount = 0
		End With
		
		With Me.grdResult
			.ClearCols()
			.AddCol(ResourceControl.LoadResString(28823), 200, Ocx11.MyGrid.CESEnum_GridColEditStyle.TextBox_MyGrid, Ocx11.MyGrid.CESEnum_GridColDataType.String_MyGrid, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
			.AddCol(ResourceControl.LoadResString(28824), 100, Ocx11.MyGrid.CESEnum_GridColEditStyle.TextBox_MyGrid, Ocx11.MyGrid.CESEnum_GridColDataType.String_MyGrid, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
			.RowCount = 0
		End With
	End Sub
	
	''' <summary>
	''' Entry point for callers. It presets the package path, shows the dialog modally, then returns
	''' the last imported main template's id and name and the open and word flags. It reports OK
	''' only when a new template was created. authAfterImport is set True only when the main
	''' template is new and is otherwise left as passed in.
	''' </summary>
	Public Function ShowAndReturn(Optional ByRef rtId As String = "", Optional ByRef rtName As String = "", Optional ByRef openAfterImport As Boolean = False, Optional ByRef authAfterImport As Boolean = False, Optional ByVal path As String = "", Optional ByRef wordTmp As Boolean = False) As System.Windows.Forms.DialogResult
		m_sPath = path
		ShowDialog()
		rtId = m_sRtId
		rtName = m_sRtName
		openAfterImport = m_bOpenAfterImport
		wordTmp = m_bWordTmp
		If Not m_bNewTmp Then
			Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Else
			If m_bNewMainTmp Then
				authAfterImport = True '导入完后需要授权
			End If
			Me.DialogResult = System.Windows.Forms.DialogResult.OK
		End If
		Return Me.DialogResult
	End Function
End Class
