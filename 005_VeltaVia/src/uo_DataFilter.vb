Imports System.Xml

''' <summary>
''' The conditions of a data filter (frmDat_DataFilter, frmDm_AddRelaRepCase), one row each: a field of the tables that
''' DataFilterFunc.FilterTablesToXml lists, an operator and the value. MakeFilter writes them as the filter XML that
''' the core's data queries read (cGetData: filter/cond with rttId, rtfId, op1, v1, dataType) and as a description.
''' </summary>
Public Class uo_DataFilter
    Inherits UserControl

    Private Class FieldItem
        Public RttId, RtfId, DataType As String
        Public Name As String
        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    Private Shared ReadOnly Operators() As String = {"=", "<>", ">", ">=", "<", "<=", "like"}
    Private ReadOnly m_oFields As New List(Of FieldItem)
    Friend ReadOnly grd As New DataGridView With {.Name = "grd", .Dock = DockStyle.Fill, .AllowUserToAddRows = False, .RowHeadersVisible = False}
    Private ReadOnly colField As New DataGridViewComboBoxColumn With {.Name = "colField", .HeaderText = "Field", .Width = 200}
    Private ReadOnly colOp As New DataGridViewComboBoxColumn With {.Name = "colOp", .HeaderText = "", .Width = 70}
    Private ReadOnly colValue As New DataGridViewTextBoxColumn With {.Name = "colValue", .HeaderText = "Value", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill}

    Public Sub New()
        colOp.Items.AddRange(Operators)
        grd.Columns.AddRange(colField, colOp, colValue)
        Controls.Add(grd)
    End Sub

    ''' <summary>The fields of tabsXml (Tables/Table/Field with Id, Name, Type), and a row for each condition of filter
    ''' on one of them.</summary>
    Public Sub Init(ByVal tabsXml As String, Optional ByVal filter As String = "")
        m_oFields.Clear()
        colField.Items.Clear()
        grd.Rows.Clear()
        If tabsXml = "" Then Exit Sub
        Dim doc As New XmlDocument
        doc.LoadXml(tabsXml)
        For Each tab As XmlElement In doc.DocumentElement.SelectNodes("Table")
            For Each fld As XmlElement In tab.SelectNodes("Field")
                Dim item As New FieldItem With {.RttId = tab.GetAttribute("Id"), .RtfId = fld.GetAttribute("Id"), .DataType = fld.GetAttribute("Type"),
                                                .Name = tab.GetAttribute("Name") & "." & fld.GetAttribute("Name")}
                m_oFields.Add(item)
                colField.Items.Add(item.Name)
            Next
        Next
        If filter = "" Then Exit Sub
        doc.LoadXml(filter)
        For Each cond As XmlElement In doc.DocumentElement.SelectNodes("cond")
            Dim item As FieldItem = m_oFields.Find(Function(f) f.RttId = cond.GetAttribute("rttId") AndAlso f.RtfId = cond.GetAttribute("rtfId"))
            If item IsNot Nothing Then grd.Rows.Add(item.Name, If(cond.GetAttribute("op1") = "", "=", cond.GetAttribute("op1")), cond.GetAttribute("v1"))
        Next
    End Sub

    ''' <summary>A row "=" for each field of flds (comma-separated "tableId.fieldId", as frmDat_SelectFlds gives them).</summary>
    Public Sub AddFlds(ByVal flds As String)
        For Each key As String In flds.Split(","c)
            Dim item As FieldItem = m_oFields.Find(Function(f) f.RttId & "." & f.RtfId = key)
            If item IsNot Nothing Then grd.Rows.Add(item.Name, "=", "")
        Next
    End Sub

    Public Function MakeFilter(ByRef filter As String) As Boolean
        Return MakeFilter("and", filter, "")
    End Function

    ''' <summary>The rows with a field as the filter XML, joined by lineOp ("And" or "Or"), and as text; no row gives an
    ''' empty filter.</summary>
    Public Function MakeFilter(ByVal lineOp As String, ByRef filter As String, ByRef desc As String) As Boolean
        grd.EndEdit()
        Dim doc As New XmlDocument
        Dim root As XmlElement = doc.AppendChild(doc.CreateElement("filter"))
        root.SetAttribute("op", lineOp.ToLowerInvariant())
        Dim texts As New List(Of String)
        For Each row As DataGridViewRow In grd.Rows
            Dim item As FieldItem = m_oFields.Find(Function(f) f.Name = CStr(row.Cells(0).Value))
            If item Is Nothing Then Continue For
            Dim op As String = If(CStr(row.Cells(1).Value), "=")
            Dim value As String = If(CStr(row.Cells(2).Value), "")
            Dim cond As XmlElement = root.AppendChild(doc.CreateElement("cond"))
            cond.SetAttribute("rttId", item.RttId)
            cond.SetAttribute("rtfId", item.RtfId)
            cond.SetAttribute("type", "0")
            cond.SetAttribute("op1", op)
            cond.SetAttribute("v1", value)
            cond.SetAttribute("v2", "")
            cond.SetAttribute("dataType", item.DataType)
            cond.SetAttribute("itemData", "0")
            texts.Add(item.Name & " " & op & " " & value)
        Next
        filter = If(root.HasChildNodes, root.OuterXml, "")
        desc = String.Join(" " & lineOp & " ", texts)
        Return True
    End Function
End Class
