' Opens the case that a query result field links to. The posted form gives the query id, the data
' table id, the clicked field and the row's field values. The code finds the field's link
' definition and builds the link key from the posted values. It then looks up the linked record
' and transfers the request to the main case page for that record. Any lookup that finds nothing
' ends with an empty response. Only a failed query lookup writes the script that closes the
' window.
Imports System
Imports System.Data
Imports System.Text
Imports System.Text.RegularExpressions
Imports ESCore3
Imports CLDBCommon
Imports ESCal3
Imports ESDm
Namespace ESWeb10.ESWeb10
Public Class qryOpenLink
    Inherits ESBasePage

    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Session("conn") Is Nothing Then
            Throw New Exception(mRm.GetString("S00272"))
        End If

        Dim qryId As Integer = CInt(Request.Form("stdId"))
        Dim dtId As Integer = CInt(Request.Form("dtId"))

        Dim fldName As String = Request.Form("fldName")
        If String.IsNullOrEmpty(fldName) Then
            Return
        End If
        Dim oFlds As cESQryFlds = Nothing
        Dim oQryF As cESQryFld = Nothing
        Dim oFR As New ESQryRepo

        Dim sLinkPara As String = ""
        Dim as_line() As String, vs() As String, vs1() As String

        Dim slinkrefitemname As String = ""
        Dim oRds As CLDBCommon.IESRecordset = Nothing
        Dim slinkrefitemvalue As String = ""
        Dim varKeyValue(,) As Object
        Dim i As Integer, j As Integer
        Dim iitemcount As Integer = -1
        Dim oFldId As Integer
        Dim oFld As cESQryFld
        Dim args() As Object
        Dim linkRtId As String = ""
        Dim oLink As cQryFldLink = Nothing

        oFR.Connect(thisConn.m_stateForEsCore3, "", "")

        ' Loads the query with its fields; the field set comes from the main data table or from
        ' the subtable whose DtId matches.
        Dim oQry As cESQry = oFR.GetOne(qryId, True, 0, False)
        If oFR.ErrNumber = 0 Then
            If oQry.Ds.DtId = dtId Then
                oFlds = oQry.Flds
                slinkrefitemname = oQry.Ds.DtName
            Else
                For i = 0 To oQry.SubTabCount - 1
                    If oQry.SubTabs(i).DtId = dtId Then
                        oFlds = oQry.SubTabs(i).Flds
                        slinkrefitemname = oQry.SubTabs(i).DtName
                        Exit For
                    End If
                Next i
            End If

            oQryF = oFlds.Item(fldName)
            ' For a special link, the condition text names fields as [table].[field]; each one is
            ' replaced by the posted value of that field as a quoted literal. For example,
            ' "[T].[f]" with f = "O'K" becomes 'O''K'. The first column of the first row of the
            ' result is the record type whose link is used.
            If oQryF.LinkType = Enum_LinkType.LinkSpecSvsRtTable Then
                sLinkPara = oQryF.OpCondSpecLinkRt
                Dim mcs As MatchCollection = Regex.Matches(sLinkPara, "\[(\w+)\].\[(\w+)\]")
                For i = 0 To mcs.Count - 1
                    fldName = mcs(i).Groups(2).Value
                    sLinkPara = sLinkPara.Replace(mcs(i).Value, String.Format("'{0}'", IIf(String.IsNullOrEmpty(If(Request.Form(fldName), "").Trim), "", If(Request.Form(fldName), "").Trim.Replace("'", "''"))))
                Next
                Dim oRA As New cRuleAgent
                oRA.Connect(thisConn.m_stateForEsCore3, "", "")
                oRds = oRA.ApplySimple(sLinkPara, 0, 1, "", "", "", "", Nothing)
                If oRds.eof Then Return

                linkRtId = oRds.fieldsText(0, Nothing)
                oLink = oQryF.FldLinks.Item(linkRtId)
            ElseIf oQryF.LinkType = Enum_LinkType.LinkOneSvsRights Then
                oLink = oQryF.FldLinks(0)
                linkRtId = oLink.LinkRtId
            End If

            ' LinkPara holds items like "a=12:x", separated by commas; "a" is the key name and 12
            ' is the query field id whose posted value gives the key value.
            as_line = Split(oLink.LinkPara, ",")
            If IsArray(as_line) Then
                iitemcount = UBound(as_line)
                j = -1
                ' Rows 0 to 4 of each column hold the key name, the field's base type, the posted
                ' value, the constant 1 and a null cell format.
                ReDim varKeyValue(5, iitemcount)
                For i = 0 To iitemcount
                    vs = Split(as_line(i), ":")
                    vs1 = Split(vs(0), "=")
                    oFldId = CInt(vs1(1))
                    oFld = oFlds.ItemById(oFldId)
                    j = j + 1
                    varKeyValue(0, j) = vs1(0)
                    varKeyValue(1, j) = oFld.BaseType
                    ' The posted value is read under the field's alias, or under its field name
                    ' when it has no alias.
                    varKeyValue(2, j) = Request.Form.Item(IIf(String.IsNullOrEmpty(oFld.Alias), oFld.FldName, oFld.Alias))
                    varKeyValue(3, j) = 1
                    varKeyValue(4, j) = esCellFmt.esCell_Null
                Next i
                Dim sCaseRcIds As String = ""
                Dim oM As New cESM
                Dim sRcId As String = ""
                Dim setReadOnly As Boolean
                Dim sOpenWiId As String
                Dim iOwnerId As Integer
                Dim isOldOwner As Boolean
                oM.Connect(thisConn.m_stateForEsCore3, "", thisConn.localDBKey)
                ' Finds the linked record's id, its readonly flag, the open work item and the
                ' owner data for these key values; a failed lookup or an empty id ends the
                ' request.
                If oM.GetLinkCaseRcId(sCaseRcIds, varKeyValue, UBound(varKeyValue, 2), oLink.LinkRtId, sRcId, setReadOnly, sOpenWiId, iOwnerId, isOldOwner, oLink.LinkEditMode) = False Then
                    Return
                End If
                If String.IsNullOrEmpty(sRcId) Then
                    Return
                End If

                ' When the link checks rights, the user needs read rights on the linked record
                ' type.
                If oLink.CheckAuth AndAlso oM.GetTmpAcl_withUser(linkRtId, thisConn.m_stateForEsCore3.loginInfo.userId, Enum_TmpAcl.esCanRead) = False Then
                    Return
                End If
                If CInt(oLink.LinkEditMode) < Enum_WizOpenCase.esWizCaseShow AndAlso String.IsNullOrEmpty(sRcId) Then
                    Return
                End If
                Session("isLink") = True
                Dim sflag As String = "R"
                Dim isReadOnly As Integer = 1
                Dim isCaseEdit As Boolean = True
                ' isRedo holds whether the user may apply on the linked record type; it feeds the
                ' caseEdit flag below.
                Dim isRedo As Boolean = oM.GetTmpAcl_withUser(linkRtId, thisConn.m_stateForEsCore3.loginInfo.userId, Enum_TmpAcl.esCanApply)


                ' caseEdit is 1 only when the record is not readonly and the user has apply
                ' rights. caseRedo is 1 only when the record is readonly, the user still owns it
                ' and isOldOwner is False.
                Dim sUrl As String = String.Format("../Appfunc/main.aspx?repref={0}&rcId={1}&flag={2}&aepUrl=rcFrame.aspx&isReadOnly={3}&caseEdit={4}&caseRedo={5}&openWiId={6}&isLink=1", linkRtId, sRcId, sflag, isReadOnly, IIf(setReadOnly OrElse isCaseEdit = False OrElse isRedo = False, 0, 1), IIf(setReadOnly AndAlso isCaseEdit AndAlso (isOldOwner = False) AndAlso iOwnerId = thisConn.m_stateForEsCore3.loginInfo.userId, 1, 0), sOpenWiId)
                If String.IsNullOrEmpty(sUrl) Then Return

                ' Server.Transfer runs the target page in this request, so the Return below closes
                ' the method only if the transfer comes back.
                Server.Transfer(sUrl)

                Return
            End If
        End If

        ' Reached when the query lookup reports an error; it clears window.opener and closes the
        ' popup.
        Response.Write("<script type='text/javascript' language='javascript'>window.opener=null;window.close()</script>")
    End Sub
End Class
End Namespace
