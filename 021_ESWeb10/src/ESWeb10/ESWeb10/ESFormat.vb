Option Strict Off
Imports System
Imports System.Data.OleDb
Imports System.XML
Imports System.Text
Imports ESCal3.ESCls3
Imports ESCal3.ESCal3

Namespace ESWeb10.ESWeb10
    Partial Public Class ESDebug
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
        Public msMsg As String
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
        Public m_sb As StringBuilder
#End If
        Sub New()
            m_sb = New StringBuilder
        End Sub
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
        Public Sub Clear()
            m_sb = New StringBuilder
        End Sub
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
        Public Sub Append(ByVal s As String, Optional ByVal isEnd As Boolean = false, Optional ByVal NewLine As Boolean = True)
            m_sb.Append(s)
            ' Milliseconds are padded to three digits, so 7 ms gives "007". The line ends with s
            ' followed by "Begin" or "End" and the time.
            Dim sDate As String = Now.ToString & "【"& Format(Date.Now.Millisecond,"000")
            If isEnd Then
                m_sb.Append("End"&sDate)
            Else
                m_sb.Append("Begin"&sDate)
            End If
            If NewLine then
                m_sb.Append(vbNewLine)
            End If
        End Sub
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
        Public Function Message() As String
            Message = m_sb.ToString
        End Function
#End If
    End Class

    Partial Public Class ESFormat
        Private m_htFmt As Hashtable

        ''' <summary>
        ''' Each child element may list several ids separated by commas. Every id maps to that
        ''' element. A later element naming the same id replaces the earlier one.
        ''' </summary>
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
        Public Sub New(ByVal stsRoot As XmlElement)
            m_htFmt = New Hashtable
            m_htFmt.Clear()
            Dim sIds() As String
            Dim i As Integer
            Dim oEle As XmlElement
            ' A missing root or a root with no children leaves the table empty.
            If stsRoot IsNot Nothing Then
                If stsRoot.ChildNodes.Count = 0 Then
                    Exit Sub
                End If
                ' Each child node is cast to XmlElement, so every child must be an element.
                For Each oEle In stsRoot.ChildNodes
                    If oEle.GetAttribute("") <> "" Then
                        ' Ids are not trimmed, so "a, b" stores the key " b".
                        sIds = oEle.GetAttribute("").Split(","c)
                        For i = 0 To sIds.Length - 1
                            If m_htFmt.ContainsKey(sIds(i).ToString) Then
                                m_htFmt.Item(sIds(i).ToString) = oEle
                            Else
                                m_htFmt.Add(sIds(i).ToString, oEle)
                            End If
                        Next
                    End If
                Next
            End If
        End Sub
#End If

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
        Public Sub getValByStyle(ByVal sFldId As String, ByRef sV As String, ByRef sTxt As String)
        End Sub
#End If

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
        Public Sub getValByStyle(ByVal tpRoot As XmlElement, ByVal sh As Integer, ByVal r As Long, ByVal c As Long, ByRef sV As String, ByRef sTxt As String)
        End Sub
#End If

        ''' <summary>
        ''' Returns 0 when the id is unknown or its element lacks the attribute. A non-numeric
        ''' attribute value makes CInt throw.
        ''' </summary>
        Public Function getValFormat(ByVal sFldId As String) As Integer
            Dim iFmt As Integer
            Dim oEle As XmlElement = Nothing
            iFmt = 0
            If m_htFmt.ContainsKey(sFldId) Then
                oEle = CType(m_htFmt.Item(sFldId), XmlElement)
                If oEle.HasAttribute("") Then
                    iFmt = CInt(oEle.GetAttribute(""))
                End If
            End If
            Return iFmt
        End Function
    End Class
End Namespace
