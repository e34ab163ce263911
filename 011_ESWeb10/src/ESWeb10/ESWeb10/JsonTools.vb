' Converts between XML elements, nested collections and hand-built JSON text. Xml2Json and toJson
' walk their input recursively and build strings directly. JSONto goes the other way: getArgToken
' splits off one top-level comma-separated token at a time, JSONto recurses into each token, and
' clearReg undoes the escapes that toJSON_execTranslate writes. When needESC is set, quotes and
' escapes are written twice over, so the result can itself sit inside another quoted string.
Imports System.Xml
Imports System.Collections.Generic
Imports System.Text
Imports System.Web

Namespace ESWeb10.ESWeb10
    Partial Public Class JsonTools

        ''' <summary>
        ''' Result shape is {"name":[{attributes},[children]]}. For example, &lt;r
        ''' a="1"&gt;hi&lt;/r&gt; becomes {"r":[{"a":"1"},["hi"]]}. Attribute values and text only
        ''' have their double quotes escaped; backslashes and line breaks are copied unchanged.
        ''' </summary>
        Public Shared Function Xml2Json(node As XmlElement, Optional needESC As Boolean = True) As String
            Dim atts As XmlAttributeCollection = node.Attributes
            Dim ice As System.Collections.IEnumerator = atts.GetEnumerator
            Dim sb As New System.Text.StringBuilder
            Dim attrName, attrValue As String
            Dim nodes As XmlNodeList
            Dim n As Integer
            Dim sbs As System.Text.StringBuilder
            Dim str As String


            While ice.MoveNext
                attrName = CType(ice.Current, XmlAttribute).Name
                attrValue = CType(ice.Current, XmlAttribute).Value
                ' With needESC the quote is written as \\" (two backslashes), otherwise as \"
                ' (one).
                If needESC Then
                    attrValue = attrValue.Replace("""", "\\""")
                Else
                    attrValue = attrValue.Replace("""", "\""")
                End If

                If sb.Length > 0 Then sb.Append(",")
                sb.Append("""" & attrName & """:""" & attrValue & """")
            End While

            ' At this point sb holds {attributes}, with a trailing comma that separates it from
            ' the child array appended next.
            sb.Insert(0, "{")
            sb.Append("},")

            If node.HasChildNodes Then
                sbs = New System.Text.StringBuilder
                nodes = node.ChildNodes
                ice = nodes.GetEnumerator

                n = sb.Length - 1

                While ice.MoveNext
                    If sbs.Length > 0 Then sbs.Append(",")
                    ' Text nodes become quoted strings. Any other child is cast to XmlElement and
                    ' converted by a recursive call, so the nesting follows the XML tree.
                    If TypeOf ice.Current Is XmlText Then
                        str = CType(ice.Current, XmlText).Data
                        If needESC Then
                            str = str.Replace("""", "\\""")
                        Else
                            str = str.Replace("""", "\""")
                        End If

                        sbs.Append("""" & str & """")
                    Else
                        sbs.Append(Xml2Json(CType(ice.Current, System.Xml.XmlElement), needESC))
                    End If
                End While

                sbs.Insert(0, "[")
                sbs.Append("]")
                sb.Append(sbs)
            Else
                ' A childless element still gets an empty array, so the shape stays
                ' {"name":[{...},[]]}.
                sb.Append("[")
                sb.Append("")
                sb.Append("]")
            End If

            ' These two inserts go in at position 0, so "{" ends up before the name, giving
            ' {"name":[ ... ]}.
            sb.Insert(0, """" & node.Name & """:[")
            sb.Insert(0, "{")
            sb.Append("]}")

            Return sb.ToString
        End Function

        ''' <summary>
        ''' 将arraylist内容包括内容的arraylist 转换为JSON文本
        ''' </summary>
        ''' <param name="arr"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function toJson(ByVal arr As Object, Optional needESC As Boolean = True) As String
            ' Dispatch uses the lower-cased runtime type name. Only types named ArrayList, Range
            ' or Hashtable are walked; anything else is returned through ToString with no quoting.
            Dim tp As String = arr.GetType.Name.ToLower
            Dim obj As Object
            Dim sv As String
            Dim sb As New System.Text.StringBuilder
            Dim ice As System.Collections.IEnumerator
            Dim n As Long
            Dim res As Boolean = True
            Dim ss As String

            If tp = "arraylist" Or tp = "range" Or tp = "hashtable" Then
                ice = arr.GetEnumerator
            Else
                Return arr.ToString() '不做JSON对象转换
            End If


            ' A Hashtable becomes a JSON object; ArrayList and Range become arrays.
            If tp = "hashtable" Then
                sb.Append("{")
            Else
                sb.Append("[")
            End If

            n = 0
            res = True

            While ice.MoveNext
                ' n works as a first-item flag, so every item except the first is preceded by a
                ' comma.
                If n = 1 Then sb.Append(",")
                n = 1
                obj = ice.Current
                If tp = "hashtable" Then
                    ' For a Hashtable each enumerated item is a DictionaryEntry, read late-bound.
                    ' Its key is always written as a quoted, escaped string followed by a colon.
                    ss = obj.key
                    obj = obj.value
                    ss = toJSON_toString(ss, needESC)
                    sb.Append(ss & ":")
                End If

                ' Nested collections are converted recursively with the same needESC setting.
                If obj.GetType.Name.ToLower = "arraylist" Or obj.GetType.Name.ToLower = "range" Or obj.GetType.Name.ToLower = "hashtable" Then
                    sb.Append(toJson(obj, needESC))
                Else
                    ' Booleans are written as bare true or false.
                    If obj.GetType.Name.ToLower = "boolean" Then
                        If CType(obj, Boolean) Then
                            sv = "true"
                        Else
                            sv = "false"
                        End If
                    Else
                        sv = obj.ToString
                        res = True
                        ' Only types whose name starts with "int" (Int16, Int32, Int64) are
                        ' written bare. Double, Decimal, UInt32 and other types are quoted like
                        ' strings.
                        If obj.GetType.Name.ToLower.Substring(0, 3) = "int" Then res = False
                        If res Then sv = toJSON_toString(sv, needESC)
                    End If

                    sb.Append(sv)
                End If

            End While

            If tp = "hashtable" Then
                sb.Append("}")
            Else
                sb.Append("]")
            End If


            Return sb.ToString
        End Function

        ''' <summary>
        ''' Without needESC, a"b becomes "a\"b". With needESC the escaping runs twice and the quotes
        ''' are escaped too: a"b becomes \"a\\\"b\".
        ''' </summary>
        Private Shared Function toJSON_toString(ByVal s As String, needESC As Boolean) As String
            s = toJSON_execTranslate(s)

            If needESC Then
                s = toJSON_execTranslate(s)
                s = "\""" & s & "\"""
            Else
                s = """" & s & """"
            End If


            Return s
        End Function

        Public Shared Function toJSON_execTranslate(ByVal s As String) As String
            ' Backslashes are doubled first, so the backslashes added by the later replacements
            ' are not doubled again.
            s = s.Replace("\", "\\")
            ' CRLF is replaced before lone LF and CR, so a Windows line break becomes one \n\r
            ' pair rather than two separate escapes.
            s = s.Replace(vbCrLf, "\n\r")
            s = s.Replace(vbLf, "\n")
            s = s.Replace(vbCr, "\r")
            s = s.Replace(Chr(8), "\b")
            s = s.Replace(vbTab, "\t")
            s = s.Replace("""", "\""") '补充双引号转义
            Return s
        End Function

        'Range arrayList hashtable-用hashtable做json转换 
        Public Shared Function JSONto(source As String) As Object
            ' The first character after trimming picks the result: "[" gives an ArrayList, "{"
            ' gives a Hashtable, and anything else is a scalar returned as a String.
            Dim isAy As Boolean = False
            Dim isHt As Boolean = False
            Dim res As Object
            Dim resu As Object
            Dim key As String
            Dim ki As Integer

            source = source.Trim()
            If source.StartsWith("[") Then
                isAy = True
                res = New ArrayList
            ElseIf source.StartsWith("{") Then
                isHt = True
                res = New Hashtable
            Else
                ' Numeric text is returned unchanged as a String, so numbers never come back as
                ' numeric types. Other scalars go through EsPubFunc.clearDblMarks and then
                ' clearReg.
                If Not IsNumeric(source) Then
                    source = EsPubFunc.clearDblMarks(source, "")
                    source = clearReg(source)
                End If
                Return source
            End If

            ' Drops the last and then the first character, on the assumption that the closing
            ' bracket is the final character after Trim.
            source = source.Remove(source.Length - 1, 1)
            source = source.Remove(0, 1)

            ' "[]" and "{}" give an empty collection.
            If source.Length = 0 Then Return res 'new ArrayList

            Dim i As Integer = 0
            Dim k As String
            Dim v As Object


            ' getArgToken removes one token from source on each call and sets source to Nothing
            ' after the last one, which ends the loop. For example, {"a":[1,2],"b":"x"} gives a →
            ' ArrayList of "1","2" and b → "x".
            While Not source Is Nothing
                k = getArgToken(source)

                If isAy Then
                    resu = JSONto(k)
                    res.add(resu)
                ElseIf isHt Then
                    ' The member is split at its first colon. A member with no colon is stored
                    ' under the key "". A repeated key overwrites the earlier value instead of
                    ' failing.
                    ki = k.IndexOf(":")
                    If ki < 0 Then
                        key = ""
                        v = k
                    Else
                        key = k.Substring(0, ki)
                        key = EsPubFunc.clearDblMarks(key, "")
                        v = k.Substring(ki + 1)
                    End If

                    resu = JSONto(v)

                    If res.ContainsKey(key) Then
                        res.Item(key) = resu
                    Else
                        res.add(key, resu)
                    End If
                End If


            End While

            Return res
        End Function

        ''' <summary>
        ''' 清除转义字符
        ''' </summary>
        ''' <param name="s"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function clearReg(s As String) As String
            ' An escaped backslash is first swapped for Chr(27) and restored as a single backslash
            ' at the end. This way, text \\n becomes the two characters \n instead of a backslash
            ' followed by a line feed.
            s = s.Replace("\\", Chr(27))
            s = s.Replace("\n", vbLf)
            s = s.Replace("\r", vbCr)
            s = s.Replace("\b", Chr(8))
            s = s.Replace("\t", vbTab)
            s = s.Replace("\""", """")
            s = s.Replace(Chr(27), "\")
            Return s
        End Function

        ''' <summary>
        ''' 提取json串中key,value,或者value 之后清楚之前该部分的字符串
        ''' </summary>
        ''' <param name="s"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared Function getArgToken(ByRef s As String) As String
            ' Returns the text before the first comma that lies outside quotes and outside any
            ' nested brackets, and leaves the remainder in s. An empty s returns "" and sets s to
            ' Nothing.
            If s.Length = 0 Then s = Nothing : Return ""
            Dim i As Integer = 0
            Dim c As String
            Dim n As Integer
            Dim l As Integer
            Dim res As Boolean
            Dim stat As Integer
            Dim teStr As String

            l = s.Length
            res = False
            n = 0
            stat = 0
            teStr = ""

            While res = False And i < l
                c = s.Substring(i, 1)
                i = i + 1

                ' A backslash skips the next character, so an escaped quote does not toggle the
                ' inside-quotes state (stat = 1).
                If c = "\" Then
                    i = i + 1
                ElseIf stat = 0 Then
                    Select Case c
                        Case """"
                            stat = 1
                        Case "{", "["
                            n = n + 1
                        Case "]", "}"
                            n = n - 1
                        Case ","
                            ' i is moved back onto the comma, so the comma is excluded from the
                            ' token and the remainder starts just after it.
                            If n = 0 Then res = True : i = i - 1
                    End Select
                ElseIf stat = 1 Then
                    If c = """" Then stat = 0
                End If

            End While

            teStr = s.Substring(0, i)

            ' Nothing tells JSONto that the input is used up. If the comma was the last character,
            ' s becomes "", so the next call returns "" and then Nothing. Example: 1,[2,3],4
            ' yields "1", then "[2,3]", then "4".
            If i = l Then
                s = Nothing
            Else
                If i + 1 = l Then
                    s = ""
                Else
                    s = s.Substring(i + 1)
                End If
            End If

            Return teStr
        End Function
    End Class
End Namespace
