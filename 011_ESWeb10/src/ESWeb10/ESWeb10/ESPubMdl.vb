' Supplies the in-memory model of a sheet-bound form. xlRng holds a rectangular cell range with a
' sheet index, xlField and xlTable carry field and table settings, and xlTables is the keyed set
' of tables used to find fields across all of them. Keys come from MakeLocalName, which yields T
' plus the table id or F plus the field id, so addFld, Add and GetFld all depend on those names.
' EsPubFunc adds standalone helpers that turn spreadsheet-style serial numbers into date-time
' text, strip enclosing quotes from values, and wrap search text in % wildcards.
Imports ESCal10.ESCal3
Imports ESCal10.ES
Imports ESCal10.nsESCalCln3Lib
Imports ESCal10.ESSHARE
Imports ESOakLib
Imports System.Web.HttpContext

Namespace ESWeb10.ESWeb10
    Public Class xlRng
        Public r1 As Integer
        Public c1 As Integer
        Public r2 As Integer
        Public c2 As Integer
        Public sheetIdx As Integer
        ''' <summary>
        ''' Only a positive r1, c1 or sheetIdx overwrites the current value, so 0 or a negative
        ''' keeps what is there. When r2 or c2 is negative it defaults to the resulting r1 or c1. So
        ''' setRng(3,4) gives the single cell 3,4 to 3,4, while setRng(3,4,6,8) spans rows 3-6 and
        ''' columns 4-8.
        ''' </summary>
        Friend Sub setRng(ByVal r1_ As Integer, ByVal c1_ As Integer, Optional ByVal r2_ As Integer = -1, Optional ByVal c2_ As Integer = -1, Optional ByVal sheetIdx_ As Integer = -1)
            If r1_ > 0 Then r1 = r1_
            If c1_ > 0 Then c1 = c1_
            r2 = IIf(r2_ < 0, r1, r2_)
            c2 = IIf(c2_ < 0, c1, c2_)
            If sheetIdx_ > 0 Then sheetIdx = sheetIdx_
        End Sub
        Friend Sub getRngInfo(ByRef r1_ As Integer, ByRef c1_ As Integer, Optional ByRef r2_ As Integer = -1, Optional ByRef c2_ As Integer = -1, Optional ByRef sheetIdx_ As Integer = -1)
            r1_ = r1
            c1_ = c1
            r2_ = r2
            c2_ = c2
            sheetIdx_ = sheetIdx
        End Sub
        ''' <summary>
        ''' With onlyLeftTopCell set, only r1,c1 is formatted; otherwise the whole r1,c1 to r2,c2
        ''' rectangle is.
        ''' </summary>
        Friend Function address(Optional ByVal onlyLeftTopCell As Boolean = False) As String
            address = If(onlyLeftTopCell, xlFunc.CellCombiner(r1, c1),
                          xlFunc.RngAddress(r1, c1, r2, c2))
        End Function
        ''' <summary>
        ''' Copies through setRng, so zero coordinates in the source simply stay at the new object's
        ''' default of zero.
        ''' </summary>
        Friend Function clone() As xlRng
            clone = New xlRng
            clone.setRng(r1, c1, r2, c2, sheetIdx)
        End Function
    End Class
    Partial Public Class xlField
        Public fldId As Integer
        Public FldName As String
        Public LocalName As String
        Public BaseType As CESEnum_BaseType
        Public TimeFmt As String
        Public LocType As String
        Public sheetId As Integer
        Public headMark As Integer
        Public stdName As String
        Public hasFormula As Boolean
        Public notNull As Boolean
        Public notNullPrompt As String
        Public l As Integer
        Public isLock As Boolean
        Public isHidden As Boolean
        Public linkType As Enum_LinkType
        Public linkRtId As String
        Public linkRtName As String
        Public linkUrl As String
        Public linkPara As String
        Public linkEditMode As Integer
        Public triggerRule As String
        Public linkRtSql As String
        Public linkRtAciU As Integer
        Public stdObject As Object
        Public TreeSeparateFill As Boolean
        Public StdId As String
        Public StdType As CESEnum_StdType
        Public StdFilter As String
        Public StdFilterSpec As String
        Public StdMia As Integer
        Public ListFill As String
        Public NoClear As Boolean
        Public isMerge As Boolean
        Public mergeDependFld As Integer
        Public multiSelList As Boolean
        ''' <summary>
        ''' ExistsFld reads tabId through this, so it must refer to the owning xlTable for any field
        ''' stored in xlTables.
        ''' </summary>
        Public Parent As Object
        Public EditStyle As editStyle
        ''' <summary>
        ''' Each field starts with its own xlRng instances. The setters store the given object
        ''' rather than copying its values, so an assigned range is shared with whoever supplied it.
        ''' </summary>
        Private m_rng0 As New xlRng
        Property rng0() As xlRng
            Get
                rng0 = m_rng0
            End Get
            Set(value As xlRng)
                m_rng0 = value
            End Set
        End Property
        Private m_rng As New xlRng
        Property rng() As xlRng
            Get
                rng = m_rng
            End Get
            Set(value As xlRng)
                m_rng = value
            End Set
        End Property
        Public m_oFldStdList As ESRtFldStds
        Public opCondSpec As String
        Public m_oFldIdBinds As ESRtFldStdBindList
        Public isUrl As Boolean
        Public Is2dBarcode As Boolean
        Public IsSignature As Boolean
        Public InputFingerPrint As Boolean
        Public RtnTypeOnFpMatched As CESEnum_RtnTypeOnFpMatched
        Public RtnOnFpMatched As String
        Public RtnOnFpMatchFail As String
        Public ScopeOfFpMatch As CESEnum_ScopeOfFpMatch
        Public RtfIdForFpMatch As Integer
        Public FldMeanForFpMatch As CESEnum_FldMeanForFpMatch
        Public TriggerAutoId As String
        Public TriggerEncode As String
        Public SpecialBaseType As Integer
        ''' <summary>
        ''' Produces the key under which xlTable.addFld stores a field and xlTables.GetFld finds it;
        ''' for example, 12 gives "F12".
        ''' </summary>
        Friend Shared Function MakeLocalName(ByVal rtfId As Integer) As String
            MakeLocalName = "F" & rtfId
        End Function
    End Class
    Partial Public Class xlTable
        Private m_lTabId As Integer
        Public TabName As String
        Private m_sLocalName As String
        Public Style As CESEnum_TabStyle
        Public rng0 As New xlRng
        Public rng As New xlRng
        Public RecNum0 As Integer
        Public RecNum As Integer
        Public iStep As Integer
        Public SheetId As Integer
        Public IsCross As Boolean
        Public Property tabId() As Integer
            Get
                tabId = m_lTabId
            End Get
            Set(value As Integer)
                m_lTabId = value
                m_sLocalName = "T" & value
            End Set
        End Property
        Public Property LocalName() As String
            Get
                LocalName = m_sLocalName
            End Get
            Set(value As String)
                m_sLocalName = value
            End Set
        End Property
        ''' <summary>
        ''' Fields keyed by LocalName, kept in insertion order; positional access is one-based.
        ''' </summary>
        Private m_cFlds As New Collection
        ReadOnly Property fieldNum() As Integer
            Get
                fieldNum = m_cFlds.Count
            End Get
        End Property
        ''' <summary>
        ''' A numeric argument is taken as a one-based position, and an out-of-range one throws. A
        ''' name is looked up only after Contains succeeds, so an unknown name returns Nothing
        ''' instead of failing.
        ''' </summary>
        Default ReadOnly Property fld(ByVal indexBaseOneOrName) As xlField
            Get
                If IsNumeric(indexBaseOneOrName) OrElse m_cFlds.Contains(indexBaseOneOrName) Then
                    fld = m_cFlds(indexBaseOneOrName)
                Else
                    Return Nothing
                End If
            End Get
        End Property
        Friend Sub addFld(ByVal itm As xlField)
            ' A second field with the same LocalName makes Collection.Add throw.
            m_cFlds.Add(itm, itm.LocalName)
        End Sub
        Dim m_iExtendable As Integer
        ''' <summary>
        ''' Kept as 1 for True and 0 for False in an integer.
        ''' </summary>
        Property ExtDownward() As Boolean
            Get
                ExtDownward = (m_iExtendable = 1)
            End Get
            Set(value As Boolean)
                m_iExtendable = IIf(value, 1, 0)
            End Set
        End Property
        Dim m_iExtendable1 As Integer
        Property ExtRightward() As Boolean
            Get
                ExtRightward = (m_iExtendable1 = 1)
            End Get
            Set(value As Boolean)
                m_iExtendable1 = IIf(value, 1, 0)
            End Set
        End Property
        Public fldsList As String
        Public MaxRn As Integer
        Public required As Boolean
        ''' <summary>
        ''' Same T-plus-id form that the tabId setter assigns, so an xlTables key can be built from
        ''' an id alone.
        ''' </summary>
        Friend Shared Function MakeLocalName(ByVal rttId As Integer) As String
            MakeLocalName = "T" & rttId
        End Function
    End Class
    Partial Public Class xlTables
        Private m_set As New Collection
        Public Function Count() As Integer
            Count = m_set.Count
        End Function
        ''' <summary>
        ''' Errors such as a missing key are skipped, so removing an absent table does nothing.
        ''' </summary>
        Public Sub Remove(ByVal index)
            On Error Resume Next
            m_set.Remove(index)
        End Sub
        Public Function exists(ByVal index) As Boolean
            ' If the lookup fails, the error is skipped and v stays Nothing, which gives False.
            On Error Resume Next
            Dim v
            v = m_set(index)
            If v Is Nothing Then exists = False : Exit Function
            exists = True
        End Function
        Public Function item(ByVal index) As xlTable
            On Error Resume Next
            ' A missing key or position returns Nothing.
            item = m_set(index)
        End Function
        Public Sub Add(ByVal itm As xlTable)
            On Error GoTo L0
            m_set.Add(itm, itm.LocalName)
            Exit Sub
