' Modal picker for choosing one or more users from a department tree or a role tree; it hands back
' their ids and names as one semicolon-separated string. Checking a tree node copies that node's
' users into an in-memory XML element for the active tree type, and tags each user with the ids of
' the checked nodes that brought it in. Unchecking a node removes its tag and drops any user left
' with no tag. ShowInGrid then queries that element, or the all-users element when nothing is
' checked, with XPath built from the keyword box and the department combo, and fills the candidate
' grid grdBUsers. Buttons and double-clicks move rows into grdYUsers, which OK joins into the
' result. Option Compare Text makes the string comparisons and InStr here ignore case.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Xml

Friend Class frmRun_SelectNextUser
    Inherits BaseDialogForm

    ''' <summary>
    ''' Column positions in grdBUsers, in the AddCol order of InitData with the first column at 1;
    ''' ShowInGrid always writes column 2 blank.
    ''' </summary>
    Private Enum Enum_grdCol
        GrdColId = 1
        GrdColCurrentNode = 2
        GrdColUserName = 3
    End Enum
    
    ''' <summary>
    ''' Column positions in grdYUsers, the chosen-users grid; cmdOk_Click reads them to build the
    ''' returned ids and names.
    ''' </summary>
    Private Enum Enum_grdUserCol
        UserColId = 1
        UserColName = 2
    End Enum
    
    ''' <summary>
    ''' Semicolon-separated user ids: the preselected ids on entry, replaced by the chosen ids when
    ''' OK is pressed.
    ''' </summary>
    Private m_sUserIds As String
    Private m_sUserNames As String
    ''' <summary>
    ''' When True, the signed-in user (goUser) is skipped at every place where users are added to
    ''' the XML lists.
    ''' </summary>
    Private m_bExceptCom As Boolean
    Private m_oRoles As New ESRoles
    Private m_oDepts As New ESDepts
    Private m_oUsers As New ESUsers
    
    Private m_bAllUsers As Boolean
    Private m_bAssignedInOther As Boolean
    Private m_sAssignedUsers As String
    Private m_sRoles As String
    Private m_sDepts As String
    Private m_sRtId As String
    
    ''' <summary>
    ''' Holds one Node element per user reached through checked department nodes. Its Parent
    ''' attribute, such as ",5,7,", lists the checked node ids that contributed the user;
    ''' m_oRoleRoot does the same for role nodes.
    ''' </summary>
    Private m_oDeptRoot As XmlElement
    Private m_oRoleRoot As XmlElement
    Private m_sKeyWords As String
    ''' <summary>
    ''' True while the keyword box holds non-blank text; ShowInGrid then filters by name even when
    ''' no tree node is checked.
    ''' </summary>
    Private m_bIsCmdFilter As Boolean
    
    ''' <summary>
    ''' Ids of the currently checked tree nodes, kept by tv_NodeCheckChanged and reset to empty on
    ''' each tree switch; when empty, ShowInGrid falls back to m_oRoot.
    ''' </summary>
    Private m_sIdList As String
    
    Private m_oXml As New XmlDocument
    ''' <summary>
    ''' Holds one Node per user in m_oUsers, built by SelectBy and queried when no tree node is
    ''' checked.
    ''' </summary>
    Private m_oRoot As XmlElement
    
    ''' <summary>
    ''' Stores the options, shows the dialog modally, and on any result other than None writes back
    ''' m_sUserIds &amp; ";" &amp; m_sUserNames. For chosen ids 12 and 30 named A and B, userIds
    ''' becomes "12;30;A;B". assignedUsers and allUsers decide whether users are loaded at all;
    ''' sRoles and sDepts limit which roles and departments are fetched.
    ''' </summary>
    Public Overloads Function ShowAndReturn(ByRef userIds As String, Optional ByVal exceptCom As Boolean = False, Optional ByVal allUsers As Boolean = True, Optional ByVal assignedInOther As Boolean = False, Optional ByVal assignedUsers As String = "", Optional ByVal sRoles As String = "", Optional ByVal sDepts As String = "", Optional ByVal rtId As String = "") As System.Windows.Forms.DialogResult
        On Error Resume Next
        m_bExceptCom = exceptCom
        m_sUserIds = userIds
        m_bAllUsers = allUsers
        m_bAssignedInOther = assignedInOther
        m_sAssignedUsers = assignedUsers
        m_sRoles = sRoles
        m_sDepts = sDepts
        m_sRtId = rtId
        ShowAndReturn = Me.ShowDialog
        If Not ShowAndReturn = System.Windows.Forms.DialogResult.None Then
            userIds = m_sUserIds & ";" & m_sUserNames
        End If
    End Function
    
    Private Sub cboDepts_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboDepts.SelectedIndexChanged
        Try
            Call ShowInGrid()
        Catch ex As Exception
            EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub
    
    Private Sub cboType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboType.SelectedIndexChanged
        Try
            '切换树清空选择项
            m_sIdList = ""
            ' Index 0 is the department tree, where the combo is disabled because ShowInGrid
            ' resets it anyway. The role tree gets a fresh m_oRoleRoot so users from roles checked
            ' earlier do not carry over.
            If Me.cboType.SelectedIndex = 0 Then
                Me.cboDepts.Enabled = False
                Call InitTree_Dept()
            Else
                Me.cboDepts.Enabled = True
                m_oRoleRoot = m_oXml.CreateElement("Root")
                Call InitTree_Role()
            End If
            
            ' CheckedAll clears the candidate grid and sets every node to chkTree's state;
            ' SelectBy then rereads the keywords and redraws the grid.
            Call CheckedAll()
            Call SelectBy()
            With Me.tv
                If .Nodes.Count > 0 Then
                    .Nodes(0).Expand()
                    .SelectedNode = .Nodes(0)
                End If
            End With
        Catch ex As Exception
            EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub
    
    ''' <summary>
    ''' Builds the department tree with keys of the form "_" &amp; Id. A SuperId of 0 makes a root
    ''' node; any other value names the parent's key, so department 7 under department 3 gets key
    ''' "_7" under "_3". tv_NodeCheckChanged strips the underscore to recover the id.
    ''' </summary>
    Private Sub InitTree_Dept()
        Dim i As Integer
        
        On Error GoTo ErrHandler
        
        With Me.tv
            Call .Clear()
            For i = 0 To m_oDepts.Count - 1
                If m_oDepts.Item(i).SuperId = 0 Then
                    Call .AddNode("_" & CStr(m_oDepts.Item(i).Id), m_oDepts.Item(i).Name, "", "Close.ico", "", False, False, False)
                Else
                    Call .AddNode("_" & CStr(m_oDepts.Item(i).Id), m_oDepts.Item(i).Name, "_" & CStr(m_oDepts.Item(i).SuperId), "Close.ico", "", False, False, False)
                End If
            Next
        End With
        
