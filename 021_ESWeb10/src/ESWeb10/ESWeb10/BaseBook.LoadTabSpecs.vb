' Loads table and field specs into this workbook's table objects and writes workbook values back
' to the local database. The fingerprint-match loaders read match rows and group them by table and
' field key. They then store each joined target list on the matching field object in m_oTables, so
' those tables and fields must already exist. LoadTabFldSpec builds one xlTable from an ESRtTable:
' it copies field settings, computes the table's cell bounds and record count, and uses
' f_fldIsNotNull to decide required fields. xl_2_localDb writes the tables in one transaction,
' sending linear tables to Update1LnrTableForValScp and others to FillTable, and rolls back on any
' failure.
Imports CLDBCommon.DBHelper
Imports System.Data.OleDb
Imports System.Web
Imports System.Runtime.InteropServices.Marshal
Imports CLDBCommon


Namespace ESWeb10.ESWeb10
    Partial Public Class BaseBook

#Region "成员属性定义"
        ''' <summary>
        ''' Supplies RtId for the fingerprint-match queries, and kk, the key value that selects the
        ''' row updated in the linear value-scope table.
        ''' </summary>
        Private m_oBkProp As BookProp
        ''' <summary>
        ''' Filled by LoadTabFpMatchEn: maps "t1_&lt;GROUP_ID&gt;" to a list of "t2_&lt;DEFI_ID&gt;"
        ''' entries, built only from rows whose ISSPRT_E_DEFI_GROUP is above zero.
        ''' </summary>
        Private m_oFpDict As Dictionary(Of String, String)