L0:
            ' When the key already exists (error 457), the earlier table stays in the set and the
            ' caller sees no error.
            If Err.Number = 457 Then On Error Resume Next  '当相同key值的元素出现时，在集合中不出错误
        End Sub
        Public Sub clear()
            On Error GoTo L0
            Dim i As Integer
            ' Removes from the last position downward so earlier positions do not shift during the
            ' loop.
            For i = m_set.Count To 1 Step (-1)
                m_set.Remove(i)
            Next
            Exit Sub
L0:
        End Sub
        Public Function GetFld(ByVal rtfId As Integer) As xlField
            Dim rtfName As String = xlField.MakeLocalName(rtfId)
            Return GetFld(rtfName)
        End Function
        Public Function ExistsFld(ByVal rtfId As Integer, Optional ByRef rttId As Integer = 0) As Boolean
            ' An id of 0 returns False before rttId is reset, which leaves the caller's value
            ' untouched.
            If rtfId = 0 Then Return False
            rttId = 0
            Dim fld = GetFld(rtfId)
            ' Parent is cast to xlTable and its tabId is read directly, so a found field must have
            ' an xlTable parent.
            If fld IsNot Nothing Then rttId = TryCast(fld.Parent, xlTable).tabId
            Return (fld IsNot Nothing)
        End Function
        Public Function GetFld(ByVal localName As String) As xlField
            ' Numeric text goes through the integer overload, so "12" is looked up as "F12". Any
            ' other text is used as the key directly.
            If IsNumeric(localName) Then Return GetFld(CInt(localName))

            GetFld = Nothing
            Dim i As Integer, v As xlTable, fld As xlField
            ' Tables are searched in the order they were added and the first match wins. A name
            ' present in two tables therefore resolves to the earlier one.
            For i = 1 To m_set.Count
                v = m_set(i)
                fld = v(localName)
                If fld IsNot Nothing Then
                    Return fld
                End If
            Next
        End Function
        ''' <summary>
        ''' Flag "r" checks only rowList tables against row spans, and flag "c" checks only colList
        ''' tables against column spans, using each merged field's current rng. For example, flag
        ''' "r" with ROrC 5 and a merged field covering rows 3 to 6 adds that field's LocalName.
        ''' Matches are joined with commas, and the result is empty when none match.
        ''' </summary>
        Function GetIsMergeFldsOnRC(flag As String, ROrC As Integer) As String
            GetIsMergeFldsOnRC = ""
            Dim isFldMerge As Boolean = False
            Dim t As xlTable, i As Integer, fld As xlField
            For Each t In m_set
                If (t.Style = CESEnum_TabStyle.rowList AndAlso flag = "r") OrElse (t.Style = CESEnum_TabStyle.colList AndAlso flag = "c") Then
                    For i = 1 To t.fieldNum
                        fld = t(i)
                        If fld.isMerge Then
                            If flag = "r" Then
                                isFldMerge = If(fld.rng.r1 <= ROrC And fld.rng.r2 >= ROrC, True, False)
                            Else
                                isFldMerge = If(fld.rng.c1 <= ROrC And fld.rng.c2 >= ROrC, True, False)
                            End If
                            If isFldMerge Then
                                pubfunc.f_appItemToList(fld.LocalName, GetIsMergeFldsOnRC, ",", True)
                            End If
                        End If
                    Next
                End If
            Next
        End Function
    End Class
    Partial Public Class EsPubFunc

        ''' <summary>
        ''' Converts a spreadsheet serial number (whole days plus a fraction of a day) to
        ''' "yyyy-MM-dd H:m:s" text, with no zero-padding in the time part. Non-numeric or negative
        ''' input returns an empty string.
        ''' </summary>
        Public Shared Function F_NumToDate(ByVal x As Object,
                                           Optional ByVal fmt As Integer = 0,
                                           Optional ByVal timeFmt As CESEnum_TimeFmt = 0) As String
            Dim sReturn As String
            If Not IsNumeric(x) Then F_NumToDate = "" : Exit Function
            If x < 0 Then F_NumToDate = "" : Exit Function

            ' Units are milliseconds, so lDay is 86,400,000.
            Dim lSeconds As Integer = 1000
            Dim lMinuts As Integer = 60 * lSeconds
            Dim lHours As Integer = 60 * lMinuts
            Dim lDay As Integer = 24 * lHours

            '取得整数，单位为“天”的值
            Dim d As Double = Int(x)
            '取得小数，单位为“天”的值
            Dim t As Double = CDbl(x) - d

            Dim Originaldate As Date
            ' Maps serials onto days counted from the 1900-01-01 base. Serial 1 gives the base day
            ' itself, and serials above 59 lose one day, so 59 and 60 both give the last day of
            ' February and 61 gives the first of March. Serial 0 becomes -1, which lands on
            ' 1899-12-30.
            If d = 0 Then d = -1
            If d > 59 Then d = d - 1
            Originaldate = DateAdd("d", d - 1, New Date(1900, 1, 1, 0, 0, 0, 0))

            Dim lHour, lMinutes, lSeconds1 As Integer
            Dim lDate As String
            If fmt = 1 Then
                lDate = Format(Originaldate, "yyyy-MM-dd")
            Else
                lDate = Format(Originaldate, "yyyy-MM-dd")
            End If

            ' The integer division first rounds the millisecond count to a whole number. For
            ' example, a fraction of 0.5 gives 43,200,000 ms, which is 12:0:0.
            lHour = ((t * lDay) \ lHours)
            lMinutes = (t * lDay - lHour * lHours) \ lMinuts
            lSeconds1 = (t * lDay - lHour * lHours - lMinutes * lMinuts) \ lSeconds
            ' A fraction close enough to 1, such as 0.99999999999, rounds to a full day of
            ' milliseconds and yields hour 24. The hour then resets to 0 and the date moves
            ' forward one day.
            If lHour = 24 Then '小时到24点时回置为0就需要日加一
                lHour = 0
                lDate = Format(CDate(lDate).AddDays(1), "yyyy-MM-dd")
            End If
            sReturn = CStr(lHour) & ":" & CStr(lMinutes) & ":" & CStr(lSeconds1)
            ' onlyDate zeroes the time part, and onlyTime swaps in 1899-12-30, the date serial 0
            ' produces. For onlyTime the day rollover above is therefore dropped.
            If timeFmt = CESEnum_TimeFmt.onlyDate Then sReturn = "0:0:0"
            If timeFmt = CESEnum_TimeFmt.onlyTime Then lDate = "1899-12-30"
            F_NumToDate = lDate & " " & sReturn
        End Function

        ''' <summary>
        ''' Trims the value, removes one pair of enclosing double quotes, then prefixes 0 to a
        ''' numeric value starting with a dot, so ".5" becomes "0.5". For non-numeric values with
        ''' useBy "cal", each doubled quote collapses to one, so a quoted a""b becomes a"b. A lone
        ''' quote is left as is, since stripping needs at least two characters.
        ''' </summary>
        Public Overloads Shared Function clearDblMarks(ByVal result As String, Optional ByVal useBy As String = "") As String
            result = Trim(result)
            If Len(result) = 0 Then clearDblMarks = "" : Exit Function
            If Len(result) >= 2 And Left(result, 1) = """" And Right(result, 1) = """" Then
                result = Mid(result, 2, Len(result) - 2)
            End If
            If IsNumeric(result) Then
                If Left(result, 1) = "." Then
                    result = "0" & result
                End If
            ElseIf useBy = "cal" Then
                result = result.Replace("""""", """")
            End If
            clearDblMarks = result
        End Function

        Public Shared Function GetFilter(txtSearchText As String) As String
            GetFilter = Trim(txtSearchText)
            ' Text that already starts or ends with % is returned as entered; otherwise "abc"
            ' becomes "%abc%". Blank input returns an empty string.
            If GetFilter.Length > 0 AndAlso Not GetFilter.StartsWith("%") And Not GetFilter.EndsWith("%") Then
                GetFilter = "%" & GetFilter & "%"
            End If
        End Function

    End Class

End Namespace
