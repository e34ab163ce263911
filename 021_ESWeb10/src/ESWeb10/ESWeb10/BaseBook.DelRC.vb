' Deletes rows or columns from a table published into a worksheet and keeps its layout consistent.
' delRC finds the table's XML element in moTsNode and reads that element's first and last row or
' column. It clamps the request and shifts the node attributes of the inner part, then unmerges
' merged fields. It deletes the cells, resets the field's cell range, and remerges in a Finally
' block. delRC and moTsNode are compiled only when DUPLICATE_COPY is defined.
Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices
Imports CLDBCommon.CDBAccess
Imports CLDBCommon.BTSCommon
Imports CLDBCommon.BTSUDFCommon
Imports CLDBCommon.DBCommon
Imports ESEXCE12
Imports ESTASC12
Imports ESCommon10.TASCCommon
Imports ESCommon10.CommonFun
Imports ESCal10.ESCal
Imports ESMulB10.ESMulB12
Imports ESCom10
Imports ESCommon10

Namespace ESWeb10
Namespace ESWeb10
Partial Public Class BaseBook
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' XML tree of published elements; delRC finds a field's xn node here and uses its parent as
    ''' the table node.
    ''' </summary>
    Public moTsNode As Xml.XmlElement
#End If
    ''' <summary>
    ''' Table registry looked up by keys of the form "sheet{sh}_{id}", or
    ''' "sheet{sh}Cross_{id}_RS/_CS" for cross tables.
    ''' </summary>
    Private moXLTables As xlTables

