' Deletes rows or columns from a template-driven table while keeping merge spans consistent. delRC
' finds the field and table nodes in the <ts> template held in moTsNode, clamps the request to the
' table's range, and unmerges the table's merged fields. It then trims the template through
' delRc_procTp, shifts the per-sheet value arrays, clears deleted merge-head rows and recalculates
' formulas, and finally re-merges the fields. expandArrV0_setMergeC widens a colSpan merge by
' insNum, recording each widened master row in sR so that a repeat call for that row skips the
' widening.
Option Strict Off
Option Explicit On

Imports ADODB
Imports System.Windows.Forms
Imports ESCal
Imports System.Xml
Imports System.Runtime.InteropServices
Imports System.Math
Namespace ESWeb10.ESWeb10
Partial Public Class BaseBook
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' Template root; delRC queries its t/f nodes by XPath, reading the sh, r1/r2, c1/c2, s, hm and
    ''' i attributes.
    ''' </summary>
    Public moTsNode As XmlElement       '模板<ts>
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' Print properties passed to delRc_procTp when template rows or columns are trimmed.
    ''' </summary>
    Public msPrintProp As String '打印属性，如:宽高
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' Tables looked up by field id through GetFld, or by the name "T" plus a table's i attribute.
    ''' </summary>
    Private m_oTabs As xlTables
