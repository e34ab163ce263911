' Serves the page for adding or editing one outer link record, reached in AddRs or EditRs mode
' through the sType query value. On the first request in EditRs mode it loads the link through
' ESOuterLinkRepo and fills the form controls and hidden fields. It then builds a one-row
' parameter grid and passes the link's roles and departments to the browser through a ShowLinkAcl
' startup script. On save, SetSave reads the form, encodes parameters and access entries from
' hidden fields, and calls Add or Update depending on whether hidLinkid is empty. Hidden fields
' carry the mode, link ID, class ID and role data across postbacks, and clearData redraws the
' access display after a failed save.
Imports System
Imports System.Collections
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Text
Imports ADODB
Imports ESCore
Imports ESBP

Namespace ESWeb10.ESWeb10
Partial Public Class DefinedUrl
    Inherits ESBasePage

    Private mhBookDatas As Hashtable
    ''' <summary>
    ''' Holds the loaded link's Paras string, set only on the first EditRs request. An unset String
    ''' compares equal to "" in VB, so on other requests the grid prefill in Page_Load is skipped.
    ''' </summary>
    Private mPara As String

    ''' <summary>
    ''' Names the grid's column positions, which the code also indexes with the literals 0, 1 and 2.
    ''' </summary>
    Public Enum colHeaderText
        colChecked = 0                  '是否选中
        paraName = 1                    '参数名称
        paraVal = 2                     '参数值
    End Enum

    '在此处放置用于初始化页的用户代码
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim linkInfo As ESOuterLink  '使用的链接信息对象
        Dim lnkRepo As ESOuterLinkRepo   '操作链接的接口
        Dim straryPara() As String  '链接的参数

        ' A missing session connection means the login has timed out. DataBind still runs before
        ' returning so the page's bound expressions render with the error.
        If Session("conn") Is Nothing Then                                                                 '判断登录是否超时
            errWindow.errDebug(Me, 3859, mRm.GetString("S00272"), True)
            Page.DataBind()
            Return
        Else
            If Not mRm Is Nothing Then
                Page.DataBind()
            End If
        End If

        '如果当前用户不是管理员，则不让修改选项
        If Session("conn") Is Nothing OrElse Not thisConn.m_stateForEsCore3.loginInfo.isAdmin Then
            ' Stops the response for non-admin users before any control is filled.
            Response.End()
        End If

        ' The response also ends when the session object's workByReplacer flag is set.
        If Session("conn") Is Nothing OrElse Session("conn").workByReplacer Then
            Response.End()
        End If

        If Not Page.IsPostBack Then
            ' When the client function checkUrlData returns false, the postback is cancelled.
            btnSave.Attributes.Add("onclick", "if (!checkUrlData()) return false;")

            ' Both dropdowns get the same two option strings. SetSave maps S00491 to 1 and the
            ' other option to 0.
            cboIsView.Items.Add(mRm.GetString("S00491"))
            cboIsView.Items.Add(mRm.GetString("S00492"))

            cboIsOpen.Items.Add(mRm.GetString("S00491"))
            cboIsOpen.Items.Add(mRm.GetString("S00492"))

            ' Prefixing "" turns a missing query value into an empty string before Trim is called.
            ' An empty sType therefore skips all form loading.
            If ("" & Request.QueryString("sType")).Trim() <> "" Then
                hidsType.Value = Request.QueryString("sType").Trim()

                ' Empty hidden fields make this a new record; an empty hidLinkid is what makes
                ' SetSave call Add instead of Update.
                If hidsType.Value = "AddRs" Then
                    hidLinkid.Value = ""
                    hidDridCurPage.Value = ""
                    hidDridSortExp.Value = ""
                    hidRoleIds.Value = ""
                    hidRoleNames.Value = ""
                    hidTmpClassId.Value = ""
                    ShowAcl()
                ElseIf hidsType.Value = "EditRs" Then
                    If ("" & Request.QueryString("sUrlID")).Trim() <> "" Then
                        hidLinkid.Value = Request.QueryString("sUrlID").Trim()
                    Else
                        ' EditRs without sUrlID cannot load a record, so the error is shown and
                        ' loading stops.
                        errWindow.errDebug(Me, 3859, mRm.GetString("S00062"), True)
                        Page.DataBind()
                        Return
                    End If
                    If ("" & Request.QueryString("sSendDgridCurPage")).Trim() <> "" Then
                        ' The list page's grid page and sort expression are URL-decoded and kept
                        ' in hidden fields. The server code here only stores them.
                        hidDridCurPage.Value = Server.UrlDecode(Request.QueryString("sSendDgridCurPage").Trim())
                    Else
                        hidDridCurPage.Value = ""
                    End If
                    If ("" & Request.QueryString("sSendDgridSortExp")).Trim() <> "" Then
                        hidDridSortExp.Value = Server.UrlDecode(Request.QueryString("sSendDgridSortExp").Trim())
                    Else
                        hidDridSortExp.Value = ""
                    End If

                    linkInfo = New ESOuterLink
                    lnkRepo = New ESOuterLinkRepo
                    lnkRepo.Connect(thisConn.m_stateForEsCore3, "", "")

                    ' CInt raises an exception when sUrlID is not numeric.
                    linkInfo = lnkRepo.GetOne(CInt(hidLinkid.Value))

                    ' The repository reports failure through ErrNumber rather than by throwing, so
                    ' a nonzero value shows its message and stops.
                    If lnkRepo.ErrNumber <> 0 Then
                        errWindow.errDebug(Me, lnkRepo.ErrNumber, lnkRepo.ErrDescription, True)
                        Page.DataBind()
                        Return
                    End If

                    txtRtClass.Text = linkInfo.ClassName.Trim()
                    ' The full class path is kept separately from the display name, because
                    ' SetSave derives ClassName from its last comma segment.
                    hidRtClass.Value = linkInfo.ClassFullName.Trim()
                    hidTmpClassId.Value = linkInfo.ClassId

                    txtUrlName.Text = linkInfo.Name.Trim()
                    txtUrlPath.Text = linkInfo.Url.Trim()
                    txtUrlDes.Text = linkInfo.Desc.Trim()

                    ' A stored value of 0 selects S00492; any other value selects S00491.
                    cboIsView.SelectedValue = IIf(linkInfo.IfShow = 0, mRm.GetString("S00492"), mRm.GetString("S00491"))
                    cboIsOpen.SelectedValue = IIf(linkInfo.IfOpen = 0, mRm.GetString("S00492"), mRm.GetString("S00491"))

                    mPara = linkInfo.Paras

                    ' Sends the loaded link's role and department entries to the browser and fills
                    ' hidRoleIds.
                    ShowAcl(linkInfo.Acl)

                    linkInfo = Nothing

                Else
                    errWindow.errDebug(Me, 3859, mRm.GetString("S00062"), True)
                    Page.DataBind()
                    Return

                End If
            End If
        End If

        Page.DataBind()

        ' The grid is built after DataBind because showGrd binds the grid itself.
        showGrd()

        ' Only the text before the first "|" is restored, into the row's name box, and the
        ' checkbox is ticked. For example, Paras "userid|1" gives the text "userid" and a checked
        ' box.
        If mPara <> "" Then
            straryPara = Split(mPara, "|")
            CType(grd.Items(0).Cells(0).Controls(0), CheckBox).Checked = True
            CType(grd.Items(0).Cells(1).Controls(0), TextBox).Text = straryPara(0)
        End If
    End Sub

    ''' <summary>
    ''' Builds a single-row grid once, returning early when the grid already has rows.
    ''' </summary>
    Private Sub showGrd()
        If grd.Items.Count > 0 Then Return

        Dim datAtable As DataTable = New DataTable
        Dim datRow As DataRow
        Dim datView As DataView

        With datAtable
            .Columns.Add(New DataColumn(mRm.GetString("S00426"), GetType(System.String)))
            .Columns.Add(New DataColumn(mRm.GetString("S00631"), GetType(System.String)))
            .Columns.Add(New DataColumn(mRm.GetString("S00632"), GetType(System.String)))
            datRow = datAtable.NewRow()
            ' Only the third column gets a value. SetSave compares that cell's text with S00630 to
            ' set the parameter flag.
            datRow(2) = mRm.GetString("S00630")
            datAtable.Rows.Add(datRow)
        End With

        datView = New DataView(datAtable)
        With grd
            .DataSource = datView
            .CellPadding = 3
            .CellSpacing = 0
            .DataBind()
            ' The widths of 80, 179 and 179 pixels are set on the first row's cells after binding,
            ' because the row exists only after DataBind.
            .Items(0).Cells(0).Width = Unit.Parse("80")
            .Items(0).Cells(1).Width = Unit.Parse("179")
            .Items(0).Cells(2).Width = Unit.Parse("179")
        End With


        Dim newCheck As CheckBox = New CheckBox  'CheckBox
        ' The checkbox and text box are each the first control of their cell. Page_Load and
        ' SetSave reach them as Controls(0) through CType.
        grd.Items(0).Cells(0).Controls.Add(newCheck)

        Dim newText As TextBox = New TextBox  'TextBox
        grd.Items(0).Cells(1).Controls.Add(newText)

    End Sub

    ''' <summary>
    ''' Flattens the access entries: role IDs and names are joined by ",", department IDs and names
    ''' by "|" per entry. For example, entries with role 3 and departments "1,2" and role 5 with
    ''' none give roles "3,5" and departments "1,2|".
    ''' </summary>
    Private Sub ShowAcl(Optional ByVal linkAcl As ESOuterLinkAcl = Nothing)
        Dim sroleIds As String = ""
        Dim sroleNames As String = ""
        Dim sdeptIds As String = ""
        Dim sdeptNames As String = ""
        Dim s As String

        ' With no list or an empty list, all four strings stay empty, so the client receives empty
        ' arguments.
        If Not linkAcl Is Nothing AndAlso linkAcl.Count > 0 Then
            For i As Integer = 0 To linkAcl.Count - 1
                Dim acl As CESType_OuterLinkAci
                acl = linkAcl.Item(i)
                If i = 0 Then
                    sroleIds = acl.RoleId
                    sroleNames = acl.RoleName
                    sdeptIds = acl.DeptIds
                    sdeptNames = acl.DeptNames
                Else
                    sroleIds &= "," & acl.RoleId
                    sroleNames &= "," & acl.RoleName
                    sdeptIds &= "|" & acl.DeptIds
                    sdeptNames &= "|" & acl.DeptNames
                End If
                acl = Nothing
            Next
        End If

        ' SetSave requires hidRoleIds to be non-empty before saving.
        hidRoleIds.Value = sroleIds
        hidRoleNames.Value = sroleNames

        s = ""
        s = "<script type='text/javascript' language='javascript'>"
        ' JavaScriptStringEncode escapes quotes and control characters so each value stays inside
        ' its single-quoted script literal.
        s &= "ShowLinkAcl('" & HttpUtility.JavaScriptStringEncode(sroleIds) & "','" & HttpUtility.JavaScriptStringEncode(sroleNames) & "','" & HttpUtility.JavaScriptStringEncode(sdeptIds) & "','" & HttpUtility.JavaScriptStringEncode(sdeptNames) & "');"
        s &= "</script>"

        ClientScript.RegisterStartupScript(Me.GetType(), "sJobScript", s)
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        SetSave()
    End Sub

    '保存自定义链接
    Private Sub SetSave()
        Dim linkInfo As ESOuterLink                                                                             '使用的链接信息对象
        Dim lnkRepo As ESOuterLinkRepo                                                                      '操作链接的接口
        Dim srtclass As String                                                                                     '报表分类代码
        Dim sIsView As String                                                                                     '是否外部可调用
        Dim sIsOpen As String                                                                                     '是否打开内容提示框
        Dim sParas As String                                                                                       '参数集（参数名|参数值||参数名|参数值）
        Dim sUrlName As String                                                                                   '地址名称
        Dim sUrlPath As String                                                                                     '地址路径
        Dim sUrlDes As String                                                                                       '地址描述
        Dim stempIsSysUser As Integer                                                                  '是否系统用户
        Dim iClassId As Integer                                                                                    '类别

        srtclass = hidRtClass.Value
        sUrlName = txtUrlName.Text.Trim()
        sUrlPath = txtUrlPath.Text.Trim()
        sUrlDes = txtUrlDes.Text.Trim()
        sIsView = cboIsView.SelectedValue.Trim()
        sIsOpen = cboIsOpen.SelectedValue.Trim()
        sParas = ""
        '页面参数处理  参数名称|参数值||参数名称|参数值
        If hidTmpClassId.Value = "" Then
            iClassId = 0
        Else
            iClassId = hidTmpClassId.Value.Trim()
        End If

        ' The full class path is comma-separated, and only its last segment is kept as ClassName.
        ' For example, "A,B,C" gives "C", because UBound returns the last index, 2.
        If srtclass <> "" Then        '获取参数
            If srtclass.IndexOf(",") >= 0 Then
                Dim stempary As Array = srtclass.Split(",")
                Dim iCarryCount As Integer
                iCarryCount = UBound(stempary, 1)
                srtclass = stempary(iCarryCount)
            End If
        End If

        ' Checks run in order: name, display option, then roles. Each failure first calls
        ' clearData so the browser's access display is rebuilt before the error appears.
        If sUrlName.Equals("") Then
            clearData()
            errWindow.errDebug(Me, 3859, mRm.GetString("S00469"), True)
            Return
        End If

        If sIsView.Equals("") Then
            clearData()
            errWindow.errDebug(Me, 3859, mRm.GetString("S00471"), True)
            Return
        End If

        If hidRoleIds.Value.Equals("") Then
            clearData()
            errWindow.errDebug(Me, 3859, mRm.GetString("S00472"), True)
            Return
        End If

        ' Each checked row needs non-empty text and adds "text|flag", with flag 1 when cell 2
        ' shows S00630. Rows are joined by "||"; one checked row "userid" gives "userid|1".
        If grd.Items.Count > 0 Then
            Dim stempPara As String
            Dim iCount As Integer
            For iCount = 0 To grd.Items.Count - 1
                If CType(grd.Items(iCount).Cells(0).Controls(0), CheckBox).Checked Then
                    If CType(grd.Items(iCount).Cells(1).Controls(0), TextBox).Text = "" Then
                        clearData()
                        errWindow.errDebug(Me, 3859, mRm.GetString("S00638"), True)
                        Return
                    Else
                        If grd.Items(iCount).Cells(2).Text.Trim() = mRm.GetString("S00630") Then
                            stempIsSysUser = 1
                        End If


                        stempPara = CType(grd.Items(iCount).Cells(1).Controls(0), TextBox).Text & "|" & stempIsSysUser
                        sParas = IIf(sParas = "", stempPara, sParas & "||" & stempPara)
                    End If
                End If
            Next

        End If

        linkInfo = New ESOuterLink
        lnkRepo = New ESOuterLinkRepo
        lnkRepo.Connect(thisConn.m_stateForEsCore3, "", "")

        ' When editing, the stored link is loaded first, so fields not assigned below keep their
        ' saved values.
        If Not String.IsNullOrEmpty(hidLinkid.Value) Then
            linkInfo = lnkRepo.GetOne(CInt(hidLinkid.Value))
            If lnkRepo.ErrNumber <> 0 Then
                clearData()
                errWindow.errDebug(Me, lnkRepo.ErrNumber, lnkRepo.ErrDescription, True)
                Return
            End If
        End If
        With linkInfo
            .Name = sUrlName
            .Url = sUrlPath
            .Desc = sUrlDes
            .ClassId = iClassId
            .ClassName = srtclass
            .ClassFullName = hidRtClass.Value
            .IfShow = IIf(sIsView = mRm.GetString("S00491"), 1, 0)
            .IfOpen = IIf(sIsOpen = mRm.GetString("S00491"), 1, 0)
            ' The creator fields and CreTime are overwritten on every save, including edits.
            .CreUid = thisConn.m_stateForEsCore3.loginInfo.userId
            .CreUName = thisConn.m_stateForEsCore3.loginInfo.userName
            .CreTime = Now
            .Paras = sParas
        End With

        ' hidRoles holds ":"-separated "id|name" entries, and hidDepts holds "deptIds|deptNames"
        ' entries at the same positions. For example, "3|R1:5|R2" with "1,2|D1,D2:|" gives two
        ' entries, the second with no departments.
        Dim stempRoles As String = hidRoles.Value.Trim()
        Dim stempDepts As String = hidDepts.Value.Trim()

        If stempRoles <> "" Then
            Dim linkacl As New ESOuterLinkAcl
            Dim pkg As CESType_OuterLinkAci
            Dim pkgRoleAry() As String
            Dim pkgDeptAry() As String
            Dim ItemRoleAry() As String
            Dim ItemDeptAry() As String
            pkgRoleAry = Split(stempRoles, ":")
            pkgDeptAry = Split(stempDepts, ":")

            For i As Integer = 0 To pkgRoleAry.Length - 1
                pkg = New CESType_OuterLinkAci
                ItemRoleAry = Split(pkgRoleAry(i), "|")
                ItemDeptAry = Split(pkgDeptAry(i), "|")

                With pkg
                    ' An empty role ID is stored as 0.
                    .RoleId = If(ItemRoleAry(0).Trim() = "", 0, CInt(ItemRoleAry(0).Trim()))
                    .RoleName = ItemRoleAry(1).Trim()
                    .DeptIds = ItemDeptAry(0).Trim()
                    ' An entry with no department IDs is marked as covering all departments.
                    .AllDept = String.IsNullOrEmpty(ItemDeptAry(0).Trim())
                    .LinkId = linkInfo.Id
                    .DeptNames = ItemDeptAry(1).Trim()
                End With
                linkacl.Add(pkg)
            Next
            ' The access list is replaced only when hidRoles has entries; otherwise any list
            ' loaded with the link is kept.
            linkInfo.Acl = linkacl
        End If

        ' Add and Update both report failure by returning False, with details in ErrNumber and
        ' ErrDescription.
        If hidLinkid.Value = "" Then
            If Not lnkRepo.Add(linkInfo) Then
                clearData()
                errWindow.errDebug(Me, lnkRepo.ErrNumber, lnkRepo.ErrDescription, True)
                Return
            End If
        Else
            If Not lnkRepo.Update(linkInfo) Then
                clearData()
                errWindow.errDebug(Me, lnkRepo.ErrNumber, lnkRepo.ErrDescription, True)
                Return
            End If
        End If
        ' The success alert is written straight into the response output, ahead of the page
        ' markup.
        Response.Write("<script type='text/javascript' language='javascript'>alert('" & mRm.GetString("S00146") & "');</script>")
        ' After a save, AddRs asks the client about adding another record, while EditRs returns to
        ' the list. Any other mode shows an error even though the record has already been written.
        If hidsType.Value = "AddRs" Then
            Dim s As String
            s = ""
            s = "<script type='text/javascript' language='javascript'>"
            s &= " IsAddNextRecord();"
            s &= "</script>"

            ClientScript.RegisterStartupScript(Me.GetType(), "sScript", s)
        ElseIf hidsType.Value = "EditRs" Then
            Dim s As String
            s = ""
            s = "<script type='text/javascript' language='javascript'>"
            s &= "GoDefinedUrlList();"
            s &= "</script>"

            ClientScript.RegisterStartupScript(Me.GetType(), "sScript", s)
        Else
            linkInfo = Nothing
            errWindow.errDebug(Me, 3859, mRm.GetString("S00062"), True)
            Return
        End If
        linkInfo = Nothing
    End Sub

    ''' <summary>
    ''' Redraws the browser's access display from the raw hidRoles and hidDepts values after a
    ''' failed save, so the user's unsaved choices reappear. With no roles, it clears every access
    ''' hidden field instead.
    ''' </summary>
    Private Sub clearData()
        Dim pkgRoleAry As Object
        Dim pkgDeptAry As Object
        Dim ItemRoleAry As Object
        Dim ItemDeptAry As Object

        Dim i As Integer

        Dim stempRoles As String = hidRoles.Value
        Dim stempDepts As String = hidDepts.Value

        If stempRoles = "" Then
            hidRoleIds.Value = ""
            hidRoleNames.Value = ""
            hidDeptIds.Value = ""
            hidDeptNames.Value = ""
            hidRoles.Value = ""
            hidDepts.Value = ""
            ShowAcl()
            Return
        End If

        Dim linkacl As New ESOuterLinkAcl
        Dim pkg As CESType_OuterLinkAci

        pkgRoleAry = stempRoles.Split(":")
        pkgDeptAry = stempDepts.Split(":")

        ' Uses the same ":" and "|" layout as SetSave, but the values are assigned untrimmed
        ' through late-bound Object arrays.
        For i = 0 To UBound(pkgRoleAry, 1)
            ItemRoleAry = Split(pkgRoleAry(i), "|")
            ItemDeptAry = Split(pkgDeptAry(i), "|")
            pkg = New CESType_OuterLinkAci
            With pkg
                .RoleId = ItemRoleAry(0)
                .RoleName = ItemRoleAry(1)
                .DeptIds = ItemDeptAry(0)
                .DeptNames = ItemDeptAry(1)
            End With
            linkacl.Add(pkg)
        Next
        ShowAcl(linkacl)
    End Sub
End Class
End Namespace