#If DUPLICATE_COPY Then ' 011's BaseBook.DelRC.vb holds the built copy (the fuller)
    ''' <summary>
    ''' 删除范围及其数据
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)> _
    Public Sub delRC(ByVal insertFlag As String, ByRef delNum As Integer, Optional ByRef baseRc As Integer = 0, Optional ByRef f As xlField = Nothing, Optional ByVal sh As Integer = 0, Optional ByVal r As Integer = 0, Optional ByVal c As Integer = 0, Optional ByVal unMergeDone As Boolean = False)
        '删除行列总是删除部分或全部内容区域的子集
        Dim unMerged As Boolean
        Dim delRc1 As Integer
        Dim delNum1 As Integer
        Dim leftNum As Integer
        Dim rightNum As Integer
        Dim left As Integer
        Dim right As Integer
        Dim fld As xlField
        Dim tb As xlTable
        Dim xn As Xml.XmlElement
        Dim xn1 As Xml.XmlElement
        Dim rng As xlRng
        Dim i As Integer
        Dim td As String
        Dim delCellRow As String
        Dim ex As Exception

        If f Is Nothing Then
            ' The sh attribute is 1-based, so the 0-based sheet index is incremented before
            ' matching.
            xn1 = moTsNode.SelectSingleNode("xn[@sh='" & (sh + 1) & "' and (@r='" & r & "' or @r='" & r & "') " & " and (@c='" & c & "' or @c='" & c & "')]")
            xn = xn1.ParentNode
            f = moXLTables.GetFld(xn1.GetAttribute("id"))
        Else
            xn1 = Me.moTsNode.SelectSingleNode("xn[@field='" & f.fldId.ToString & "']")
            xn = xn1.PARENTNODE
            ' The reverse of the above: the stored 1-based sheet attribute becomes the 0-based
            ' index the cell routines expect.
            sh = xn.GetAttribute("sh") - 1
        End If
        ' insertFlag selects the attribute pair, e.g. "Rowrc"/"RowrcEnd" for rows.
        left = xn.GetAttribute(insertFlag & "rc")
        right = xn.GetAttribute(insertFlag & "rcEnd")

        ' For type 4 nodes the bounds come from the child element carrying fldName instead of the
        ' table node.
        If xn.GetAttribute("type") = 4 Then
            Dim xnTm As Xml.XmlElement
            xnTm = xn.SelectSingleNode("xn[@fldName]")
            left = xnTm.GetAttribute(insertFlag & "rc")
            right = xnTm.GetAttribute(insertFlag & "rcEnd")
            xnTm = Nothing
        End If
        If baseRc < left Then baseRc = left
        ' Clamp to the table, e.g. left=3, right=10, baseRc=8, delNum=5 gives delNum=3.
        If right - baseRc + 1 < delNum Then delNum = right - baseRc + 1
        '部分行或列删除
        If (right - left + 1) <> 2 Then
            delRc1 = baseRc : delNum1 = delNum
            ' Keep the first and last row or column out of the attribute shift: left=3, right=10,
            ' baseRc=3, delNum=8 becomes delRc1=4, delNum1=6, covering 4..9.
            If delRc1 = left Then
                delRc1 = delRc1 + 1
                If right - delRc1 + 1 < delNum1 Then delNum1 = right - delRc1 + 1
            End If
            If right - delRc1 + 1 = delNum1 Then
                If delRc1 = left + 1 Then
                    delNum1 = delNum1 - 1
                Else
                    delRc1 = delRc1 - 1
                End If
            End If

            unMerged = False
            tb = Nothing
            ' Merged fields are unmerged before cells move; the Finally block remerges the same
            ' fields.
            If unMergeDone = False Then
                tb = moXLTables.item("sheet" & xn.GetAttribute("sh") & "_" & xn.GetAttribute("id"))
                If (f.Parent).IsCross Then
                    '交叉表
                    tb = moXLTables.item("sheet" & xn.GetAttribute("sh") & "Cross_" & xn.GetAttribute("id") & IIf(insertFlag = "Row", "_RS", "_CS"))
                End If

                If Not tb Is Nothing Then
                    Dim j As Integer
                    For j = 1 To tb.fieldNum
                        fld = tb.Item(j)
                        If fld.isMerge Then
                            rng = fld.rng
                            unMerge(rng, tb.Style)
                            unMerged = True
                        End If
                    Next
                Else
                    ' Raised when no table is registered under the key built from the element's sh
                    ' and id.
                    Throw New Exception("表发布字段元素Xn[@id='" & xn.GetAttribute("id") & "']上没有合法的id属性！")
                End If
            End If
            If delNum1 > 0 Then
                Me.funChgNodeAttr(insertFlag, xn, delRc1, delNum1, msPrintProp)
            End If
        End If

        '删除范围内
        delRc1 = baseRc
        ' At most span minus two are deleted, e.g. span 8 allows 6.
        delNum1 = Math.Min(delNum, right - left + 1 - 2)
        leftNum = 0 : rightNum = 0

        If delRc1 = left Then
            If delNum1 < delNum Then leftNum = left
        End If
        ' With left=3, right=10, baseRc=3, delNum=8 and delNum1=6, leftNum=3 and rightNum=4, so td
        ' becomes "3:4".
        If baseRc + delNum - 1 >= right AndAlso delRc1 <= left + 1 Then
            rightNum = right - delNum1
        End If

        Try
            If insertFlag = "Row" Then
                delCellRows(sh, delRc1, delNum1)
            Else
                delCellCols(sh, delRc1, delNum1)
            End If
            If leftNum > 0 OrElse rightNum > 0 Then
                td = IIf(leftNum > 0, leftNum, "") & IIf(leftNum > 0 AndAlso rightNum > 0, ":", "") & IIf(rightNum > 0, rightNum, "")
                SetFldCellsRange(f, td)
            End If

            delCellRow = xn.GetAttribute("r")
            setFldsRowColNodeByDelCells(False, insertFlag, delRc1, delNum1, delCellRow)
        Catch ex
            Throw ex
        Finally
            ' unMerged is set only when tb was found, so tb is non-null here; merges are restored
            ' even when deletion throws.
            If unMerged = True Then
                For i = 1 To tb.fieldNum
                    fld = tb.Item(i)
                    If fld.isMerge Then
                        ReMerge(fld)
                    End If
                Next
            End If
        End Try
    End Sub
#End If

End Class
End Namespace
End Namespace
