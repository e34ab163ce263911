' Handles the template-specific actions on the active workbook: defining fields, saving the
' template, storing its embedded pictures, syncing field ranges after a definition, and creating
' or opening templates. DefineFlds gets a field string from g_oOperator and may first save through
' TmpSave_. It then runs the CMControl dialog and finishes through SyncFldRng_2_book. TmpSave_
' saves the file through g_oOperator and stores it through g_oEMnew, optionally with pictures
' (TmpSave_TmpPic) and CSS in a cTmpRepo. TmpNew and TmpOpen show CMControl dialogs with
' m_bShowDialog raised and hand the chosen file to TmpOpen_.
Option Compare Text

Imports System.Data.SqlClient
Imports System.Text
Imports CLDBCommon.cESParams


Imports CLDBCommon
Imports ESCore3
Imports ADODB
Imports ESFpCore
Imports PribeVo
Imports ESBarcodeNet
Imports System.ComponentModel
Imports ESSignPad
Imports Microsoft.VisualBasic.CompilerServices
Partial Public Class CveltaVia
#Region "处理当前模板的函数"

    ''' <summary>
    ''' 定义当前模板字段
    ''' </summary>
    Private Sub DefineFlds(Optional ByVal simple As Boolean = True)

        ' Only a template book is handled; with no active book or another book type the sub
        ' returns without error.
        If m_oActBook Is Nothing OrElse m_oActBook.BookType <> CESEnum_BookType.BkTmp Then
            Exit Sub
        End If

        ' Every error from here on, including the RaiseError calls below, lands in ErrorHandler
        ' and is shown against the Excel window instead of reaching the caller.
        On Error GoTo ErrorHandler

        Dim fldStr As String
        Dim rtt As Integer, rtName As String
        Dim thisRt As XlTmpBook
        Dim lateArgs() As Object = {simple}
        Dim copyBack() As Boolean = {True}
        ' simple is passed by reference to the late-bound member, and copyBack lets any value the
        ' callee writes flow back into simple.
        fldStr = CStr(NewLateBinding.LateGet(g_oOperator, Nothing, EncodedStrings.GetString(348976), lateArgs, Nothing, Nothing, copyBack))
        If copyBack(0) Then simple = CBool(lateArgs(0))
        ' A marker text is stripped case-insensitively; if nothing is left, error 24500 is raised.
        fldStr = Replace(fldStr, EncodedStrings.GetString(349008), "", 1, -1, CompareMethod.Text)
        If fldStr = "" Then
            RaiseError(24500, "")
        End If

        thisRt = CType(m_oActBook, XlTmpBook)
        Dim needSave As Boolean, reClassId As String, reClassType As String
        reClassId = ""
        reClassType = ""
        ' BeforeDefFlds can veto the definition and reports by reference whether a save is needed
        ' first and with which class id and type.
        If Not (thisRt.BeforeDefFlds(needSave, reClassId, reClassType)) Then
            Exit Sub
        End If
        If needSave Then
            ' reClassId and reClassType land in the dtSheet and fldRng positions of TmpSave_, and
            ' the empty shXml makes TmpSave_ fetch the XML itself; a failed save aborts the
            ' definition.
            If Not TmpSave_("", "", thisRt.FileFormat, reClassId, reClassType) Then Exit Sub
        End If

        Dim selFldType As String
        selFldType = ""
        ' Defining over a selection that already holds fields raises error 24501 with the field
        ' type found.
        If thisRt.SelectionHasFlds(selFldType) Then
            RaiseError(24501, "", selFldType)
        End If

        rtName = m_oActBook.RtId

        m_bShowDialog = True
        rtt = CMControl.DefineFlds(rtName, thisRt.RtName, fldStr, simple)
        m_bShowDialog = False
        ' A positive result marks the template dirty and is passed on as rttId; otherwise nothing
        ' further is done.
        If rtt > 0 Then
            thisRt.NeedSave = True
            SyncFldRng_2_book(rtt)
        End If
        Exit Sub
ErrorHandler:
        EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, EncodedStrings.GetString(349014), True)
    End Sub


    ''' <summary>
    ''' 执行保存模板操作
    ''' </summary>
    ''' <param name="shXml">如果是文本模板，则需要传xml结构的返回值</param>
    ''' <returns>true or false</returns>
    Private Function TmpSave_(Optional ByVal fileName As String = "", _
                              Optional ByVal shXml As String = "", _
                              Optional ByVal xlFileFormat As CESEnum_fileFormat = CESEnum_fileFormat.Xls, _
                              Optional ByVal dtSheet As String = "", _
                              Optional ByVal fldRng As String = "", _
                              Optional ByVal manualSave As Boolean = False, _
                              Optional ByVal makeWeb As Boolean = False, _
                              Optional ByRef cancel As Boolean = False) As Boolean
        ' A missing or non-template book counts as a successful save, so callers such as
        ' DefineFlds carry on.
        If m_oActBook Is Nothing OrElse m_oActBook.BookType <> CESEnum_BookType.BkTmp Then
            TmpSave_ = True
            Exit Function
        End If
        ' ErrorHandler1 reports the error, resets a g_oOperator property to False and resumes at
        ' ErrorHandler, so the function returns whatever result was set before the error.
        On Error GoTo ErrorHandler1
        BeginShowMsg(ResourceControl.LoadResString(EncodedStrings.GetString(349038)))
        ' When the caller passes no XML, it is read from a g_oOperator property.
        If Len(shXml) = 0 Then
            shXml = CStr(CallByName(g_oOperator, EncodedStrings.GetString(349054), CallType.Get))
        End If

        Dim newFile As String, savePath As String, thisRt As XlTmpBook
        Dim TmpData As cTmpRepo
        '此参数存储前一个文件名，用以跟新目录中名字
        Dim newFileName As String = ""

        newFile = fileName
        savePath = ""

        ' The arguments are a session work path built from workDir and sesId, newFile, savePath,
        ' newFileName, an omitted argument and the format; only the second, third, fourth and
        ' sixth are read back.
        Dim saveArgs() As Object = {g_newConnState.loginInfo.workDir & EncodedStrings.GetString(349094) & g_newConnState.loginInfo.sesId, newFile, savePath, newFileName, System.Reflection.Missing.Value, xlFileFormat}
        Dim saveCopyBack() As Boolean = {False, True, True, True, False, True}
        Dim saved As Object = NewLateBinding.LateGet(g_oOperator, Nothing, EncodedStrings.GetString(349074), saveArgs, Nothing, Nothing, saveCopyBack)
        If saveCopyBack(1) Then newFile = CStr(saveArgs(1))
        If saveCopyBack(2) Then savePath = CStr(saveArgs(2))
        If saveCopyBack(3) Then newFileName = CStr(saveArgs(3))
        If saveCopyBack(5) Then xlFileFormat = CType(saveArgs(5), CESEnum_fileFormat)

        ' A false save result skips all remaining work, and the function returns False.
        If Not saved Then
        Else
            ' Differing names mean the file now has a new name: the book collection is rekeyed
            ' from the old name to the new one, cancel is raised for the caller and the book is no
            ' longer treated as new.
            If newFile <> newFileName Then
                cancel = True
                m_oBooks.ChgKey(newFileName, newFile)
                If Not m_oActBook Is Nothing Then
                    m_oActBook.IsNewFile = False
                End If
            End If

            m_oActBook.FileFormat = xlFileFormat

            thisRt = CType(m_oActBook, XlTmpBook)

            Dim RtId As String, needSync As Boolean
            RtId = thisRt.RtId
            ' A supplied dtSheet always forces a sync; otherwise the template decides through
            ' DtFldRngChanged.
            If Len(dtSheet) > 0 Then
                needSync = True
            Else
                needSync = thisRt.DtFldRngChanged(dtSheet, fldRng)
            End If

            ' Pictures are stored before g_oEMnew.TmpSave saves the template itself.
            If makeWeb Then
                TmpSave_TmpPic(RtId, g_newConnState.loginInfo.workDir & EncodedStrings.GetString(349100) & g_newConnState.loginInfo.sesId)
            End If
            If Not g_oEMnew.TmpSave(RtId, newFile, shXml, dtSheet, fldRng, xlFileFormat) Then
                Err.Raise(g_oEMnew.ErrNumber, , g_oEMnew.ErrDescription)
            End If

            ' The dirty flag is cleared only after g_oEMnew.TmpSave succeeds.
            thisRt.NeedSave = False
            If needSync Then
                SyncFldRng_2_book()
            End If

            ' From here on the result stays True even if a later step raises, because the handler
            ' does not reset it.
            TmpSave_ = True
            TmpData = New cTmpRepo

            TmpData.Connect(g_newConnState, "", "")

            ' The makeWeb property is written to the repository only for manual saves.
            If manualSave Then
                If Not TmpData.UpdatePropMakeWeb(RtId, makeWeb) Then
                    Err.Raise(TmpData.ErrNumber, , TmpData.ErrDescription)
                End If
            End If

            If makeWeb Then
                Dim subStr As String, cssXml As String, errMsg As String
                subStr = ""
                errMsg = ""
                ' CSS XML is generated from the template's tables and passed with the sheet XML
                ' and workDir; all five arguments are copied back, including workDir into the
                ' shared login info.
                cssXml = thisRt.Tables.GenerateXML(False, "", "", Nothing)

                Dim cssArgs() As Object = {subStr, shXml, cssXml, g_newConnState.loginInfo.workDir, errMsg}
                Dim cssCopyBack() As Boolean = {True, True, True, True, True}
                Dim cssResult As Object = NewLateBinding.LateGet(g_oOperator, Nothing, EncodedStrings.GetString(349106), cssArgs, Nothing, Nothing, cssCopyBack)
                If cssCopyBack(0) Then subStr = CStr(cssArgs(0))
                If cssCopyBack(1) Then shXml = CStr(cssArgs(1))
                If cssCopyBack(2) Then cssXml = CStr(cssArgs(2))
                If cssCopyBack(3) Then g_newConnState.loginInfo.workDir = CStr(cssArgs(3))
                If cssCopyBack(4) Then errMsg = CStr(cssArgs(4))
                ' A false result is raised as error -1 with the message the callee returned.
                If Not cssResult Then
                    Err.Raise(-1, , errMsg)
                End If

                ' subStr, filled by the late-bound call, is stored as the CSS for RtId.
                If TmpData.SaveCss(RtId, subStr) = False Then
                    Err.Raise(TmpData.ErrNumber, , TmpData.ErrDescription)
                End If
            End If
            thisRt.SavePrintProp()
        End If
