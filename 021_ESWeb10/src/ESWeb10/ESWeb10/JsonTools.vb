' Converts SQLXML gateway XML and .NET collections into JSON-like text, and parses such text back,
' using hand-built strings and character scanning rather than a JSON library. Xml2Json and toJson
' recurse through elements or collections and pass needESC down unchanged; toJson escapes leaf
' values through toJSON_wrapValue, which calls toJSON_execTranslate. JSONto strips the outer
' bracket pair, then repeatedly calls Explode, which cuts one top-level item off the remaining
' text through its ByRef argument, and recurses on each item. The result is nested ArrayList and
' Hashtable objects with string leaves. All members are Shared and keep no state between calls.
Namespace ESWeb10.ESWeb10

''' <summary>
''' [摘　要] 定义JSON数据操作相关的一组方法和结构的定义。
''' </summary>
Partial Public Class JsonTools

#Region "XML与JSON数据格式互换 - 专门用于SQLXML网关产生的数据， 转换为前端可用的JSON数据"

    ''' <summary>
    ''' [摘  要] 将SQLXML网关中使用XML的NODE节点， 转换成前端可用的JSON数据。
    ''' </summary>
    ''' <param name="node">   (I)[XmlElement] 接收被转换的SQLXML数据节点</param>
    ''' <param name="needESC">(I)[Boolean] 是否需要转换SQLXML格式中的转义符到最后的JSON字符串中； true=需要转义， false=不需要转义</param>
    ''' <history>
    ''' 2015-04-30 重构
    ''' </history>
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ''' <summary>
    ''' Output shape is {"name":{attributes}[children]} for an element with children, or
    ''' {"name":{attributes}""} for one without. Tracing &lt;row a="1"&gt;&lt;x/&gt;&lt;/row&gt;
    ''' gives {"row":{"a":"1"}[{"x":{}""}]}. Attribute names and values are copied without JSON
    ''' escaping.
    ''' </summary>
    Public Shared Function Xml2Json(ByVal node As Xml.XmlElement, Optional ByVal needESC As Boolean = True) As String
        Dim attrColl As Xml.XmlAttributeCollection = node.Attributes
        Dim arrNodeEnum As IEnumerator
        Dim arrAttrEnum As IEnumerator = attrColl.GetEnumerator
        Dim sb As New System.Text.StringBuilder
        Dim attrName As String
        Dim attrValue As String
        Dim nodes As Xml.XmlNodeList
        Dim i As Integer
        Dim sbChild As System.Text.StringBuilder
        Dim temp As String

        While arrAttrEnum.MoveNext
            attrName = CType(arrAttrEnum.Current, Xml.XmlAttribute).Name
            attrValue = CType(arrAttrEnum.Current, Xml.XmlAttribute).Value
            'CData标记转换为JSON不支持的字符
            If needESC Then
                ' With needESC the literal CDATA opener is swapped for the \[<\[ marker; without
                ' it the marker is turned back into the opener, so one flag drives both
                ' directions.
                attrValue = attrValue.Replace("<![CDATA[", "\[<\[")
            Else
                attrValue = attrValue.Replace("\[<\[", "<![CDATA[")
            End If

            If sb.Length > 0 Then sb.Append(",")
            sb.Append("""").Append(attrName).Append(""":""").Append(attrValue).Append("""")
        End While


        ' The attribute list is wrapped only after the loop, so an element with no attributes
        ' still yields {}.
        sb.Insert(0, "{")
        sb.Append("}")

        If node.HasChildNodes Then
            sbChild = New System.Text.StringBuilder

            nodes = node.ChildNodes
            arrNodeEnum = nodes.GetEnumerator

            i = sb.Length - 1
            'Add Child nodes to sb
            While arrNodeEnum.MoveNext
                ' The separator goes before every child except the first, because sbChild is still
                ' empty at the first child.
                If sbChild.Length > 0 Then sbChild.Append(",")

                If TypeOf arrNodeEnum.Current Is Xml.XmlText Then
                    temp = CType(arrNodeEnum.Current, Xml.XmlText).Data
                    'CData标记转换为JSON不支持的字符
                    If needESC Then
                        temp = temp.Replace("<![CDATA[", "\[<\[")
                    Else
                        temp = temp.Replace("\[<\[", "<![CDATA[")
                    End If

                    ' A text node has no name of its own, so its data is emitted as an object
                    ' under the fixed key TXT.
                    sbChild.Append("{""TXT"":""").Append(temp).Append("""}")
                Else
                    ' Any non-text child is cast to XmlElement; the recursion returns a complete
                    ' {"name":...} object, which becomes one array entry.
                    sbChild.Append(Xml2Json(DirectCast(arrNodeEnum.Current, Xml.XmlElement), needESC))
                End If
            End While

            sbChild.Insert(0, "[")
            sbChild.Append("]")
            sb.Append(sbChild)
        Else
            sb.Append("""")
            '2014-1-22 修改原来SQLServer XML数据中，空节点为' '的现象
            sb.Append("")
            sb.Append("""")
        End If
        ' The element name is prefixed last, after attributes and children are in place, so the
        ' name wraps the whole built body.
        sb.Insert(0, """" & node.Name & """:")
        sb.Insert(0, "{")

        sb.Append("}")
        Return sb.ToString()
    End Function
#End If

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public Shared Function toJson(ByVal arr As Object, Optional ByVal needESC As Boolean = True) As String
        ' Dispatch uses the lower-cased runtime type name, so only these exact types are walked;
        ' anything else is returned through ToString unchanged.
        Dim typeName As String = arr.GetType.Name.ToLower
        Dim num As Boolean
        Dim idx As Long
        Dim enu As IEnumerator
        Dim v As Object
        Dim str As String
        Dim sb As New System.Text.StringBuilder
        Dim key As String


        If typeName = "arraylist" Or typeName = "object[]" Or typeName = "string[]" Or typeName = "hashtable" Then
            enu = arr.GetEnumerator
        Else
            Return arr.ToString
        End If

        ' Only an ArrayList opens with "["; Hashtable, Object() and String() all open with "{".
        If typeName = "arraylist" Then
            sb.Append("[")
        Else
            sb.Append("{")
        End If

        idx = 0
        num = True
        While enu.MoveNext
            ' idx acts as a first-item flag: it is 0 before the first element, so no comma is
            ' written ahead of it.
            If idx = 1 Then
                sb.Append(",")
            End If
            idx = 1

            v = enu.Current

            If typeName = "hashtable" Then
                ' Enumerating a Hashtable yields DictionaryEntry values, so Key and Value are read
                ' late-bound here. The key is escaped and wrapped like any other value before the
                ' colon.
                key = CStr(v.Key)
                v = v.Value

                key = toJSON_wrapValue(key, needESC)

                sb.Append(key & ":")
            End If

            ' Nested ArrayList, Hashtable and Object() values recurse with the same needESC. Other
            ' values are rendered inline as leaves.
            If v.GetType.Name.ToLower = "arraylist" Or v.GetType().Name.ToLower() = "hashtable" Or v.GetType().Name.ToLower() = "object[]" Then
                sb.Append(toJson(v, needESC))
            Else
                If v.GetType().Name.ToLower() = "boolean" Then
                    If CBool(v) Then
                        str = "true"
                    Else
                        str = "false"
                    End If
                Else
                    str = v.ToString
                    num = True

                    ' Type names beginning with "str" (String) are appended as-is. Every other
                    ' non-Boolean leaf, such as an Integer, goes through toJSON_wrapValue. With
                    ' needESC False, 5 becomes [5].
                    If v.GetType().Name.ToLower().Substring(0, 3) = "str" Then
                        num = False
                    End If

                    If num Then
                        str = toJSON_wrapValue(str, needESC)
                    End If
                End If
                sb.Append(str)
            End If

        End While
        If typeName = "arraylist" Then
            sb.Append("]")
        Else
            sb.Append("}")
        End If
        Return sb.ToString
    End Function
#End If

    ''' <summary>
    ''' [摘  要] 将传入的字符串转换成JSON标准格式， 并根据需要加上CDATA标记
    ''' </summary>
    ''' <param name="s">[String] 被转换的字符串</param>
    ''' <param name="needESC">[Boolean] 是否需要转义CDATA</param>
    Private Shared Function toJSON_wrapValue(ByVal s As String, ByVal needESC As Boolean) As String
        ' Example with needESC False: the input a/b becomes a\/b, and the result is [a\/b].
        s = toJSON_execTranslate(s)
        '判断是否需要转义CDATA
        If needESC Then
            s = toJSON_execTranslate(s)
            s = "<![CDATA[" & s & "]]>"
        Else
            s = "[" & s & "]"
        End If

        Return s
    End Function

    ''' <summary>
    ''' [摘  要] 将传入的字符串进行HTML控件中常用的转义， 以转换成JSON标准格式
    ''' </summary>
    ''' <param name="s">[String] 被转换的字符串</param>
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public Shared Function toJSON_execTranslate(s As String) As String
        ' The backslash must be doubled first. If it were done after the quote step, the \"
        ' produced there would become \\". Example: a"b becomes a\"b.
        s = s.Replace("\", "\\")
        s = s.Replace("""", "\""")
        s = s.Replace("/", "\/")
        s = s.Replace(ControlChars.Lf, "\n")
        s = s.Replace(ControlChars.Tab, "\t")
        s = s.Replace(ControlChars.Cr, "\r")
        s = s.Replace(ControlChars.FormFeed, "\f")

        Return s
    End Function
#End If

    ''' <summary>
    ''' [摘  要] 将JSON格式的数据， 转换成HashTable嵌ArrayList的数据格式
    ''' </summary>
    ''' <param name="source">[String] 被转换的JSON格式的字符串</param>
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public Shared Function JSONto(ByVal source As String) As Object
        Dim bl_Array As Boolean = False
        Dim bl_Table As Boolean = False
        Dim oThis As Object, oTemp As Object
        Dim divPos As Integer
        Dim key As String, value As String, subValue As String

        ' Leading and trailing whitespace is trimmed first, so the first character alone decides
        ' between array, object and scalar.
        source = source.Trim()
        If source.StartsWith("[") = True Then  '数组格式的JSON数据
            bl_Array = True
            oTemp = New ArrayList
        ElseIf source.StartsWith("{") = True Then '对象格式的JSON数据
            bl_Table = True
            oTemp = New Hashtable
        Else  '数值格式或者字符串格式的JSON数据
            ' Numeric text is returned untouched. Other scalars pass through clearDblMarks and
            ' clearReg, and the result is still a String, never a number or Boolean.
            If IsNumeric(source) = False Then
                source = EsPubFunc.clearDblMarks(source, "")
                source = clearReg(source)
            End If
            Return source
        End If

        '截掉头尾的[] {}
        source = source.Remove(source.Length - 1, 1)
        source = source.Remove(0, 1)
        ' "[]" and "{}" reduce to an empty string here and return an empty collection.
        If source.Length = 0 Then Return oTemp '空的JSON数据

        Do While True
            'Explode 分解出一个小项， 匹配另一对]或}， 再将source减去这个小项
            '分解出的小项的值, 这个值如果对于数据还要东西的话， 就是一个递归了
            value = Explode(source)

            If bl_Array Then '递归处理
                oThis = JSONto(value)
                oTemp.Add(oThis)
            ElseIf bl_Table Then
                '取分隔点, 如果有分隔点， 则递归
                divPos = value.IndexOf(":")
                ' An object item without a colon is stored under the empty-string key.
                If divPos < 0 Then
                    key = ""
                    subValue = value
                Else
                    key = value.Substring(0, divPos)
                    key = EsPubFunc.clearDblMarks(key, "")
                    subValue = value.Substring(divPos + 1)
                End If

                oThis = JSONto(subValue)
                ' A repeated key overwrites the earlier value, so the last occurrence wins.
                If oTemp.ContainsKey(key) Then '如果已经存在， 则覆盖
                    oTemp.Item(key) = oThis
                Else
                    oTemp.Add(key, oThis)
                End If
            End If

            ' Explode sets source to Nothing once the final item has been taken. A trailing comma
            ' leaves "" instead, which costs one more pass that yields an empty item.
            If source Is Nothing Then Exit Do '剩余的值等于Nothing了
        Loop

        Return oTemp
    End Function
#End If

    ''' <summary>
    ''' [摘  要] 将JSON格式的数据再去掉一些特殊的符号和空格等
    ''' </summary>
    ''' <param name="s">[String] 被转换的字符串</param>
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public Shared Function clearReg(ByVal s As String) As String
        ' Every CR/LF pair, form feed, LF, space and tab is deleted wherever it occurs in the
        ' text, not just at the ends.
        s = s.Replace(ControlChars.CrLf, "")
        s = s.Replace(ControlChars.FormFeed, "")
        s = s.Replace(ControlChars.Lf, "")
        s = s.Replace(Chr(32), "")
        s = s.Replace(ControlChars.Tab, "")

        Return s
    End Function
#End If

    ''' <summary>
    ''' [摘  要] 分析JSON的数据， 分解出一个小项， 并将source减去这个小项
    ''' </summary>
    ''' <param name="source">[String] 被分析的数据对象</param>
    Private Shared Function Explode(ByRef source As String) As String
        ' An empty remainder yields an empty item and sets source to Nothing, which tells the
        ' JSONto loop to stop.
        If source.Length = 0 Then
            source = Nothing
            Return ""
        End If

        Dim sReturn As String
        Dim k As String, idx As Integer = 0, L As Integer = source.Length
        ' depth counts open brackets and braces outside quotes; tag is 1 while inside a quoted
        ' string, where commas and brackets are ignored.
        Dim bl_LOOP As Boolean = False, depth As Integer = 0, tag As Integer = 0, sLast As String = ""

        While (bl_LOOP = False) And (idx < L)
            k = source.Substring(idx, 1)
            idx = idx + 1
            If k = "\" Then
                ' A backslash skips the following character, so an escaped quote does not end the
                ' string.
                idx = idx + 1
            ElseIf tag = 0 Then
                Select Case k
                    Case """"
                        tag = 1
                    Case "[", "{"
                        depth = depth + 1

                    Case "]", "}"
                        depth = depth - 1

                    Case ","
                        If depth = 0 Then
                            bl_LOOP = True
                            ' Only a comma at depth 0 ends the item. idx is stepped back so it
                            ' points at that comma.
                            idx = idx - 1
                        End If

                End Select
            ElseIf (tag = 1) Then
                If k = """" Then
                    tag = 0
                End If
            End If
        End While

        ' Example: for "a":1,"b":[1,2] the scan stops at the comma at index 5, returns "a":1, and
        ' leaves "b":[1,2] in source. The comma inside [1,2] is at depth 1 and is ignored.
        sReturn = source.Substring(0, idx) 'Explode result

        ' idx = L means no top-level comma was found and the rest was consumed. idx + 1 = L means
        ' only the comma remained.
        If idx = L Then
            source = Nothing
        ElseIf idx + 1 = L Then
            source = ""
        Else
            source = source.Substring(idx + 1)  '去掉， 的字符
        End If

        Return sReturn
    End Function


#End Region


End Class '定义JSON数据操作相关的一组方法和结构

End Namespace
