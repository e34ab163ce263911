' Edits the batch display options held in the home record's UiOption. On first load it fills the
' sort and date-unit dropdowns, then reads the stored values into the checkbox, radios, text boxes
' and dropdowns, disabling inputs whose switch is off. On OK it validates the numbers, rereads the
' home record, overwrites its UiOption from the controls and saves it through SetBatchOption. A
' failure is shown in the error window and a success in a script alert. The dropdowns must be
' filled before ShowInfo sets their SelectedIndex.
Namespace ESWeb10.ESWeb10
Partial Public Class sysBatchSet
    Inherits ESBasePage
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        If Session("conn") Is Nothing Then
            errWindow.errDebug(Me, 3859, mRm.GetString("S00272"), True)
            DataBind()
            ' Without a connection nothing can be saved, so the OK button is hidden.
            btnOk.Visible = False
            Exit Sub
        End If
        If Not IsPostBack Then
            If Not mRm Is Nothing Then Page.DataBind()
            ' InitData must come before ShowInfo, because ShowInfo's SelectedIndex assignments
            ' need the items to exist.
            InitData()
            ShowInfo()
        End If
    End Sub
    Private Sub InitData()
        InitcboOrderBy()
        InitCboFlag()
    End Sub
    Private Sub InitcboOrderBy()
        Me.cboTodoOrderBy.Items.Add(mRm.GetString("S5790"))
        cboTodoOrderBy.SelectedIndex = 0
        Me.cboTodoOrd.Items.Add(mRm.GetString("S5791"))
        Me.cboTodoOrd.Items.Add(mRm.GetString("S5792"))
        cboTodoOrd.SelectedIndex = 0
    End Sub
    ''' <summary>
    ''' Four entries, whose indexes 0 to 3 stand for WiDateUnit values 7 down to 4 (see ShowInfo and
    ''' btnOk_Click).
    ''' </summary>
    Private Sub InitCboFlag()
        Me.cboFlag.Items.Add(mRm.GetString("S00163"))
        Me.cboFlag.Items.Add(mRm.GetString("S00249"))
        Me.cboFlag.Items.Add(mRm.GetString("S5793"))
        Me.cboFlag.Items.Add(mRm.GetString("S00170"))
        cboFlag.SelectedIndex = 0
    End Sub
    Private Sub ShowInfo()
        Dim ho As New ESHome
        Dim hoRp As New ESHomeRepo
        hoRp.Connect(thisConn.m_stateForEsCore3, "", "")
        ho = hoRp.GetOne(True)

        With ho.UiOption
            chkPagingShow.Checked = CBool(.MultiPage)
            txtPageSize.Value = CStr(.PageSize)
            If Not chkPagingShow.Checked Then
                txtPageSize.Disabled = True
            End If
            Me.rdoShowTodo.Checked = CBool(.ShowTodo)
            Me.rdoNoShowTodo.Checked = Not CBool(.ShowTodo)
            Me.cboTodoOrderBy.SelectedIndex = CInt(.TodoOrderBy)
            cboTodoOrd.SelectedIndex = CInt(.TodoOrd)
            If rdoNoShowTodo.Checked Then
                cboTodoOrderBy.Disabled = True
                cboTodoOrd.Disabled = True
            End If
            ' ShowDoneWi values 0, 1 and 2 select the all, none and partial radios; any other
            ' value leaves all three unchecked.
            rdoAllShow.Checked = .ShowDoneWi = 0
            rdoNotShow.Checked = .ShowDoneWi = 1
            rdoPartShow.Checked = .ShowDoneWi = 2
            txtNumber.Value = CStr(.WiDateNum)
            ' Maps the stored unit to an index as 7 minus the unit, so 6 gives index 1; a stored 0
            ' is shown as index 0.
            cboFlag.SelectedIndex = CInt(IIf(.WiDateUnit = 0, 0, 7 - CInt(.WiDateUnit)))
            If Not rdoPartShow.Checked Then
                txtNumber.Disabled = True
                cboFlag.Disabled = True
            End If
            Me.rdoShowDoing.Checked = CBool(.ShowDoing)
            Me.rdoNoShowDoing.Checked = Not CBool(.ShowDoing)
            Me.rdoShowOfflineFillIn.Checked = .ShowOffLineFillIn = 1
            Me.rdoNoShowOfflineFillIn.Checked = Not (.ShowOffLineFillIn = 1)
        End With
    End Sub
    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        If Not Me.Valid() Then
            Exit Sub
        End If
        Dim ho As New ESHome
        Dim hoRp As New ESHomeRepo
        Dim boseSucc As Boolean
        hoRp.Connect(thisConn.m_stateForEsCore3, "", "")
        ' The record is reread so that fields outside the edited options keep their stored values
        ' when it is saved.
        ho = hoRp.GetOne(True)

        With ho.UiOption
            .MultiPage = IIf(Me.chkPagingShow.Checked, 1, 0)
            ' An empty box falls back to 50; Valid checks this number only when paging is on.
            .PageSize = IIf(txtPageSize.Value = "", 50, Me.txtPageSize.Value)
            .ShowTodo = IIf(rdoShowTodo.Checked, 1, 0)
            .TodoOrderBy = Me.cboTodoOrderBy.SelectedIndex
            .TodoOrd = Me.cboTodoOrd.SelectedIndex
            If Me.rdoAllShow.Checked Then
                .ShowDoneWi = 0
            ElseIf Me.rdoNotShow.Checked Then
                .ShowDoneWi = 1
            ElseIf Me.rdoPartShow.Checked Then
                .ShowDoneWi = 2
            End If
            ' An empty box falls back to 1; Valid checks this number only when the partial radio
            ' is selected.
            .WiDateNum = IIf(txtNumber.Value = "", 1, txtNumber.Value)
            ' Inverse of the mapping in ShowInfo: index 1 saves 6, so a stored 0 comes back as 7
            ' after saving.
            .WiDateUnit = 7 - cboFlag.SelectedIndex
            .ShowDoing = IIf(rdoShowDoing.Checked, 1, 0)
            .ShowOffLineFillIn = IIf(Me.rdoShowOfflineFillIn.Checked, 1, 0)
            boseSucc = hoRp.SetBatchOption(ho)

            If Not boseSucc Then
                errWindow.errDebug(Me, hoRp.ErrNumber, hoRp.ErrDescription, True)
                Exit Sub
            End If
            Response.Write("<script type='text/javascript' language='javascript'>" + "alert('" + mRm.GetString("S00146") + "');" + "</" + "script>")
        End With
    End Sub

    Private Function Valid() As Boolean
        ' AndAlso keeps an option that is switched off from being parsed. The numeric test runs
        ' before the CDbl/CInt conversions, which would throw on text.
        If Me.chkPagingShow.Checked AndAlso Not IsNumeric(Me.txtPageSize.Value) Then
            errWindow.errDebug(Me, 5794, mRm.GetString("S5794"), True)
            Return False
        End If
        ' Rejects fractions: "2.5" gives 2.5 minus CInt's 2, which is 0.5, while "3" gives 0 and
        ' passes.
        If Me.chkPagingShow.Checked AndAlso CDbl(Me.txtPageSize.Value) - CInt(Me.txtPageSize.Value) <> 0 Then
            errWindow.errDebug(Me, 5794, mRm.GetString("S5796"), True)
            Return False
        End If
        If Me.rdoPartShow.Checked AndAlso Not IsNumeric(Me.txtNumber.Value) Then
            errWindow.errDebug(Me, 5794, mRm.GetString("S5795"), True)
            Return False
        End If
        If Me.rdoPartShow.Checked AndAlso CDbl(Me.txtNumber.Value) - CInt(Me.txtNumber.Value) <> 0 Then
            errWindow.errDebug(Me, 5794, mRm.GetString("S5796"), True)
            Return False
        End If
        Return True
    End Function

End Class
End Namespace
