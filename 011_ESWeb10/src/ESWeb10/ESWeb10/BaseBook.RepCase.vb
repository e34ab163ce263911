' Builds an output file from a template: _CreateRepCase gets the record XML from makeRcXml, can
' blank some field values, then passes the template path, root path, model XML and record XML to
' ESWebCln.ExcelOption. On success, formFileName comes back as a full path. Failures are returned
' as a message in err and a False result instead of an exception. DeleteRcFile removes an output
' directory together with everything in it.
Imports System.IO
Imports Newtonsoft.Json
Imports ESCalCln10
Imports Spire.Xls
Imports ESCore2
Imports System.Xml
Imports ADODB
Namespace ESWeb10.ESWeb10
Partial Public Class BaseBook

    Private Structure CESType_FillProp
        Dim rtId As String 'A-
        Dim fldsHasAuth As String 'a-
        Dim fldsHasAutoIdBefsave As String 'ab-
        Dim IndexSpec As String
        Dim fldIdsHasAutoIdBeforeSave As String

        Dim tId As Integer 'B-
    End Structure

    Private Function _CreateRepCase(ByVal rootPath As String, ByVal tmpFile As String, ByVal rtfIds As String, ByRef formFileName As String, ByRef err As String) As Boolean
        Try
            err = ""
            Dim rcXml As String = makeRcXml(Nothing, True, False, False, False, -1, Nothing, False, -1, Nothing)
            Dim moTp As String
            ' moTpRootOld is used whenever it is set; moTpRoot is used only otherwise.
            If moTpRootOld Is Nothing Then
                moTp = Me.moTpRoot.OuterXml
            Else
                moTp = Me.moTpRootOld.OuterXml
            End If

            ' An empty rtfIds keeps every value. Otherwise, each f element whose i attribute is
            ' missing from the comma list gets its v attribute cleared. For example, rtfIds "a,b"
            ' keeps only fields a and b.
            If Not String.IsNullOrEmpty(rtfIds) Then
                Dim rcDoc As New XmlDocument
                rcDoc.LoadXml(rcXml)
                Dim lsts As XmlNodeList = rcDoc.SelectNodes("rc/d/t/r/f")
                For Each lst As XmlNode In lsts
                    Dim ele As XmlElement = lst

                    If Not Pubfunc.f_itemExists(ele.GetAttribute("i"), rtfIds, ",") Then
                        ele.SetAttribute("v", "")
                    End If
                Next
                rcXml = rcDoc.OuterXml
            End If

            Dim esweb As New ESCalCln10.ESWebCln
            esweb.ExcelOption(tmpFile, rootPath, formFileName, moTp, rcXml)
            ' A nonzero ErrNumber is rethrown so that the catch below turns it into err and False.
            If esweb.ErrNumber <> 0 Then
                Throw New Exception(esweb.ErrDesc)
            Else
                Dim fileExt As String = Pubfunc.GetFileExtend(tmpFile, True, "")
                ' The name left by ExcelOption is joined to rootPath and to the extension of
                ' tmpFile.
                formFileName = rootPath + "\" + formFileName + fileExt
                Return True
            End If
        Catch lxErr As Exception
            err = lxErr.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 删除文件
    ''' </summary>
    ''' <param name="rootPath"></param>
    ''' <remarks></remarks>
    Public Sub DeleteRcFile(ByVal rootPath As String)
        ' A missing directory is ignored. An existing one is deleted recursively.
        If System.IO.Directory.Exists(rootPath) Then
            System.IO.Directory.Delete(rootPath, True)
        End If
    End Sub

    Public Structure ErrInfo
        Public Number As Integer
        Public Description As String
        Public Source As String
    End Structure


End Class
End Namespace
