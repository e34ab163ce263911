Imports CLDBCommon

Namespace ESWeb10
    ''' <summary>
    ''' What a page sends back to the mobile client: its content as a Hashtable.
    ''' </summary>
    Public Interface IClassSendToMb
        Function ToJson() As Hashtable
    End Interface
End Namespace

Namespace ESWeb10.ESWeb10

    ''' <summary>
    ''' One logged-in web session: the core's connection state and what the pages keep beside it.
    ''' Held in Session("conn"); a value, as the pages declare it without New and pass it ByRef to be filled.
    ''' </summary>
    Public Structure connInfo
        Public m_stateForEsCore3 As CESTypeConnState
        Public localDBKey As String
        Public localDba As IDBAccessor
        Public loginType As CESEnum_LoginType
        Public loginAppName As String
        Public UserLoginName As String
        Public clnVersion As String
        Public feature As Integer
        Public m_oUserOption As CESType_UserOption
        Public workByReplacer As Boolean
        Public replacerId As Integer
        Public replacerName As String
        Public connCount As Integer
        Public addLogOnLogout As Boolean
        Public hostname As String
        Public HasWorkFlow As Boolean
        Public loginInfoForShow As String
        Public un As Integer
        Public AcctDay As Integer
        Public DftRtId As String
    End Structure

    ''' <summary>
    ''' The case a form shows: template, case, work item and what the template allows on it.
    ''' WebBook.NewBook fills it from the opened or created case.
    ''' </summary>
    <Serializable()>
    Public Class BookProp
        Public Visible As Boolean = True
        Public IsNew As Boolean
        Public RtId As String = ""
        Public RcId As String = ""
        Public WiId As String = ""
        Public OpenWiId As String = ""
        Public IsReadOnly As Boolean
        Public Flag As String = ""
        Public RtName As String = ""
        Public RtNo As String = ""
        Public version As Long
        Public fn As String = ""
        Public kk As String = ""
        Public piId As String = ""
        Public wftId As Integer
        Public wftName As String = ""
        Public Para As String = ""
        Public IsNotice As Boolean
        Public IsLink As Boolean
        Public hasTransData As Boolean
        Public isFirst As Boolean
        Public IsNewWi As Boolean
        Public WiIsTempSaved As Boolean
        Public bWiIsReadOnly As Boolean
        Public bLogoutAfterCommit As Boolean
        Public bSaveRetData As Boolean
        Public CanSaveTempWi As Boolean
        Public CanUntreadWi As Boolean
        Public NoTempSave As Boolean
        Public CanWatchWfProc As Boolean
        Public CanDeleteDetails As Boolean
        Public ForbidCopy As Boolean
        Public QryOnly As Boolean
        Public LockFormula As Boolean
        Public PromptNext As Boolean
        Public PromptNextSilent As Boolean
        Public NoPromptAfterSave As Boolean
        Public TipDelay As Long
        Public RulesManul As String = ""
        Public RulesMenu As String = ""
        Public RulesInterval As String = ""
        Public hasRulesMenu As Boolean
        Public hasRulesManual As Boolean
        Public BtnSaveCaption As String = ""
        Public AepUrl As String = ""
        Public LinkFlds As String = ""
        Public bCaseEdit As Boolean
        Public bCaseRedo As Boolean
        Public canPrintCase As Boolean

        Public Sub New()
        End Sub

        Public Sub New(visible As Boolean, rtId As String, rcId As String, wiId As String, isReadOnly As Boolean)
            Me.Visible = visible
            Me.RtId = rtId
            Me.RcId = rcId
            Me.WiId = wiId
            Me.OpenWiId = wiId
            Me.IsReadOnly = isReadOnly
        End Sub
    End Class
End Namespace

Namespace ESWeb10.ESWeb10
    ''' <summary>
    ''' The site's shared helpers: cell property tables, delimited id sets, cell keys and addresses,
    ''' unit and date conversions, and the message templates' %1 … %n placeholders.
    ''' </summary>
    Public Module PubWeb
        ''' <summary>What a book's serialized part is, for Encrypt/Decrypt.</summary>
        Public Enum esSec_op
            Tpxml = 0
            printXml = 1
            LockAreaXml = 2
        End Enum

        Public Sub appendProp(ByVal o As Hashtable, ByVal key As String, ByVal value As Object)
            o(key) = value
        End Sub

        Public Function getProp(ByVal o As Hashtable, ByVal key As String, Optional ByVal defaultValue As Object = Nothing) As Object
            If o Is Nothing OrElse Not o.ContainsKey(key) Then Return defaultValue
            Return o(key)
        End Function

        Public Sub removeProp(ByVal o As Hashtable, ByVal key As String)
            If o IsNot Nothing Then o.Remove(key)
        End Sub

        ''' <summary>Puts args(0) for %1, args(1) for %2 … into the template.</summary>
        Public Function rmFunc(ByVal template As String, ByVal ParamArray args() As Object) As String
            Dim s As String = If(template, "")
            For i As Integer = args.Length To 1 Step -1
                s = s.Replace("%" & i, CStr(args(i - 1)))
            Next
            Return s
        End Function

        ''' <summary>Key of a cell: EsWebPushResult's, "2-10-3".</summary>
        Public Function joinId(ByVal sh As Integer, ByVal r As Long, ByVal c As Long) As String
            Return EsWebPushResult.joinId(sh, r, c)
        End Function

        ''' <summary>The result entry of a cell: EsWebPushResult's.</summary>
        Friend Function PushIn(ByVal h As Hashtable, ByVal sh As Integer, ByVal r As Integer, ByVal c As Integer) As Hashtable
            Return EsWebPushResult.PushIn(h, sh, r, c)
        End Function

        ''' <summary>
        ''' A cell's value, text and merge for the client: a span of 1 is sent as 0, a negative span not at all;
        ''' s, css (as "xl"), mergedR and mergedC only when given.
        ''' </summary>
        Public Sub PushMerge(ByVal h As Hashtable, ByVal sh As Integer, ByVal r As Integer, ByVal c As Integer, ByVal v As String, ByVal txt As String,
                             Optional ByVal s As String = "", Optional ByVal rowSpan As Integer = -1, Optional ByVal colSpan As Integer = -1,
                             Optional ByVal css As String = "", Optional ByVal mergedR As String = "", Optional ByVal mergedC As String = "")
            Dim one As Hashtable = PushIn(h, sh, r, c)
            If rowSpan = 1 Then rowSpan = 0
            If colSpan = 1 Then colSpan = 0
            appendProp(one, "v", v)
            appendProp(one, "txt", txt)
            If s <> "" Then appendProp(one, "s", s)
            If rowSpan >= 0 Then appendProp(one, "rowSpan", rowSpan)
            If colSpan >= 0 Then appendProp(one, "colSpan", colSpan)
            If css <> "" Then appendProp(one, "xl", css)
            If mergedR <> "" Then appendProp(one, "mergedR", mergedR)
            If mergedC <> "" Then appendProp(one, "mergedC", mergedC)
        End Sub

        ''' <summary>A cell's style class for the client.</summary>
        Public Sub PushCss(ByVal h As Hashtable, ByVal sh As Integer, ByVal r As Integer, ByVal c As Integer, ByVal css As String)
            appendProp(PushIn(h, sh, r, c), "xl", css)
        End Sub

        ''' <summary>A cell's data validation for the client: prompt and title, alert style, the first value or the formula the client evaluates, and the flags.</summary>
        Public Sub PushDv(ByVal h As Hashtable, ByVal sh As Integer, ByVal r As Integer, ByVal c As Integer, ByVal prompt As String, ByVal title As String,
                          ByVal alertStyle As Integer, ByVal value1 As String, ByVal fmForClient As String, ByVal ignoreBlank As Boolean,
                          ByVal showInput As Boolean, ByVal showError As Boolean, ByVal imeMode As Integer, ByVal isValid As Boolean)
            Dim o As Hashtable = PushIn(h, sh, r, c)
            appendProp(o, "im", prompt)
            appendProp(o, "it", title)
            appendProp(o, "as", alertStyle)
            appendProp(o, "v1", value1)
            appendProp(o, "fm", fmForClient)
            appendProp(o, "ib", ignoreBlank)
            appendProp(o, "si", showInput)
            appendProp(o, "se", showError)
            appendProp(o, "ime", imeMode)
            appendProp(o, "valid", isValid)
        End Sub

        ''' <summary>The file name of an uploaded file without the client's folders.</summary>
        Public Function GetPureFileName(ByVal fileName As String) As String
            Return System.IO.Path.GetFileName(fileName.Replace("\", "/"))
        End Function

        ''' <summary>A new unique name for a file written on the server.</summary>
        Public Function GetRndName() As String
            Return Guid.NewGuid().ToString("N")
        End Function

        ''' <summary>
        ''' The call-centre settings of an application from the site's cti_appConfig file: the first element whose
        ''' app and db attributes name the login's application and database (either may be left out), with the
        ''' attributes wait_svr, sessionToken, rtNo (template numbers joined by commas) and new_url (one cell range
        ''' per template, "r1c1|dbId|r2c2|rtId", joined by commas). Values stay as they are when none fits.
        ''' </summary>
        Public Sub GetCtiConfigFromXml(ByVal doc As XmlDocument, ByVal appName As String, ByVal db As String, ByRef waitSvr As String,
                                       ByRef sessionToken As String, ByRef rtNo As String, ByRef newUrl As String)
            For Each e As XmlElement In doc.DocumentElement.SelectNodes("*")
                If (e.GetAttribute("app") = "" OrElse e.GetAttribute("app") = appName) AndAlso (e.GetAttribute("db") = "" OrElse e.GetAttribute("db") = db) Then
                    waitSvr = e.GetAttribute("wait_svr")
                    sessionToken = e.GetAttribute("sessionToken")
                    rtNo = e.GetAttribute("rtNo")
                    newUrl = e.GetAttribute("new_url")
                    Return
                End If
            Next
        End Sub

        Public Sub parseId(ByVal key As String, ByRef sh As Object, ByRef r As Object, ByRef c As Object)
            Dim parts() As String = key.Split("-"c)
            sh = CInt(parts(0))
            r = CLng(parts(1))
            c = CLng(parts(2))
        End Sub

        Public Function f_itemExistsIndex(ByVal itemName As String, ByVal itemList As String, Optional ByVal splitChar As String = ",") As Integer
            If String.IsNullOrEmpty(itemList) Then Return -1
            Return Array.IndexOf(Split(itemList, splitChar), itemName)
        End Function

        ''' <summary>The items of fromSet that are not in minusSet.</summary>
        Public Function f_setMinus(ByVal fromSet As String, ByVal minusSet As String, Optional ByVal splitChar As String = ",") As String
            Dim result As String = ""
            If String.IsNullOrEmpty(fromSet) Then Return result
            For Each item As String In Split(fromSet, splitChar)
                If Not f_itemExists(item, minusSet, splitChar) Then f_appItemToList(item, result, splitChar, True)
            Next
            Return result
        End Function

        ''' <summary>Adds the items of addSet that resultSet lacks.</summary>
        Public Sub f_mergeSet(ByRef resultSet As String, ByVal addSet As String, Optional ByVal splitChar As String = ",")
            If String.IsNullOrEmpty(addSet) Then Exit Sub
            For Each item As String In Split(addSet, splitChar)
                If item.Length > 0 Then f_appItemToList(item, resultSet, splitChar)
            Next
        End Sub

        Public Function f_hasIntersection(ByVal set1 As String, ByVal set2 As String, Optional ByVal splitChar As String = vbCrLf) As Boolean
            If String.IsNullOrEmpty(set1) OrElse String.IsNullOrEmpty(set2) Then Return False
            For Each item As String In Split(set1, splitChar)
                If f_itemExists(item, set2, splitChar) Then Return True
            Next
            Return False
        End Function

        ''' <summary>Joins a table's entries as key, keyValueSep, value, itemSep …; withValue False joins the keys only.</summary>
        Public Function joinHash(ByVal h As IDictionary, ByVal itemSep As String, ByVal keyValueSep As String, Optional ByVal withValue As Boolean = True) As String
            Dim sb As New Text.StringBuilder
            For Each e As DictionaryEntry In h
                If sb.Length > 0 Then sb.Append(itemSep)
                sb.Append(CStr(e.Key))
                If withValue Then sb.Append(keyValueSep).Append(CStr(e.Value))
            Next
            Return sb.ToString
        End Function

        ''' <summary>Doubles the quote a string will be enclosed in: 1 single quotes, 2 double quotes.</summary>
        Public Function instead(ByVal s As String, ByVal quoteKind As Integer) As String
            If s Is Nothing Then Return ""
            If quoteKind = 1 Then Return s.Replace("'", "''")
            Return s.Replace("""", """""")
        End Function

        ''' <summary>Puts a source in front of a chain of error sources.</summary>
        Public Function push(ByVal source As String, ByVal chain As String) As String
            If String.IsNullOrEmpty(chain) Then Return source
            Return source & vbCrLf & chain
        End Function

        ''' <summary>A deep copy through binary serialization; depth 1 copies the object and all it holds.</summary>
        Public Function CloneObject(ByVal obj As Object, Optional ByVal depth As Integer = 1) As Object
            If obj Is Nothing Then Return Nothing
            Using ms As New IO.MemoryStream
                Dim bf As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
                bf.Serialize(ms, obj)
                ms.Position = 0
                Return bf.Deserialize(ms)
            End Using
        End Function

        Public Function Pt2Px(ByVal pt As Single) As Integer
            Return CInt(Math.Round(pt * kDpi / kPtPerInch))
        End Function

        Public Function Px2Pt(ByVal px As Integer) As Double
            Return px * kPtPerInch / kDpi
        End Function

        ''' <summary>Class name of a row height in px ("h20"); fromPt True takes the height in points.</summary>
        Public Function GetCssClsHeightName(ByVal height As Object, Optional ByVal fromPt As Boolean = False) As String
            Dim px As Integer = If(fromPt, Pt2Px(CSng(height)), CInt(height))
            Return "h" & px.ToString
        End Function

        ''' <summary>A spreadsheet serial day number as a date.</summary>
        Public Function numToDate(ByVal n As Object) As Date
            Return Date.FromOADate(CDbl(n))
        End Function

        Public Function dateToNum(ByVal d As Object) As Double
            Return CDate(d).ToOADate
        End Function

        Public Function GetXmlAttrStr(ByVal node As XmlNode, ByVal name As String, ByVal defaultValue As String) As String
            Dim a As XmlAttribute = If(node Is Nothing, Nothing, node.Attributes(name))
            Return If(a Is Nothing, defaultValue, a.Value)
        End Function

        Public Function GetXmlAttrInt(ByVal node As XmlNode, ByVal name As String, ByVal defaultValue As Integer) As Integer
            Dim v As String = GetXmlAttrStr(node, name, Nothing)
            Return If(IsNumeric(v), CInt(CDbl(v)), defaultValue)
        End Function

        Public Function GetXmlAttrBool(ByVal node As XmlNode, ByVal name As String, ByVal defaultValue As Boolean) As Boolean
            Dim v As String = GetXmlAttrStr(node, name, Nothing)
            If String.IsNullOrEmpty(v) Then Return defaultValue
            Return v = "1" OrElse v.ToLower = "true"
        End Function

        ''' <summary>An attribute of a node of the workbook's options, "" where either is missing.</summary>
        Public Function GetWorkBookOptions(ByVal options As XmlElement, ByVal path As String, ByVal attr As String) As String
            If options Is Nothing Then Return ""
            Dim n As XmlElement = TryCast(options.SelectSingleNode(path), XmlElement)
            Return If(n Is Nothing, "", n.GetAttribute(attr))
        End Function

        Public Function GetAppConfigXml(ByVal file As String) As XmlDocument
            Dim doc As New XmlDocument
            doc.Load(file)
            Return doc
        End Function

        ''' <summary>Column letters of a 1-based column number: 1 "A", 27 "AA".</summary>
        Public Function ColCombiner(ByVal col As Integer) As String
            Dim s As String = ""
            While col > 0
                s = ChrW(AscW("A"c) + (col - 1) Mod 26) & s
                col = (col - 1) \ 26
            End While
            Return s
        End Function

        Public Function CellCombiner(ByVal r As Integer, ByVal c As Integer) As String
            Return ColCombiner(c) & r.ToString
        End Function

        ''' <summary>Row and column of an A1-style address ("$B$3" too).</summary>
        Public Sub CellInterpreter(ByVal address As String, ByRef r As Object, ByRef c As Object)
            Dim s As String = address.Replace("$", "").ToUpper
            Dim col As Integer = 0, i As Integer = 0
            While i < s.Length AndAlso Char.IsLetter(s(i))
                col = col * 26 + (AscW(s(i)) - AscW("A"c) + 1)
                i += 1
            End While
            c = col
            r = CInt(s.Substring(i))
        End Sub

        ''' <summary>Deletes the files of a folder that are older than a day (charts and exports made for one request).</summary>
        Public Sub DeleteOldFileInDir(ByVal path As String)
            If Not IO.Directory.Exists(path) Then Exit Sub
            For Each f As String In IO.Directory.GetFiles(path)
                If IO.File.GetLastWriteTime(f) < Now.AddDays(-1) Then
                    Try
                        IO.File.Delete(f)
                    Catch
                    End Try
                End If
            Next
        End Sub

        ''' <summary>The form's XML parts kept in the session as bytes.</summary>
        Public Function Encrypt(ByVal s As String, ByVal op As esSec_op) As Byte()
            Return Text.Encoding.UTF8.GetBytes(If(s, ""))
        End Function

        Public Function Decrypt(ByVal data As Byte(), ByVal op As esSec_op) As String
            If data Is Nothing Then Return ""
            Return Text.Encoding.UTF8.GetString(data)
        End Function

        Public Sub ReleaseComObject(ByRef o As Object)
            If TypeOf o Is IDisposable Then DirectCast(o, IDisposable).Dispose()
            o = Nothing
        End Sub
    End Module
End Namespace

Namespace ESWeb10.ESWeb10
    Partial Public Class xlTable
        ''' <summary>The field by 1-based index or name: the default property fld under the name its callers also use.</summary>
        Public ReadOnly Property Item(ByVal indexBaseOneOrName) As xlField
            Get
                Return fld(indexBaseOneOrName)
            End Get
        End Property
        ''' <summary>The field whose fldId is id; Nothing when the table holds none.</summary>
        Public Function fldById(ByVal id As Integer) As xlField
            For i As Integer = 1 To fieldNum
                If fld(i).fldId = id Then Return fld(i)
            Next
            Return Nothing
        End Function
    End Class
End Namespace

Namespace ESWeb10.ESWeb10
    ''' <summary>Where errWindow.innerScript registers a script: High in the form's head block (0), Low as start-up script after the controls.</summary>
    Public Enum ESScriptPriority
        High = 0
        Low = 1
    End Enum
End Namespace
