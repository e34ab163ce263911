' Edits the access list of one template, picked by the rtId query value. On the first request it
' loads the template's entries and renders them as an HTML table whose cells follow the grd_col
' order, with many of them hidden. It also fills the dropdowns and two checkbox trees with the
' template's tables and fields. The trees are built from a Hashtable of nodeValue structures keyed
' "All", "T" plus table name and "F" plus field id, then expanded by showTree. On save, hidData
' holds ';'-separated rows of '|'-separated fields in grd_col order; each row becomes a cBOAci,
' and the set replaces the template's list through SetAcl. ViewState("rtId") links the first load
' to the save postback.
Imports ESBasic
Imports TormeNex
Imports ESBasic.Security
Imports ESBasic.Helpers
Imports ESBasic.ObjectManagement
Imports ESBasic.Globalization.Info
Imports ESBasic.Security.Permissions
Imports ESBasic.CmnDataTypes

Imports ESCore.DB
Imports ESCal.DB
Imports ESCal.Business
Imports ESCal.ServerDefinition
Imports ESCal.ServerPublic

Imports ESCore.Components
Imports ESCore.MetaData
Imports ESCore.Business
Imports ESCore.DataEntity
Imports ESCore.DataEntity.es

Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports ESWeb10.ESWeb10
Imports ESBasic.Widgets