' The normal path falls through to this label, and the error path resumes here, so EndShowMsg runs
' on both.
ErrorHandler:
        EndShowMsg()
        Exit Function
ErrorHandler1:
        EndShowMsg()
        EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, Err.Source, True)
        ' Resume Next keeps a failure in the reset call from re-entering the handler.
        On Error Resume Next
        CallByName(g_oOperator, EncodedStrings.GetString(349150), CallType.Let, False)
        Resume ErrorHandler
    End Function

    ''' <summary>
    ''' 保存当前模板图片到服务器数据库
    ''' </summary>
    Private Sub TmpSave_TmpPic(ByVal rtId As String, ByVal tmpPath As String)
        ' Each column describes one picture: rows 0 to 2 build the temporary file name and are
        ' stored as numbers, rows 3 to 6 are stored as integers, and row 7 goes into the list
        ' entry.
        Dim picInfo(7, 0) As Object
        Dim curPic As CLDBCommon.cESParams
        Dim picCount As Integer

        ' -1 means no pictures; it stays so if the extraction call throws or copies nothing back.
        picCount = -1

        curPic = New CLDBCommon.cESParams

        Dim newParam As CLDBCommon.cESParams
        newParam = New CLDBCommon.cESParams()

        Dim picId As Integer, picLen As Integer, newRn As String
        Dim newPath As String, iResutl As Integer
        Dim e As Exception
        Dim rtDba As CLDBCommon.IDBAccessor, rtDba2Local As IDBAccessor, tmpSql As String
        Dim picList As String

        newPath = ""
        picLen = 0
        rtDba = DBHelper.CreateDba(g_newConnState)
        rtDba2Local = DBHelper.CreateDba2Local(g_oEMnew.localConn, "")

        ' An SQL statement runs against the local database with rtId as its only parameter before
        ' any rows are inserted.
        DBHelper.SetCol(newParam, EncodedStrings.GetString(349168), rtId, CLDBCommon.ESDataTypes.cVarChar, False, Nothing, False, -1)
        rtDba2Local.ExecSql(EncodedStrings.GetString(349180), newParam, Nothing, False, Nothing)

        ' Exceptions from the picture extraction are swallowed, and the picCount check below then
        ' decides whether to continue.
        Try
            Dim picArgs() As Object = {tmpPath, picInfo, picCount}
            Dim picCopyBack() As Boolean = {True, True, True}
            NewLateBinding.LateCall(g_oOperator, Nothing, EncodedStrings.GetString(349252), picArgs, Nothing, Nothing, picCopyBack, True)
            If picCopyBack(0) Then tmpPath = CStr(picArgs(0))
            If picCopyBack(1) Then picInfo = CType(picArgs(1), Object(,))
            If picCopyBack(2) Then picCount = CInt(picArgs(2))
        Catch e
        End Try

        If picCount < 0 Then
            Exit Sub
        End If

        picList = ""
        tmpSql = ""
        ' One call reserves picCount + 1 consecutive ids and fills newPath and picLen; with
        ' picCount 2 the pictures get picId, picId + 1 and picId + 2.
        picId = DBHelper.GetSysId_ns(rtDba, CESEnum_SysId.V_P, picCount + 1, newPath, picLen)
        For iResutl = 0 To picCount
            ' The id is formatted with a pattern of picLen repeated characters and appended to
            ' newPath to form the row name.
            newRn = newPath & Format$(picId + iResutl, StrDup(picLen, EncodedStrings.GetString(349276)))

            ' One parameter set is reused for every row, so it is cleared first.
            curPic.Clear()
            DBHelper.SetCol(curPic, EncodedStrings.GetString(349282), newRn, CLDBCommon.ESDataTypes.cVarChar, False, Nothing, False, -1)
            DBHelper.SetCol(curPic, EncodedStrings.GetString(349296), rtId, CLDBCommon.ESDataTypes.cVarChar, False, Nothing, False, -1)
            DBHelper.SetCol(curPic, EncodedStrings.GetString(349308), EncodedStrings.GetString(349328), CLDBCommon.ESDataTypes.cVarChar, False, Nothing, False, -1)
            DBHelper.SetCol(curPic, EncodedStrings.GetString(349340), picInfo(5, iResutl), CLDBCommon.ESDataTypes.cInt, False, Nothing, False, -1)
            DBHelper.SetCol(curPic, EncodedStrings.GetString(349346), picInfo(6, iResutl), CLDBCommon.ESDataTypes.cInt, False, Nothing, False, -1)
            DBHelper.SetCol(curPic, EncodedStrings.GetString(349352), picInfo(3, iResutl), CLDBCommon.ESDataTypes.cInt, False, Nothing, False, -1)
            DBHelper.SetCol(curPic, EncodedStrings.GetString(349358), picInfo(4, iResutl), CLDBCommon.ESDataTypes.cInt, False, Nothing, False, -1)
            DBHelper.SetCol(curPic, EncodedStrings.GetString(349364), picInfo(0, iResutl), CLDBCommon.ESDataTypes.cNumber, False, Nothing, False, -1)
            DBHelper.SetCol(curPic, EncodedStrings.GetString(349372), picInfo(1, iResutl), CLDBCommon.ESDataTypes.cNumber, False, Nothing, False, -1)
            DBHelper.SetCol(curPic, EncodedStrings.GetString(349378), picInfo(2, iResutl), CLDBCommon.ESDataTypes.cNumber, False, Nothing, False, -1)
            DBHelper.SetCol(curPic, EncodedStrings.GetString(349384), 0, CLDBCommon.ESDataTypes.cNumber, False, Nothing, False, -1)
            DBHelper.SetCol(curPic, EncodedStrings.GetString(349398), 1, CLDBCommon.ESDataTypes.cNumber, False, Nothing, False, -1)

            rtDba2Local.InsertTable(EncodedStrings.GetString(349416), curPic, Nothing, Nothing, Nothing)

            ' The temporary image is renamed by copying it to a name built from newRn and then
            ' deleting the original.
            My.Computer.FileSystem.CopyFile(tmpPath & EncodedStrings.GetString(349438) & picInfo(0, iResutl) & EncodedStrings.GetString(349452) & picInfo(1, iResutl) & EncodedStrings.GetString(349458) & picInfo(2, iResutl) & EncodedStrings.GetString(349464), tmpPath & EncodedStrings.GetString(349476) & newRn & EncodedStrings.GetString(349482))
            My.Computer.FileSystem.DeleteFile(tmpPath & EncodedStrings.GetString(349494) & picInfo(0, iResutl) & EncodedStrings.GetString(349508) & picInfo(1, iResutl) & EncodedStrings.GetString(349514) & picInfo(2, iResutl) & EncodedStrings.GetString(349520))
            ' Each entry joins row 0, row 7 and the new name, and is appended to picList with a
            ' separator.
            tmpSql = CStr(picInfo(0, iResutl)) & EncodedStrings.GetString(349532) & CStr(picInfo(7, iResutl)) & EncodedStrings.GetString(349538) & newRn
            AppItemToList(tmpSql, picList, EncodedStrings.GetString(349544), False)
        Next
        ' The whole list is passed to g_oOperator in a single call, after every row and file has
        ' been handled.
        CallByName(g_oOperator, EncodedStrings.GetString(349550), CallType.Method, picList)
    End Sub


    ''' <summary>
    ''' 如果新字段通过界面定义需要同步到相关的data区中
    ''' </summary>
    Private Sub SyncFldRng_2_book(Optional ByVal rttId As Integer = 0)
        Dim thisRt As XlTmpBook

        ' With no active book nothing happens; a non-template book leaves early.
        If Not m_oActBook Is Nothing Then
            If m_oActBook.BookType <> CESEnum_BookType.BkTmp Then
                Exit Sub
            End If
            thisRt = CType(m_oActBook, XlTmpBook)

            ' rttId is 0 when called from TmpSave_, which passes no argument.
            g_oEMnew.refreshTmpTable(thisRt.RtId, rttId)

            ' This sub has no handler, so a failed AfterDefFlds is raised into the caller's
            ' handler, either in DefineFlds or in TmpSave_.
            If Not thisRt.AfterDefFlds(rttId) Then
                Err.Raise(thisRt.ErrNumber, , thisRt.ErrDescription)
            End If
        End If
    End Sub

    ''' <summary>
    ''' 新建模板
    ''' </summary>
    ''' <param name="classId">模板类型</param>
    Public Sub TmpNew(Optional ByVal classId As Integer = 0)
        Dim newFile As String, openCxt As String, openClsId As String
        newFile = ""
        openCxt = ""
        openClsId = ""
        ' The flag is set only while the dialog is shown.
        m_bShowDialog = True
        CMControl.TmpNew(EncodedStrings.GetString(349582), newFile, openCxt, openClsId, AppInstance.XlFileFormat, classId)
        m_bShowDialog = False
        ' An empty file name means the dialog was cancelled, and nothing is opened.
        If newFile = "" Then Exit Sub
        AppInstance.Active(0, 0)
        TmpOpen_(newFile, openCxt, openClsId, True, True)

    End Sub
    ''' <summary>
    ''' 打开模板，打开最近的模板，打开快捷方式指定的模板
    ''' </summary>
    Friend Sub TmpOpen()
        Dim forceNew As Boolean
        Dim openFile As String, openCxt As String, openClsId As String
        Dim lateArgs() As Object
        Dim copyBack() As Boolean

        openFile = ""
        openCxt = ""
        openClsId = ""
        forceNew = False
        m_bShowDialog = True
        ' The dialog fills forceNew, the file, the context and the class id by reference.
        CMControl.TmpOpen(forceNew, openFile, openCxt, openClsId, AppInstance.XlFileFormat)
        m_bShowDialog = False

        ' The recent-fill list and shortcuts are refreshed and copied back even when no file is
        ' chosen.
        lateArgs = New Object() {goUser.RecentFillTmps}
        copyBack = New Boolean() {True}
        NewLateBinding.LateCall(g_oOperator, Nothing, EncodedStrings.GetString(349598), lateArgs, Nothing, Nothing, copyBack, True)
        If copyBack(0) Then goUser.RecentFillTmps = CStr(lateArgs(0))

        lateArgs = New Object() {goUser.ShortCuts}
        copyBack = New Boolean() {True}
        NewLateBinding.LateCall(g_oOperator, Nothing, EncodedStrings.GetString(349634), lateArgs, Nothing, Nothing, copyBack, True)
        If copyBack(0) Then goUser.ShortCuts = CStr(lateArgs(0))

        ' With no file chosen, the recent-design list is refreshed, a client event is fired and
        ' nothing is opened.
        If openFile = "" Then
            lateArgs = New Object() {goUser.RecentDgnTmps}
            copyBack = New Boolean() {True}
            NewLateBinding.LateCall(g_oOperator, Nothing, EncodedStrings.GetString(349666), lateArgs, Nothing, Nothing, copyBack, True)
            If copyBack(0) Then goUser.RecentDgnTmps = CStr(lateArgs(0))

            CallByName(m_ClientEvent, EncodedStrings.GetString(349700), CallType.Method, 1, 0, "", "", False)
            Exit Sub
        End If
        TmpOpen_(openFile, openCxt, openClsId, forceNew, True)
    End Sub
#End Region
End Class
