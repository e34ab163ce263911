Namespace ESWeb10.ESWeb10
    ''' <summary>
    ''' A picture or file that the mobile form puts in or takes out of one cell (EsFuncBook.ProcFileWithExistsFile), kept
    ''' as FileUpload.aspx keeps them: the file in the site's chart folder, its row in the case's local table case_pic
    ''' (pictures) or case_link (files). extraParas is "name|sh-r-c-rtfId", sh 0-based.
    ''' </summary>
    Friend Class CaseFile
        Private ReadOnly fileName, kk, opType, name, displayName As String
        Private ReadOnly sh, r, c As Integer
        Private ReadOnly rtfId As String = ""
        Private ReadOnly server As HttpServerUtility
        Private dba As IDBAccessor
        Private rm As System.Resources.ResourceManager
        Private path As String
        Private ReadOnly m_err As New ESDm.CesError

        Sub New(ByVal sourceFileName As String, ByVal kk As String, ByVal opType As String, ByVal extraParas As String, ByVal server As HttpServerUtility, ByVal displayName As String)
            Me.fileName = sourceFileName
            Me.kk = kk
            Me.opType = opType
            Me.server = server
            Me.displayName = If(String.IsNullOrEmpty(displayName), sourceFileName, displayName)
            name = extraParas.Split("|"c)(0)
            Dim cell() As String = extraParas.Split("|"c)(1).Split("-"c)
            sh = CInt(cell(0)) + 1
            r = CInt(cell(1))
            c = CInt(cell(2))
            If cell.Length > 3 Then rtfId = cell(3)
        End Sub

        Sub SetLocalDba(ByVal dba As IDBAccessor)
            Me.dba = dba
        End Sub

        Sub SetResourceManager(ByVal rm As System.Resources.ResourceManager)
            Me.rm = rm
        End Sub

        ReadOnly Property Err As ESDm.ICesError
            Get
                Return m_err
            End Get
        End Property

        ''' <summary>Where an uploaded file is written: the chart folder beside the site, "name_file".</summary>
        Function DefaultPath() As String
            If path Is Nothing Then path = IO.Path.GetFullPath(server.MapPath("..") & "\chart\" & name & "_" & IO.Path.GetFileName(fileName))
            Return path
        End Function

        ''' <summary>A file already on the server, kept where it is.</summary>
        Sub UseFile(ByVal fullPath As String)
            path = fullPath
        End Sub

        Private ReadOnly Property IsPicture As Boolean
            Get
                Return opType = "InsertImage" OrElse opType = "DeleteImage"
            End Get
        End Property

        ''' <summary>
        ''' Replaces the cell's row with the file for InsertImage/InsertFile, or removes the row and the file for
        ''' DeleteImage/DeleteFile/DeleteLink. False with Err set when an inserted file is not there.
        ''' </summary>
        Function Save() As Boolean
            Dim table As String = If(IsPicture, "case_pic", "case_link")
            Dim where As New cESParams
            where.SetText(0, "kk", kk)
            where.SetInt(1, "sh", sh)
            where.SetInt(2, "r", r)
            where.SetInt(3, "c", c)
            where.SetText(4, "rtfId", rtfId)
            If opType.StartsWith("Delete") Then
                dba.DeleteTable(table, where)
                If Not String.IsNullOrEmpty(path) AndAlso IO.File.Exists(path) Then IO.File.Delete(path)
                Return m_err.CheckExecIsOk(dba, "CaseFile.Save")
            End If
            If Not IO.File.Exists(DefaultPath()) Then
                m_err.SetError(-1, If(rm Is Nothing, "", rm.GetString("S00270")), "CaseFile.Save")
                Return False
            End If
            dba.DeleteTable(table, where)
            Dim row As New cESParams
            row.SetText(0, "kk", kk)
            row.SetText(1, "no", "")
            row.SetInt(2, "state", 1)
            row.SetText(3, "name", name)
            row.SetText(4, "type", IO.Path.GetExtension(path))
            row.SetText(5, "path", path)
            row.SetText(6, "rtfId", rtfId)
            row.SetInt(7, "sh", sh)
            row.SetInt(8, "r", r)
            row.SetInt(9, "c", c)
            If Not IsPicture Then
                row.SetText(10, "display", displayName)
                row.SetText(11, "fileName", IO.Path.GetFileName(fileName))
            End If
            dba.InsertTable(table, row)
            Return m_err.CheckExecIsOk(dba, "CaseFile.Save")
        End Function
    End Class
End Namespace
