' Lets the user build a filter of up to two conditions on one field and hands back both a saved
' XML form of the conditions and an SQL-style filter string. ShowAndReturn stores the incoming
' XML, field name and data type, then shows the form modally. On Load, InitCbos fills both
' operator lists for that type, and InitConds restores earlier conditions from the XML.
' btnOk_Click writes both results into the fields that ShowAndReturn copies back to the caller's
' ByRef arguments, and only when the result is OK.
Imports System.Xml

Public Class frm_CustomFilter
    Public Enum CESEnum_CustomFilterOp
        eOpNone = 0
        eOpEqual
        eOpUnEqual
        eOpGT
        eOpGE
        eOpLT
        eOpLE
        eOpBegin
        eOpNotBegin
        eOpEnd
        eOpNotEnd
        eOpLike
        eOpNotLike
    End Enum
    ''' <summary>
    ''' Condition XML: a "filters" root whose "op" attribute picks AND or OR, holding one "filter"
    ''' child per condition with its operator code and raw text. Empty means no earlier conditions.
    ''' </summary>
    Dim m_sConds As String
    Dim m_sFilters As String
    Dim m_sFldName As String
    Dim m_oDataType As Type

    Public Sub New()
        InitializeComponent()
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
    End Sub

    ''' <summary>
    ''' conds and filters are changed only on OK, so a Cancel leaves the caller's strings as they
    ''' were.
    ''' </summary>
    Public Function ShowAndReturn(ByVal displayName As String, _
            ByVal fldName As String, ByRef conds As String, ByRef filters As String, _
            ByVal dataType As Type) As System.Windows.Forms.DialogResult

        m_sConds = conds
        m_sFldName = fldName
        m_oDataType = dataType
        Me.lblName.Text = displayName
        Dim ok As DialogResult
        ok = Me.ShowDialog()
        If ok.Equals(DialogResult.OK) Then
            conds = m_sConds
            filters = m_sFilters
        End If

        Return ok
    End Function

    Private Sub frm_CustomFilter_HelpButtonClicked(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.HelpButtonClicked
        If Not Me.HelpButton Then
            Exit Sub
        End If

        ShowHelp()
    End Sub

    Private Sub ShowHelp()
        Dim sFile As String
        Dim sHelpFile As String = Application.StartupPath & "\csHelp.chm"
        Dim sID As String
        sFile = "Start-whatIs.htm"
        ' Tag holds the help topic number. For example, a Tag of "12" opens "p12.htm" and an empty
        ' Tag opens the start page.
        sID = Me.Tag
        If sID.Length > 0 Then
            sFile = "p" & sID & ".htm"
        End If
        Help.ShowHelp(Me, sHelpFile, sFile)
    End Sub
    Private Sub frm_CustomFilter_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.F1 Then
            ShowHelp()
        End If
    End Sub

    Private Sub frm_CustomFilter_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ResourceControl.LoadResStrings(Me, True)

        Me.InitCbos()
        Me.InitConds()
    End Sub

    Private Sub InitCbos()
        Dim sItems(,) As String
        Dim iCount As Integer = 6

        ' Operators 11 and 12 (like and not like) are offered only for types other than DateTime,
        ' Decimal and Int32, so the array gets two more columns.
        If Not (m_oDataType.Equals(Type.GetType("System.DateTime")) OrElse _
        m_oDataType.Equals(Type.GetType("System.Decimal")) OrElse _
        m_oDataType.Equals(Type.GetType("System.Int32"))) Then
            iCount += 2
        End If

        ' Row 0 holds the operator code and row 1 the shown text. Column 0 is a blank entry with
        ' code 0, so clearing the list means no condition.
        ReDim sItems(1, iCount)
        sItems(0, 0) = 0
        sItems(1, 0) = " "
        For i As Integer = 1 To 6
            sItems(0, i) = i
            ' The addition runs before the concatenation, so i = 1 loads "R40503" and i = 6 loads
            ' "R40508".
            sItems(1, i) = ResourceControl.LoadResString("R" & 40502 + i)
        Next
        If Not (m_oDataType.Equals(Type.GetType("System.DateTime")) OrElse _
        m_oDataType.Equals(Type.GetType("System.Decimal")) OrElse _
        m_oDataType.Equals(Type.GetType("System.Int32"))) Then
            For i As Integer = 11 To 12
                ' Codes 11 and 12 go into columns 7 and 8, right after the six basic operators,
                ' and load "R40513" and "R40514".
                sItems(0, i - 4) = i
                sItems(1, i - 4) = ResourceControl.LoadResString("R" & 40502 + i)
            Next
        End If

        Me.cboOp.AddRange(sItems)
        Me.cboOp1.AddRange(sItems)
        Me.cboOp.ItemData = CESEnum_CustomFilterOp.eOpEqual
    End Sub

    Private Sub InitConds()
        ' Must run after InitCbos, so the lists hold the stored codes when ItemData is set.
        If m_sConds.Length = 0 Then
            Exit Sub
        End If

        Dim xmlDoc As New XmlDocument()
        xmlDoc.LoadXml(m_sConds)

        Dim root As XmlElement
        Dim filter As XmlElement
        root = xmlDoc.DocumentElement

        ' Only "0" means AND, and any other value selects OR.
        If root.GetAttribute("op") = "0" Then
            Me.rdoAnd.Checked = True
        Else
            Me.rdoOr.Checked = True
        End If

        Dim i As Integer = 0
        ' The first child fills the first row. Every later child overwrites the second row, so
        ' only two conditions come back.
        For Each filter In root.ChildNodes
            If i = 0 Then
                Me.cboOp.ItemData = filter.GetAttribute("op")
                Me.txtFilter.Text = filter.GetAttribute("filter")
            Else
                Me.cboOp1.ItemData = filter.GetAttribute("op")
                Me.txtFilter1.Text = filter.GetAttribute("filter")
            End If
            i += 1
        Next filter

        xmlDoc = Nothing
    End Sub

    Private Sub ShowOk()
        ' Only the first condition gates OK, and the second row may stay blank.
        Me.btnOk.Enabled = (Me.cboOp.Text.Trim.Length > 0 AndAlso Me.txtFilter.Text.Trim.Length > 0)
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub cboOp_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboOp.SelectedIndexChanged
        ShowOk()
    End Sub

    Private Sub txtFilter_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtFilter.TextChanged
        ShowOk()
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        If cboOp.Text.Trim.Length = 0 Then
            Exit Sub
        End If

        Dim sSql As String
        Dim sOp As String
        Dim sOp_ As String
        Dim iCondOp As CESEnum_CustomFilterOp
        Dim sfilter_ As String
        Dim filter_ As String

        Dim xmlDoc As New XmlDocument()
        Dim root As XmlElement
        Dim filter As XmlElement

        root = xmlDoc.CreateElement("filters")

        If rdoAnd.Checked Then
            root.SetAttribute("op", CDBEnumADOFltr_Op.eOpAnd)
            sOp_ = " AND "
        Else
            root.SetAttribute("op", CDBEnumADOFltr_Op.eOpOr)
            sOp_ = " OR "
        End If

        sfilter_ = ""
        iCondOp = CESEnum_CustomFilterOp.eOpNone
        sSql = ""
        sOp = ""

        filter_ = ""
        filter = Nothing
        For i As Integer = 0 To 1
            If i = 0 Then
                sOp = cboOp.Text
                If sOp.Trim.Length > 0 Then
                    iCondOp = cboOp.ItemData
                    filter_ = txtFilter.Text.Trim
                End If
            Else
                sOp = cboOp1.Text
                If sOp.Trim.Length > 0 Then
                    iCondOp = cboOp1.ItemData
                    filter_ = txtFilter1.Text.Trim
                End If
            End If

            ' A row whose operator text is blank is skipped. The carried-over iCondOp and filter_
            ' from the other row are not used for it.
            If sOp.Trim.Length > 0 Then
                filter = xmlDoc.CreateElement("filter")
                root.AppendChild(filter)
                With filter
                    ' The XML keeps the text before quote doubling and % wrapping, so InitConds
                    ' shows the user's own input again.
                    .SetAttribute("op", iCondOp)
                    .SetAttribute("filter", filter_)
                End With

                ' Single quotes are doubled for the quoted literal, so O'Neil becomes O''Neil.
                filter_ = Replace(filter_, "'", "''")
                ' Text without a trailing % is wrapped. "abc" becomes "%abc%" and "%abc" becomes
                ' "%abc%", while "abc%" is left as is.
                If iCondOp = CESEnum_CustomFilterOp.eOpLike Then
                    sOp = "LIKE"
                    If Not Microsoft.VisualBasic.Strings.Right(filter_, 1) = "%" Then
                        If Microsoft.VisualBasic.Strings.Left(filter_, 1) = "%" Then
                            filter_ = filter_ & "%"
                        Else
                            filter_ = "%" & filter_ & "%"
                        End If
                    End If
                End If
                If iCondOp = CESEnum_CustomFilterOp.eOpNotLike Then
                    sOp = "Not LIKE"
                    If Not Microsoft.VisualBasic.Strings.Right(filter_, 1) = "%" Then
                        If Microsoft.VisualBasic.Strings.Left(filter_, 1) = "%" Then
                            filter_ = filter_ & "%"
                        Else
                            filter_ = "%" & filter_ & "%"
                        End If
                    End If
                End If
                ' For operators other than like and not like, the shown combo text is the
                ' operator. For example, a like condition on Name with O'Neil gives [Name] LIKE
                ' '%O''Neil%'.
                sSql = String.Format("[{0}] {1} '{2}'", m_sFldName, sOp, filter_)
                If Len(sfilter_) = 0 Then
                    sfilter_ = sSql
                Else
                    ' The second condition is joined with " AND " or " OR ", as chosen by the
                    ' radio buttons.
                    sfilter_ = sfilter_ & sOp_ & sSql
                End If
            End If
        Next i

        If root.HasChildNodes Then
            m_sConds = root.OuterXml
        Else
            m_sConds = ""
        End If

        ' The entry check above leaves at least the first row filled, so the parentheses always
        ' wrap at least one condition.
        m_sFilters = "(" & sfilter_ & ")"

        xmlDoc = Nothing
        root = Nothing
        filter = Nothing

        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub
End Class
