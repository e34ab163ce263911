' Builds a spreadsheet export of the book's production record, optionally limited to a list of
' people, and holds a helper that removes a generated folder. MakeExcelFile produces the record
' XML, picks a template snapshot, blanks the entries of people not on the list, and hands both to
' an ESWebCln instance. Failures come back through its Boolean result and the message in h, never
' as an exception.
Imports System.Xml
Imports System.IO


Namespace ESWeb10.ESWeb10
    Partial Public Class BaseBook

        Private Structure RcItem
            Dim Value1 As String
            Dim Value2 As String
            Dim Value3 As String
            Dim Value4 As String
            Dim Value5 As String
            Dim Number As Integer
        End Structure

        Private Function MakeExcelFile(ByVal c As String, ByVal d As String, ByVal e As String, ByRef f As String, ByRef h As String) As Boolean
            Dim k As ESCalCln10.ESWebCln
            Dim o, r, s As String
            Dim u As XmlElement
            Dim v As XmlNodeList
            Dim y As XmlDocument
            Dim ai As XmlNode
            Dim aj As Exception

            Try
                ' Cleared first so that h stays empty on success.
                h = ""
                Dim ak As Boolean = False
                Dim al As Integer = -1
                Dim am As ArrayList = Nothing
                Dim an As Boolean = False
                Dim ao As Integer = -1
                '除了正文，可能还有批注，制作记录要包含
                o = Me.makeRcXml(Nothing, True, False, False, ak, al, am, an, ao, Nothing)
                ''权限设置之前的内容，制作固定的版本
                If (Me.moTpRootOld Is Nothing) Then
                    ' With no saved earlier template, the current one is used.
                    s = Me.moTpRoot.OuterXml
                Else
                    s = Me.moTpRootOld.OuterXml
                End If

                '根据人员名单，过滤制作记录里的信息
                If (Not String.IsNullOrEmpty(e)) Then
                    y = New XmlDocument()
                    y.LoadXml(o)
                    v = y.SelectNodes(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(48414))
                    ' Entries whose attribute is not in the list e keep their element but get an
                    ' empty N attribute.
                    For Each ai In v
                        u = CType(ai, XmlElement)
                        If (Not Pubfunc.f_itemExists(u.GetAttribute(UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(48438)), e, UDA77emY7CBYbqpMbw.fRhgXJcOiCb0UJ93S1.cfI84dsoo5(48444))) Then
                            u.SetAttribute("N", "")
                        End If
                    Next
                    o = y.OuterXml
                End If

                k = New ESCalCln10.ESWebCln

                '增加了人员名单
                k.ExcelOption(d, c, f, s, o)

                ' A non-zero ErrNumber is turned into an exception so that the Catch puts ErrDesc
                ' into h and returns False.
                If Not k.ErrNumber = 0 Then
                    Throw New Exception(k.ErrDesc)
                End If

                r = Pubfunc.GetFileExtend(d, True, "")

                ' The final name is c, "、", f as it stands after the export, then the extension
                ' text of d; with c "A", f "B" and r ".xls", f becomes "A、B.xls".
                f = c + "、" + f + r

                Return True
            Catch aj
                h = aj.Message
                Return False
            End Try

        End Function

        ''' <summary>
        ''' 删除制作的正文或者表单，所在文件夹
        ''' </summary>
        ''' <param name="rootPath"></param>
        ''' <remarks></remarks>
#If DUPLICATE_COPY Then ' 011's BaseBook.RepCase.vb holds the built copy
        ''' <summary>
        ''' Removes the folder with all of its contents; a missing folder is skipped without error.
        ''' </summary>
        Public Sub DeleteRcFile(ByVal rootPath As String)
            If (Directory.Exists(rootPath)) Then
                Directory.Delete(rootPath, True)
            End If
        End Sub

        Public Structure ErrInfo
            Dim Number As Integer
            Dim Description As String
            Dim Source As String
        End Structure
#End If

    End Class

End Namespace