ExitHandler:
        Exit Sub
        
ErrHandler: 
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume ExitHandler
    End Sub
    
    ''' <summary>
    ''' The role tree is flat: every role becomes a root node keyed "_" &amp; Id, the same key form
    ''' that the check handler parses.
    ''' </summary>
    Private Sub InitTree_Role()
        Dim i As Integer
        
        On Error GoTo ErrHandler
      
        With Me.tv
            Call .Clear()
            For i = 0 To m_oRoles.Count - 1
                Call .AddNode("_" & CStr(m_oRoles.Item(i).Id), m_oRoles.Item(i).Name, "", "Close.ico", "", False, False, False)
            Next
        End With
       
ExitHandler:
        Exit Sub
        
ErrHandler: 
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume ExitHandler
    End Sub
    
    Private Sub chkTree_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkTree.CheckedChanged
        Try
            Call CheckedAll()
        Catch ex As Exception
            EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub
   
    ''' <summary>
    ''' Empties the candidate grid, then pushes chkTree's checked state down every root and all its
    ''' descendants through ChangeState.
    ''' </summary>
    Private Sub CheckedAll()
        Dim i As Integer
        Try
            grdBUsers.RowCount = 0
            
            i = 0
            With tv
                For i = 0 To .Nodes.Count - 1
                    Call ChangeState(.Nodes(i), chkTree.Checked)
                Next
            End With
        Catch ex As Exception
            EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
   
   End Sub
   
    ''' <summary>
    ''' Recursive and depth-first, so it reaches every descendant; the recursion depth equals the
    ''' tree's nesting.
    ''' </summary>
    Private Sub ChangeState(ByVal node As TreeNode, ByVal state As Boolean)
        Dim i As Integer
        node.Checked = state
        
        For i = 0 To node.Nodes.Count - 1
            Call ChangeState(node.Nodes(i), state)
        Next
    End Sub
    
    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
    
    ''' <summary>
    ''' At least one chosen row is required; the raised error jumps to ErrHandler, which reports it
    ''' and leaves the dialog open. Ids and names are joined in the same row order, so rows (12, A)
    ''' and (30, B) give m_sUserIds "12;30" and m_sUserNames "A;B".
    ''' </summary>
    Private Sub cmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOk.Click
        Dim i As Integer
        Dim sTmp As String
        
        On Error GoTo ErrHandler
        
        With grdYUsers
            If .RowCount = 0 Then
                Err.Raise(26205, , LoadResString("ERR_ESFLOW_LO_NOT_SELECT_ROLE", ""))
            End If
            
            sTmp = ""
            For i = 0 To .RowCount - 1
                If i = 0 Then
                    sTmp = .Text(i, Enum_grdUserCol.UserColId)
                    m_sUserNames = .Text(i, Enum_grdUserCol.UserColName)
                Else
                    sTmp = sTmp & ";" & .Text(i, Enum_grdUserCol.UserColId)
                    m_sUserNames = m_sUserNames & ";" & .Text(i, Enum_grdUserCol.UserColName)
                End If
            Next
        End With
        m_sUserIds = sTmp
        
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
        
ExitHandler:
        Exit Sub
        
ErrHandler: 
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume ExitHandler
    End Sub
    
    ''' <summary>
    ''' Copies the selected candidate rows into grdYUsers and skips any whose name is already there.
    ''' </summary>
    Private Sub cmdSel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSel.Click
        
        If Me.grdBUsers.RowCount = 0 Then Exit Sub
        If Me.grdBUsers.SelectedRows.Count = 0 Then Exit Sub
        
        
        Dim i As Short
        Dim sTmp As String
        
        sTmp = ""
        ' Joins the names already chosen with ";"; IIf avoids a leading separator.
        For i = 0 To Me.grdYUsers.RowCount - 1
            sTmp = IIf(sTmp = "", Me.grdYUsers.Text(i, Enum_grdUserCol.UserColName), sTmp & ";" & Me.grdYUsers.Text(i, Enum_grdUserCol.UserColName))
        Next
        
        With Me.grdYUsers
            For i = 0 To Me.grdBUsers.SelectedRows.Count - 1
                ' Wrapping both the list and the name in ";" makes this a whole-name match, so
                ' "ab" is not found inside ";abc;"; under Option Compare Text it also ignores
                ' case. Duplicates are judged by name, not by id.
                If InStr(";" & sTmp & ";", ";" & Me.grdBUsers.Text(Me.grdBUsers.SelectedRows(CInt(i)).Index, Enum_grdCol.GrdColUserName) & ";") = 0 Then
                    .RowCount = .RowCount + 1
                    .SetRow(.RowCount - 1, Me.grdBUsers.Text(Me.grdBUsers.SelectedRows(CInt(i)).Index, Enum_grdCol.GrdColId), Me.grdBUsers.Text(Me.grdBUsers.SelectedRows(CInt(i)).Index, Enum_grdCol.GrdColUserName))
                End If
            Next
        End With
    End Sub
    
    
    ''' <summary>
    ''' Replaces the chosen list with every candidate row and discards earlier choices.
    ''' </summary>
    Private Sub cmdSelAll_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSelAll.Click
        
        Dim i As Integer
        
        Me.grdYUsers.RowCount = 0
        
        With Me.grdYUsers
            .RowCount = Me.grdBUsers.RowCount
            For i = 0 To .RowCount - 1
                Me.grdYUsers.SetRow(i, Me.grdBUsers.Text(i, Enum_grdCol.GrdColId), Me.grdBUsers.Text(i, Enum_grdCol.GrdColUserName))
            Next
        End With
    End Sub
    
    Private Sub cmdUnsel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdUnsel.Click
        
        If Me.grdYUsers.RowCount = 0 Then Exit Sub
        If Me.grdYUsers.SelectedRows.Count = 0 Then Exit Sub
        
        ' Removes only the current row, even when several rows are selected.
        Me.grdYUsers.Rows.Remove(Me.grdYUsers.CurrentRow)
    End Sub
    
    Private Sub cmdUnselAll_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdUnselAll.Click
        Me.grdYUsers.RowCount = 0
    End Sub
    
    ''' <summary>
    ''' Order matters here. The XML roots must exist before the tree handler runs, and users,
    ''' departments and roles must be loaded before the combo and the tree are filled.
    ''' </summary>
    Private Sub frmRun_SelectNextUser_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Dim aTmp() As String
       
        On Error GoTo ErrHandler

        Call InitData()
        m_oRoot = m_oXml.CreateElement("Root")
        m_oDeptRoot = m_oXml.CreateElement("DeptRoot")
    
        ' Users are loaded only when assigned users are given or all users are allowed; otherwise
        ' m_oUsers stays the empty collection and no user can be listed.
        If Me.m_sAssignedUsers <> "" Or Me.m_bAllUsers Then
            Me.m_oUsers = GetUsers("", 0, -1, "", False, Me.m_sAssignedUsers, True, 0)
        End If
        Me.m_oDepts = GetDeptsById(m_sDepts)
        Me.m_oRoles = GetRoles(m_sRoles)
      
        Dim i As Integer
        With Me.cboDepts
            .Clear()
            ' Index 0 is the placeholder entry, meaning no department filter.
            .AddItem(0, LoadResString("DEPT_CAPTION_SELECT", ""), True)
            .SelectedIndex = 0
            
            For i = 0 To Me.m_oDepts.Count - 1
                .AddItem(Me.m_oDepts.Item(i).Id, Me.m_oDepts.Item(i).Name, True)
            Next
        End With
        ' Builds the first tree and grid for the current type.
        Call cboType_SelectedIndexChanged(Me.cboType, New System.EventArgs())
        ' Preloads the chosen grid from the incoming ids; each id is parsed with CInt and looked
        ' up in m_oUsers.
        If m_sUserIds <> "" Then
            aTmp = Split(m_sUserIds, ";")
            For i = 0 To UBound(aTmp)
                With Me.m_oUsers.ItemById(CInt(aTmp(i)))
                    Me.grdYUsers.RowCount = Me.grdYUsers.RowCount + 1
                    Me.grdYUsers.SetRow(Me.grdYUsers.RowCount - 1, .Id, .Name)
                End With
            Next
        End If
        
ExitHandler:
        Exit Sub
        
ErrHandler: 
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume ExitHandler
        
    End Sub
    
    ''' <summary>
    ''' Sets up the checkbox tree, the type combo (0 for departments, 1 for roles), and the columns
    ''' of both grids in the order the column enums expect.
    ''' </summary>
    Private Sub InitData()
    
        '二选择部门或角色 树
        With Me.tv
            .CheckBoxes = True
            .MultiSelect = True
        End With
     
        With Me.cboType
            Call .Clear()
            Call .AddItem(0, LoadResString("E_GRP_DEPT_GRP_CAPTION", ""), True)
            Call .AddItem(1, LoadResString("E_GRP_ROLE_GRP_CAPTION", ""), True)
            .SelectedIndex = 0
        End With
        
     
        '三待选用户
        With Me.grdBUsers
            .RowCount = 0
            Call .ClearCols()
            .MultiSelect = True
            Call .AddCol("Id", 0)
            Call .AddCol("节点", 0)
            Call .AddCol(LoadResString("4272", ""), 100)
            
            .RowCount = 0
        End With
        
        With grdYUsers
            .RowCount = 0
            Call .ClearCols()
            .MultiSelect = True
            Call .AddCol("Id", 0)
            Call .AddCol(LoadResString("ES_GRP_MEMBER_GRP_CAPTION", ""), 100)
            
        End With
    End Sub
    
    Private Sub grdBUsers_CellDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grdBUsers.CellDoubleClick
        ' Double-clicking a candidate acts like the Select button.
        Call cmdSel_Click(cmdSel, New System.EventArgs())
    End Sub
 
    Private Sub grdYUsers_CellDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grdYUsers.CellDoubleClick
        ' Double-clicking a chosen row acts like the Unselect button.
        Call cmdUnsel_Click(cmdUnsel, New System.EventArgs())
    End Sub
    
    Private Sub tv_AfterCollapse(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tv.AfterCollapse
        ' Resets the toggle button only when the first root itself is collapsed, not when a child
        ' node collapses.
        If Not Me.tv.Nodes(0).IsExpanded Then
            Me.btnTreeToggle.Text = LoadResString("MODULE_CAPTION_SELECT_DEPT", "")
            Me.btnTreeToggle.ImageKey = "Close.ico"
        End If
    End Sub
    
    Private Sub tv_AfterExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tv.AfterExpand
        Me.btnTreeToggle.Text = LoadResString("MODULE_CAPTION_COLLAPSE_TREE", "")
        Me.btnTreeToggle.ImageKey = "Open.ico"
        
    End Sub
    
    Private Sub tv_NodeCheckChanged(ByVal node As System.Windows.Forms.TreeNode) Handles tv.NodeCheckChanged
        Dim i, sId As Integer
        Dim oUser As ESUser
        Dim oRelateUsers As New ESUsers
        
        Try
            ' Refreshes the filter flag from the last stored keywords; they are not reread from
            ' the text box here.
            m_bIsCmdFilter = Len(Trim(m_sKeyWords)) > 0
            
            ' Node names are "_" & id, so Mid from position 2 gives the id, e.g. "_12" gives 12.
            sId = CInt(Mid(node.Name, 2))
            ' Department tree: every loaded user whose DeptId equals the node id is added and
            ' tagged with that id; unchecking removes the tag and drops any user left with no tag.
            If Me.cboType.SelectedIndex = 0 Then
                If node.Checked Then    '选
                    For i = 0 To Me.m_oUsers.Count - 1
                        oUser = Me.m_oUsers.Item(i)
                        If m_bExceptCom And oUser.Id = goUser.Id Then Continue For
                        
                        If oUser.DeptId = sId Then
                            Call AddUser(sId, oUser)
                        End If
                    Next
                    Call AppItemToList(CStr(sId), m_sIdList)
                Else
                    Call RemoveItemFromList(CStr(sId), m_sIdList)
                    Call RemoveUser(sId)
                End If
            Else
                If node.Checked Then    '选
                    ' Role tree: members are fetched per role and then matched to m_oUsers by
                    ' name, so only users in the loaded set are added, and the current user is
                    ' left out when excluded.
                    oRelateUsers = GetUsers("", sId, -1, "", False, "", True, 0)
                    For i = 0 To oRelateUsers.Count - 1
                        oUser = Me.m_oUsers.Item(oRelateUsers.Item(i).Name)
                        If Not oUser Is Nothing Then
                            If m_bExceptCom And oUser.Id = goUser.Id Then Continue For
                            Call AddUser(sId, oUser)
                        End If
                    Next
                    Call AppItemToList(CStr(sId), m_sIdList)
                Else
                    Call RemoveItemFromList(CStr(sId), m_sIdList)
                    Call RemoveUser(sId)
                End If
            End If
            
            Call ShowInGrid()
        Catch ex As Exception
            EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub
    
    Private Sub ShowInGrid()
        Dim i As Integer
        Dim iRow As Integer
        Dim aKeyWords() As String
        
        Dim sCondition As String = ""
        
        Dim oList As XmlNodeList
        Dim oNode As XmlElement
        Dim oSelectedRoot As XmlElement
        
        Try
            Me.grdBUsers.RowCount = 0
            
            '先判断要不要做筛选，是用m_sIdList还是中间表
            If String.IsNullOrEmpty(m_sIdList) AndAlso Not m_bIsCmdFilter Then
                Exit Sub
            End If
            
            ' In department mode the combo is forced back to the placeholder, so no @DeptId test
            ' applies.
            If cboType.SelectedIndex = 0 Then
                cboDepts.SelectedIndex = 0
            End If
            
            ' With nothing checked, the keyword filter runs over all users in m_oRoot; otherwise
            ' it runs over the users collected for the active tree.
            If String.IsNullOrEmpty(m_sIdList) Then
                oSelectedRoot = m_oRoot
            ElseIf cboType.SelectedIndex = 0 Then
                oSelectedRoot = m_oDeptRoot
            Else
                oSelectedRoot = m_oRoleRoot
            End If
            
            If Not oSelectedRoot.HasChildNodes Then Exit Sub
            oList = oSelectedRoot.ChildNodes
            
            ' Each non-empty keyword adds a case-insensitive contains() on @Name, joined with " or
            ' "; translate lowers only A to Z, which matches the ToLower applied to the keyword.
            If m_bIsCmdFilter Then
                aKeyWords = Split(m_sKeyWords, " ")
                For i = 0 To UBound(aKeyWords)
                    If aKeyWords(i) <> "" Then
                        Call AppItemToList("contains(translate(@Name,'ABCDEFGHIJKLMNOPQRSTUVWXYZ','abcdefghijklmnopqrstuvwxyz'),'" & aKeyWords(i).ToLower & "')", sCondition, " or ", False)
                    End If
                Next
            End If
                  
            ' A department choice is ANDed with the keyword tests. Department 3 with keywords "ab
            ' cd" gives @DeptId=3 and (contains(...,'ab') or contains(...,'cd')).
            If Me.cboDepts.SelectedIndex > 0 Then
                If Me.m_bIsCmdFilter Then ''是否涉及筛选
                    sCondition = "@DeptId=" & Me.cboDepts.ItemData & "  and (" & sCondition & ")"
                Else
                    sCondition = "@DeptId=" & Me.cboDepts.ItemData
                End If
            End If
            
            ' Without any condition, every child of the chosen root is listed.
            If sCondition <> "" Then
                oList = oSelectedRoot.SelectNodes("//Node[" & sCondition & "]")
            End If
          
            If oList Is Nothing Then Exit Sub
            ' Rows are sized up front, then filled with the Id, a blank node column and the Name.
            Me.grdBUsers.RowCount = oList.Count
            
            For Each oNode In oList
                iRow = iRow + 1
                With Me.grdBUsers
                    .SetRow(iRow - 1, oNode.GetAttribute("Id"), "", oNode.GetAttribute("Name"))
                End With
            Next
        Catch ex As Exception
            EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub
    
    ''' <summary>
    ''' Rereads the keywords and, when no tree node is checked, makes sure m_oRoot has one Node per
    ''' user; the Id lookup keeps repeated calls from adding duplicates.
    ''' </summary>
    Private Sub SelectBy()
        Dim i As Integer
        Dim oNode As XmlElement
        Dim oUser As ESUser
        
        Try
            ''每次设置都重新取一遍关键字
            m_sKeyWords = txtFilter.Text
            
            If m_sIdList = "" Then
                For i = 0 To Me.m_oUsers.Count - 1
                    oUser = Me.m_oUsers.Item(i)
                    If m_bExceptCom And oUser.Id = goUser.Id Then Continue For
                    oNode = m_oRoot.SelectSingleNode("//Node[@Id=" & oUser.Id & "]")
                    
                    If oNode Is Nothing Then
                        oNode = m_oXml.CreateElement("Node")
                        With oNode
                            Call .SetAttribute("Id", oUser.Id)
                            Call .SetAttribute("Name", oUser.Name)
                            Call .SetAttribute("DeptId", oUser.DeptId)
                        End With
                        Call m_oRoot.AppendChild(oNode)
                    End If
                Next
            End If

            Call ShowInGrid()
        Catch ex As Exception
            EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub
    
    ''' <summary>
    ''' Adds oUser under the active root, or extends its Parent list. A user first added from node 5
    ''' gets ",5,"; added later from node 7 it becomes ",5,7,"; adding it from 5 again leaves the
    ''' list unchanged.
    ''' </summary>
    Private Sub AddUser(ByVal lId As Integer, ByVal oUser As ESUser)
        Dim oNode As XmlElement
        Dim sParentIdList As String
        
        Try
            If oUser Is Nothing Then Exit Sub
            
            If cboType.SelectedIndex = 0 Then
        
                oNode = m_oDeptRoot.SelectSingleNode("//Node[@Id=" & oUser.Id & "]")
            Else
                oNode = m_oRoleRoot.SelectSingleNode("//Node[@Id=" & oUser.Id & "]")
            End If
          
            If oNode Is Nothing Then
                oNode = m_oXml.CreateElement("Node")
                With oNode
                    Call .SetAttribute("Id", oUser.Id)
                    Call .SetAttribute("Name", oUser.Name)
                    Call .SetAttribute("DeptId", oUser.DeptId)
                    sParentIdList = "," & CStr(lId) & ","
                End With
                If cboType.SelectedIndex = 0 Then
                    Call m_oDeptRoot.AppendChild(oNode)
                Else
                    Call m_oRoleRoot.AppendChild(oNode)
                End If
       
            Else
                sParentIdList = oNode.GetAttribute("Parent")
                If Not ItemExists("," & CStr(lId) & ",", sParentIdList, "") Then
                    sParentIdList = sParentIdList & CStr(lId) & ","
                End If
            End If
            Call oNode.SetAttribute("Parent", sParentIdList)
        Catch ex As Exception
            EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub
   
    ''' <summary>
    ''' Undoes AddUser for node lId in the active root.
    ''' </summary>
    Private Sub RemoveUser(ByVal lId As Integer)
        Dim i As Integer
        Dim sXpath, xExpath As String
        Dim oList As XmlNodeList
        Dim oNode As XmlElement
        
        Try
            If cboType.SelectedIndex = 0 Then
                If Not m_oDeptRoot.HasChildNodes Then Exit Sub
            Else
                If Not m_oRoleRoot.HasChildNodes Then Exit Sub
            End If
            
            ' The comma delimiters keep ",5," from matching inside ",15,".
            xExpath = "," & CStr(lId) & ","
            
            If cboType.SelectedIndex = 0 Then
                oList = m_oDeptRoot.SelectNodes("//Node[contains(@Parent,'" & xExpath & "')]")
            Else
                oList = m_oRoleRoot.SelectNodes("//Node[contains(@Parent,'" & xExpath & "')]")
            End If
            
            If oList.Count = 0 Then Exit Sub
            
            ' Walks backwards so that removing a node does not shift the positions still to be
            ' visited.
            For i = oList.Count To 1 Step -1
                oNode = oList.Item(i - 1)
                sXpath = oNode.GetAttribute("Parent")
                ' A user brought in only by this node is deleted; otherwise only this id is cut
                ' out, e.g. ",5,7," becomes ",7,".
                If sXpath = xExpath Then
                    If cboType.SelectedIndex = 0 Then
                        m_oDeptRoot.RemoveChild(oNode)
                    Else
                        m_oRoleRoot.RemoveChild(oNode)
                    End If
                Else
                    sXpath = Replace(sXpath, xExpath, ",")
                    Call oNode.SetAttribute("Parent", sXpath)
                End If
                
            Next
        Catch ex As Exception
            EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub
    
    Private Sub txtFilter_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtFilter.KeyPress
        Try
            ' Enter moves focus to the grid, which fires LostFocus and so applies the filter.
            If e.KeyChar = Chr(13) Then
                grdBUsers.Focus()
            End If
        Catch ex As Exception
            EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub
    
    ''' <summary>
    ''' The filter is applied when the box loses focus, not on each keystroke.
    ''' </summary>
    Private Sub txtFilter_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtFilter.LostFocus
        Try
            MakeChange()
        Catch ex As Exception
            EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Sub
    
    ''' <summary>
    ''' Stores the keywords, sets the filter flag when they are non-blank, and redraws through
    ''' SelectBy.
    ''' </summary>
    Private Sub MakeChange()
        Try
            '设置是否是筛选
            m_sKeyWords = txtFilter.Text
            If Len(Trim(m_sKeyWords)) > 0 Then
                m_bIsCmdFilter = True
            Else
                m_bIsCmdFilter = False
            End If
            Call SelectBy()
        Catch ex As Exception
            EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
        
    End Sub
    
    Private Sub cmdFilter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdFilter.Click
    End Sub
    
    Private Sub btnTreeToggle_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnTreeToggle.Click
        ' Collapses the first root if it is expanded, otherwise expands it with all descendants;
        ' the expand and collapse handlers update the button.
        If Me.tv.Nodes.Count = 0 Then Exit Sub
        If Me.tv.Nodes(0).IsExpanded Then
            Me.tv.Nodes(0).Collapse()
        Else
            Me.tv.Nodes(0).ExpandAll()
        End If
    End Sub
    
End Class
