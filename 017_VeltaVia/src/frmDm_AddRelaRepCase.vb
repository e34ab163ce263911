' Lets the user pick cases from a chosen template and link them to one document. ShowAndReturn
' stores the document id, the document name and the case ids that are already linked, then opens
' the form modally. On load the template list is filled, and selecting a template builds the
' filter from that template's tables. Searching or paging queries one page of rows for the first
' table and shows them in the result grid. Adding sends the new case ids to the relation manager,
' and only a successful add sets the OK result that ShowAndReturn returns; text comparison makes
' the string equality tests here case-insensitive.
Option Compare Text

Imports eft.cloud.bo
Imports Ocx11

Public Class frmDm_AddRelaRepCase

    Private m_iDocId As Integer
    Private m_sDocName As String
    Private m_oGridHeader As dataGridHeader
    Private m_oTabs As ESRtTables
    ''' <summary>
    ''' Result given back by ShowAndReturn; it keeps its default value unless btnAdd_Click succeeds.
    ''' </summary>
    Private m_oRet As DialogResult
    Private m_oGrd As MyGrid
    ''' <summary>
    ''' Case ids already linked to the document, checked so that duplicates are not added again.
    ''' </summary>
    Private m_sRelaRcIds As String = ""


    Private Sub frmDm_AddRelaRepCase_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        lblDocName.Text = m_sDocName
        '获取翻页信息
        UoResult.SetPageInfo(g_oUserOpt.MultiPage, g_oUserOpt.PageSize)
        UoResult.ShowMultiSelect = True
        ' Starts unchecked, so btnAdd_Click takes the current row rather than scanning for checked
        ' rows.
        UoResult.MultiChecked = False
        m_oGrd = UoResult.dataGrid

        InitTmp()
    End Sub

    Private Sub ShowFilter()
        If cboTmp.Items.Count = 0 Then Exit Sub

        Dim sTmp As String
        ' The item data is the template id that InitTmp stored with each entry.
        sTmp = CType(cboTmp.ItemData, String)
        m_oTabs = CesControl.GetTabs_new_(sTmp, 0)
        ' With no tables the filter is not re-initialised, but m_oTabs is now empty, so the next
        ' search clears the grid and disables Add.
        If m_oTabs.Count = 0 Then
            Exit Sub
        End If

        Dim sFilterXml As String
        sFilterXml = DataFilterFunc.FilterTablesToXml(m_oTabs, True)
        UoFilter.Init(sFilterXml)
    End Sub


    Public Function ShowAndReturn( _
            docId As Integer, _
            docName As String, _
            Optional relaRcIds As String = "") As System.Windows.Forms.DialogResult

        m_iDocId = docId
        m_sDocName = docName
        m_sRelaRcIds = relaRcIds

        ' ShowDialog blocks until the form closes, so m_oRet is read only after Add succeeds or
        ' the user closes the form.
        Me.ShowDialog()
        ShowAndReturn = m_oRet
    End Function

    Private Sub InitTmp()
        Dim iPos As Integer = 0

        Dim oTmps As New cTmps
        Dim oRep As New cTmpRepo
        oRep.Connect(g_newConnState, "", "")
        ' Only templates the logged-in user may use are listed; Nothing means the repository call
        ' failed.
        oTmps = oRep.GetAll_UseByUser(g_newConnState.loginInfo.userId)
        If oTmps Is Nothing Then
            EchoError(oRep.ErrNumber, oRep.ErrDescription, "", True, 0)
            Exit Sub
        End If
        If oTmps.Count = 0 Then
            UoResult.ClearCols()
            Exit Sub
        End If

        For iPos = 0 To oTmps.Count - 1
            cboTmp.AddItem(oTmps.Item(iPos).RtId, oTmps.Item(iPos).RtName, True)
        Next

        ' Selecting the first entry raises SelectedIndexChanged, which loads the tables and the
        ' filter.
        cboTmp.SelectedIndex = 0
    End Sub

    Private Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        ' A new search always starts at page 1 with no sort.
        ShowResultData(1, UoResult.PageSize, "", SortOrder.None)
    End Sub


    Private Sub ShowResultData( _
            pageIndex As Integer, _
            pageSize As Integer, _
            sortName As String, _
            sortMode As System.Windows.Forms.SortOrder)

        Try
            If Me.cboTmp.Items.Count = 0 Then Exit Sub
            ' Switches to the results tab before the query runs.
            Me.tabSearch.SelectedIndex = 1

            Dim oRs As CLDBCommon.IESRecordset
            Dim iRecordCount As Integer
            Dim oTable As ESRtTable
            Dim sWhere As String = String.Empty
            m_oGridHeader.Init()
            ' Fills sWhere from the current filter settings.
            UoFilter.MakeFilter(sWhere)
            Dim sShowField As String = String.Empty
            Dim sHiddenCols As String = String.Empty
            Dim sOrderBy As String = ""


            If m_oTabs.Count = 0 Then
                UoResult.dataGrid.ClearCols()
                btnAdd.Enabled = False
                Exit Sub
            End If

            ' Only the first table names the query, although the whole table set is passed along.
            oTable = m_oTabs.Item(0)

            sShowField = userDisplayCols.GetShowField("209")
            Dim oGetData As New cGetData
            oGetData.Connect(g_newConnState)
            oRs = oGetData.GetData( _
                    oTable.RtId, _
                    m_oTabs, _
                    oTable.Name, _
                    iRecordCount, _
                    sHiddenCols, _
                    pageSize, _
                    pageIndex, _
                    g_newConnState.loginInfo.userId, , _
                    sWhere, sShowField, , _
                    sortName, _
                    sortMode)
            If oRs Is Nothing Then
                ' Turns a failed query into an exception carrying the service's error, which the
                ' Catch below reports.
                Err.Raise(oGetData.ErrNumber, , oGetData.ErrDescription)
            End If
            sHiddenCols = m_oGridHeader.GetHiddenCols(oRs, sHiddenCols, True)
            Dim oData As DataTable
            oData = TransData.TransRs(oRs)
            'show data
            UoResult.ShowData(oData, sHiddenCols, sortName, sortMode, , pageSize, iRecordCount, pageIndex)
            ' Add is enabled only when the page has rows.
            If UoResult.dataGrid.RowCount = 0 Then
                btnAdd.Enabled = False
            Else
                btnAdd.Enabled = True
            End If

        Catch ex As Exception
            EchoError(ex)
        End Try
    End Sub

    Private Sub uoResult_MainPageIndexChangedWithOrderBy( _
                pageIndex As Integer, _
                pageSize As Integer, _
                sortName As String, _
                sortMode As System.Windows.Forms.SortOrder) Handles UoResult.PageIndexChangedWithOrderBy

        ' Paging and sorting rerun the same query with the new page and order.
        ShowResultData(pageIndex, pageSize, sortName, sortMode)
    End Sub


    Private Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        Try
            Dim sRcIds As String = ""
            Dim iPos As Integer
            Dim bSelected As Boolean = False

            If UoResult.MultiChecked Then
                For iPos = 0 To Me.m_oGrd.RowCount - 1
                    If Me.m_oGrd.Checked(iPos) = True Then
                        ' A checked row whose case is already linked is skipped but still counts
                        ' as selected. For example, checking two rows that are both linked leaves
                        ' sRcIds empty with bSelected True, so the second message is shown rather
                        ' than the "nothing selected" one.
                        If ItemExists( _
                                m_oGrd.Text(iPos, m_oGridHeader.rcId), _
                                m_sRelaRcIds, "") = False Then
                            AppItemToList(m_oGrd.Text(iPos, m_oGridHeader.rcId), sRcIds)
                        End If
                        bSelected = True
                    End If
                Next
            Else
                If ItemExists(m_oGrd.Text(m_oGridHeader.rcId), m_sRelaRcIds) = False Then
                    AppItemToList(m_oGrd.Text(m_oGridHeader.rcId), sRcIds)
                End If
            End If

            ' An empty list means either nothing was checked in multi-check mode or every chosen
            ' case is already linked.
            If sRcIds = "" Then
                If UoResult.MultiChecked And bSelected = False Then
                    EchoMsg(ErrorControl.GetErrMsg(LoadResString(6053), "案件"))
                    Exit Sub
                Else
                    EchoMsg(ErrorControl.GetErrMsg(LoadResString(6055), "案件"), LoadResString(6056))
                    Exit Sub
                End If
            End If

            Dim oRela As New cRelaMgr
            oRela.Connect(g_newConnState)

            ' Sends all collected ids in one call; on failure the form stays open with m_oRet
            ' unchanged.
            If oRela.AddRcForDoc(m_iDocId, sRcIds) = False Then
                EchoError(oRela)
                Exit Sub
            End If

            EchoMsg(LoadResString(6143))

            ' OK is set only after the link is saved, so the caller can tell to refresh.
            m_oRet = DialogResult.OK

            Me.Close()
        Catch ex As Exception
            EchoError(ex)
        End Try
    End Sub

    Private Sub btnNew_Click(sender As Object, e As EventArgs) Handles btnNew.Click
        If cboTmp.Items.Count = 0 Then Exit Sub

        Dim sTmp As String
        sTmp = CType(cboTmp.ItemData, String)
        ' An empty template id leaves nothing to create a case from.
        If sTmp = "" Then Exit Sub
        CesControl.NewCase(sTmp, False, "", Nothing, -1)
    End Sub

    Private Sub cboTmp_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboTmp.SelectedIndexChanged
        ' Changing template returns to the filter tab and rebuilds it for the new template.
        tabSearch.SelectedIndex = 0
        ShowFilter()
    End Sub

    Private Sub uoResult_RowIndexSelectChanged(rowIndex As Integer) Handles UoResult.RowIndexSelectChanged

    End Sub
End Class
