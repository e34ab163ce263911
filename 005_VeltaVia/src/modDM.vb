' Holds the document-management helpers and settings. NewAllObj builds the global DmController
' from the shared DMConst.g_oDmsetting, so it must run before g_oDmController is used.
' IsValidFolder checks folder names. GetFolderByPath resolves a backslash path and creates any
' missing folders one level at a time. GetDocState turns a document's checkout data into a
' resource string. SupportedCADs reads the user's CAD list once from the connection and caches it,
' so it must first be called after login. Under Option Compare Text, the = and <> string
' comparisons in this file ignore case.
Option Compare Text
Imports System.Text.RegularExpressions
'Module中只含静态函数定义!!!
Friend Module modDM
    '全局对象----------------------------------------------------------------
    Public g_oDmController As VeltaVia.DmController

    '''**********************************************************************
    ''' <summary>
    ''' 重置信息
    ''' </summary>
    ''' <remarks></remarks>
    '''**********************************************************************
    Public Sub ResetInfo()
    End Sub

#Region "ESDm Callbacks"

    '''**********************************************************************
    ''' <summary>
    ''' 文档入库之后的回调
    ''' </summary>
    ''' <param name="rcId">案例ID</param>
    ''' <param name="result">上传是否成功</param>
    ''' <remarks></remarks>
    '''**********************************************************************
    Public Sub AfterCaseSave(ByVal rcId As String, ByRef result As Boolean, ByVal caller As Object)
    End Sub

    '''**********************************************************************
    ''' <summary>
    ''' 文档放入用户暂存区之后的回调
    ''' </summary>
    ''' <remarks></remarks>
    '''**********************************************************************
    Public Sub BookClosed(ByVal caller As Object)
    End Sub

    '''**********************************************************************
    ''' <summary>
    ''' 文档打开失败的回调
    ''' </summary>
    ''' <remarks></remarks>
    '''**********************************************************************
    Public Sub BookOpenFailed(ByVal caller As Object)
    End Sub