#End If
    '==========================================================================
    '　函数：　expandArrV0_setMergeC
    '　功能:   根据r,c坐标,设置VArray合并属性
    '　参数:   colSpan - 合并列
    '          sR - 取消合并的列,format:[3,4,5]
    '          if 不存在, sR=""
    '　返回:　
    '==========================================================================
    Private Function expandArrV0_setMergeC(ByRef oCell As Hashtable, _
                              ByRef arrTab As ArrayList, _
                              ByRef arrTrOld As ArrayList, _
                              ByRef sR As String, _
                              ByVal r As Integer, _
                              ByVal c As Integer, _
                              ByVal insNum As Integer _
                              ) As Boolean
        '================================================
        Dim ii As Integer
        Dim nMc As Integer
        Dim ho As Hashtable, hn As Hashtable
        Dim sRtmp As Integer
        Dim oCellTmp As Hashtable

        sRtmp = r
        If oCell.ContainsKey("colSpan") Then  '合并的主cell,所在行
            ho = arrTrOld(c)
            oCell.Remove("colSpan")
            appendProp(oCell, "s", -5)  '因为主cell之前存在"colSpan",所以又已不进行>1行>1列合并,设成普通单元格
        Else  '不是主cell,找到其主cell
            ' mr and mc are offsets back to the master cell, so subtracting them reaches the cell
            ' owning colSpan; e.g. r=7 with mr=2 gives master row 5.
            sRtmp = r - getProp(oCell, "mr", 0)
            '处理不是合并主cell,取消before行的合并
            '         *
            '*
            'take before line

            '本列前一行VArray中的cell
            oCellTmp = arrTab(sRtmp)(c - getProp(oCell, "mc", 0))
            If oCellTmp.ContainsKey("colSpan") = False Then  '不存在colSpan?
                Return False
            End If
            ho = oCellTmp
        End If
        '去除多次操作?
        If f_itemExists(sRtmp, sR, ",") = False Then
            ' sR is a comma list of master rows already widened; e.g. sR="3" and sRtmp=5 widens
            ' row 5 and makes sR "3,5", and a later call for row 5 skips this step.
            ho.Item("colSpan") = ho.Item("colSpan") + insNum
            If sR.Length > 0 Then
                sR = sR & ","
            End If
            sR = sR & (sRtmp)
        End If

        If oCell.ContainsKey("mc") = False Then
            appendProp(oCell, "mc", 0)
        End If
        ' Cells right of c still inside the old span: colSpan 3, mc 0 and insNum 1 become colSpan
        ' 4 and nMc 2, so cells c+1 and c+2 get mc raised by 1.
        nMc = ho.Item("colSpan") - oCell.Item("mc") - 1 - insNum
        '处理after line
        For ii = 1 To nMc
            '本行前面列VArray中的cell
            hn = arrTrOld(c + ii)
            hn.Item("mc") = hn.Item("mc") + insNum
        Next

        Return True
    End Function
    '==========================================================================
    '　函数：　delRc
    '　功能:  删除行列, insert flag:[C|R]
    '　返回:
    '==========================================================================
    Public Sub delRC(ByVal insertFlag As String, _
                        ByRef delNum As Integer, _
                Optional ByRef baseRc As Integer = 0, _
                Optional ByRef f As xlField = Nothing, _
                Optional ByVal sh As Integer = 0, _
                Optional ByVal r As Integer = 0, Optional ByVal c As Integer = 0, Optional unMergeDone As Boolean = False)
        'ByRef baseRc As Integer格式化原由:删除地址表中行列时,会mergecell

        Dim oRc2, oRc1 As Integer
        Dim oTs As XmlElement
        '----删除一行或一列
        Dim oT As xlTable, oTh As XmlElement
        Dim mayAddRc As Integer
        Dim needUnmerge As Boolean
        Dim ofTmp As xlField, i As Integer

        ' With no field given, the lookup uses sheet and cell: the XML sh is 1-based, hence sh+1,
        ' and the f node whose r1..r2/c1..c2 rectangle holds (r,c) is taken. Otherwise the lookup
        ' uses the field id, and sh is derived back as 0-based.
        If f Is Nothing Then
            oTh = moTsNode.SelectSingleNode("t/f[@sh='" & (sh + 1) & "' and @r1<=" & r & " and " & r & "<=@r2 and @c1<=" & c & " and " & c & "<=@c2 ]")
            oTs = oTh.ParentNode
            f = m_oTabs.GetFld(oTh.GetAttribute("i"))
        Else
            oTh = moTsNode.SelectSingleNode("t/f[@i=" & f.fldId.ToString & "]")
            oTs = oTh.ParentNode
            sh = oTs.GetAttribute("sh") - 1
        End If
        ' insertFlag "r" or "c" picks the attribute pair r1/r2 or c1/c2, giving the range.
        oRc1 = oTs.GetAttribute(insertFlag & "1")
        oRc2 = oTs.GetAttribute(insertFlag & "2")
        '如果是统计行列中直接设置行列,找到范围域
        If oTs.GetAttribute("s") = 4 Then
            oTh = oTs.SelectSingleNode("f[@hm=0]")
            oRc1 = oTh.GetAttribute(insertFlag & "1")
            oRc2 = oTh.GetAttribute(insertFlag & "2")
        End If
        ' Clamps the start and the count to the range; both are ByRef, so the caller sees the
        ' result. E.g. oRc1=3, oRc2=8, baseRc=6, delNum=5 gives delNum=3, covering 6..8.
        If baseRc < oRc1 Then
            baseRc = oRc1
        End If
        mayAddRc = (oRc2 - baseRc + 1)
        If mayAddRc < delNum Then
            delNum = mayAddRc
        End If
        needUnmerge = False
        oT = Nothing
        '----只有当原始范围大于2行(列)时,才给删除行(列)
        Select Case oRc2 - oRc1 + 1
            ' A two-row/column range leaves the template and merges untouched; only the value
            ' arrays below change.
            Case 2
                Exit Select
            Case Else '如果原始范围也只有一行,则保持原形
                Dim rcStart, rcnum As Integer
                Dim oRgTmp As xlRng
                '插入的时候,只有3行可插入,即:原3行,插入行为2行,只有原3行间插入行
                rcStart = baseRc
                rcnum = delNum
                ' Keeps the template's first and last row/column. E.g. oRc1=3, oRc2=8, baseRc=3,
                ' delNum=6 gives rcStart 4 and rcnum 5, which becomes 4 because the deletion
                ' reaches oRc2, so 4..7 are deleted.
                If rcStart = oRc1 Then
                    rcStart = rcStart + 1
                    mayAddRc = (oRc2 - rcStart + 1)
                    If mayAddRc < rcnum Then
                        rcnum = mayAddRc
                    End If
                End If
                If (oRc2 - rcStart + 1) = rcnum Then
                    If rcStart = oRc1 + 1 Then
                        rcnum = rcnum - 1
                    Else
                        rcStart = rcStart - 1
                    End If
                End If
                needUnmerge = False
                oT = Nothing
                ' When unMergeDone is True, unmerging is skipped and the Finally block re-merges
                ' nothing.
                If Not unMergeDone Then
                    oT = m_oTabs.item("T" & oTs.GetAttribute("i"))
                    ' Cross tables are looked up with suffix _1 for rows or _2 for columns.
                    If TryCast(f.Parent, xlTable).IsCross Then
                        oT = m_oTabs.item("T" & oTs.GetAttribute("i") & "_" & IIf(insertFlag = "r", "1", "2"))
                    End If
                    If oT Is Nothing Then
                        Throw New Exception("数据表T" & oTs.GetAttribute("i") & "不存在")
                    End If

                    For i = 1 To oT.fieldNum
                        ofTmp = oT.item(i)
                        If ofTmp.isMerge Then
                            oRgTmp = ofTmp.rng
                            xl_UnMerge(oRgTmp, oT.Style)  'delrc:unmerge field
                            needUnmerge = True
                        End If
                    Next
                End If

                If rcnum > 0 Then   '日期列表,子类不含日期列,调用delRc时,delNum可能为0
                    delRc_procTp(insertFlag, oTs, rcStart, rcnum, msPrintProp)
                End If

        End Select
        '处理ArrayValue中数值
        Dim startDel As Integer = baseRc
        ' Caps the array deletion at the range size minus two. With oRc1=3, oRc2=8, baseRc=3 and
        ' delNum=6, endDel=4 and appDel1=3; the deletion reaches oRc2, so appDel2=8-4=4.
        Dim endDel As Integer = Min(delNum, oRc2 - oRc1 + 1 - 2)
        Dim appDel1 As Integer = 0  '是否删除合并的第一行/列
        Dim appDel2 As Integer = 0  '是否删除合并的第二行/列
        If startDel = oRc1 Then
            If endDel < delNum Then '删除前存在合并主cell,但删除行爲数为包括合并的第一行/列
                appDel1 = oRc1
            End If
        End If
        If baseRc + delNum - 1 >= oRc2 Then
            If startDel <= oRc1 + 1 Then
                '删除前存在合并主cell,但删除行爲数为包括合并的第二行/列
                appDel2 = oRc2 - endDel
            End If
        End If

        Try
            If insertFlag = "r" Then
                delRowInArrV(sh, startDel, endDel)
            Else
                delColInArrV(sh, startDel, endDel)
            End If
            '处理有层次的行
            If appDel1 > 0 Or appDel2 > 0 Then
                Dim delpSStr As String
                ' Builds "a", "b" or "a,b" from whichever of appDel1 and appDel2 is positive.
                delpSStr = IIf(appDel1 > 0, appDel1, "") & IIf(appDel1 > 0 And appDel2 > 0, ",", "") & IIf(appDel2 > 0, appDel2, "")
                clearRow(f, delpSStr)
            End If
            Dim shid As String = oTs.GetAttribute("sh")
            ' Passes the table's 1-based sh attribute, not the 0-based sh.
            calFormulasOnExpened(False, insertFlag, startDel, endDel, CInt(shid))
        Catch ex As Exception
            Throw ex
        Finally
            ' Runs even when deletion throws, so the fields unmerged above are merged again; oT is
            ' always set when needUnmerge is True.
            If needUnmerge Then
                For i = 1 To oT.fieldNum
                    ofTmp = oT.item(i)
                    If ofTmp.isMerge Then
                        xl_setMergeByMergeDepend(ofTmp)  'delrc:set merge for field
                    End If
                Next
            End If
        End Try
    End Sub



End Class
End Namespace
