' Returns the fingerprint-matching data for a clicked field of a session-held book. Page_Load
' rebuilds a BaseBook, merges the posted cell data and finds the field at the clicked table, row
' and column. For fields that match against another table, it reads that table's cell on the same
' line to narrow the match. It then asks cESM for user names and fingerprint templates. The
' results go into the nested FpData structure, and its ToHash supplies the fpData object of the
' JSON reply; any failure fills the error fields instead.
Imports ESWeb10.ESWeb10.inc

Namespace ESWeb10.ESWeb10

    Public Class getDataForFpMatch
        Inherits ESBasePage

        ''' <summary>
        ''' 是否有错误 
        ''' </summary>
        ''' <remarks></remarks>
        Private mbHasError As Boolean = False

        ''' <summary>
        ''' 错误编号 
        ''' </summary>
        ''' <remarks></remarks>
        Private miErrNum As Integer = -1
        ''' <summary>
        ''' 错误信息 
        ''' </summary>
        ''' <remarks></remarks>
        Private msErrMsg As String = "error"

        '语法区域 
        Private mArrV As ArrayList

        '用于局部更新 
        Private thisBookData As BookData
        ''' <summary>
        ''' 键值
        ''' </summary>
        ''' <remarks></remarks>
        Private thisBookKey As String
        ''' <summary>
        ''' 账簿数据
        ''' </summary>
        ''' <remarks></remarks>
        Private mhBookDatas As Hashtable

        ''' <summary>
        ''' No fallback is used here: a missing session table makes the lookup in Page_Load throw,
        ''' which is reported as -107.
        ''' </summary>
        Protected Sub Page_Init1(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
            mhBookDatas = CType(Session("bookDatas"), Hashtable)
        End Sub


        Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

            ' FpData starts with needMatchFp False and empty strings; it is only sent when there
            ' is no error, and by then every field except rtnTypeOnFpMatched's default has been
            ' set from the field.
            Dim oFpData As New FpData(False)

            ' This check does not end the response early; the error falls through to the shared
            ' reply at the end.
            If Session("conn") Is Nothing Then
                mbHasError = True
                miErrNum = 64
                msErrMsg = mRm.GetString("S00272")
            Else
                Try

                    thisBookKey = Request.QueryString("k")
                    thisBookData = mhBookDatas(thisBookKey)

                    '获取baseBook对象
                    Dim oBaseBook As New BaseBook(thisConn, mhBookDatas(thisBookKey), False, Nothing, False)

                    Dim sData As String = Request.Form("data")  '当前点击的单元格 
                    '获取语法区域 
                    mArrV = inc.mainfunc.joinClnArrvToSession(sData, Me.Page, thisBookKey, False)

                    ' One is added to t before the table lookup (VB's + turns "0" into 1); r and c
                    ' are used as they are.
                    Dim iTableId As Integer = CInt(Request.Form("t") + 1)

                    Dim iRow As Integer = CInt(Request.Form("r"))
                    Dim iCol As Integer = CInt(Request.Form("c"))


                    ' If no field sits at that position, oFld is Nothing, and the next access to
                    ' it throws and is reported as -107.
                    Dim oFld As xlField = oBaseBook.GetFldWithPosition(iTableId, iRow, iCol)

                    Dim objBookProp As BookProp = oBaseBook.BookProp

                    ' Books with no workflow (wftId 0) cannot match against flow users, so such
                    ' fields are switched to no matching, and this change is made on the field
                    ' object itself.
                    If objBookProp.wftId = 0 AndAlso oFld.ScopeOfFpMatch = CESEnum_ScopeOfFpMatch.Fp_Match_Of_Flow_Users Then
                        '非流程
                        '以下一句仅用于向前兼容 
                        oFld.ScopeOfFpMatch = CESEnum_ScopeOfFpMatch.don_t_Match_fingerprint
                    End If

                    Dim iLine As Long, iCell As Long

                    ' The runtime field is found by the local names of the parent table and of the
                    ' field; it is the object passed to GetFpTmp.
                    Dim [oF] As ESRtField = CType(oBaseBook.EsTables.Item(oFld.Parent.LocalName).Fields.Item(oFld.LocalName), ESRtField)  '栏位


                    Dim sMatchCellVal As String = ""

                    '获取需要匹配指的对象表、行、列 
                    If oFld.ScopeOfFpMatch = CESEnum_ScopeOfFpMatch.Fp_Match_Of_Same_Line_With_Other_Table Then '同行不同表的指定格 
                        ' The target field is found through RtfIdForFpMatch; if none exists, the
                        ' request fails with resource S01020.
                        Dim oMatchFld As xlField = oBaseBook.Tables.GetFld(oFld.RtfIdForFpMatch)
                        If oMatchFld Is Nothing Then Throw New Exception(Global.ESWeb10.Resources.res.S01020)

                        Dim oMatchTable As xlTable = CType(oMatchFld.Parent, xlTable)
                        With oMatchFld.rng
                            ' The target cell depends on the target table's style: single-row
                            ' horizontal fixed uses the field's own r1 and c1, single-column
                            ' vertical fixed uses the clicked row with c1, and LV base uses r1
                            ' with the clicked column; e.g. clicked row 7 on a vertical fixed
                            ' target with c1 = 3 reads row 7, column 3. Any other style fails with
                            ' S24579.
                            If oMatchTable.Style = CESEnum_TabStyle.HFixed_Table_Single_Row Then
                                '横向固定
                                iLine = .r1
                                iCell = .c1
                            ElseIf oMatchTable.Style = CESEnum_TabStyle.VFixed_Table_Single_Column Then
                                '纵向固定 
                                iLine = iRow
                                iCell = .c1
                            ElseIf oMatchTable.Style = CESEnum_TabStyle.LVBase_Table Then
                                iLine = .r1
                                iCell = iCol
                            Else
                                Throw New Exception(PubWeb.rmFunc(mRm.GetString("S24579"), oMatchFld.FldName))
                            End If
                        End With

                        ' One is subtracted from SheetId before reading the cell, and an empty
                        ' value is rejected with S24580, so matching never runs with a blank key
                        ' from this branch.
                        sMatchCellVal = CStr(oBaseBook.GetCellVal(oMatchTable.SheetId - 1, iLine, iCell, ""))
                        If Len(sMatchCellVal) = 0 Then
                            Throw New Exception(PubWeb.rmFunc(mRm.GetString("S24580"), oMatchFld.FldName))
                        End If


                    End If

                    '下面把所有的人员的指纹出来 
                    Dim sUserNames As String = ""
                    Dim sFpTmps As String = ""
                    Dim oEsm As New cESM
                    oEsm.Connect(thisConn.m_stateForEsCore3, "", "")

                    ' GetFpTmp fills sUserNames and sFpTmps; on failure its own error number and
                    ' text are re-raised inside the Try and reported as -107.
                    If Not oEsm.GetFpTmp([oF], objBookProp.IsNew, objBookProp.WiId, sMatchCellVal, sUserNames, sFpTmps) Then
                        Err.Raise(oEsm.ErrNumber, , oEsm.ErrDescription)
                    End If


                    oFpData.needMatchFp = True
                    oFpData.rtnTypeOnFpMatched = oFld.RtnTypeOnFpMatched
                    ' IIf turns a Nothing return setting into an empty string, so the reply
                    ' carries text there; the same is done for rtnOnFpMatchFail.
                    oFpData.rtnOnFpMatched = CType(IIf(oFld.RtnOnFpMatched Is Nothing, "", oFld.RtnOnFpMatched), String)
                    oFpData.users = sUserNames
                    oFpData.fpTmps = sFpTmps
                    oFpData.rtnOnFpMatchFail = CType(IIf(oFld.RtnOnFpMatchFail Is Nothing, "", oFld.RtnOnFpMatchFail), String)

                Catch ex As Exception
                    mbHasError = True
                    miErrNum = -107
                    msErrMsg = ex.Message
                End Try

            End If

            Dim sRtn As String = "{isOk:false,errNum:-29,errMsg:'error'}"
            Dim oJsRtn As New Hashtable()

            oJsRtn.Add("isOk", Not mbHasError)

            If mbHasError Then
                oJsRtn.Add("errNum", miErrNum)
                oJsRtn.Add("errMsg", msErrMsg)
            Else
                ' On success, the reply nests the hashtable from FpData.ToHash under fpData and
                ' leaves out the error keys.
                oJsRtn.Add("fpData", oFpData.ToHash())
            End If

            sRtn = JsonTools.toJson(oJsRtn, False)

            Response.AppendHeader("xh-id", getXHID(Request.Headers))
            Response.Write(sRtn)
            Response.Flush()
            Response.End()
            Response.Close()

        End Sub

        ''' <summary>
        ''' Holds the reply values; a VB structure cannot declare a parameterless Sub New, so the
        ''' constructor takes a Boolean, and it only resets the flag and the strings.
        ''' </summary>
        Private Structure FpData
            'Fp数据类 
            Public needMatchFp As Boolean
            Public rtnTypeOnFpMatched As Integer
            Public rtnOnFpMatched As String
            Public users As String
            Public fpTmps As String
            Public rtnOnFpMatchFail As String

            Public Sub New(ByVal bInit As Boolean)
                Me.needMatchFp = False
                Me.rtnOnFpMatched = ""
                Me.users = ""
                Me.fpTmps = ""
                Me.rtnOnFpMatchFail = ""

            End Sub
            ''' <summary>
            ''' Copies each field into a new hashtable under a key of the same name; the JSON reply
            ''' sends this as fpData.
            ''' </summary>
            Public Function ToHash() As Hashtable

                Dim oHash As New Hashtable
                oHash.Add("needMatchFp", Me.needMatchFp)
                oHash.Add("rtnTypeOnFpMatched", Me.rtnTypeOnFpMatched)
                oHash.Add("rtnOnFpMatched", Me.rtnOnFpMatched)
                oHash.Add("users", Me.users)
                oHash.Add("fpTmps", Me.fpTmps)
                oHash.Add("rtnOnFpMatchFail", Me.rtnOnFpMatchFail)

                ToHash = oHash

            End Function
        End Structure

    End Class
End Namespace
