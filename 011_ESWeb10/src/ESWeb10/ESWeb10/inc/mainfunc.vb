' Applies cell edits, sent as JSON text, to workbook data kept in the session.
' joinClnArrvToSession finds the BookData for bookKey in the session "bookDatas" Hashtable and
' passes its ArrV to joinClnArrV. joinClnArrV parses the edits with JsonTools.JSONto and writes
' each one into arrV, indexed by sheet, row and column. getOpsHash separately collects ops
' elements from XML into lists keyed by their sn attribute.
Imports System.Web
Imports System.Web.UI
Imports System.Xml
Imports ESWeb10.ESWeb10

Namespace ESWeb10.ESWeb10.inc
Partial Public Module mainfunc

    Public Function getXHID(ByVal coll As Collections.Specialized.NameValueCollection) As String
        ' When several "xh-id" values are present, only the first is returned.
        Return coll.GetValues("xh-id")(0).ToString
    End Function

    ''' <summary>
    ''' arr 获取相关参数arr 然后进行拼接
    ''' </summary>
    ''' <param name="params"></param>
    ''' <param name="bookKey"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function joinClnArrvToSession(params As String, ByRef page As Page, bookKey As String, Optional paramsIsEncoded As Boolean = False) As ArrayList
        ' Forwards the page's Session and Server, so URL-decoding is available when
        ' paramsIsEncoded is set.
        Return joinClnArrvToSession(params, page.Session, bookKey, paramsIsEncoded, page.Server)
    End Function

    Public Function joinClnArrvToSession(params As String, ByRef session As System.Web.SessionState.HttpSessionState, bookKey As String, Optional paramsIsEncoded As Boolean = False, Optional httpServerUtility As HttpServerUtility = Nothing) As ArrayList
        Dim hts As Hashtable

        ' A missing session table is replaced by an empty one, which then fails the bookKey check
        ' with S00643.
        If Not session("bookDatas") Is Nothing Then
            hts = session("bookDatas")
        Else
            hts = New Hashtable
        End If

        If hts.ContainsKey(bookKey) = False Then
            Throw New Exception(Resources.res.S00643)
        End If

        Dim tempObj As Object
        Dim oBookData As BookData

        tempObj = hts.[Item](bookKey)

        If tempObj Is Nothing Then
            oBookData = Nothing
        Else
            oBookData = CType(tempObj, BookData)
        End If

        Dim res As ArrayList

        ' With no params, the stored ArrV is returned as it is and the session is not written.
        If params Is Nothing OrElse params.Length = 0 Then Return oBookData.ArrV

        res = joinClnArrV(oBookData.ArrV, params, paramsIsEncoded, httpServerUtility)

        ' joinClnArrV edits ArrV in place. The BookData and the table are stored again so the
        ' session holds the updated state.
        hts.[Item](bookKey) = oBookData
        session("bookDatas") = hts

        Return res
    End Function

    ''' <summary>
    ''' 将param参数拼接到arrV中，返回arrV
    ''' </summary>
    ''' <param name="params"></param>
    ''' <param name="arrV"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function joinClnArrV(ByRef arrV As ArrayList, params As String, Optional paramsIsEncoded As Boolean = False, Optional httpServerUtility As HttpServerUtility = Nothing, Optional ByRef arrFill As ArrayList = Nothing, Optional getTxt As Boolean = False, Optional oBaseBook As BaseBook = Nothing) As ArrayList
        Dim colId As Integer
        Dim rowId As Integer
        Dim sheetId As Integer
        Dim csRec As Hashtable
        Dim value As String

        If params Is Nothing OrElse params.Length = 0 Then
            Return arrV
        End If

        If paramsIsEncoded AndAlso httpServerUtility IsNot Nothing Then
            params = httpServerUtility.UrlDecode(params)
        End If

        ' arrFill is ByRef, so the caller also receives the parsed edit list. JSONto returns
        ' numbers as strings, and the assignments below convert t, r and c to Integer.
        arrFill = JsonTools.JSONto(params)


        'arrFill if hashtable member: c,r,t, v values, txt,src, s
        If arrFill.Count = 0 Then Return arrV

        Dim txt As String = ""

        ' Each edit is a Hashtable with t, r, c and v. For example, [{"t":0,"r":2,"c":1,"v":"5"}]
        ' sets the "v" of cell arrV(0)(2)(1) to "5".
        For Each ht As Hashtable In arrFill
            sheetId = ht("t")
            rowId = ht("r")
            colId = ht("c")
            value = ht("v")
            csRec = arrV.Item(sheetId).Item(rowId).Item(colId)
            csRec("v") = value

            ' An explicit txt wins. Otherwise, when getTxt is set, the text is computed by
            ' oBaseBook.moFormat.getValByStyle from the cell's "fid" style and the new value.
            If ht.ContainsKey("txt") Then
                csRec("txt") = ht("txt")
            ElseIf getTxt Then
                txt = ""
                oBaseBook.moFormat.getValByStyle(PubWeb.getProp(csRec, "fid", "").ToString, value, txt)
                csRec("txt") = txt
            End If

            ' src is appended only when both the new value and the sent src are non-empty.
            If ht.ContainsKey("src") AndAlso value <> "" AndAlso ht("src") IsNot Nothing AndAlso ht("src") <> "" Then
                PubWeb.appendProp(csRec, "src", ht("src"))
            End If

            ' s is appended only when the sent s is numerically lower than the cell's current s.
            If ht.ContainsKey("s") AndAlso CInt(ht("s")) < CInt(csRec("s")) Then PubWeb.appendProp(csRec, "s", ht("s"))

        Next

        Return arrV
    End Function

    ''' <summary>
    ''' 获取指定节点下所有<ops sn="abc">之间的内容 返回一个hashTable，key是ops的sn属性值，value是该节点内容组成的ArrayList
    ''' </summary>
    ''' <param name="rcRoot"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getOpsHash(ByVal rcRoot As XmlElement) As Hashtable
        Dim dic As New Hashtable
        ' GetElementsByTagName finds ops elements at any depth below rcRoot, in document order.
        Dim nodes As XmlNodeList = rcRoot.GetElementsByTagName("ops")

        If nodes Is Nothing Then Return dic

        Dim node As XmlElement
        Dim childNode As XmlElement
        Dim key As String
        Dim arr As ArrayList

        For Each node In nodes
            key = node.GetAttribute("sn")

            ' The first ops element for each sn wins; later ones with the same sn are ignored.
            ' Each child's InnerText becomes one list item.
            If Not dic.ContainsKey(key) Then
                arr = New ArrayList
                For Each childNode In node.ChildNodes
                    arr.Add(childNode.InnerText)
                Next

                dic.Add(key, arr)
            End If

        Next

        Return dic
    End Function

End Module

End Namespace