#End Region

        ''' <summary>
        ''' Collects fingerprint-match targets per field and stores them as each field's
        ''' TriggerAutoId; scp, when not empty, limits rows to one RTF_CATE_ID.
        ''' </summary>
        Private Sub LoadTabFpMatchMd(ByVal scp As String)
            Dim para As New cESParams
            para.SetText(0, "t1p1", m_oBkProp.RtId)
            Dim sql As String = "select t0.RTF_ID,t21.DEFI_ID,t21.GROUP_ID,t1.ISSPRT_M_DEFI_GROUP 
            from ES_RTF_FPMTCH0 t0 left join ES_RTF_FPMTCH1 t1 on t0.RT_ID=t1.RT_ID and t0.RTF_ID=t1.RTF_ID
            left join es_defi_fpMtch0 t21 on t1.TAR_DEFI_ID=t21.DEFI_ID 
            where t0.RT_ID={0}"
            sql = String.Format(sql, 1)

            If scp <> "" Then
                ' Single quotes in scp are doubled so the category value stays inside its SQL
                ' string literal.
                sql = String.Format("{0} and t0.RTF_CATE_ID='{1}'", sql, Replace(scp, "'", "''"))
            End If
            sql += " order by t0.RTF_ID"


            Dim fpDict As Dictionary(Of String, String)
            fpDict = New Dictionary(Of String, String)

            Using rst As IESRecordset = m_oDba.ExecQuery(sql, para)
                ' With no rows the method returns before touching any field, so existing
                ' TriggerAutoId values are kept.
                If rst.eof Then
                    Exit Sub
                End If
                Dim tmp1, tmp0, tmp2 As String

                Do While Not rst.eof
                    ' Key is "<table>[t1_<x>]^0!<field>": the "t1_" part is added only when column
                    ' 3 equals CROSS, and "^0!" is the separator split on later. E.g. table "T5",
                    ' not cross, field "F9" gives "T5^0!F9".
                    tmp1 = rst.fields(0) & IIf(rst.fields(3) = CESEnum_TabStyle.CROSS, "t1_" & rst.fields(4), "") & "^0!" & rst.fields(1)
                    tmp0 = rst.fields(5) & "t2_" & rst.fields(2)

                    ' Repeated keys accumulate: f_appItemToList appends tmp0 to the list held in
                    ' tmp2, which is written back, so one field collects all its targets.
                    If fpDict.ContainsKey(tmp1) Then
                        tmp2 = fpDict.Item(tmp1)
                        f_appItemToList(tmp0, tmp2)
                        fpDict.Item(tmp1) = tmp2
                    Else
                        fpDict.Add(tmp1, tmp0)
                    End If

                    rst.MoveNext()
                Loop
            End Using

            Dim ss() As String
            Dim varKey As String
            ' Each key is split back into its table key and field key to find the field object;
            ' both must be present in m_oTables for the assignment to succeed.
            For Each varKey In fpDict.Keys
                ss = Split(varKey, "^0!")
                m_oTables.item(ss(0)).item(ss(1)).TriggerAutoId = fpDict.Item(varKey)
            Next
        End Sub

        ''' <summary>
        ''' Same grouping as LoadTabFpMatchMd but stores results as TriggerEncode, and also rebuilds
        ''' m_oFpDict from the group flag column; no category filter is added to the query.
        ''' </summary>
        Private Sub LoadTabFpMatchEn(ByVal scp As String)
            Dim para As New cESParams
            para.SetText(0, "t1p2", m_oBkProp.RtId)
            Dim sql As String = "select t0.RTF_ID,t21.DEFI_ID,t21.GROUP_ID,t1.ISSPRT_E_DEFI_GROUP 
            from ES_RTF_FPMTCH0 t0 left join ES_RTF_FPMTCH1 t1 on t0.RT_ID=t1.RT_ID and t0.RTF_ID=t1.RTF_ID
            left join es_defi_fpMtch0 t21 on t1.TAR_DEFI_ID=t21.DEFI_ID 
            where t0.RT_ID={0}"
            sql = String.Format(sql, 1)

            sql += " order by t0.RTF_ID"

            ' m_oFpDict is replaced before the query, so after an empty result it is empty rather
            ' than holding entries from a previous call.
            m_oFpDict = New Dictionary(Of String, String)
            Dim tmp3 As String = ""
            Dim tmp5 As String = ""
            Dim tmp4 As String = ""
            Dim fpDict As Dictionary(Of String, String)
            fpDict = New Dictionary(Of String, String)

            Using rst As IESRecordset = m_oDba.ExecQuery(sql, para)
                If rst.eof Then
                    Exit Sub
                End If
                Dim tmp1, tmp0, tmp2 As String

                Do While Not rst.eof
                    tmp1 = rst.fields(0) & IIf(rst.fields(3) = CESEnum_TabStyle.CROSS, "t1_" & rst.fields(4), "") & "^0!" & rst.fields(1)
                    tmp0 = rst.fields(5) & "t2_" & rst.fields(2)

                    If fpDict.ContainsKey(tmp1) Then
                        tmp2 = fpDict.Item(tmp1)
                        f_appItemToList(tmp0, tmp2)
                        fpDict.Item(tmp1) = tmp2
                    Else
                        fpDict.Add(tmp1, tmp0)
                    End If

                    ' Only rows whose ISSPRT_E_DEFI_GROUP is above zero feed m_oFpDict; several
                    ' DEFI_IDs under one GROUP_ID are appended to the same list.
                    If rst.fields("ISSPRT_E_DEFI_GROUP", 0) > 0 Then
                        tmp3 = "t1_" & rst.fields("GROUP_ID")
                        tmp4 = "t2_" & rst.fields("DEFI_ID")
                        If m_oFpDict.ContainsKey(tmp3) Then
                            tmp5 = m_oFpDict.Item(tmp3)
                            f_appItemToList(tmp4, tmp5)
                            m_oFpDict.Item(tmp3) = tmp5
                        Else
                            m_oFpDict.Add(tmp3, tmp4)
                        End If
                    End If

                    rst.MoveNext()
                Loop
            End Using

            Dim ss() As String
            Dim varKey As String
            For Each varKey In fpDict.Keys
                ss = Split(varKey, "^0!")
                m_oTables.item(ss(0)).item(ss(1)).TriggerEncode = fpDict.Item(varKey)
            Next
        End Sub

        ''' <summary>
        ''' Looks up one es_Rt_Fld row by linkRtId_ and column number col, returning column 1 and
        ''' passing column 4 back through outLinkRtId_; with no row it returns "" and leaves
        ''' outLinkRtId_ unchanged.
        ''' </summary>
        Private Function GetFldLink(ByVal linkRtId_ As String, ByVal col As Integer, ByRef outLinkRtId_ As String) As String
            Dim str As String = ""
            Dim para As New cESParams
            para.SetText(0, "p0", linkRtId_)
            para.SetInt(1, "p1", col)
            Using rst As IESRecordset = m_oDba.SelectTable("es_Rt_Fld", "t1p0p1", para)
                If rst.eof = False Then
                    str = rst.fields(1)
                    outLinkRtId_ = rst.fields(4)
                End If
            End Using

            Return str
        End Function

        ''' <summary>
        ''' Fills tab from rtTab. For a cross table only fields whose HeadMark equals iType are
        ''' taken, and lmt lists field ids exempt from the not-null rule.
        ''' </summary>
        Private Sub LoadTabFldSpec(ByRef tab As xlTable, ByRef rtTab As ESRtTable, ByVal sc As String, Optional ByVal iType As Integer = -1, Optional ByVal lmt As String = "")
            Dim bIsMulti As Boolean = (rtTab.Style = CESEnum_TabStyle.CROSS)
            Dim i As Integer

            Dim l, h As Integer
            Dim l0, h0 As Integer
            Dim rtFld As ESRtField
            Dim cp As String = ""

            Dim nCol As Integer = rtTab.Fields.Count
            Dim fld As xlField

            ' l and h track the smallest first row and first column, l0 and h0 the largest last
            ' row and last column; 0 means not yet set.
            l = 0
            l0 = 0
            h = 0
            h0 = 0

            tab.tabId = rtTab.Id
            tab.TabName = rtTab.Name
            tab.SheetId = rtTab.SheetId
            tab.required = f_tabIsRequired(rtTab, sc)
            If (bIsMulti) Then
                ' Cross parts get a distinct local name, e.g. table 7 with iType 2 gives "D7D2".
                tab.LocalName = "D" & CStr(rtTab.Id) & "D" & CStr(iType)
            End If
            ' Non-cross tables and iType 0 keep the table's own style; iType 1 becomes vertical
            ' and any other value horizontal.
            If bIsMulti = False Or iType = 0 Then
                tab.Style = rtTab.Style
            Else
                tab.Style = IIf(iType = 1, CESEnum_TabStyle.VERTICAL, CESEnum_TabStyle.HORIZONTAL)
            End If

            tab.IsCross = (rtTab.Style = CESEnum_TabStyle.CROSS)
            tab.ExtRightward = rtTab.ExtRightward
            tab.ExtDownward = rtTab.ExtDownward
            Dim laststr1 As String = ""

            For i = 0 To rtTab.Fields.Count - 1
                rtFld = rtTab.Fields.item(i)
                If bIsMulti And rtFld.HeadMark <> iType Then
                    Continue For
                End If
                fld = New xlField
                fld.Parent = tab
                fld.fldId = rtFld.id
                fld.FldName = rtFld.Name
                fld.LocalName = "F" & CStr(rtFld.id)
                fld.BaseType = rtFld.BaseType
                fld.TimeFmt = rtFld.TimeFmt
                fld.LocType = rtFld.LocType
                fld.headMark = rtFld.HeadMark
                fld.notNull = f_fldIsNotNull(rtTab.Fields.item(i), sc, lmt)

                fld.notNullPrompt = rtFld.Prompt
                fld.linkType = rtFld.LinkType
                ' Link details are copied from the first FldLinks entry only for link types 1, 2
                ' and 4; other types leave the field's link settings untouched.
                If ((rtFld.LinkType > 0) And (rtFld.LinkType < 3)) Or rtFld.LinkType = 4 Then
                    With rtFld.FldLinks.item(0)
                        fld.linkRtId = .LinkRtId
                        fld.linkRtName = .LinkRtName
                        fld.linkUrl = .LinkToUrl
                        fld.linkPara = .LinkPara
                        fld.linkEditMode = .LinkEditMode
                    End With
                End If
                fld.TreeSeparateFill = rtFld.TreeSeparateFill
                fld.StdId = rtFld.StdId
                fld.StdType = rtFld.StdType
                fld.StdFilter = rtFld.StdFilter
                fld.StdFilterSpec = rtFld.StdFilterSpec
                fld.StdMia = IIf(rtFld.StdMia, 1, 0)
                fld.ListFill = rtFld.ListFill
                fld.NoClear = rtFld.NoClear
                fld.isMerge = rtFld.IsMerge
                fld.mergeDependFld = rtFld.MergeDependFld
                fld.multiSelList = rtFld.MultiSel
                fld.m_oFldStdList = rtFld.FldStdList
                fld.opCondSpec = rtFld.OpCondSpec
                fld.m_oFldIdBinds = rtFld.FldIdBinds
                fld.isUrl = rtFld.IsUrl
                fld.Is2dBarcode = rtFld.Is2dBarcode
                fld.IsSignature = rtFld.IsSignature
                fld.InputFingerPrint = rtFld.InputFingerPrint
                fld.RtnTypeOnFpMatched = rtFld.RtnTypeOnFpMatched
                fld.RtnOnFpMatched = rtFld.RtnOnFpMatched
                fld.RtnOnFpMatchFail = rtFld.RtnOnFpMatchFail
                fld.ScopeOfFpMatch = rtFld.ScopeOfFpMatch
                fld.RtfIdForFpMatch = rtFld.RtfIdForFpMatch
                fld.FldMeanForFpMatch = rtFld.FldMeanForFpMatch
                fld.SpecialBaseType = rtFld.SpecialBaseType

                fld.stdName = rtFld.StdName
                fld.stdObject = Nothing
                fld.l = rtFld.L
                fld.sheetId = rtFld.SheetId
                ' rng0 and rng both start from the same bounds taken from the field spec.
                fld.rng0.xlnew(rtFld.Rf, rtFld.Cf, rtFld.Rt, rtFld.Ct, rtFld.SheetId)
                fld.rng.xlnew(rtFld.Rf, rtFld.Cf, rtFld.Rt, rtFld.Ct, rtFld.SheetId)
                ' Because 0 counts as unset, minimums are taken over nonzero starts only. E.g.
                ' fields spanning rows 3-5 in column 2 and rows 3-7 in column 4 give l=3, h=2,
                ' l0=7, h0=4.
                If (l = 0) Or (rtFld.Rf < l) Then
                    l = rtFld.Rf
                End If
                If (h = 0) Or (rtFld.Cf < h) Then
                    h = rtFld.Cf
                End If
                If (rtFld.Rt > l0) Then
                    l0 = rtFld.Rt
                End If
                If (rtFld.Ct > h0) Then
                    h0 = rtFld.Ct
                End If

                tab.AddField(fld)
                ' fldsList gathers the local names "F<id>" of the fields added, in field order.
                f_appItemToList(fld.LocalName, laststr1)
            Next

            tab.fldsList = laststr1
            ' If no field passed the HeadMark filter, the table range is built from all zeros.
            tab.rng0.xlnew(l, h, l0, h0, tab.SheetId)
            tab.rng.xlnew(l, h, l0, h0, tab.SheetId)
            ' With the bounds above, a vertical table gets 7-3+1 = 5 records and a horizontal one
            ' 4-2+1 = 3; a cross table kept at iType 0 matches none of these branches, so RecNum0
            ' is not assigned here.
            If tab.Style = CESEnum_TabStyle.LINEAR Then
                tab.RecNum0 = 1
            ElseIf tab.Style = CESEnum_TabStyle.VERTICAL Then
                '纵表
                tab.RecNum0 = l0 - l + 1
            ElseIf tab.Style = CESEnum_TabStyle.HORIZONTAL Then
                '横表
                tab.RecNum0 = h0 - h + 1
            End If
            tab.RecNum = tab.RecNum0
        End Sub

        ''' <summary>
        ''' A field is required only when flagged NotNull, not an identity column, not listed in
        ''' lmt, and, unless sc is enum_sc_UPLD, listed in sc. E.g. field 12 with lmt "12" is never
        ''' required.
        ''' </summary>
        Private Function f_fldIsNotNull(ByRef rtFld As ESRtField, ByVal sc As String, ByVal lmt As String) As Boolean
            Dim b As Boolean

            b = rtFld.NotNull And Not rtFld.IsIdentity
            If b = True Then
                If f_itemExists(CStr(rtFld.Id), lmt) Then
                    b = False
                End If
            End If

            If b = True Then
                If sc <> enum_sc_UPLD Then
                    If Not f_itemExists(CStr(rtFld.Id), sc) Then
                        b = False
                    End If
                End If
            End If


            f_fldIsNotNull = b
        End Function

        ''' <summary>
        ''' 只保存数据到数据库中自定义的表中
        ''' </summary>
        ''' <param name="detailTabs">只升级指定的子表，如果不指定，则为全部</param>
        ''' <param name="hasMatchRng">是否只上传满足指定条件的记录</param>
        ''' <param name="rngLimit">仅仅上传某一行的记录</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function xl_2_localDb(Optional ByVal detailTabs As String = "",
                                     Optional ByVal hasMatchRng As Boolean = False,
                                     Optional ByRef rngLimit As xlRng = Nothing) As Boolean
            ' Any runtime error jumps to Label_Err, which records it in m_oErr, rolls back an open
            ' transaction and returns False.
            On Error GoTo Label_Err
            Dim i As Integer
            Dim j As Integer

            Dim one As xlTable
            j = m_oTables.Count
            ' With no tables the method returns False before any transaction is opened.
            If j = 0 Then
                xl_2_localDb = False
                Exit Function
            End If
            m_oDba.BeginTrans()
            ' m_oTables is indexed from 1 here.
            For i = 1 To j
                one = m_oTables.item(i)
                ' Linear tables are always written, whatever detailTabs holds; other tables are
                ' written only when detailTabs is empty or contains their LocalName.
                If one.Style = CESEnum_TabStyle.LINEAR Then
                    If Not Update1LnrTableForValScp(one) Then
                        xl_2_localDb = False
                        ' A failed table rolls back everything written so far in this call.
                        m_oDba.RollbackTrans()
                        Exit Function
                    End If
                ElseIf String.IsNullOrEmpty(detailTabs) OrElse f_itemExists(one.LocalName, detailTabs) Then
                    If Not FillTable(one, "", hasMatchRng, rngLimit, False) Then
                        xl_2_localDb = False
                        m_oDba.RollbackTrans()
                        Exit Function
                    End If
                End If
            Next
            m_oDba.CommitTrans()

            ' Local data is cleared only when hasMatchRng is not set. An error raised here comes
            ' after the commit, so the function returns False while the writes stay committed.
            If Not hasMatchRng Then
                ClearLocalDB()
            End If

            xl_2_localDb = True
