' Provides the document-management helpers used elsewhere in the program: it holds the shared
' DmController built from DMConst.g_oDmsetting, checks folder names, finds or creates folders by
' backslash path, builds the status text for a DmDoc, splits file names from extensions, and opens
' the work-directory and column dialogs. Option Compare Text makes every = and <> string
' comparison here case-insensitive, including the computer-name checks in GetDocState.
Option Compare Text

Imports System.Text.RegularExpressions
Imports ESCore3
Imports ESDm

Module modDM
    ''' <summary>
    ''' Stays Nothing until NewAllObj runs, so NewAllObj must be called before any code uses it.
    ''' </summary>
    Public g_oDmController As DmController

    ''' <summary>
    ''' 重置信息
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ResetInfo()

    End Sub

    Public Sub AfterCaseSave(rcId As String, ByRef result As Boolean, caller As Object)
    End Sub

    Public Sub BookClosed(caller As Object)
    End Sub

    Public Sub BookOpenFailed(caller As Object)
    End Sub

    ''' <summary>
    ''' 实例化数管相关类
    ''' </summary>
    Public Sub NewAllObj()
        g_oDmController = New DmController(DMConst.g_oDmsetting)
    End Sub

    ''' <summary>
    ''' 初始化数管权限
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub InitDMAuth()

        ' The folder permission map is built only through this call.
        InitFolderAuthMap()
    End Sub

    Private Sub InitFolderAuthMap()

    End Sub

    ''' <summary>
    ''' 是否有效的文件夹名称
    ''' </summary>
    Public Function IsValidFolder(ByVal folderName As String) As Boolean
        Dim result As Boolean
        Dim reg As Regex
        Try
            ' Rejects whitespace, tab, backslash, slash, colon, asterisk, question mark, double
            ' quote, angle brackets and pipe. For example, "my docs" fails because of its space.
            reg = New Regex("[\s\\/:\*\?\""<>\|\t]")
            ' A name is valid only when the pattern finds none of those characters. If IsMatch
            ' throws, result keeps its default of False.
            result = reg.IsMatch(folderName) = False
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
        reg = Nothing
        IsValidFolder = result
    End Function


    ''' <summary>
    ''' 根据路径获取文件夹
    ''' </summary>
    Public Function GetFolderByPath(ByVal folderPath As String) As DmFolder
        Dim result As DmFolder = Nothing

        Try
            Dim oDmFolder As New DmFolder(g_newConnState, "")

            ' The first branch returns a folder that already exists. Any failure other than error
            ' number 20011 falls through and returns Nothing.
            If (oDmFolder.GetOne(folderPath, CESENUM_DMFOLDER_FILTER.DMFOLDER_PATH)) Then
                Return oDmFolder
            ElseIf (oDmFolder.ErrNumber = 20011) Then
                Dim parentFolder As DmFolder = Nothing
                ' Recurses on the path cut at its last backslash, so missing ancestors are created
                ' top-down. For example, "A\B\C" first resolves "A\B". A path with no backslash
                ' makes Substring throw; the Catch reports it and the function returns Nothing.
                parentFolder = GetFolderByPath(folderPath.Substring(0, folderPath.LastIndexOf("\")))

                If (parentFolder IsNot Nothing) Then
                    ' The new folder's name is the last segment, for example "C", and the rest of
                    ' its location is copied from the parent.
                    oDmFolder.folderName = folderPath.Substring(folderPath.LastIndexOf("\") + 1)
                    oDmFolder.pathName = folderPath
                    oDmFolder.repositoryId = parentFolder.repositoryId
                    oDmFolder.parentFolderId = parentFolder.folderId
                    oDmFolder.parentFolderName = parentFolder.folderName
                    oDmFolder.parentPathId = parentFolder.pathId
                    oDmFolder.parentPathName = parentFolder.pathName

                    If (oDmFolder.Save()) Then
                        Return oDmFolder
                    End If
                End If
            End If
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try

        Return result
    End Function

    Public Function GetDocState(ByRef oDmDoc As DmDoc) As String
        Dim result As String = ""
        '文件状态
        If oDmDoc.state = CESENUM_DMDOC_STATE.DMDOC_STATE_CHECK_IN Then
            result = ResourceControl.LoadResString("dm_doc_state_check_in", "文件状态：已登记")
        ElseIf oDmDoc.checkoutById <> g_newConnState.loginInfo.userId Then
            result = ResourceControl.LoadResString("dm_doc_state_checkout", "已登记,")
        ElseIf oDmDoc.CheckOut_kk <> oDmDoc.LocalCheckOut_kk Then
            result = ResourceControl.LoadResString("dm_doc_state_checkout_other_compnt", "已登记,")
        ElseIf oDmDoc.CheckOutComputerName <> g_newConnState.clientInfo.computerName Or oDmDoc.CheckOutComputerIp <> g_newConnState.clientInfo.ip Then
            result = ResourceControl.LoadResString("dm_doc_state_checkout_other_user", "已登记,")
        Else
            result = ResourceControl.LoadResString("dm_doc_state_checkout_self", "已登记编辑")
        End If

        Return result
    End Function

    Public Sub GetFileNameAndExt(ByVal fileName As String, ByRef fileNameWithOutNumExtension As String, Optional ByRef ext As String = "", Optional removeNumExtension As Boolean = False)
        fileNameWithOutNumExtension = fileName

        Dim tmpFileName As String = fileName
        ' Path.GetExtension keeps the leading dot, and the dot is removed at the end.
        ext = System.IO.Path.GetExtension(tmpFileName)

        If String.IsNullOrEmpty(ext) Then
            Return
        End If

        ' Strips a trailing numeric extension. For example, "report.txt.1" gives the name
        ' "report.txt" and ext "txt". Without the flag, the result is "report.txt.1" and "1".
        If removeNumExtension AndAlso IsNumeric(ext) Then
            tmpFileName = System.IO.Path.GetFileNameWithoutExtension(fileName)

            If (tmpFileName.IndexOf(".") > 0) Then
                fileNameWithOutNumExtension = tmpFileName
                ext = System.IO.Path.GetExtension(tmpFileName)
            End If
        End If

        ext = ext.Substring(1)
    End Sub


    '设置工作盘
    Public Sub SetWorkDir()
        Dim oform As frmDm_SetWorkDir

        Try
            oform = New frmDm_SetWorkDir

            ' The dialog opens showing the current working directory taken from the shared
            ' settings.
            If oform.ShowAndReturn(DMConst.g_oDmsetting.GetWorkDir()) = DialogResult.OK Then
            End If
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
        oform = Nothing

    End Sub

    '设置所展示的项
    Public Sub SetCol(ByRef uoDmsData As uo_DmsData)
        Dim oform As frmDm_SetCol
        Try
            oform = New frmDm_SetCol()
            ' Hands the caller's uo_DmsData to the column dialog.
            oform.ShowAndReturn(uoDmsData)
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
        oform = Nothing
    End Sub

End Module
