' Shifts one table's position attributes for a single flow scope across several XML trees that
' BaseBook holds as fields: the action element and its children, the Tp tree, the lock-area tree,
' the Cs tree, an optional caller-supplied XML fragment, the Fs tree and the Fcs tree. The
' attribute names are built by joining sFlowScope with the msATLevel, msATLevelStart and
' msATLevelEnd suffixes, so each call changes only one scope's coordinates. Nodes are chosen by
' XPath windows around lAddBeforeID and lAddBeforeID + lAddSize, and most of the shifting is
' passed on to MoveNodesByScope with a tag ("G", "D", "P", "DataCells", "DataRow" or "") and three
' flags. The steps run in a fixed order because later XPath filters read values that earlier steps
' have already lowered. After the Fcs pointers are reset, SetTpBeforeFlags recomputes the Tp
' flags.
Option Strict Off
Option Explicit On

Imports ESCal3
Imports ESMbCore12
Imports CLDBCommon
Imports System.Xml
Imports System.Web

Namespace ESWeb10.ESWeb10
Partial Public Class BaseBook
    Private Sub InsertElementByFlow(ByVal sFlowScope As String, ByRef oActionElement As System.Xml.XmlElement, ByVal lAddBeforeID As Integer, ByVal lAddSize As Integer, Optional ByRef sNewID As String = "")
        '全流程的对象添加总入口，类似InsertElementByScope。

        Dim oCsElement As System.Xml.XmlElement
        Dim oFsElement As System.Xml.XmlElement
        Dim oAllRoot As System.Xml.XmlElement
        Dim oNodes As System.Xml.XmlNodeList
        Dim oNode As System.Xml.XmlElement
        Dim sParentID As String
        Dim lParentSubID As Integer
        Dim oTempElement As System.Xml.XmlElement
        Dim oTempDocument As System.Xml.XmlDocument
        Dim sMovedIDs As String
        Dim sTableID As String

        ' The table id read here limits nearly every later selection to this one table, so
        ' oActionElement must carry msTID.
        sTableID = oActionElement.GetAttribute(Me.msTID)

        ' Children whose msATSubID equals lParentSubID keep their level. The value is 1 when the
        ' scope is CACT and 2 for every other scope.
        lParentSubID = 2
        If sFlowScope = CACT Then
            lParentSubID = 1
        End If
        ' CDbl fails on a missing or non-numeric attribute, so the element must already hold a
        ' numeric level for this scope. Example: level 10 with lAddSize 3 becomes 7, written back
        ' as text because Option Strict is Off.
        oActionElement.SetAttribute(sFlowScope & Me.msATLevel, CDbl(oActionElement.GetAttribute(sFlowScope & Me.msATLevel)) - lAddSize)

        ' The loop variable is typed XmlElement, so every child node must be an element; a text or
        ' comment child would fail the implicit cast.
        For Each oNode In oActionElement.ChildNodes
            If CDbl(oNode.GetAttribute(Me.msATSubID)) <> lParentSubID Then
                oNode.SetAttribute(sFlowScope & Me.msATLevel, CDbl(oNode.GetAttribute(sFlowScope & Me.msATLevel)) - lAddSize)
            End If
        Next

        '调整tp下面的order，在整个文件中修改,但不修改当前添加的节点
        sParentID = oActionElement.GetAttribute(Me.msPID)
        ' This is a window on the level after the insert. Example: lAddBeforeID 5 and lAddSize 2
        ' select nodes whose level is 7 or higher, if they share the action element's msPID and
        ' msTID.
        oNodes = Me.moTpRoot.SelectNodes( _
          "descendant::*[@" & Me.msPID & "='" & sParentID & "' and @" & Me.msTID & "='" & sTableID & "' and @" & sFlowScope & Me.msATLevel & ">=" & lAddBeforeID + lAddSize & "]")

        ' Level and level-end drop by the same amount, so each selected node's span width does not
        ' change.
        For Each oNode In oNodes
            oNode.SetAttribute(sFlowScope & Me.msATLevel, CDbl(oNode.GetAttribute(sFlowScope & Me.msATLevel)) - lAddSize)
            oNode.SetAttribute(sFlowScope & Me.msATLevelEnd, CDbl(oNode.GetAttribute(sFlowScope & Me.msATLevelEnd)) - lAddSize)
        Next

        '移动其他行的order的tp里的单元格子节点的值，到正确位置
        oNodes = Me.moTpRoot.SelectNodes( _
           "descendant::*[@" & Me.msPID & "='" & sParentID & "' and @" & Me.msTID & "='" & sTableID & "' and @" & sFlowScope & Me.msATLevel & ">=" & lAddBeforeID & "]" _
           & "/*[name()='Row' or name()='Cells']" _
           & "/*[name()='GCell' and @" & sFlowScope & Me.msATLevel & ">=" & lAddBeforeID & "]")
        ' These are GCell grandchildren under Row or Cells of matching rows. Only their level
        ' drops; their start is left as it is, and a span narrower than two cells is widened by
        ' raising the end by 2. Example: start 4, end 4 gives width 1, so end becomes 6.
        For Each oNode In oNodes
            oNode.SetAttribute(sFlowScope & Me.msATLevel, CDbl(oNode.GetAttribute(sFlowScope & Me.msATLevel)) - lAddSize)
            If CDbl(oNode.GetAttribute(sFlowScope & Me.msATLevelEnd)) - CDbl(oNode.GetAttribute(sFlowScope & Me.msATLevelStart)) + 1 < 2 Then
                oNode.SetAttribute(sFlowScope & Me.msATLevelEnd, CDbl(oNode.GetAttribute(sFlowScope & Me.msATLevelEnd)) + 2)
            End If
        Next

        ' The query runs again against values the previous loops have already lowered. Example:
        ' with lAddBeforeID 5 and lAddSize 2, a node at level 10 became 8, still meets the 7
        ' threshold, and ends at 6 after this pass.
        oNodes = Me.moTpRoot.SelectNodes( _
          "descendant::*[@" & Me.msPID & "='" & sParentID & "' and @" & Me.msTID & "='" & sTableID & "' and @" & sFlowScope & Me.msATLevel & ">=" & lAddBeforeID + lAddSize & "]")

        For Each oNode In oNodes
            oNode.SetAttribute(sFlowScope & Me.msATLevel, CDbl(oNode.GetAttribute(sFlowScope & Me.msATLevel)) - lAddSize)
            oNode.SetAttribute(sFlowScope & Me.msATLevelEnd, CDbl(oNode.GetAttribute(sFlowScope & Me.msATLevelEnd)) - lAddSize)
        Next

        '移动order的tp里的单元格子节点的值，到正确位置
        oNodes = Me.moTpRoot.SelectNodes( _
           "descendant::*[@" & Me.msPID & "='" & sParentID & "' and @" & Me.msTID & "='" & sTableID & "' and @" & sFlowScope & Me.msATLevel & ">=" & lAddBeforeID & "]" _
           & "/*[name()='Row' or name()='Cells']" _
           & "/*[name()='GCell' and @" & sFlowScope & Me.msATLevel & ">=" & lAddBeforeID & "]")
        ' This repeats the GCell pass, again with the widening rule whenever the width is under 2.
        For Each oNode In oNodes
            oNode.SetAttribute(sFlowScope & Me.msATLevel, CDbl(oNode.GetAttribute(sFlowScope & Me.msATLevel)) - lAddSize)
            If CDbl(oNode.GetAttribute(sFlowScope & Me.msATLevelEnd)) - CDbl(oNode.GetAttribute(sFlowScope & Me.msATLevelStart)) + 1 < 2 Then
                oNode.SetAttribute(sFlowScope & Me.msATLevelEnd, CDbl(oNode.GetAttribute(sFlowScope & Me.msATLevelEnd)) + 2)
            End If
        Next

        '========================================================================
        '增量_单元格锁与保护
        '========================================================================
        If Not IsNothing(moLockAreaRoot) Then
            '-L
            oNodes = Me.moLockAreaRoot.SelectNodes("G[@" & Me.msTID & "='" & sTableID & "' and @" & sFlowScope & Me.msATLevelStart & "<=" & lAddBeforeID & " and @" & sFlowScope & Me.msATLevelEnd & ">=" & lAddBeforeID & "]")
            '保护范围
            If oNodes.Count > 0 Then
                ' Lock-area handling runs only when moLockAreaRoot exists. The G entries chosen
                ' here are those whose start-to-end range contains lAddBeforeID.
                Me.MoveNodesByScope(oNodes, sFlowScope, lAddBeforeID, lAddSize, "G", True, False, False)
            End If
            '-D
            oNodes = Me.moLockAreaRoot.SelectNodes("D[@" & Me.msTID & "='" & sTableID & "' and @" & sFlowScope & Me.msATLevelStart & ">=" & lAddBeforeID & " and @" & sFlowScope & Me.msATLevelEnd & "<" & lAddBeforeID + lAddSize & "]")
            '删除范围
            If oNodes.Count > 0 Then
                ' D entries lie wholly inside the half-open window from lAddBeforeID up to
                ' lAddBeforeID + lAddSize. Example: lAddBeforeID 5 and lAddSize 2 take start at
                ' least 5 and end below 7.
                Me.MoveNodesByScope(oNodes, sFlowScope, lAddBeforeID, lAddSize, "D", True, False, False)
            End If
            '-P
            oNodes = Me.moLockAreaRoot.SelectNodes("P[@" & Me.msTID & "='" & sTableID & "' and @" & sFlowScope & Me.msATLevel & ">=" & lAddBeforeID + lAddSize & "]")
            ' P entries are those whose level is at or beyond the end of the window.
            If oNodes.Count > 0 Then
                Me.MoveNodesByScope(oNodes, sFlowScope, lAddBeforeID, lAddSize, "P", True, False, False)
            End If
        End If

        '-T
        oNode = moTpRoot.SelectSingleNode("descendant::G[@" & Me.msATID & "='" & sTableID & "']")
        ' The Tp G element whose msATID equals the table id must exist; if it does not, oNode is
        ' Nothing and this call fails. oNode then stays as the base for the scope-specific
        ' selections below.
        oNode.SetAttribute(sFlowScope & Me.msATLevel, CDbl(oNode.GetAttribute(sFlowScope & Me.msATLevel)) - lAddSize)
        'order和xuqiu流程下特殊处理，tp里是其他流程的，要移动一下位置
        If sFlowScope = Me.msFTProcessorElement Then
            ' This block runs only for the msFTProcessorElement scope. A DataCells child is
            ' shifted when either its level or its level-end reaches lAddBeforeID.
            oNodes = oNode.SelectNodes("DataCells[@" & Me.msFTProcessorElement & Me.msATLevel & ">=" & lAddBeforeID & " or @" & Me.msFTProcessorElement & Me.msATLevelEnd & ">=" & lAddBeforeID & "]")
            If oNodes.Count > 0 Then
                Me.MoveNodesByScope(oNodes, sFlowScope, lAddBeforeID, lAddSize, "DataCells", False, False, False)
            End If
            ' In this branch sFlowScope equals msFTProcessorElement, so both conditions test the
            ' same attribute, and only DataRow nodes inside the window are chosen.
            oNodes = oNode.SelectNodes("DataRow[@" & Me.msFTProcessorElement & Me.msATLevel & ">=" & lAddBeforeID & " and @" & sFlowScope & Me.msATLevel & "<" & lAddBeforeID + lAddSize & "]")
            If oNodes.Count > 0 Then
                Me.MoveNodesByScope(oNodes, sFlowScope, lAddBeforeID, lAddSize, "DataRow", False, False, False)
            End If
            ' This finds elements coded TableEndCol that sit at or under a descendant whose level
            ' equals exactly lAddBeforeID + lAddSize, and passes them with an empty tag.
            oNodes = oNode.SelectNodes("descendant::*[@" & Me.msFTProcessorElement & Me.msATLevel & "=" & lAddBeforeID + lAddSize & "]/descendant-or-self::*[@code='TableEndCol']")
            If oNodes.Count > 0 Then
                Me.MoveNodesByScope(oNodes, sFlowScope, lAddBeforeID, lAddSize, "", False, False, False)
            End If
        End If
        ' The msFTSaleTable scope gets the same three DataCells, DataRow and TableEndCol passes.
        ' The check is independent of the one above.
        If sFlowScope = Me.msFTSaleTable Then
            oNodes = oNode.SelectNodes("DataCells[@" & Me.msFTSaleTable & Me.msATLevel & ">=" & lAddBeforeID & " or @" & Me.msFTSaleTable & Me.msATLevelEnd & ">=" & lAddBeforeID & "]")
            If oNodes.Count > 0 Then
                Me.MoveNodesByScope(oNodes, sFlowScope, lAddBeforeID, lAddSize, "DataCells", False, False, False)
            End If
            oNodes = oNode.SelectNodes("DataRow[@" & Me.msFTSaleTable & Me.msATLevel & ">=" & lAddBeforeID & " and @" & sFlowScope & Me.msATLevel & "<" & lAddBeforeID + lAddSize & "]")
            If oNodes.Count > 0 Then
                Me.MoveNodesByScope(oNodes, sFlowScope, lAddBeforeID, lAddSize, "DataRow", False, False, False)
            End If
            oNodes = oNode.SelectNodes("descendant::*[@" & Me.msFTSaleTable & Me.msATLevel & "=" & lAddBeforeID + lAddSize & "]/descendant-or-self::*[@code='TableEndCol']")
            If oNodes.Count > 0 Then
                Me.MoveNodesByScope(oNodes, sFlowScope, lAddBeforeID, lAddSize, "", False, False, False)
            End If
        End If

        '移动-CS
        oCsElement = moCsRoot.SelectSingleNode("descendant::B[@" & Me.msATID & "='" & sTableID & "']")
        ' Within the Cs B element for this table, X children that have a level inside the window
        ' but no start attribute are removed outright instead of shifted.
        oNodes = oCsElement.SelectNodes( _
           "X[@" & sFlowScope & Me.msATLevel & ">=" & lAddBeforeID & " and @" & sFlowScope & Me.msATLevel & "<" & lAddBeforeID + lAddSize & " and not(@" & sFlowScope & Me.msATLevelStart & ")]")
        If oNodes.Count > 0 Then
            For Each oNode In oNodes
                oCsElement.RemoveChild(oNode)
            Next
        End If

        ' The remaining X children whose start-to-end range contains lAddBeforeID are passed with
        ' the "G" tag.
        oNodes = oCsElement.SelectNodes( _
           "X[@" & sFlowScope & Me.msATLevelStart & "<=" & lAddBeforeID & " and @" & sFlowScope & Me.msATLevelEnd & ">=" & lAddBeforeID & "]")
        If oNodes.Count > 0 Then
            Me.MoveNodesByScope(oNodes, sFlowScope, lAddBeforeID, lAddSize, "G", True, False, False)
        End If

        ' A Y child is chosen when any one of three conditions holds: its level reaches
        ' lAddBeforeID, or its start or end reaches the end of the window.
        oNodes = oCsElement.SelectNodes( _
           "Y[@" & sFlowScope & Me.msATLevel & ">=" & lAddBeforeID & " or @" & sFlowScope & Me.msATLevelStart & ">=" & lAddBeforeID + lAddSize & " or @" & sFlowScope & Me.msATLevelEnd & ">=" & lAddBeforeID + lAddSize & "]")
        If oNodes.Count > 0 Then
            Me.MoveNodesByScope(oNodes, sFlowScope, lAddBeforeID, lAddSize, "D", True, False, False)
        End If

        ' S children at or past the end of the window are passed with the "P" tag.
        oNodes = oCsElement.SelectNodes( _
           "S[@" & sFlowScope & Me.msATLevel & ">=" & lAddBeforeID + lAddSize & "]")
        If oNodes.Count > 0 Then
            Me.MoveNodesByScope(oNodes, sFlowScope, lAddBeforeID, lAddSize, "P", True, False, False)
        End If

        ' sNewID is read as XML text; LoadXml throws if it is not well-formed.
        If Not sNewID Is Nothing AndAlso sNewID.Length > 0 Then
            oTempDocument = New System.Xml.XmlDocument
            oTempDocument.LoadXml(sNewID)
            oTempElement = oTempDocument.DocumentElement

            ' The descendant axis skips the document element itself, so only a nested element with
            ' this table's msATID is adjusted.
            oNode = oTempElement.SelectSingleNode( _
             "descendant::*[@" & Me.msATID & "='" & sTableID & "']")

            If Not oNode Is Nothing Then
                Call Me.MoveNewIDNodes(oNode, sFlowScope, sTableID, lAddBeforeID, lAddSize)
            End If
            ' The adjusted fragment is serialized back into the ByRef argument for the caller.
            sNewID = oTempElement.OuterXml
        End If

        '-F
        oFsElement = Me.moFsRoot
        ' Fs handling runs only when moFsRoot exists. sMovedIDs starts empty and is passed to each
        ' of the three K passes.
        If Not oFsElement Is Nothing Then
            sMovedIDs = ""

            oNodes = oFsElement.SelectNodes( _
              "K[@" & Me.msLTID & "='" & sTableID & "' and @" & sFlowScope & Me.msATLevelStart & "<=" & lAddBeforeID & " and @" & sFlowScope & Me.msATLevelEnd & ">=" & lAddBeforeID & "]")
            If oNodes.Count > 0 Then
                ' K entries are matched on msLTID instead of msTID. They are then chosen with the
                ' same contain, inside and after windows used elsewhere.
                Me.MoveNodesByScope(oNodes, sFlowScope, lAddBeforeID, lAddSize, "G", True, True, False, sMovedIDs)
            End If

            oNodes = oFsElement.SelectNodes( _
              "K[@" & Me.msLTID & "='" & sTableID & "' and @" & sFlowScope & Me.msATLevelStart & ">=" & lAddBeforeID & " and @" & sFlowScope & Me.msATLevelEnd & "<" & lAddBeforeID + lAddSize & "]")
            If oNodes.Count > 0 Then
                Me.MoveNodesByScope(oNodes, sFlowScope, lAddBeforeID, lAddSize, "D", True, True, False, sMovedIDs)
            End If

            oNodes = oFsElement.SelectNodes( _
              "K[@" & Me.msLTID & "='" & sTableID & "' and @" & sFlowScope & Me.msATLevel & ">=" & lAddBeforeID + lAddSize & "]")
            If oNodes.Count > 0 Then
                Me.MoveNodesByScope(oNodes, sFlowScope, lAddBeforeID, lAddSize, "P", True, True, False, sMovedIDs)
            End If

            oNodes = oFsElement.SelectNodes( _
              "L[@" & Me.msLTID & "='" & sTableID & "' and @" & sFlowScope & Me.msATLevelStart & "<=" & lAddBeforeID & " and @" & sFlowScope & Me.msATLevelEnd & ">=" & lAddBeforeID _
              & " and not(contains('" & sMovedIDs & "', concat(',', @" & Me.msATID & ", ',')))]")
            If oNodes.Count > 0 Then
                ' The L passes give True as the last flag, unlike the K passes.
                Me.MoveNodesByScope(oNodes, sFlowScope, lAddBeforeID, lAddSize, "G", True, True, True)
            End If

            oNodes = oFsElement.SelectNodes( _
              "L[@" & Me.msLTID & "='" & sTableID & "' and @" & sFlowScope & Me.msATLevelStart & ">=" & lAddBeforeID & " and @" & sFlowScope & Me.msATLevelEnd & "<" & lAddBeforeID + lAddSize _
              & " and not(contains('" & sMovedIDs & "', concat(',', @" & Me.msATID & ", ',')))]")
            If oNodes.Count > 0 Then
                Me.MoveNodesByScope(oNodes, sFlowScope, lAddBeforeID, lAddSize, "D", True, True, True)
            End If

            oNodes = oFsElement.SelectNodes( _
              "L[@" & Me.msLTID & "='" & sTableID & "' and @" & sFlowScope & Me.msATLevel & ">=" & lAddBeforeID + lAddSize _
              & " and not(contains('" & sMovedIDs & "', concat(',', @" & Me.msATID & ", ',')))]")
            If oNodes.Count > 0 Then
                Me.MoveNodesByScope(oNodes, sFlowScope, lAddBeforeID, lAddSize, "P", True, True, True)
            End If
        End If

        '-FC
        '在F_C中修改原始指针。
        oAllRoot = Me.moFcsAllRoot
        ' Fcs handling runs only when moFcsAllRoot exists. O and R entries go through the same
        ' three windows, and the two kinds differ only in the first and third flags.
        If Not oAllRoot Is Nothing Then

            oNodes = oAllRoot.SelectNodes( _
              "O[@" & Me.msLTID & "='" & sTableID & "' and @" & sFlowScope & Me.msATLevelStart & "<=" & lAddBeforeID & " and @" & sFlowScope & Me.msATLevelEnd & ">=" & lAddBeforeID & "]")
            If oNodes.Count > 0 Then
                Me.MoveNodesByScope(oNodes, sFlowScope, lAddBeforeID, lAddSize, "G", True, True, False)
            End If

            oNodes = oAllRoot.SelectNodes( _
              "O[@" & Me.msLTID & "='" & sTableID & "' and @" & sFlowScope & Me.msATLevelStart & ">=" & lAddBeforeID & " and @" & sFlowScope & Me.msATLevelEnd & "<" & lAddBeforeID + lAddSize & "]")
            If oNodes.Count > 0 Then
                Me.MoveNodesByScope(oNodes, sFlowScope, lAddBeforeID, lAddSize, "D", True, True, False)
            End If

            oNodes = oAllRoot.SelectNodes( _
              "O[@" & Me.msLTID & "='" & sTableID & "' and @" & sFlowScope & Me.msATLevel & ">=" & lAddBeforeID + lAddSize & "]")
            If oNodes.Count > 0 Then
                Me.MoveNodesByScope(oNodes, sFlowScope, lAddBeforeID, lAddSize, "P", True, True, False)
            End If

            oNodes = oAllRoot.SelectNodes( _
              "R[@" & Me.msLTID & "='" & sTableID & "' and @" & sFlowScope & Me.msATLevelStart & "<=" & lAddBeforeID & " and @" & sFlowScope & Me.msATLevelEnd & ">=" & lAddBeforeID & "]")
            If oNodes.Count > 0 Then
                ' R entries use False for the first flag, unlike the O entries above them.
                Me.MoveNodesByScope(oNodes, sFlowScope, lAddBeforeID, lAddSize, "G", False, True, True)
            End If

            oNodes = oAllRoot.SelectNodes( _
              "R[@" & Me.msLTID & "='" & sTableID & "' and @" & sFlowScope & Me.msATLevelStart & ">=" & lAddBeforeID & " and @" & sFlowScope & Me.msATLevelEnd & "<" & lAddBeforeID + lAddSize & "]")
            If oNodes.Count > 0 Then
                Me.MoveNodesByScope(oNodes, sFlowScope, lAddBeforeID, lAddSize, "D", False, True, True)
            End If

            oNodes = oAllRoot.SelectNodes( _
              "R[@" & Me.msLTID & "='" & sTableID & "' and @" & sFlowScope & Me.msATLevel & ">=" & lAddBeforeID + lAddSize & "]")
            If oNodes.Count > 0 Then
                Me.MoveNodesByScope(oNodes, sFlowScope, lAddBeforeID, lAddSize, "P", False, True, True)
            End If

            ' This runs only after every O and R shift has finished, so the reset sees the final
            ' level values for this table and scope.
            Call Me.ResetFcsOriginalPointers(oAllRoot, sTableID, sFlowScope)
        End If

        '再次设置TP里的Before标记.这样最快
        Call Me.SetTpBeforeFlags(Me.moTpRoot)

    End Sub

End Class
End Namespace
