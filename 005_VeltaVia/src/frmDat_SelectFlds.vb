Imports System.Xml

''' <summary>Picks fields to filter on (frmDat_DataFilter's Add): the fields of the tables XML (Tables/Table/Field);
''' OK gives the ticked ones as comma-separated "tableId.fieldId".</summary>
Public Class frmDat_SelectFlds
    Inherits BaseDialogForm

    Friend ReadOnly lstFlds As New CheckedListBox With {.Name = "lstFlds", .Dock = DockStyle.Fill, .CheckOnClick = True}
    Private ReadOnly cmdOk As New Button With {.Name = "cmdOk", .Text = "OK", .DialogResult = DialogResult.OK}
    Private ReadOnly cmdCancel As New Button With {.Name = "cmdCancel", .Text = "Cancel", .DialogResult = DialogResult.Cancel}
    Private ReadOnly m_oKeys As New List(Of String)

    Public Sub New()
        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 34}
        buttons.Controls.AddRange({cmdCancel, cmdOk})
        Controls.AddRange({lstFlds, buttons})
        AcceptButton = cmdOk
        CancelButton = cmdCancel
        Size = New Size(320, 400)
    End Sub

    ''' <summary>filterType is the kind of list the filter is for; every kind lists the same fields.</summary>
    Public Overloads Function ShowAndReturn(ByVal tabsXml As String, ByVal filterType As CesEnum_FilterType, ByRef flds As String) As DialogResult
        If tabsXml <> "" Then
            Dim doc As New XmlDocument
            doc.LoadXml(tabsXml)
            For Each tab As XmlElement In doc.DocumentElement.SelectNodes("Table")
                For Each fld As XmlElement In tab.SelectNodes("Field")
                    m_oKeys.Add(tab.GetAttribute("Id") & "." & fld.GetAttribute("Id"))
                    lstFlds.Items.Add(tab.GetAttribute("Name") & "." & fld.GetAttribute("Name"))
                Next
            Next
        End If
        If ShowDialog() = DialogResult.OK Then flds = String.Join(",", lstFlds.CheckedIndices.Cast(Of Integer).Select(Function(i) m_oKeys(i)))
        Return DialogResult
    End Function
End Class
