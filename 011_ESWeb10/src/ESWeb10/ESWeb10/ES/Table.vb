' Wraps table and field elements of an XML template so callers can read their attributes as typed
' values and build cell-reference strings. A Field is built either from a template root plus a
' field id, found under ts/t/f, or directly from its element. In both cases the element's parent
' is treated as its table, and that table's i attribute gives the table id. coordinatesEx combines
' the field's hm category with the parent Table's s category. From these it chooses between a
' fixed cell, an open-ended row or column marked n, or an explicit span.
Imports System.Xml
Imports System.Web
Imports System
Imports ESCal10.ESSHARE
Namespace ESWeb10.ESWeb10.ES
    Partial Public Class Table
        Private moTableNode As XmlElement
        ''' <summary>
        ''' Category codes compared against the s attribute in tableCategory. They are shared
        ''' fields, not constants, so assigning to one changes every comparison in coordinatesEx.
        ''' </summary>
        Public Shared MAIN_TABLE As Short = 1
        Public Shared ROW_DEATIL_TABLE As Short = 2
        Public Shared COL_DEATIL_TABLE As Short = 3
        Public Shared CROSS_TABLE As Short = 4
        Public Sub New(ByVal tableNode As XmlElement)
            moTableNode = tableNode
        End Sub
        ReadOnly Property tableCategory() As Short
            Get
                ' The s attribute must hold a number. A missing attribute comes back as an empty
                ' string, which CShort cannot convert.
                Return CShort(moTableNode.GetAttribute("s"))
            End Get
        End Property
    End Class
    Partial Public Class Field
        Private moTableNode As XmlElement
        Private moFieldNode As XmlElement
        Private moTable As Table
        Private msFieldId As String
        Private mlTId As Integer
        ''' <summary>
        ''' Codes for the hm attribute read by fieldCategory. coordinatesEx branches on these.
        ''' </summary>
        Public Shared PLAIN_FIELD As Short = 0
        Public Shared CROSS_TABLE_ROW As Short = 1
        Public Shared CROSS_TABLE_COLUMN As Short = 2
        Public Sub New(ByVal templateRoot As XmlElement, ByVal fieldId As String)
            msFieldId = fieldId
            ' The lookup must find a node, because the next line immediately reads its parent.
            moFieldNode = CType(templateRoot.SelectSingleNode("ts/t/f[@i='" & fieldId & "']"), XmlElement)
            moTableNode = CType(moFieldNode.ParentNode, XmlElement)
            mlTId = CType(moTableNode.GetAttribute("i"), Integer)
        End Sub
        Public Sub New(ByVal fieldNode As XmlElement)
            moTableNode = CType(fieldNode.ParentNode, XmlElement)
            msFieldId = fieldNode.GetAttribute("i")
            moFieldNode = fieldNode
            mlTId = CType(moTableNode.GetAttribute("i"), Integer)
        End Sub
        Private Function isNull(ByVal o As String) As Boolean
            Return o Is Nothing Or o.Length = 0
        End Function
        ReadOnly Property tabId() As Integer
            Get
                tabId = mlTId
            End Get
        End Property
        ReadOnly Property parentTable() As Table
            Get
                ' Built on first access and cached, so repeated calls return the same Table
                ' instance.
                If moTable Is Nothing Then
                    moTable = New Table(moTableNode)
                End If
                Return moTable
            End Get
        End Property
        ReadOnly Property tree() As String
            Get
                ' GetAttribute returns an empty string for a missing attribute, so both a missing
                ' and an empty tree value come back as Nothing.
                If isNull(moFieldNode.GetAttribute("tree")) Then
                    Return Nothing
                Else
                    Return moFieldNode.GetAttribute("tree")
                End If
            End Get
        End Property
        ReadOnly Property tpara() As String
            Get
                If isNull(moFieldNode.GetAttribute("tpara")) Then
                    Return Nothing
                Else
                    Return moFieldNode.GetAttribute("tpara")
                End If
            End Get
        End Property
        ReadOnly Property coordinates() As String
            Get
                ' The sheet index is sh minus one, which relies on implicit numeric conversion of
                ' the attribute text. For example, sh=2, r1=5 and c1=3 give "1:5:3".
                Return CType(moFieldNode.ParentNode, XmlElement).GetAttribute("sh") - 1 & ":" & moFieldNode.GetAttribute("r1") & ":" & moFieldNode.GetAttribute("c1")
            End Get
        End Property
        ''' <summary>
        ''' A tId of 0 means no table context. For a row-extending field, when tId is 0 or equals
        ''' the field's own table id, the row part becomes n, as in "1:n:3". For any other table the
        ''' row part is the r1-r2 span, as in "1:5-8:3". Column-extending fields mirror this, using
        ''' n or c1-c2 in the column part. Plain fields in the main table and every unmatched case
        ''' fall back to coordinates.
        ''' </summary>
        ReadOnly Property coordinatesEx(Optional ByVal tId As Integer = 0) As String
            Get
                If Me.fieldCategory = PLAIN_FIELD And Me.parentTable.tableCategory = Table.MAIN_TABLE Then
                    coordinatesEx = Me.coordinates
                ElseIf Me.fieldCategory = Me.CROSS_TABLE_ROW Or Me.parentTable.tableCategory = Table.ROW_DEATIL_TABLE Then
                    If tId = 0 OrElse mlTId = tId Then
                        coordinatesEx = CType(moFieldNode.ParentNode, XmlElement).GetAttribute("sh") - 1 & ":" & "n:" & moFieldNode.GetAttribute("c1")
                    Else
                        coordinatesEx = CType(moFieldNode.ParentNode, XmlElement).GetAttribute("sh") - 1 & ":" & moFieldNode.GetAttribute("r1") & "-" & moFieldNode.GetAttribute("r2") & ":" & moFieldNode.GetAttribute("c1")
                    End If
                ElseIf Me.fieldCategory = Me.CROSS_TABLE_COLUMN Or Me.parentTable.tableCategory = Table.COL_DEATIL_TABLE Then
                    If tId = 0 OrElse mlTId = tId Then
                        coordinatesEx = CType(moFieldNode.ParentNode, XmlElement).GetAttribute("sh") - 1 & ":" & moFieldNode.GetAttribute("r1") & ":" & "n"
                    Else
                        coordinatesEx = CType(moFieldNode.ParentNode, XmlElement).GetAttribute("sh") - 1 & ":" & moFieldNode.GetAttribute("r1") & ":" & moFieldNode.GetAttribute("c1") & "-" & moFieldNode.GetAttribute("c2")
                    End If
                Else
                    coordinatesEx = Me.coordinates
                End If
            End Get
        End Property
        ReadOnly Property fieldId() As String
            Get
                Return msFieldId
            End Get
        End Property
        ReadOnly Property fieldCategory() As Short
            Get
                ' hm must be numeric. A missing hm reads as an empty string and the conversion
                ' fails.
                Return CShort(moFieldNode.GetAttribute("hm"))
            End Get
        End Property
    End Class
End Namespace