#End Region

    '''**********************************************************************
    ''' <summary>
    ''' 初始化全局对象
    ''' </summary>
    ''' <remarks></remarks>
    '''**********************************************************************
    Public Sub NewAllObj()
        ' Until this runs, g_oDmController is Nothing, and it always takes the setting object that
        ' DMConst creates when it starts.
        g_oDmController = New VeltaVia.DmController(DMConst.g_oDmsetting)
    End Sub

    '''**********************************************************************
    ''' <summary>
    ''' 初始化DM权限相关信息
    ''' </summary>
    ''' <remarks></remarks>
    '''**********************************************************************
    Public Sub InitDMAuth()
        InitFolderAuthMap()
    End Sub

    '''**********************************************************************
    ''' <summary>
    ''' 初始化DM权限相关信息
    ''' </summary>
    ''' <remarks></remarks>
    '''**********************************************************************
    Private Sub InitFolderAuthMap()
    End Sub

    '''**********************************************************************
    ''' <summary>
    ''' 检查目录名是否合法
    ''' </summary>
    ''' <remarks></remarks>
    '''**********************************************************************
    Public Function IsValidFolder(ByVal folderName As String) As Boolean
        '正则表达式（字符串必须符合要求：不能包含如下字符“\/*?<>|'"”）
        Dim re As System.Text.RegularExpressions.Regex
        Try
            ' The class holds backslash, slash, asterisk, question mark, angle brackets, pipe,
            ' apostrophe and double quote, as in cstDMFolderReg, and one such character is enough
            ' to reject a name. For example, "a/b" matches and gives False, while "Parts 01" gives
            ' True.
            re = New System.Text.RegularExpressions.Regex("[\\/\*\?<>\|\'\""]+")
            ' With a Nothing name, IsMatch throws and the catch reports it, so the function
            ' returns its default False.
            IsValidFolder = Not re.IsMatch(folderName)
        Catch ex As System.Exception
            EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
        re = Nothing
    End Function

    '''**********************************************************************
    ''' <summary>
    ''' 获取指定路径的目录
    ''' </summary>
    ''' <remarks></remarks>
    '''**********************************************************************
    Public Function GetFolderByPath(ByVal folderPath As String) As ESDm.DmFolder
        Try
            Dim oDmFolder As ESDm.DmFolder
            oDmFolder = New ESDm.DmFolder(g_newConnState, "")
            ' GetOne looks up the full path. On success, the loaded folder is returned as it is.
            If oDmFolder.GetOne(folderPath, CType(2, ESDm.CESENUM_DMFOLDER_FILTER)) Then
                GetFolderByPath = oDmFolder
            Else
                ' Only error 20011 leads to creating the folder. Any other failure falls through
                ' and returns Nothing.
                If oDmFolder.ErrNumber = 20011 Then
                    Dim parentDmFolder As ESDm.DmFolder = Nothing
                    ' The parent path is everything before the last backslash, so "A\B\C" recurses
                    ' on "A\B". Missing ancestors are then saved top-down as the calls return. A
                    ' path without a backslash makes Substring(0, -1) throw, which is caught below
                    ' and gives Nothing.
                    parentDmFolder = GetFolderByPath(folderPath.Substring(0, folderPath.LastIndexOf("\")))
                    If Not parentDmFolder Is Nothing Then
                        ' For "A\B\C", the new folder is named "C" and takes its repository and
                        ' parent ids, names and path from the resolved "A\B".
                        oDmFolder.folderName = folderPath.Substring(folderPath.LastIndexOf("\") + 1)
                        oDmFolder.pathName = folderPath
                        oDmFolder.repositoryId = parentDmFolder.repositoryId
                        oDmFolder.parentFolderId = parentDmFolder.folderId
                        oDmFolder.parentFolderName = parentDmFolder.folderName
                        oDmFolder.parentPathId = parentDmFolder.pathId
                        oDmFolder.parentPathName = parentDmFolder.pathName
                        ' If Save fails, no value is set and the caller gets Nothing, the same as
                        ' when the parent could not be resolved.
                        If oDmFolder.Save() Then
                            GetFolderByPath = oDmFolder
                        End If
                    End If
                End If
            End If
        Catch ex As System.Exception
            EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
    End Function

    '''**********************************************************************
    ''' <summary>
    ''' 获取 文档的状态
    ''' </summary>
    ''' <remarks></remarks>
    '''**********************************************************************
    Public Function GetDocState(ByRef oDmDoc As ESDm.DmDoc) As String
        ' The checks run in a fixed order and the first that holds decides the text. State 0 comes
        ' first, then a checkout by another user, then differing checkout keys, then another
        ' machine. Only a document that passes all of them gets the plain checked-out text.
        GetDocState = ""
        If oDmDoc.state = 0 Then
            GetDocState = LoadResString(DM_SHOW_DOC_IN, "")
            Exit Function
        End If

        If oDmDoc.checkoutById <> g_newConnState.loginInfo.userId Then
            GetDocState = LoadResString(DM_SHOW_DOC_CHK, DMCHK_NOT_MINE)
            Exit Function
        End If

        If oDmDoc.CheckOut_kk <> oDmDoc.LocalCheckOut_kk Then
            GetDocState = LoadResString(DM_SHOW_DOC_CHK, DMCHK_VER_DIFF)
            Exit Function
        End If

        ' The result depends on both name and IP, and a mismatch in either one counts as another
        ' machine. Because of Option Compare Text, a name differing only in case still counts as
        ' equal.
        If Not (oDmDoc.CheckOutComputerName = g_newConnState.clientInfo.computerName) Or _
           Not (oDmDoc.CheckOutComputerIp = g_newConnState.clientInfo.ip) Then
            GetDocState = LoadResString(DM_SHOW_DOC_CHK, DMCHK_NOT_ME)
            Exit Function
        End If

        GetDocState = LoadResString(DM_SHOW_DOC_CHK)
    End Function

    Public Sub SetWorkDir()
        Dim fWorkDir As frmDm_SetWorkDir
        Try
            fWorkDir = New frmDm_SetWorkDir
            ' The dialog opens with the current work directory from the shared setting.
            If fWorkDir.ShowAndReturn(DMConst.g_oDmsetting.GetWorkDir) = Windows.Forms.DialogResult.OK Then

            End If
        Catch ex As System.Exception
            EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
        fWorkDir = Nothing
    End Sub

    Public Sub SetCol(ByRef uoDmsData As uo_DmsData)
        Dim fDmSetCol As frmDm_SetCol
        Try
            fDmSetCol = New frmDm_SetCol
            ' The caller's uo_DmsData is passed straight to the column dialog.
            fDmSetCol.ShowAndReturn(uoDmsData)
        Catch ex As System.Exception
            EchoError(-1, ex.Message, ex.Source, True, 0)
        End Try
        fDmSetCol = Nothing
    End Sub

    Public Sub GetFileNameAndExt(ByVal fileName As String, _
                                 ByRef fileNameWithOutNumExtension As String, _
                                 Optional ByRef ext As String = "", _
                                 Optional ByVal removeNumExtension As Boolean = False)
        ' Examples: "part.prt.3" with removeNumExtension gives the name "part.prt" and ext "prt".
        ' Without the flag it gives "part.prt.3" and "3". The returned name keeps its last
        ' extension.
        fileNameWithOutNumExtension = fileName
        Dim tmpFileName As String
        tmpFileName = fileName
        ext = System.IO.Path.GetExtension(tmpFileName)

        ' A name with no extension returns an empty ext and the full name. Leaving here also keeps
        ' Substring(1) from running on an empty string, where it would throw.
        If String.IsNullOrEmpty(ext) Then
            Exit Sub
        End If

        If removeNumExtension Then
            ' IsNumeric takes the leading dot, so ".3" counts as numeric.
            If IsNumeric(ext) Then
                tmpFileName = System.IO.Path.GetFileNameWithoutExtension(fileName)
                ' The numeric part is only dropped when a dot remains after position 0. "file.1"
                ' therefore keeps the name "file.1" and ext "1".
                If tmpFileName.IndexOf(".") > 0 Then
                    fileNameWithOutNumExtension = tmpFileName
                    ext = System.IO.Path.GetExtension(tmpFileName)
                End If
            End If
        End If

        ' This strips the leading dot that GetExtension returns.
        ext = ext.Substring(1)
    End Sub

End Module

'文档管理常量定义-------------------------------------------------------------
Module DMConst
    '名称长度限制
    Public Const cstDMNameLength As Integer = 256
    '描述长度限制
    Public Const cstDMDescLength As Integer = 256
    '文件夹命名限制  20080713
    Public Const cstDMFolderReg As String = "[\\/\*\?<>\|'""]+"
    ''' <summary>
    ''' A CAD type number from SupportedCADs indexes this array, with 0 as "All CADs". Each
    ''' LoadResString call is given an English fallback text.
    ''' </summary>
    Public cstCaxDocType() As String = {LoadResString(DM_CAX_TYPE_ALL, "All CADs"), _
                                        LoadResString(DM_CAX_TYPE_MDB, "Mechanical Desktop"), _
                                        LoadResString(DM_CAX_TYPE_PEC, "Pro/ENGINEER Creo"), _
                                        LoadResString(DM_CAX_TYPE_SW, "SolidWorks")}
    ''' <summary>
    ''' This array matches cstCaxDocType except for the third label.
    ''' </summary>
    Public cstCaxDocType2() As String = {LoadResString(DM_CAX_TYPE_ALL, "All CADs"), _
                                        LoadResString(DM_CAX_TYPE_MDB, "Mechanical Desktop"), _
                                        LoadResString(DM_CAX_TYPE_PEC, "Pro/ENGINEER"), _
                                        LoadResString(DM_CAX_TYPE_SW, "SolidWorks")}
    '包括所有Pro类型修改
    Public Const cstProFileTypeExts As String = ".prt|.asm|.drw|.frm|.lay|.sec|.dgm|.rep|.mrk|.igs|.des|.stl|.wrl|.set|.vda|.stp|.stl|.obj" + _
                                                "|.PRT|.ASM|.DRW|.FRM|.LAY|.SEC|.DGM|.REP|.MRK|.IGS|.DES|.STL|.WRL|.SET|.VDA|.STP|.STL|.OBJ"
    '文档管理配置信息
    Public g_oDmsetting As New ESDm.DmSetting
    ''' <summary>
    ''' CADEnabled reads this as a comma-separated list of CAD type numbers.
    ''' </summary>
    Public g_sCAX As String
    Public g_iFeature As Integer

    '供外部接口使用
    Public Function SupportedCADs() As String
        ' These Static locals keep their values for the whole process. After the first call, later
        ' login or feature changes are not seen.
        Static SupportedCades As String = ""
        Static bBeenHere As Boolean = False
        If Not bBeenHere Then
            ' With feature 0 or less, the list stays empty, and SupportedCADsStr then returns "".
            If g_newConnState.loginInfo.feature > 0 Then
                '20080110 RoleServer升级
                SupportedCades = g_newConnState.clientInfo.caxAvailable
            End If
            bBeenHere = True
        End If

        SupportedCADs = SupportedCades
    End Function

    Public Function SupportedCADsStr() As String
        Dim tmpStr As String
        Dim idxTmp As Integer
        Dim vCaxArray() As String

        tmpStr = SupportedCADs()
        If tmpStr = "" Then
            SupportedCADsStr = ""
            Exit Function
        End If

        ' Each comma-separated item must be an integer from 0 to 3. Anything else makes CInt or
        ' the array index throw, and this function does not catch it.
        vCaxArray = tmpStr.Split(","c)
        tmpStr = ""
        For idxTmp = 0 To UBound(vCaxArray)
            ' "1,3" builds "Mechanical Desktop,SolidWorks," with the resource defaults, and the
            ' trailing comma is cut off afterwards.
            tmpStr = tmpStr + cstCaxDocType(CInt(vCaxArray(idxTmp))) + ","
        Next

        '去掉字符串尾部','
        SupportedCADsStr = tmpStr.Substring(0, tmpStr.Length() - 1)
    End Function

    Public Function CADEnabled(ByVal caxType As Integer) As Boolean '供其它模块使用
        ' The type number is passed as text to ItemExists, together with g_sCAX and a comma
        ' separator.
        CADEnabled = ItemExists(CStr(caxType), g_sCAX, ",")
    End Function

End Module