Label_Exit:
            Exit Function
Label_Err:
            xl_2_localDb = False
            f_setErrorInfo(m_oErr, CStr(Err.Number), Err.Description, "xl_2_localDb")
            ' inTrans is checked because the error may come after CommitTrans, when there is
            ' nothing left to roll back.
            If m_oDba.inTrans Then
                m_oDba.RollbackTrans()
            End If
            Resume Label_Exit
        End Function

        ''' <summary>
        ''' Writes one row of a linear table into LOCAL_VAL_SCP_TABLE_NM &amp; TabId, the row chosen
        ''' by LOCAL_VAL_SCP_FLD_NM = m_oBkProp.kk. sc, if given, is a comma list of field keys to
        ''' write instead of every field by position.
        ''' </summary>
        Friend Function Update1LnrTableForValScp(ByVal tb As xlTable, Optional ByVal sc As String = "") As Boolean

            Dim k As Integer
            Dim FldArray() As String
            Dim byPos As Boolean
            Dim v As Object

            Dim para As cESParams
            Dim flds As Integer
            Dim c As Integer
            Dim fld As xlField
            Dim oneRng As xlRng
            Dim nMia As Boolean
            Dim para0 As cESParams = New cESParams
            Dim tabName As String

            flds = tb.fieldNum
            byPos = True
            If Len(sc) > 0 Then
                byPos = False
                FldArray = Split(sc, ",")
                ' E.g. sc "F3,F8" gives two fields, fetched by key rather than position.
                flds = UBound(FldArray) + 1
            End If

            para = New cESParams

            ' ArrV is indexed from 0 while SheetId counts from 1.
            c = CInt((tb.SheetId) - 1)
            For k = 1 To flds
                If byPos Then
                    fld = tb.item(k)
                Else
                    fld = tb.item(FldArray(k - 1))
                End If

                With fld
                    oneRng = .rng
                    ' Only the top-left cell of each field's range is read, from that cell's
                    ' Hashtable entry under LOC_FIXED_ID.
                    v = CType(ArrV(c)(oneRng.r1)(oneRng.c1), Hashtable)(LOC_FIXED_ID)
                    nMia = True

                    ' v is converted per base type and time format before it is bound as column
                    ' "fld_<fldId>" at parameter index k-1.
                    fillObjToFldSpec(v, .BaseType, nMia, , .TimeFmt)

                    DBHelper.SetCol(para, "fld_" & .fldId, v, xlBaseType(.BaseType), nMia, , , k - 1)
                End With
            Next
            tabName = LOCAL_VAL_SCP_TABLE_NM & tb.TabId

            para0.SetText(0, LOCAL_VAL_SCP_FLD_NM, m_oBkProp.kk)

            ' Errors are not caught here and pass to the caller; in xl_2_localDb its handler rolls
            ' the transaction back.
            m_oDba.UpdateTable(tabName, para, para0)

            Update1LnrTableForValScp = True
        End Function

    End Class

End Namespace
