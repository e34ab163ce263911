' Builds moSheetInfo, a list with one Hashtable per sheet. Each table holds the sheet's name,
' index, data range, label extents, top-left cell and chart range, read from the book XML.
' bPopulateSheetInfo walks the sheet elements of moBkRoot and calls bComputeDataRange,
' bGetMarginsAndDataRowHeights and bComputeChartRange for each one. These helpers read moFsRoot,
' moTsNode, moFcsAllRoot, moTpRoot and moCsRoot. They return results through ByRef integers, and
' the same locals are reused, so each result is stored before the next helper overwrites it.
Imports System.Xml

Namespace ESWeb10.ESWeb10
Partial Public Class BaseBook
  
  ''' <summary>
  ''' Rebuilds moSheetInfo from scratch, one table per child of moBkRoot in document order. Key sets
  ''' can differ between sheets because range keys are added only when values are found.
  ''' </summary>
  Private Sub bPopulateSheetInfo()

    Dim oShInfo As Collections.Hashtable
    ' Starts at -1 so the first non-GNS sheet gets SheetIndex 0. GNS sheets reuse the current
    ' value: normal, GNS, normal give 0, 0, 1, and a leading GNS sheet gets -1.
    Dim iSheetNdx As Integer = -1
    Dim iSheet As Integer
    Dim bIsGNS As Boolean

    Dim iMin As Integer
    Dim iMax As Integer
    Dim iRowStart As Integer
    Dim iColStart As Integer
    Dim iRowEnd As Integer
    Dim iColEnd As Integer

    moSheetInfo = New Collections.ArrayList()

    For Each oSh As XmlElement In Me.moBkRoot.ChildNodes
      iSheet = CInt(oSh.GetAttribute("sn"))
      oShInfo = New Collections.Hashtable()
      bIsGNS = (oSh.Attributes.GetNamedItem("IsGNS") IsNot Nothing AndAlso oSh.GetAttribute("IsGNS") = "1")
      If Not bIsGNS Then iSheetNdx += 1    'your index should NOT change if you're inserting, at the end.
      oShInfo.Add("Name", oSh.GetAttribute("SheetTitle"))
      oShInfo.Add("SheetIndex", iSheetNdx)
      ' SheetId is the "sn" attribute made zero-based, e.g. sn 3 gives 2.
      oShInfo.Add("SheetId", iSheet - 1)
      oShInfo.Add("IsGNS", IIf(bIsGNS, True, False))

      bComputeDataRange(iSheet, iRowStart, iColStart, iRowEnd, iColEnd)
      ' bComputeDataRange leaves iRowStart at 0 when no start row is found, so the four range keys
      ' are then left out rather than stored as zeros.
      If iRowStart > 0 Then
        oShInfo.Add("StartRow", iRowStart)
        oShInfo.Add("EndRow", iRowEnd)
        oShInfo.Add("StartCol", iColStart)
        oShInfo.Add("EndCol", iColEnd)
      End If

      ' iMin and iMax receive the end row and end column, then are raised to at least the data
      ' range's end row and end column. For example, 7 and 12 with iRowEnd 9 and iColEnd 10 give 9
      ' and 12.
      bGetMarginsAndDataRowHeights(oSh, iSheet, iMin, iMax)
      iMin = Math.Max(iMin, iRowEnd)
      iMax = Math.Max(iMax, iColEnd)

      oShInfo.Add("LabelStartCol", iMin)
      oShInfo.Add("LabelEndCol", iMax)
      oShInfo.Add("iYOffset", 0)
      Dim bHasRwLbls As Boolean = False

      ' GNS sheets and sheets without child nodes skip the TP lookup and report no row labels.
      ' Otherwise an "rh" value of 1 means row labels are present.
      If Not bIsGNS AndAlso oSh.ChildNodes.Count > 0 Then
        bHasRwLbls = CDbl(DirectCast(oSh.GetElementsByTagName("TP").Item(0), XmlElement).GetAttribute("rh")) = 1
      End If

      oShInfo.Add("HasRwLbls", bHasRwLbls)

      Dim bHasColLbls As Boolean = True
      ' Runs for every sheet, GNS included, so each sheet element is expected to hold an LP
      ' descendant with a numeric "rw". A value of 1 means column labels are present.
      bHasColLbls = CDbl(DirectCast(oSh.GetElementsByTagName("LP").Item(0), XmlElement).GetAttribute("rw")) = 1

      oShInfo.Add("HasColLbls", bHasColLbls)

      ' Defaults kept when the sheet has no child nodes.
      Dim sTLCol As String = "A"
      Dim sTLRow As String = "1"

      If oSh.ChildNodes.Count > 0 Then

        Dim oAEl As XmlElement = CType(oSh.SelectSingleNode("TS").SelectSingleNode("A"), XmlElement)

        sTLCol = oAEl.GetAttribute("rb") & "1"    '1 totally ignored.
        sTLRow = oAEl.GetAttribute("cb") & "1"

      End If

      oShInfo.Add("TLCol", sTLCol)
      oShInfo.Add("TLRow", sTLRow)

      ' Runs after the data range is stored, because it overwrites iRowStart, iRowEnd, iColStart
      ' and iColEnd with the chart range.
      bComputeChartRange(oSh, iSheet, iRowStart, iRowEnd, iColStart, iColEnd)

      ' Rows and columns are checked separately, so a sheet can carry chart row keys without chart
      ' column keys.
      If iRowStart > 0 AndAlso iRowEnd > 0 Then
        oShInfo.Add("ChartStartRow", iRowStart)
        oShInfo.Add("ChartEndRow", iRowEnd)
      End If

      If iColStart > 0 AndAlso iColEnd > 0 Then
        oShInfo.Add("ChartStartCol", iColStart)
        oShInfo.Add("ChartEndCol", iColEnd)
      End If


      moSheetInfo.Add(oShInfo)
    Next

  End Sub

  ''' <summary>
  ''' Uses the c element with fd='1' under CS&lt;sheet&gt;. It reduces the r children to the
  ''' smallest start and largest end row, and the c children likewise for columns. Outputs stay 0
  ''' when there are no children.
  ''' </summary>
  Private Sub bComputeChartRange(ByVal oSh As XmlElement, ByVal sSheetId As Integer, _
      ByRef iStartRow As Integer, ByRef iEndRow As Integer, _
      ByRef iStartCol As Integer, ByRef iEndCol As Integer)

    iStartRow = 0
    iEndRow = 0
    iStartCol = 0
    iEndCol = 0

    Dim iValue As Integer
    Dim oEl As XmlElement
    Dim oNl As XmlNodeList

    ' sSheetId here is the raw sn value, not the zero-based SheetId.
    Dim oCEl As XmlElement = CType(Me.moCsRoot.SelectSingleNode("CS" & CStr(sSheetId) & _
            "/c[@fd='1']"), XmlElement)

    oNl = oCEl.SelectNodes("r")
    Dim iEndValue As Integer
    For Each oEl In oNl
      iValue = CInt(oEl.GetAttribute("i"))
      ' An entry without "e" covers a single index; e.g. r i=5 e=8 followed by r i=2 gives rows 2
      ' to 8.
      iEndValue = iValue
      If oEl.Attributes.GetNamedItem("e") IsNot Nothing Then
        iEndValue = CInt(oEl.GetAttribute("e"))
      End If
      ' Zero means "not yet set", so the first entry seeds both bounds.
      If iStartRow > iValue OrElse iStartRow = 0 Then iStartRow = iValue
      If iEndRow < iEndValue OrElse iEndRow = 0 Then iEndRow = iEndValue
    Next

    oNl = oCEl.SelectNodes("c")
    For Each oEl In oNl
      iValue = CInt(oEl.GetAttribute("i"))
      iEndValue = iValue
      If oEl.Attributes.GetNamedItem("e") IsNot Nothing Then
        iEndValue = CInt(oEl.GetAttribute("e"))
      End If
      If iStartCol > iValue OrElse iStartCol = 0 Then iStartCol = iValue
      If iEndCol < iEndValue OrElse iEndCol = 0 Then iEndCol = iEndValue
    Next

  End Sub

  ''' <summary>
  ''' Looks up labelled cells under FS&lt;sheet&gt; in moFsRoot. Any lookup that finds nothing
  ''' leaves its output at 0, and a missing or empty moFsRoot returns all zeros.
  ''' </summary>
  Private Sub bComputeDataRange(ByVal iSheet As Integer, ByRef iStartRow As Integer, ByRef iStartCol As Integer, _
      ByRef iEndRow As Integer, ByRef iEndCol As Integer)

    iStartRow = 0
    iStartCol = 0
    iEndRow = 0
    iEndCol = 0
    If moFsRoot IsNot Nothing Then

      If moFsRoot.ChildNodes.Count = 0 Then Exit Sub

      Dim oEl As XmlElement
      With moFsRoot
        oEl = CType(.SelectSingleNode("FS" & iSheet & "/c[@fd='1']/c[@l='" & iSheet & "-6']"), XmlElement)
      End With
      If oEl IsNot Nothing Then
        iEndRow = CInt(oEl.GetAttribute("i"))
      End If

      With moFsRoot
        oEl = CType(.SelectSingleNode("FS" & iSheet & "/c[@fd='1']/c[@l='" & iSheet & "-7']"), XmlElement)
      End With
      If oEl IsNot Nothing Then
        iEndCol = CInt(oEl.GetAttribute("i"))
      End If

      ' End row and end column may appear under both c and r children, and the larger index wins.
      With moFsRoot
        oEl = CType(.SelectSingleNode("FS" & iSheet & "/c[@fd='1']/r[@l='" & iSheet & "-6']"), XmlElement)
      End With
      If oEl IsNot Nothing Then
        iEndRow = Math.Max(iEndRow, CInt(oEl.GetAttribute("i")))
      End If

      With moFsRoot
        oEl = CType(.SelectSingleNode("FS" & iSheet & "/c[@fd='1']/r[@l='" & iSheet & "-7']"), XmlElement)
      End With
      If oEl IsNot Nothing Then
        iEndCol = Math.Max(iEndCol, CInt(oEl.GetAttribute("i")))
      End If

      ' Start row and start column come only from the c children of the fd='0' group.
      With moFsRoot
        oEl = CType(.SelectSingleNode("FS" & iSheet & "/c[@fd='0']/c[@l='" & iSheet & "-1']"), XmlElement)
      End With
      If oEl IsNot Nothing Then
        iStartRow = CInt(oEl.GetAttribute("i"))
      End If

      With moFsRoot
        oEl = CType(.SelectSingleNode("FS" & iSheet & "/c[@fd='0']/c[@l='" & iSheet & "-2']"), XmlElement)
      End With
      If oEl IsNot Nothing Then
        iStartCol = CInt(oEl.GetAttribute("i"))
      End If
    End If

  End Sub

  ''' <summary>
  ''' Derives the end row and end column from the sheet's own attributes. It then raises each with
  ''' matching entries from moTsNode, moFcsAllRoot and moTpRoot keyed by sHashCol; later steps only
  ''' grow the values.
  ''' </summary>
  Private Sub bGetMarginsAndDataRowHeights(ByVal oTS As XmlElement, ByVal sHashCol As Integer, _
      ByRef iDataEndRow As Integer, ByRef iDataEndCol As Integer)

    Dim oEl As XmlElement
    Dim oFcsEl As XmlElement
    Dim oTpEl As XmlElement

    'this works thanks to c.EndOfText assigned trailing ' ' within each column.
    iDataEndCol = CInt(CLng(oTS.GetAttribute("rb")) +
      CLng(oTS.GetAttribute("cb")) - 1)
    ' For example, ri 4 and ci 3 give 6, which becomes 7 after the increment below.
    iDataEndRow = CInt(CLng(oTS.GetAttribute("ri")) +
      CLng(oTS.GetAttribute("ci")) - 1)

    ' If either sum is zero, the method returns before the +1 and before all lookups, leaving the
    ' raw sums.
    If iDataEndRow = 0 Or iDataEndCol = 0 Then
      Exit Sub
    End If

    iDataEndRow = Math.Max(iDataEndRow + 1, 0)
    iDataEndCol = Math.Max(iDataEndCol + 1, 0)

    With moTsNode
      oEl = CType(.SelectSingleNode("A[@rb='" & sHashCol & "']"), XmlElement)
    End With

    If oEl IsNot Nothing Then
      iDataEndRow = CInt(Math.Max(iDataEndRow, CLng(oEl.GetAttribute("cb"))))
    End If
    With moTsNode
      oEl = CType(.SelectSingleNode("B[@cb='" & sHashCol & "']"), XmlElement)
    End With
    If oEl IsNot Nothing Then
      iDataEndCol = CInt(Math.Max(iDataEndCol, CLng(oEl.GetAttribute("rb"))))
    End If

    oFcsEl = moFcsAllRoot
    If oFcsEl IsNot Nothing Then
      With oFcsEl
        ' The >= '0' test in XPath compares numbers, so only children with a non-negative numeric
        ' ci match, and the first match is used.
        oEl = CType(.SelectSingleNode("FCSA_" & sHashCol & "/c[@bEndofText='1']/c[@ci>='0']"), XmlElement)
      End With
      If oEl IsNot Nothing Then
        iDataEndRow = CInt(Math.Max(iDataEndRow, CLng(oEl.GetAttribute("ci"))))
      End If
      With oFcsEl
        oEl = CType(.SelectSingleNode("FCSA_" & sHashCol & "/c[@bEndofText='1']/c[@rb>='0']"), XmlElement)
      End With
      If oEl IsNot Nothing Then
        iDataEndCol = CInt(Math.Max(iDataEndCol, CLng(oEl.GetAttribute("rb"))))
      End If

      With oFcsEl
        oEl = CType(.SelectSingleNode("FCSA_" & sHashCol & "/r[@bEndofText='1']/c[@ci>='0']"), XmlElement)
      End With
      If oEl IsNot Nothing Then
        iDataEndRow = CInt(Math.Max(iDataEndRow, CLng(oEl.GetAttribute("ci"))))
      End If
      With oFcsEl
        oEl = CType(.SelectSingleNode("FCSA_" & sHashCol & "/r[@bEndofText='1']/c[@rb>='0']"), XmlElement)
      End With
      If oEl IsNot Nothing Then
        iDataEndCol = CInt(Math.Max(iDataEndCol, CLng(oEl.GetAttribute("rb"))))
      End If
    End If

    ' The TP node comes from the shared moTpRoot, not from oTS. When it is absent, the values
    ' computed so far stand.
    oTpEl = CType(moTpRoot.SelectSingleNode("TP"), XmlElement)
    If oTpEl IsNot Nothing Then
      With oTpEl
        oEl = CType(.SelectSingleNode("A[@rb='" & sHashCol & "']"), XmlElement)
      End With
      If oEl IsNot Nothing Then
        iDataEndRow = CInt(Math.Max(iDataEndRow, CLng(oEl.GetAttribute("cb"))))
      End If
      With oTpEl
        oEl = CType(.SelectSingleNode("B[@cb='" & sHashCol & "']"), XmlElement)
      End With
      If oEl IsNot Nothing Then
        iDataEndCol = CInt(Math.Max(iDataEndCol, CLng(oEl.GetAttribute("rb"))))
      End If
    End If

  End Sub

End Class
End Namespace