Namespace ESWeb10.ESWeb10
Partial Public Class sysTmpAuth
    Inherits ESBasePage

    '用于Grid生成
    Private Enum Fld_Type
        ''' <summary>
        ''' Cell kinds for addToRow: plain text, text followed by a department picker button, or a
        ''' checkbox.
        ''' </summary>
        type_none = 0
        type_input = 1
        type_checkbox = 2
    End Enum

    ''' <summary>
    ''' Cell positions of each grid row. BuiltTableHead and AddRowToTable add cells in exactly this
    ''' order, and GetAciFromTable reads the posted fields by these values, so all three must change
    ''' together.
    ''' </summary>
    Private Enum grd_col
        col_authTypeDesc
        col_roleName
        col_DeptScope
        col_DeptIds
        col_DeptNames
        col_Fill
        col_c
        col_u
        col_d
        col_Read
        col_prt
        col_saveLocal
        col_Export
        col_readScope
        col_partInProc
        col_fillBySub
        col_fillBySuper
        col_fldsEditable
        col_fldsHidden
        col_authId
        col_roleId
        col_SelfUpd
        col_byFlds
        col_expSpec
        col_expDesc
        col_authType
    End Enum


    '###################################################################################################
    ' page_load
    '问题：但重建树的时候，状态能够保存，从数据库中得到的信息能够覆盖状态，而不会重复增加同样新的Entry。
    '###################################################################################################
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        If IsPostBack Then Return
        ' Everything below runs only on the first request; a postback such as linkSave relies on
        ' ViewState("rtId") saved here.
        If (Not mRm Is Nothing) Then
            Page.DataBind()
        End If

        ' With no connection in the session, an error window is shown and nothing is built.
        If Session("conn") Is Nothing Then
            errWindow.errDebug(Me, 3859, mRm.GetString("S00272"), True)
            Return
        End If

        ' Order matters: InitData sets ViewState("rtId"), which InitInfo's tree and BuiltGrid
        ' read, and InitInfo sets hidIsOuter, which BuiltGrid embeds into each department button.
        InitData()          '初始化数据
        InitInfo()
        BuiltGrid()         '生成ACL列表
    End Sub

    '初始化数据
    Private Sub InitData()
        ' A missing query value becomes an empty string, so later CStr calls never see Nothing.
        If Not Request.QueryString("rtId") Is Nothing Then
            ViewState("rtId") = Request.QueryString("rtId")
        Else
            ViewState("rtId") = ""
        End If

        If Not Request.QueryString("rtName") Is Nothing Then
            ' The name arrives URL-encoded and is decoded once before it is stored.
            ViewState("rtName") = Server.UrlDecode(Request.QueryString("rtName"))
        Else
            ViewState("rtName") = ""
        End If
        hidRtId.Value = CStr(ViewState("rtId"))
        hidRtName.Value = CStr(ViewState("rtName"))
    End Sub

    '初始化信息
    Private Sub InitInfo()
        ' Permission filter choices; the values are short keywords, not indexes.
        addListToSelect(selFld, "none", mRm.GetString("S00800"))
        addListToSelect(selFld, "new", mRm.GetString("S00709"))
        addListToSelect(selFld, "upd", mRm.GetString("S00216"))
        addListToSelect(selFld, "del", mRm.GetString("S00087"))
        addListToSelect(selFld, "read", mRm.GetString("S00801"))
        addListToSelect(selFld, "print", mRm.GetString("S00437"))
        addListToSelect(selFld, "savelocal", mRm.GetString("S00802"))
        addListToSelect(selFld, "import", mRm.GetString("S00803"))
        selFld.SelectedIndex = 0

        '读数据的范围（过滤条件），同一用户读不同数据
        addListToSelect(selReadScope, 0, mRm.GetString("S00433"))
        ' Integer values 0 to 4 are stored as their string form because addListToSelect takes a
        ' String value.
        addListToSelect(selReadScope, 1, mRm.GetString("S00804"))
        addListToSelect(selReadScope, 2, mRm.GetString("S00805"))
        addListToSelect(selReadScope, 3, mRm.GetString("S00806"))
        addListToSelect(selReadScope, 4, mRm.GetString("S00807"))
        selReadScope.SelectedIndex = 0

        '隐藏写的范围（过滤条件），同一用户同时隐藏某些字段，全部显示其它字段
        addListToSelect(selhideScope, "none", mRm.GetString("S00061"))
        addListToSelect(selhideScope, "sel", mRm.GetString("S00808"))
        selhideScope.SelectedIndex = 0

        '特殊范围，可能与“更新字段（单个）”冲突，只能有一个生效。
        addListToSelect(selScope, "all", mRm.GetString("S00433"))
        addListToSelect(selScope, "sel", mRm.GetString("S00808"))
        selScope.SelectedIndex = 0

        ' The second and third tabs start hidden on first load.
        tab2.Style.Add("display", "none")
        tab3.Style.Add("display", "none")

        ' AllowOuter on the single home record decides whether the department picker is opened
        ' with 1 or 0 as its second argument.
        Dim oHome As New ESHome
        Dim oEplRepo As New ESHomeRepo
        oEplRepo.Connect(thisConn.m_stateForEsCore3, "", "")
        oHome = oEplRepo.GetOne(True)
        If oHome.AllowOuter Then
            hidIsOuter.Value = "1"
        Else
            hidIsOuter.Value = "0"
        End If
        oHome = Nothing

        BuiltTree()     '生成树.
    End Sub

    ''' <summary>
    ''' Appends one option to an HTML select; the order of the calls is the display order.
    ''' </summary>
    Private Sub addListToSelect(ByVal name As HtmlSelect, ByVal value As String, ByVal text As String)
        Dim oItem As New ListItem()
        With oItem
            .Value = value
            .Text = text
        End With
        name.Items.Add(oItem)
    End Sub

    '----------------------------------------------------------------------------------------------------
    ' 生成ACL列表
    Private Sub BuiltGrid()

        ' Reads the template by rtId and writes one header row plus one row per entry into a table
        ' named tbAcl inside divAcl.
        Dim oRepo As New cTmpRepo
        Dim oTmp As New cTmp
        Dim oAcl As cBOAcl
        Dim oAci As cBOAci
        Dim i As Integer

        'Builttable
        Dim table As New HtmlTable()
        Try
            oRepo.Connect(thisConn.m_stateForEsCore3, "", "")
            ' The key passed is the rtId from the query string, which may be empty.
            oTmp = oRepo.GetOne(CStr(ViewState("rtId")), CESEnum_KeyName.RtId, False)
            oAcl = oTmp.Acl

            BuiltTableHead(table)

            ' Data rows are numbered from 1, because row 0 is the header; that number is the index
            ' the client-side row handlers receive.
            If oAcl.Count > 0 Then
                For i = 0 To oAcl.Count - 1
                    oAci = oAcl.Item(i)
                    AddRowToTable(oAcl.Item(i), table, i + 1)
                    oAci = Nothing
                Next
            End If

            '把表格加到div中
            divAcl.Controls.Add(table)
        Catch ex As Exception
            ' Any failure is rethrown with the full text of the original exception as its message.
            Throw New Exception(ex.ToString)
        Finally
            oTmp = Nothing
            oAcl = Nothing
            table = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Builds one cell. For type_input the text is HTML-encoded and followed by a button that calls
    ''' openDept with the row number and hidIsOuter. For type_checkbox the text decides the checked
    ''' state.
    ''' </summary>
    Private Sub addToRow(ByRef row As HtmlTableRow, ByVal text As String, Optional ByVal type As Fld_Type = Fld_Type.type_none, Optional ByVal hidden As Boolean = False, Optional ByVal iRow As Integer = 1)
        Dim cell As New HtmlTableCell
        Try
            Select Case type
                Case Fld_Type.type_none
                    cell.InnerText = text
                Case Fld_Type.type_input
                    ' Only type_input encodes its text here; type_none uses InnerText, which the
                    ' control encodes itself.
                    cell.InnerHtml = HttpUtility.HtmlEncode(text) & "<input type='button' id='btn' style='width:30px' value='...' onclick='openDept(" & iRow & "," & hidIsOuter.Value & ")'>"
                Case Fld_Type.type_checkbox
                    ' Booleans reach this point as "True" or "False", so lowercasing and comparing
                    ' with "true" gives the checked state; any other text leaves the box
                    ' unchecked.
                    cell.InnerHtml = "<input type='checkbox'  id='chk' " & IIf(text.ToLower = "true", "checked", "") & " >"
            End Select

            ' Hidden cells are still added, so a row's cell index stays equal to its grd_col
            ' value.
            If hidden Then cell.Style.Add("display", "none")
            row.Cells.Add(cell)
        Catch ex As Exception
            ex.ToString()
        End Try
    End Sub

    ''' <summary>
    ''' Writes the header row with one cell per grd_col member. Internal columns carry plain English
    ''' keys instead of resource strings and are hidden.
    ''' </summary>
    Private Sub BuiltTableHead(ByRef table As HtmlTable)
        With table
            .ID = "tbAcl"
            .Width = "100%"
            .CellPadding = 0
            .CellSpacing = 0
        End With

        ' The header row gets the fixed height and background used by the grid.
        Dim row As New HtmlTableRow()
        row.Height = "24px"
        row.BgColor = "#c9d7e4"
        '各个列按照grd_col定义的顺序进行增加.对于隐藏的列，增加单元格但不显示
        addToRow(row, mRm.GetString("S00809"), Fld_Type.type_none, False)                           '0 授权对象类型(在grd_col中只用于提示)
        addToRow(row, mRm.GetString("S00664"), Fld_Type.type_none, False)                           '1 角色名称/用户名称
        addToRow(row, "deptScope", Fld_Type.type_none, True)                                        '2 部门范围
        addToRow(row, "deptIds", Fld_Type.type_none, True)                                          '3 部门关键字
        addToRow(row, mRm.GetString("S00810"), Fld_Type.type_none, False)                           '4 部门
        addToRow(row, mRm.GetString("S00811"), Fld_Type.type_none, True)                            '5 包含下属部门(隐藏)
        addToRow(row, mRm.GetString("S00709"), Fld_Type.type_none, False)                           '6 创建
        addToRow(row, mRm.GetString("S00216"), Fld_Type.type_none, False)                           '7 更新
        addToRow(row, mRm.GetString("S00087"), Fld_Type.type_none, False)                           '8 删除
        addToRow(row, mRm.GetString("S00801"), Fld_Type.type_none, False)                           '9 读取
        addToRow(row, mRm.GetString("S00437"), Fld_Type.type_none, False)                           '10 打印
        addToRow(row, mRm.GetString("S00802"), Fld_Type.type_none, False)                           '11 保存到本地
        addToRow(row, mRm.GetString("S00803"), Fld_Type.type_none, False)                           '12 导入
        addToRow(row, "readScope", Fld_Type.type_none, True)                                        '13 读数据范围
        addToRow(row, "partInProc", Fld_Type.type_none, True)                                       '14 过程中部分读
        addToRow(row, "fillBySub", Fld_Type.type_none, True)                                        '15 由子填充
        addToRow(row, "fillBySuper", Fld_Type.type_none, True)                                      '16 由母填充
        addToRow(row, "fldsEditable", Fld_Type.type_none, True)                                     '17 可编辑字段
        addToRow(row, "fldsHidden", Fld_Type.type_none, True)                                       '18 隐藏字段
        addToRow(row, "authId", Fld_Type.type_none, True)                                           '19 授权标识
        addToRow(row, "roleId", Fld_Type.type_none, True)                                           '20 role标识
        addToRow(row, "selfupd", Fld_Type.type_none, True)                                          '21 自己更新自己（用户只对自己记录具有更新权限）
        addToRow(row, "byFlds", Fld_Type.type_none, True)                                           '22 字段条件
        addToRow(row, "expSpec", Fld_Type.type_none, True)                                          '23 导出特殊字符串
        addToRow(row, "expDesc", Fld_Type.type_none, True)                                          '24 导出说明字符串
        addToRow(row, "authType", Fld_Type.type_none, True)                                         '25 1-User,0-role

        table.Rows.Add(row)
    End Sub

    '添加Row到Grid
    Private Sub AddRowToTable(ByVal aci As cBOAci, ByRef table As HtmlTable, ByVal iRow As Integer)

        Dim row As New HtmlTableRow
        ' Clicking a row passes its 1-based number to setCurruntRow, and the first data row starts
        ' highlighted.
        row.Attributes.Add("onclick", "setCurruntRow(" & iRow & ")")
        If iRow = 1 Then row.Style.Add("background-color", "#fff5d7")

        With aci
            ' AuthBy 0 marks a role entry; any other value is treated as a user entry for the type
            ' label, the name and the id.
            addToRow(row, IIf(.AuthBy = 0, mRm.GetString("S00770"), mRm.GetString("S00771")))                           '0 授权对象类型
            addToRow(row, IIf(.AuthBy = 0, .RoleName, .UserName))                                                       '1 角色名称/用户名称     '显示用户名/角色名
            addToRow(row, .DeptScope, , True)                                                                           '2 部门范围
            addToRow(row, .DeptIds, , True)                                                                             '3 部门ID串
            ' Only role entries (AuthBy = 0) get the department picker button. An empty department
            ' list shows the S00772 text instead, and that text becomes the cell text.
            addToRow(row, IIf(.DeptNames = "", mRm.GetString("S00772"), .DeptNames), IIf(.AuthBy = 0, Fld_Type.type_input, Fld_Type.type_none), False, iRow)        '4 部门名称串
            ' The hidden column 5 is true when any of create, update or delete is granted.
            addToRow(row, .C Or .U Or .D, , True)                                                                       '5 包含下属部门(隐藏)，现在用于是否校验数据范围
            addToRow(row, .C, Fld_Type.type_checkbox)                                                                   '6 创建
            addToRow(row, .U, Fld_Type.type_checkbox)                                                                   '7 更新
            addToRow(row, .D, Fld_Type.type_checkbox)                                                                   '8 删除
            addToRow(row, .R, Fld_Type.type_checkbox)                                                                   '9 读取
            addToRow(row, .Prt, Fld_Type.type_checkbox)                                                                 '10 打印
            addToRow(row, .SaveLocal, Fld_Type.type_checkbox)                                                           '11 保存到本地
            addToRow(row, .Export, Fld_Type.type_checkbox)                                                              '12 导入
            addToRow(row, .AdvRead.ReadScope, , True)                                                                   '13 读数据范围
            addToRow(row, .AdvRead.PartInProc, , True)                                                                  '14 过程中部分读  
            addToRow(row, .AdvRead.FillBySub, , True)                                                                   '15 由子填充
            addToRow(row, .AdvRead.FillBySuper, , True)                                                                 '16 由母填充
            addToRow(row, .AdvUpd.FillFlds, , True)                                                                     '17 可编辑字段
            addToRow(row, .AdvUpd.HiddenFlds, , True)                                                                   '18 隐藏字段
            addToRow(row, CStr(.AuthId), , True)                                                                        '19 授权标识
            ' Role id and user id share this column; GetAciFromTable splits it back by AuthBy.
            ' Example: AuthBy 1 with UserId 7 writes 7 here, and the save reads it back as UserId
            ' 7 and RoleId 0.
            addToRow(row, IIf(.AuthBy = 0, .RoleId, .UserId), , True)                                                   '20 角色标识
            addToRow(row, CStr(.AdvUpd.SelfUpd), , True)                                                                '21 自己编辑自己
            addToRow(row, .AdvRead.ByFlds, , True)                                                                      '22 字段条件 byXX.Fid=1;byYY.Fid=2;<<cdn xmlns=''/>>        
            addToRow(row, .AdvRead.ExpSpec, , True)                                                                     '23 导出特殊字符串
            addToRow(row, .AdvRead.ExpDesc, , True)                                                                     '24 导出说明字符串
            addToRow(row, CStr(.AuthBy), , True)                                                                        '25 1-User,0-Role
        End With

        table.Rows.Add(row)
    End Sub

    '生成树
    Private Sub BuiltTree()
        ' Fills the two trees and the four link-field dropdowns from the template's tables.
        Dim oTbs As New ESRtTables
        Dim oTbRepo As New ESRtTableRepo
        Dim stuNodes As New Hashtable
        Dim aNodes() As String

        Try
            oTbRepo.Connect(thisConn.m_stateForEsCore3, "", "")
            ' On a repository error the error window is shown and the trees stay empty.
            oTbs = oTbRepo.GetAll(ViewState("rtId"))
            If oTbRepo.ErrNumber <> 0 Then
                errWindow.errDebug(Me, oTbRepo.ErrNumber, oTbRepo.ErrDescription, True)
                Exit Sub
            End If
            ' With no tables, the "All" node is never created, so the early exit avoids reading
            ' its children.
            If oTbs.Count = 0 Then Exit Sub
            Dim i, j As Integer
            For i = 0 To oTbs.Count - 1
                Dim oTb As ESRtTable = oTbs.Item(i)
                Dim sTbName As String = oTb.Name
                ' Each table hangs under the root key "All" and each field under "T" plus its
                ' table name, so table and field keys cannot clash; for example, field 12 of table
                ' Orders gets key "F12" under parent "TOrders".
                BuildData(stuNodes, "T" & sTbName, "All", oTb.Name)      'Table详细信息

                'Fld
                For j = 0 To oTb.Fields.Count - 1
                    Dim oFi As ESRtField = oTb.Fields.Item(j)
                    BuildData(stuNodes, "F" & oFi.Id, "T" & sTbName, oFi.Name)      'field详细信息

                    ' Only FixedLink fields are offered in selFld1 to selFld4, with the field id
                    ' as value and "table.field" as text.
                    If oFi.BaseType = CESEnum_BaseType.FixedLink Then
                        addListToSelect(selFld1, CStr(oFi.Id), sTbName & "." & oFi.Name)
                        addListToSelect(selFld2, CStr(oFi.Id), sTbName & "." & oFi.Name)
                        addListToSelect(selFld3, CStr(oFi.Id), sTbName & "." & oFi.Name)
                        addListToSelect(selFld4, CStr(oFi.Id), sTbName & "." & oFi.Name)
                    End If
                    oFi = Nothing
                Next
                oTb = Nothing
            Next
            ' The root node holds every table key in insertion order; each of those keys starts
            ' one branch in both tree views.
            Dim objNode2 As Object = stuNodes.Item("All")
            Dim nodeAll As nodeValue
            If objNode2 Is Nothing Then
                nodeAll = Nothing
            Else
                nodeAll = CType(objNode2, nodeValue)
            End If

            With nodeAll
                aNodes = .children
            End With

            Dim sNode As String
            ' Both trees are built from the same hashtable, so they show identical branches.
            For Each sNode In aNodes
                Me.showTree(tvTreeView.Nodes, stuNodes, sNode)
                Me.showTree(tv2.Nodes, stuNodes, sNode)
            Next

        Catch ex As Exception
            Throw New Exception(ex.ToString)
        Finally
            oTbs = Nothing
        End Try
    End Sub

    '加节点到集合
    Private Sub BuildData(ByRef oHash As Hashtable, ByVal sKey As String, ByVal sFKey As String, ByVal sText As String)
        ' Links sKey as a child of sFKey in the hashtable, creating empty entries for keys not yet
        ' present.
        Dim blnKey As Boolean = True
        Dim blnFKey As Boolean = True
        Dim nodeP As nodeValue = Nothing
        Dim nodeCurr As nodeValue = Nothing

        ' nodeValue is a structure, so the hashtable holds boxed copies; the entries added here
        ' are default values, not Nothing.
        If Not oHash.ContainsKey(sKey) Then
            oHash.Add(sKey, nodeCurr)
            blnKey = False
        End If

        If Not oHash.ContainsKey(sFKey) Then
            oHash.Add(sFKey, nodeP)
            blnFKey = False
        End If

        ' When both keys already exist, the call links nothing, so a repeated table name or field
        ' id adds no second child entry.
        If blnKey And blnFKey Then Exit Sub

        ' The existing entry is read before its parent and text are set, so children collected
        ' while the key served only as a parent are kept.
        Dim ojbNodeCurr As Object = oHash(sKey)
        If (ojbNodeCurr Is Nothing) Then
            nodeCurr = Nothing
        Else
            nodeCurr = CType(ojbNodeCurr, nodeValue)
        End If

        ' Only the copy is changed here; it becomes visible when it is stored back below.
        With nodeCurr
            .parent = sFKey
            .text = sText
        End With

        Dim ojbNodeP As Object = oHash(sFKey)
        If (ojbNodeP Is Nothing) Then
            nodeP = Nothing
        Else
            nodeP = CType(ojbNodeP, nodeValue)
        End If

        ' Each added child grows the array by one with ReDim Preserve, keeping the earlier
        ' children in insertion order.
        With nodeP
            If .children Is Nothing Then
                ReDim .children(0)
            Else
                ReDim Preserve .children(UBound(.children) + 1)
            End If
            .children(UBound(.children)) = sKey
        End With

        ' Writing both copies back is required, because changes to an unboxed structure and a
        ' ReDim'd array do not reach the stored entry.
        oHash(sKey) = nodeCurr
        oHash(sFKey) = nodeP
    End Sub


    ''' <summary>
    ''' Recursively adds the node for oRootKey and then its children, depth first, under the given
    ''' collection; keys absent from the hashtable are skipped.
    ''' </summary>
    Public Sub showTree(ByVal nodes As TreeNodeCollection, ByRef oNodes As System.Collections.Hashtable, ByVal oRootKey As String)
        ' This guard also stops the recursion for child keys that were never registered.
        If Not oNodes.ContainsKey(oRootKey) Then Exit Sub
        Dim newNode As New TreeNodeEx
        Dim sKey As String
        Dim objNode As Object = oNodes(oRootKey)
        Dim node As nodeValue
        If (objNode Is Nothing) Then
            node = Nothing
        Else
            node = CType(objNode, nodeValue)
        End If

        newNode.Expanded = False
        newNode.ShowCheckBox = True
        newNode.Checked = False

        newNode.Text = node.text
        newNode.Value = oRootKey
        ' A node starts checked when its text is one whole item of the comma-separated
        ' ViewState("dept"). For example, "A,B" checks "B", since ",A,B," contains ",B,", but does
        ' not check "AB".
        If Me.ViewState("dept") <> "" Then
            If InStr("," & Me.ViewState("dept") & ",", "," & node.text & ",") > 0 Then
                newNode.Checked = True
            End If
        End If

        nodes.Add(newNode)
        ' Leaf nodes such as fields have no children array, so recursion stops here.
        If node.children Is Nothing Then Exit Sub
        For Each sKey In node.children
            showTree(newNode.ChildNodes, oNodes, sKey)
        Next
    End Sub

    ''' <summary>
    ''' A tree entry: the parent key, the child keys in insertion order, and the display text.
    ''' </summary>
    Public Structure nodeValue
        Dim parent As String
        Dim children() As String
        Dim text As String
    End Structure

    '===================================================================
    '保存ACL
    Private Sub linkSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles linkSave.Click
        ' hidData carries every grid row serialized on the client; rows removed there are absent
        ' here.
        Dim sData As String = hidData.Value
        Dim oTmp As New cTmp
        Dim oAcl As New cBOAcl
        Dim oRepo As New cTmpRepo
        Dim oAci As cBOAci

        Dim aData() As String
        Dim i As Integer

        Try
            ' Decoding happens twice, with the leftover "&gt;" and "&lt;" replaced by hand, so
            ' text that was encoded twice still ends up with real angle brackets.
            sData = HttpUtility.HtmlDecode(sData).Replace("&gt;", ">")
            sData = HttpUtility.HtmlDecode(sData).Replace("&lt;", "<")

            ' Empty segments are dropped, so an empty or trailing ';' adds no entry; with no rows
            ' the loop does not run and an empty list is saved.
            aData = sData.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)

            ' Each row must have at least 26 '|'-separated fields, since GetAciFromTable indexes
            ' up to col_authType.
            For i = 0 To UBound(aData)
                oAci = GetAciFromTable(aData(i))
                oAcl.Add(oAci)
            Next

            oRepo.Connect(thisConn.m_stateForEsCore3, "", "")
            oTmp = oRepo.GetOne(CStr(ViewState("rtId")), CESEnum_KeyName.RtId, False)
            ' The posted rows replace the template's whole access list before saving.
            oTmp.Acl = oAcl

            ' On failure the error window is shown and the parent window is not told to close.
            If Not oRepo.SetAcl(oTmp) Then
                errWindow.errDebug(Me, oRepo.ErrNumber, oRepo.ErrDescription, True)
                Exit Sub
            End If

            '调用父页面方法,刷新表 
            Response.Write("<script type='text/javascript' language='javascript'>window.parent.closeTmpAuth(true);</script>")
        Catch ex As Exception
            Throw New Exception(ex.ToString)
        Finally
            oTmp = Nothing
            oAcl = Nothing
        End Try
    End Sub

    Private Function GetAciFromTable(ByVal s As String) As cBOAci
        Dim oAci As New cBOAci
        Dim aData() As String = s.Split("|"c)
        With oAci

            ' An empty authId becomes 0, which marks a row that has no stored id yet.
            .AuthId = CInt(IIf(aData(grd_col.col_authId) = "", 0, aData(grd_col.col_authId)))
            .AuthBy = CInt(aData(grd_col.col_authType))
            ' AuthBy 1 means a user, so the shared id and name columns go to UserId and UserName;
            ' otherwise they go to RoleId and RoleName. For example, authType "0", id "5" and name
            ' "Admins" give RoleId 5, RoleName "Admins", UserId 0 and UserName "".
            .RoleId = CInt(IIf(.AuthBy <> 1, aData(grd_col.col_roleId), 0))
            .RoleName = IIf(.AuthBy <> 1, aData(grd_col.col_roleName), "")
            .UserId = CInt(IIf(.AuthBy = 1, aData(grd_col.col_roleId), 0))
            .UserName = IIf(.AuthBy = 1, aData(grd_col.col_roleName), "")
            .DeptIds = aData(grd_col.col_DeptIds)
            .DeptNames = aData(grd_col.col_DeptNames)
            ' The department scope is derived rather than posted: 1 when any department ids are
            ' present, otherwise 0.
            .DeptScope = IIf(aData(grd_col.col_DeptIds) <> "", 1, 0)
            ' The flag fields must hold text that CBool accepts, such as "True" or "False".
            .C = CBool(aData(grd_col.col_c))
            .U = CBool(aData(grd_col.col_u))
            .D = CBool(aData(grd_col.col_d))
            .R = CBool(aData(grd_col.col_Read))
            .Prt = CBool(aData(grd_col.col_prt))
            .SaveLocal = CBool(aData(grd_col.col_saveLocal))
            .Export = CBool(aData(grd_col.col_Export))

            .AdvRead.PartInProc = CBool(aData(grd_col.col_partInProc))
            .AdvRead.FillBySub = CBool(aData(grd_col.col_fillBySub))
            .AdvRead.FillBySuper = CBool(aData(grd_col.col_fillBySuper))
            ' readScope must be numeric, matching the 0 to 4 values of selReadScope.
            .AdvRead.ReadScope = CInt(aData(grd_col.col_readScope))

            .AdvUpd.FillFlds = aData(grd_col.col_fldsEditable)
            .AdvUpd.HiddenFlds = aData(grd_col.col_fldsHidden)

            .AdvUpd.SelfUpd = CBool(aData(grd_col.col_SelfUpd))

            .AdvRead.ByFlds = aData(grd_col.col_byFlds)
            .AdvRead.ExpSpec = aData(grd_col.col_expSpec)
            .AdvRead.ExpDesc = aData(grd_col.col_expDesc)
        End With
        GetAciFromTable = oAci
    End Function

End Class

End Namespace
