' Builds XML column layouts: a DISPlAYCOL element tagged with a column type, holding one COLUMN
' child per column key. GetShowField reads the user's saved layout from g_oUserOpt.ShowField and
' picks the element for the requested type. If one is found, ReplaceCol rebuilds it with display
' names; if not, SetDefaultCol builds it from GetDefaultCol's key list. GetColName turns each key
' into a resource string, and Option Compare Text makes the Select Case matching case-insensitive.
Option Compare Text

Imports System.Xml

Public Class userDisplayCols

    ''' <summary>
    ''' 重置为机构默认列
    ''' </summary>
    ''' <param name="sType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function SetDefaultCol(ByVal sType As String, ByVal bName As Boolean) As String
        Dim node As XmlElement
        Dim chid, ub As Int32
        Dim doc As XmlDocument = New XmlDocument
        ' GetDefaultCol returns keys joined by Chr(1), so splitting gives one array entry per
        ' column in display order; an unrecognised type gives an empty string, which Split turns
        ' into a single empty entry.
        Dim cols() As String = Split(GetDefaultCol(sType), Chr(1))
        Dim col As XmlElement
        Dim sRet As String

        ub = UBound(cols)
        ' The element is never attached to doc; OuterXml still serialises it with its children.
        node = doc.CreateElement(DISPlAYCOL)
        node.SetAttribute(COLUMN_TYPE, sType)

        For chid = 0 To ub
            col = doc.CreateElement(COLUMN)
            col.InnerText = cols(chid)
            '列名
            If bName Then
                col.SetAttribute(COLUMN_NAME, GetColName(cols(chid)))
            End If
            node.AppendChild(col)
        Next

        sRet = node.OuterXml

        node = Nothing
        col = Nothing
        If IsArray(cols) Then
            cols = Nothing
        End If

        Return sRet

    End Function

    Friend Shared Function GetColName(ByVal col As String) As String
        Dim lName As Integer

        ' Keys are upper-cased before matching, and with Option Compare Text the Case comparisons
        ' ignore case anyway.
        Select Case UCase(col)

            '进馆
            Case COLUMN_IN_READER_NAME
                lName = 5409

            Case COLUMN_IN_READER_BARCODE
                lName = 5410

            Case COLUMN_IN_METHOD_NAME
                lName = 5411

            Case COLUMN_IN_DATE_TIME
                lName = 5412

            Case COLUMN_IN_LIBRARY_NAME
                lName = 5413

            Case COLUMN_IN_LOGON_NAME
                lName = 5414

            '借阅
            Case COLUMN_READER_NAME
                lName = 5406

            Case COLUMN_BOOK_NAME
                lName = 5423

            Case COLUMN_BARCODE
                lName = 5424

            Case COLUMN_CALL_NO
                lName = 5425

            Case COLUMN_DATE_BORROW
                lName = 5403

            Case COLUMN_LIBRARY_BORROW_NAME
                lName = 5404

            Case COLUMN_LOGON_NAME_BORROW
                lName = 5405

            Case COLUMN_READER_BARCODE
                lName = 5406

            Case COLUMN_RETURN_DATE
                lName = 5407

            Case COLUMN_LIBRARY_RETURN_NAME
                lName = 5408

            Case COLUMN_LOGON_NAME_RETURN
                lName = 5425

            Case COLUMN_EMP_REG_LOGON_NAME
                lName = 5426

            ' Keys with no match still call the resource loader, with id 0.
            Case Else
                lName = 0
        End Select

        Return ResourceControl.LoadResString(lName)

    End Function

    Friend Shared Function GetDefaultCol(ByVal sType As String) As String
        Dim sRet As String

        sRet = String.Empty
        ' Types not listed fall through and return String.Empty.
        Select Case sType

            Case COLUMN_TYPE_IN_VALUE

                sRet = COLUMN_IN_READER_NAME & Chr(1) & _
                    COLUMN_IN_READER_BARCODE & Chr(1) & _
                    COLUMN_IN_METHOD_NAME & Chr(1) & _
                    COLUMN_IN_DATE_TIME & Chr(1) & _
                    COLUMN_IN_LOGON_NAME & Chr(1) & _
                    COLUMN_IN_LIBRARY_NAME


            Case COLUMN_TYPE_BORROW_VALUE

                sRet = COLUMN_READER_NAME & Chr(1) & _
                    COLUMN_BOOK_NAME & Chr(1) & _
                    COLUMN_BARCODE & Chr(1) & _
                    COLUMN_CALL_NO & Chr(1) & _
                    COLUMN_READER_BARCODE & Chr(1) & _
                    COLUMN_DATE_BORROW & Chr(1) & _
                    COLUMN_RETURN_DATE & Chr(1) & _
                    COLUMN_LIBRARY_BORROW_NAME & Chr(1) & _
                    COLUMN_LOGON_NAME_BORROW

                '登录登记历史查询
            Case COLUMN_TYPE_EMP_REG_VALUE

                sRet = COLUMN_EMP_REG_LOGON_NAME & Chr(1) & _
                    COLUMN_EMP_REG_REASON & Chr(1) & _
                    COLUMN_EMP_REG_DATE & Chr(1) & _
                    COLUMN_EMP_REG_LIBRARY

            Case COLUMN_TYPE_READER_VALUE

                ' Reader and book defaults are prebuilt constants rather than being joined here.
                sRet = DEFAULT_COLS_READER

            Case COLUMN_TYPE_BOOK_VALUE

                sRet = DEFAULT_COLS_BOOK

        End Select

        Return sRet


    End Function

    Friend Shared Function GetShowField(ByVal sType As String) As String
        ' Any runtime error, such as saved text that LoadXml cannot parse, jumps to ErrHand, and
        ' the function returns an empty string.
        On Error GoTo ErrHand

        Dim node As XmlElement = Nothing
        Dim cols As XmlElement = Nothing
        Dim oDoc As XmlDocument
        Dim sField As String

        sField = g_oUserOpt.ShowField
        oDoc = New XmlDocument

        ' With nothing saved, an empty root makes the lookup below find nothing, so the defaults
        ' are used.
        If sField = "" Then
            cols = oDoc.CreateElement(DISPlAYCOL)

        Else
            oDoc.LoadXml(sField)
            cols = oDoc.DocumentElement
        End If

        If Not cols Is Nothing Then
            ' sType is pasted inside single quotes in the XPath, so a type that contains an
            ' apostrophe makes an invalid expression and ends in the empty-string error path.
            node = cols.SelectSingleNode(DISPlAYCOL & "[@columnType='" & sType & "']")
        End If


        If node Is Nothing Then
            ' Reusing oDoc is fine because LoadXml replaces its whole content.
            oDoc.LoadXml(SetDefaultCol(sType, True))
            node = oDoc.DocumentElement
        Else
            '当UI更新时显示更新
            ReplaceCol(node, sType)
        End If


        ' Only the element for this type is returned, not the whole saved layout.
        GetShowField = node.OuterXml

ExitHand:
        node = Nothing
        cols = Nothing
        Exit Function

ErrHand:
        GetShowField = ""
        Resume ExitHand
    End Function

    ''' <summary>
    ''' Copies the saved column keys in order into a new document, dropping any other children and
    ''' saved attributes, and re-derives each COLUMN_NAME through GetColName.
    ''' </summary>
    Friend Shared Sub ReplaceCol(ByRef node As XmlElement, ByVal sType As String)
        Dim col As XmlElement
        Dim newNode As XmlElement = Nothing
        Dim docCol As XmlDocument
        Dim tmpNode As XmlElement


        docCol = New XmlDocument
        newNode = docCol.CreateElement(DISPlAYCOL)
        newNode.SetAttribute(COLUMN_TYPE, sType)

        For Each col In node.ChildNodes

            If col.Name = COLUMN Then
                tmpNode = docCol.CreateElement(COLUMN)
                tmpNode.InnerText = col.InnerText
                tmpNode.SetAttribute(COLUMN_NAME, GetColName(col.InnerText))
                newNode.AppendChild(tmpNode)
            End If
        Next

        col = Nothing
        ' The caller's reference is replaced with the new element, which belongs to docCol, not to
        ' the caller's document.
        node = newNode

    End Sub
End Class
