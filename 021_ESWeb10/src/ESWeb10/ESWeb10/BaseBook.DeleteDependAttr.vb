' Shifts numeric index attributes on a list of XML elements and on nodes related to them, with
' every attribute name formed by putting the prefix d in front of a fixed suffix. The mode string
' h picks the work: "+" lowers BenefitIdx by f on elements at or past a threshold and rebases the
' rest onto parent e, "-" detaches or re-parents elements whose ListID falls below e + f and
' renumbers the others, and "O" lowers a fixed set of indexes by f on every element. The flags k,
' l and o decide whether the AcciBnfListID link is checked, whether related child nodes are
' visited, or whether only the element itself is adjusted. Option Strict Off lets the numeric
' results go straight back through SetAttribute as text, and lets XmlNodeList items be taken as
' XmlElement.
Option Strict Off
Option Explicit On

Imports System.Xml

Namespace ESWeb10.ESWeb10
Partial Public Class BaseBook
#Region " 报文结解释函数 "
    '--修改Xml，调整后面接受者的带
    'c 节点一览，d-attr前缀，e-起始值，f-偏移量
    '--适用于下列情况 当一个受益者删除后，后续的受益者的下标需要调整为当前下标-1 (下标前者小于后者,e>=f)
    '--当新增一个受益者时，后续受益者的下标需要调整为当前下标+1(下标前者小于后者，e<f)，所以下标整体增大
    Private Sub DeleteDepandAttr(ByRef c As XmlNodeList, ByVal d As String, ByVal e As Integer, ByVal f As Integer, ByVal h As String, ByVal k As Boolean, Optional ByVal l As Boolean = False, Optional ByVal o As Boolean = False, Optional ByRef r As String = "")
        If c.Count < 0 Then Exit Sub
        ' j keeps the element's old ListID or ParentListID before it is overwritten, so later
        ' arithmetic can move dependent indexes by the distance between the old and new values.
        Dim j As Integer
        Dim y, w As XmlElement
        ' z holds the nodes whose indexes follow the current element y; it is assigned only when y
        ' is named Appliciary or AppliciaryMobile.
        Dim z As XmlNodeList = Nothing
        ' A value of h other than "+", "-" or "O" leaves every element in c unchanged.
        If h = CStr("+") Then
            For Each y In c '这个节点列表也是绝对的，前边做了循环，并不涉及脱离循环的情况
                '小于新的起始值l,则为0
                If CDbl(y.GetAttribute(d + CStr("BenefitIdx"))) >= (e + f - 1) Then
                    ' Reached when BenefitIdx >= e + f - 1; for example e = 2 and f = 1 make the
                    ' threshold 2, so BenefitIdx 4 becomes 3 while BenefitIdx 1 takes the Else
                    ' path below.
                    j = CInt(y.GetAttribute(d + CStr("ListID")))
                    y.SetAttribute(d + CStr("BenefitIdx"), CDbl(y.GetAttribute(d + CStr("BenefitIdx"))) - f)
                    If l Then
                        '有受益者大于新的起始值，则将大于的起始值下标-1
                        '如果是不操作上一级，则取消十岁关怀时，只有其上是才会发生，），操作和保全不可能发生上级节点部分的情况，就是他下边的而已
                        If o = False Then
                            '当不是上级同步时
                            If y.Name = CStr("Appliciary") Then
                                pubfunc.f_appItemToList(y.GetAttribute(CStr("ParentListID")), r, CStr(""), True)
                                ' For an Appliciary the related nodes are its own children; for an
                                ' AppliciaryMobile they are the Appliciary/Appliciary nodes found
                                ' from its parent.
                                z = y.ChildNodes
                            ElseIf y.Name = CStr("AppliciaryMobile") Then
                                '改为本级起始值
                                z = y.ParentNode.SelectNodes("Appliciary/Appliciary") '要找的是家庭被保人明细节点及以下全部后代
                            End If
                            ' The BenefitIdx block below runs only when y is an Appliciary, while
                            ' the two relationship-index checks after it run for both kinds of y.
                            For Each w In z '家庭被保人下的被保，恰好这个不能递归，只能查询循环
                                If y.Name = CStr("Appliciary") Then
                                    ' The child threshold is e + f, one above the outer e + f - 1,
                                    ' so a child at exactly e + f - 1 keeps its indexes;
                                    ' AppliciaryIdx2 and the two HesitationBIdx values move only
                                    ' when present.
                                    If CLng(w.GetAttribute(d + CStr("BenefitIdx"))) >= (e + f) Then
                                        w.SetAttribute(d + CStr("BenefitIdx"), CDbl(w.GetAttribute(d + CStr("BenefitIdx"))) - f)
                                        If w.Attributes.GetNamedItem(d + CStr("AppliciaryIdx2")) IsNot Nothing Then w.SetAttribute(d + CStr("AppliciaryIdx2"), CDbl(w.GetAttribute(d + CStr("AppliciaryIdx2"))) - f)
                                        If w.Attributes.GetNamedItem(d + CStr("HesitationBIdx1")) IsNot Nothing Then w.SetAttribute(d + CStr("HesitationBIdx1"), CDbl(w.GetAttribute(d + CStr("HesitationBIdx1"))) - f)
                                        If w.Attributes.GetNamedItem(d + CStr("HesitationBIdx2")) IsNot Nothing Then w.SetAttribute(d + CStr("HesitationBIdx2"), CDbl(w.GetAttribute(d + CStr("HesitationBIdx2"))) - f)
                                    End If
                                End If
                                ' RelaToPolhIdx moves only when it is greater than its paired
                                ' RelaToPolhIdxId; with f = 1, a value of 6 against an Id of 4
                                ' becomes 5, while a value equal to the Id stays.
                                If w.Attributes.GetNamedItem(d + CStr("RelaToPolhIdx")) IsNot Nothing AndAlso
                                    CLng(w.GetAttribute(d + CStr("RelaToPolhIdx"))) > CLng(w.GetAttribute(d + CStr("RelaToPolhIdxId"))) Then
                                    w.SetAttribute(d + CStr("RelaToPolhIdx"), CDbl(w.GetAttribute(d + CStr("RelaToPolhIdx"))) - f)
                                End If
                                ' InsuRelaIdx follows the same rule, compared with its own paired
                                ' InsuRelaIdxId.
                                If w.Attributes.GetNamedItem(d + CStr("InsuRelaIdx")) IsNot Nothing AndAlso
                                    CLng(w.GetAttribute(d + CStr("InsuRelaIdx"))) > CLng(w.GetAttribute(d + CStr("InsuRelaIdxId"))) Then
                                    w.SetAttribute(d + CStr("InsuRelaIdx"), CDbl(w.GetAttribute(d + CStr("InsuRelaIdx"))) - f)
                                End If
                            Next
                        ElseIf y.Attributes.GetNamedItem(d + CStr("ParentListID")) IsNot Nothing AndAlso
                            CLng(y.GetAttribute(d + CStr("ParentListID"))) >= j Then
                            ' With o set only y itself changes: ParentListID drops by f when it is
                            ' at least the ListID kept in j, so ListID 3, ParentListID 5 and f = 1
                            ' give 4.
                            y.SetAttribute(d + CStr("ParentListID"), CDbl(y.GetAttribute(d + CStr("ParentListID"))) - f)
                        End If
                    End If
                Else
                    ' Elements below the threshold are rebased: the old ParentListID goes into j
                    ' and is replaced by e, so their dependent indexes can move by e - j.
                    j = CInt(y.GetAttribute(d + CStr("ParentListID")))
                    y.SetAttribute(d + CStr("ParentListID"), e)
                    If k Then
                        ' When ListID equals AcciBnfListID the link is dropped, and the related
                        ' relationship indexes are removed outright instead of being shifted.
                        If y.GetAttribute(d + CStr("ListID")) = y.GetAttribute(d + CStr("AcciBnfListID")) Then
                            y.RemoveAttribute(d + CStr("AcciBnfListID"))
                            If l Then
                                If o = False Then
                                    '当不是上级同步时
                                    If y.Name = CStr("Appliciary") Then
                                        '改为本级起始值
                                        z = y.ChildNodes
                                    ElseIf y.Name = CStr("AppliciaryMobile") Then
                                        '改为本级起始值
                                        z = y.ParentNode.SelectNodes("Appliciary/Appliciary") '要找的是家庭被保人明细节点及以下全部后代
                                    End If
                                    For Each w In z
                                        w.RemoveAttribute(d + CStr("RelaToPolhIdx"))
                                        w.RemoveAttribute(d + CStr("InsuRelaIdx"))
                                    Next
                                Else
                                    ' With o set, only y's own RelaToPolhIdx is dropped; its
                                    ' InsuRelaIdx stays as it is.
                                    y.RemoveAttribute(d + CStr("RelaToPolhIdx"))
                                End If
                            End If
                        Else '如果意外受益人，就不修改其他的接受者的下标，因为意外受益人没有全保
                            If l Then
                                If o = False Then
                                    '当不是上级同步时
                                    If y.Name = CStr("Appliciary") Then
                                        '改为本级起始值
                                        z = y.ChildNodes
                                    ElseIf y.Name = CStr("AppliciaryMobile") Then
                                        '改为本级起始值
                                        z = y.ParentNode.SelectNodes("Appliciary/Appliciary") '要找的是家庭被保人明细节点及以下全部后代
                                    End If
                                    For Each w In z
                                        ' Indexes above their paired values move by e - j; with an
                                        ' old parent j = 5 and e = 3, an InsuRelaIdx of 7 above
                                        ' its AppliciaryIdx2 becomes 5.
                                        If w.Attributes.GetNamedItem(d + CStr("InsuRelaIdx")) IsNot Nothing AndAlso
                                           CLng(w.GetAttribute(d + CStr("InsuRelaIdx"))) > CLng(w.GetAttribute(d + CStr("AppliciaryIdx2"))) Then
                                            w.SetAttribute(d + CStr("InsuRelaIdx"), CDbl(w.GetAttribute(d + CStr("InsuRelaIdx"))) - j + e)
                                        End If
                                        ' RelaToPolhIdx is gated by HesitationBIdx1 rather than by
                                        ' its own Id attribute, and moves by the same e - j.
                                        If w.Attributes.GetNamedItem(d + CStr("RelaToPolhIdx")) IsNot Nothing AndAlso
                                           CLng(w.GetAttribute(d + CStr("RelaToPolhIdx"))) > CLng(w.GetAttribute(d + CStr("HesitationBIdx1"))) Then
                                            w.SetAttribute(d + CStr("RelaToPolhIdx"), CDbl(w.GetAttribute(d + CStr("RelaToPolhIdx"))) - j + e)
                                        End If
                                    Next
                                Else
                                    ' With o set, y's own InsuRelaIdx is compared with the old
                                    ' ParentListID j itself, not with a paired attribute.
                                    If y.Attributes.GetNamedItem(d + CStr("InsuRelaIdx")) IsNot Nothing AndAlso
                                        CLng(y.GetAttribute(d + CStr("InsuRelaIdx"))) > j Then
                                        y.SetAttribute(d + CStr("InsuRelaIdx"), CDbl(y.GetAttribute(d + CStr("InsuRelaIdx"))) - j + e)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        ElseIf h = "-" Then
            ' In "-" mode an element with no ListID, or with ListID < e + f, is re-parented or
            ' detached, and the rest are renumbered; e = 2 and f = 1 send ListIDs 1 and 2 to the
            ' first path and 3 to the second.
            For Each y In c
                '小于新的起始值l,则为0
                If y.Attributes.GetNamedItem(d + CStr("ListID")) Is Nothing OrElse CDbl(y.GetAttribute(d + CStr("ListID"))) < (e + f) Then
                    ' An Appliciary stays in the tree with ParentListID e, and gains an
                    ' AcciBnfListID equal to its ListID when it has none.
                    If y.LocalName = "Appliciary" Then
                        y.SetAttribute(d + CStr("ParentListID"), e)
                        If y.Attributes.GetNamedItem(d + CStr("AcciBnfListID")) Is Nothing Then _
                            y.SetAttribute(d + CStr("AcciBnfListID"), y.GetAttribute(d + CStr("ListID")))
                    ElseIf y.LocalName = "AppliciaryMobile" AndAlso y.ParentNode.LocalName = "Appliciary" Then
                        ' An AppliciaryMobile inside an Appliciary removes that enclosing
                        ' Appliciary from the grandparent; any other element is removed on its
                        ' own.
                        y.ParentNode.ParentNode.RemoveChild(y.ParentNode)
                    Else
                        y.ParentNode.RemoveChild(y)
                    End If
                Else '大于起始值 小于起始值不处理
                    '有受益者大于新的起始值，则将大于的起始值下标-1
                    '如果是不操作上一级，则取消十岁关怀时，只有其上是才会发生，），操作和保全不可能发生上级节点部分的情况，就是他下边的而已
                    j = CInt(y.GetAttribute(d + CStr("ListID")))
                    ' Every renumbered element gets the same ListID e + 1 and has BenefitIdx
                    ' lowered by f; the old ListID stays in j for the shifts below.
                    y.SetAttribute(d + CStr("ListID"), e + 1)
                    y.SetAttribute(d + CStr("BenefitIdx"), CDbl(y.GetAttribute(d + CStr("BenefitIdx"))) - f)
                    If k Then
                        ' This compares AcciBnfListID with the ListID just written, e + 1, not
                        ' with the old value kept in j.
                        If y.GetAttribute(d + CStr("ListID")) = y.GetAttribute(d + CStr("AcciBnfListID")) Then
                            y.RemoveAttribute(d + CStr("AcciBnfListID"))
                            If l Then
                                If o = False Then
                                    '当不是上级同步时
                                    If y.Name = CStr("Appliciary") Then
                                        z = y.ChildNodes
                                    ElseIf y.Name = CStr("AppliciaryMobile") Then
                                        z = y.ParentNode.SelectNodes("Appliciary/Appliciary") '要找的是家庭被保人明细节点及以下全部后代
                                    End If
                                    For Each w In z
                                        w.RemoveAttribute(d + CStr("RelaToPolhIdx"))
                                        w.RemoveAttribute(d + CStr("InsuRelaIdx"))
                                    Next
                                Else
                                    y.RemoveAttribute(d + CStr("RelaToPolhIdx"))
                                End If
                            End If
                        Else
                            If l Then
                                If o = False Then
                                    '当不是上级同步时
                                    If y.Name = CStr("Appliciary") Then
                                        z = y.ChildNodes
                                    ElseIf y.Name = CStr("AppliciaryMobile") Then
                                        z = y.ParentNode.SelectNodes("Appliciary/Appliciary") '要找的是家庭被保人明细节点及以下全部后代
                                    End If
                                    For Each w In z
                                        If w.Attributes.GetNamedItem(d + CStr("InsuRelaIdx")) IsNot Nothing AndAlso
                                            CLng(w.GetAttribute(d + CStr("InsuRelaIdx"))) > CLng(w.GetAttribute(d + CStr("AppliciaryIdx2"))) Then
                                            ' The child indexes move by e + 1 - j - f. For
                                            ' example, f = 1, j = 5 and e = 2 give a net move of
                                            ' -3, so 7 becomes 4.
                                            w.SetAttribute(d + CStr("InsuRelaIdx"), CDbl(w.GetAttribute(d + CStr("InsuRelaIdx"))) - f - j + e + 1)
                                        End If
                                        ' RelaToPolhIdx moves by the same e + 1 - j - f as
                                        ' InsuRelaIdx above, but is gated by HesitationBIdx1.
                                        If w.Attributes.GetNamedItem(d + CStr("RelaToPolhIdx")) IsNot Nothing AndAlso
                                            CLng(w.GetAttribute(d + CStr("RelaToPolhIdx"))) > CLng(w.GetAttribute(d + CStr("HesitationBIdx1"))) Then
                                            w.SetAttribute(d + CStr("RelaToPolhIdx"), CDbl(w.GetAttribute(d + CStr("RelaToPolhIdx"))) - f - j + e + 1)
                                        End If
                                    Next
                                Else
                                    ' Here f is not subtracted: an InsuRelaIdx above j moves by e
                                    ' + 1 - j, so j = 5 and e = 2 turn 7 into 5.
                                    If y.Attributes.GetNamedItem(d + CStr("InsuRelaIdx")) IsNot Nothing AndAlso
                                        CLng(y.GetAttribute(d + CStr("InsuRelaIdx"))) > j Then
                                        y.SetAttribute(d + CStr("InsuRelaIdx"), CDbl(y.GetAttribute(d + CStr("InsuRelaIdx"))) - j + e + 1)
                                    End If
                                    ' AcciBnfListID drops by f only when it is above the new
                                    ' ListID plus f; e = 2 and f = 1 give a bound of 4, so 6
                                    ' becomes 5 and 4 stays.
                                    If y.Attributes.GetNamedItem(d + CStr("AcciBnfListID")) IsNot Nothing AndAlso
                                        CLng(y.GetAttribute(d + CStr("AcciBnfListID"))) > CDbl(y.GetAttribute(d + CStr("ListID"))) + f Then
                                        y.SetAttribute(d + CStr("AcciBnfListID"), CDbl(y.GetAttribute(d + CStr("AcciBnfListID"))) - f)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        ElseIf h = "O" Then
            '三禁岁死亡的特殊情况处理
            For Each y In c
                ' "O" mode shifts every element in c with no threshold; BenefitIdx is read without
                ' a presence check, so each element must carry it, while the other three indexes
                ' move only when present.
                y.SetAttribute(d + CStr("BenefitIdx"), CDbl(y.GetAttribute(d + CStr("BenefitIdx"))) - f)
                If y.Attributes.GetNamedItem(d + CStr("AppliciaryIdx2")) IsNot Nothing Then
                    y.SetAttribute(d + CStr("AppliciaryIdx2"), CDbl(y.GetAttribute(d + CStr("AppliciaryIdx2"))) - f)
                End If
                If y.Attributes.GetNamedItem(d + CStr("RelaToPolhIdx")) IsNot Nothing Then
                    y.SetAttribute(d + CStr("RelaToPolhIdx"), CDbl(y.GetAttribute(d + CStr("RelaToPolhIdx"))) - f)
                End If
                If y.Attributes.GetNamedItem(d + CStr("InsuRelaIdx")) IsNot Nothing Then
                    y.SetAttribute(d + CStr("InsuRelaIdx"), CDbl(y.GetAttribute(d + CStr("InsuRelaIdx"))) - f)
                End If
            Next
        End If
    End Sub
#End Region
End Class
End Namespace
