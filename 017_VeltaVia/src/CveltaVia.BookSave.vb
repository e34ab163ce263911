' Saves a workbook by name from inside Excel and picks a save file through a dialog. BookSave_
' looks the workbook up in m_oBooks, makes it the active book, and then branches on its BookType.
' Temporary books pass through a save-choice dialog, a lock check, TmpSave_, rights registration
' for new books, and then either a close or a caption refresh. Case books are passed to CaseSave_.
' SaveLocal picks a file filter from a format code and the Excel version, then returns the path
' chosen in the file dialog.
Option Compare Text
Option Explicit On
Imports CLDBCommon.DBCaptionConst
Imports ESClientReturn.ParameterSet
Imports ESCore.ModErrors
Imports ESMbCore.MbControl
Imports ESCore.CommControl
Imports ESClientReturn.CommonReturn
Imports CLDBCommon
Imports VeltaVia.DBEventControl
Imports ESClientReturn.ReturnValues
Imports ESCore
Imports ESCore.ModVars
Imports VeltaVia.CaseEventControl
Imports VeltaVia.ModuleControl
Imports VeltaVia.ExcelEvent
Imports ESCore.ModApp
Imports ESCore.ModFile
Imports ICSharpCode.SharpZipLib.Core
Imports ICSharpCode.SharpZipLib.Zip
Imports ESBarcode
Imports ESPrinter
Imports ESCore.ModEnvironment
Imports ADODB
Imports VeltaVia.WordEvent
Imports ESSignPad.SignPadControl
Imports ESCore.LogHelper
Imports DBMainFormBind.mModule
Imports ESCrypto
Imports ESClientServerBind.BindMain

Partial Public Class CveltaVia

    '--------------------
    ' 04.私有字段
    '--------------------

#Region "04.私有事件"


    ''' <summary>
    ''' 执行保存时间下的具体保存事项
    ''' </summary>
    ''' <param name="fileName"></param>
    ''' <remarks></remarks>
    Private Sub BookSave_(ByVal fileName As String, ByVal thenClose As Boolean, Optional ByRef cancel As Boolean = False)
        ' This starts False so that if GBSelect throws, the Finally block does not call
        ' SetUiEnabled(True).
        Dim bEnabled As Boolean = False
        Dim bGBSelect As Boolean
        Try
            ' The Boolean returned here decides whether the Finally block re-enables the UI.
            bEnabled = g_oOperator.GBSelect(False)
            Dim xlBook As XlBook

            ' This may be Nothing when no open book has this name; that case is handled only after
            ' the close prompt below.
            xlBook = m_oBooks.Item(fileName)
            ' The book is activated only when it is not already m_oActBook, so the later steps act
            ' on the book being saved.
            If xlBook IsNot Nothing AndAlso Not Object.Equals(m_oActBook, xlBook) Then
                ActiveBook_(xlBook.FullName, xlBook.FileName, False)
            End If
            ' This is True when no book was found or its BookType is zero or below; for a close
            ' request, the user is asked whether to close without a real save.
            bGBSelect = Not (xlBook IsNot Nothing AndAlso xlBook.BookType > 0)
            If bGBSelect Then
                If thenClose Then
                    ' m_bShowDialog is held True only while the question dialog is open.
                    m_bShowDialog = True
                    If EchoQuestionInExcel(LoadResString(gc_IDS_QUESTION_SAVE_REVERT, gc_bTRUE), MessageBoxButtons.YesNo, MessageBoxDefaultButton.Button2) _
                       .Equals(Windows.Forms.DialogResult.Yes) Then
                        Me.CloseBook(fileName, True, False, False, "")
                    End If
                    m_bShowDialog = False
                End If
            End If

            If xlBook Is Nothing Then
                ' 如果没有任何一个工作簿
                Exit Sub
            End If

            ' Temporary books and case books have their own save paths; any other type does
            ' nothing.
            Select Case xlBook.BookType
                Case CESEnum_BookType.BkTmp
                    Dim oTmpBook As XlTmpBook
                    oTmpBook = DirectCast(xlBook, XlTmpBook)
                    ' 临时簿
                    Dim sRtName As String
                    Dim bNeedSave As Boolean
                    sRtName = oTmpBook.RtName
                    bNeedSave = oTmpBook.NeedSave

                    Dim sTmpName As String
                    Dim bIsSave As Boolean, bDM As Boolean
                    Dim sNote As String
                    Dim eSaveChoice As Enum_ESCBase.CESEnum_SaveChoice
                    Dim eFileFormat As CESEnum_fileFormat


                    sTmpName = ""
                    sNote = g_oOperator.NtHost
                    eFileFormat = xlBook.FileFormat
                    m_bShowDialog = True
                    ' The user's decision comes back in eSaveChoice, and sTmpName, sNote, bDM and
                    ' eFileFormat are then passed on to TmpSave_.
                    CMControl.TmpSaveChoice(sRtName, bNeedSave,
                                  AppInstance.XlVersion,
                                  sNote, bIsSave, sTmpName,
                                  bDM, eFileFormat, eSaveChoice)
                    m_bShowDialog = False
                    Select Case eSaveChoice
                        Case Enum_ESCBase.CESEnum_SaveChoice.eChoiceSave
                            ' 保存临时卷的内容
                            If g_oOperator.GBSelect Then
                                EchoMsgInExcel(LoadResString(gc_IDS_BOOK_SELECT_NOT_SAVE),
                                         MessageBoxIcon.Exclamation)
                                Exit Sub
                            End If

                            Dim sUser As String, bAuth As Boolean
                            Dim sWarn As String

                            sUser = ""
                            bAuth = False

                            ' A True result blocks the save; the warning is built from parts. If
                            ' bAuth is set, two resource messages are added, and a non-empty sUser
                            ' adds error 24573 naming that user. For example, sUser "abc" with
                            ' bAuth False shows only that error text.
                            If g_oOperator.TmpAuth(sUser, bAuth) Then
                                sWarn = ""
                                If bAuth Then
                                    sWarn = LoadResString(gc_IDS_BOOK_NOT_PREVIEW_CHANGE, gc_bTRUE)
                                    sWarn &= LoadResString(gc_IDS_TMP_AUTH_FAIL_FAIL, gc_bTRUE)
                                End If
                                If Len(sUser) > 0 Then
                                    sWarn &= ErrorControl.ErrMsg(24573, sUser)
                                End If
                                EchoMsgInExcel(sWarn, MessageBoxIcon.Exclamation)
                                Exit Sub
                            End If

                            ' 以临时簿ID为文件名保存文件
                            bIsSave = TmpSave_(sTmpName, sNote, eFileFormat, "", "", True, bDM, cancel)

                            ' bIsSave now holds the TmpSave_ result, not the dialog's value. A new
                            ' temporary book registers its rights only after a successful save,
                            ' and clearing IsNew stops later saves from registering again.
                            If oTmpBook.IsNew Then
                                ' 上传临时权利，并注册临时权利
                                If bIsSave Then
                                    TmpAuth(xlBook.RtId, xlBook.RtName)
                                    oTmpBook.IsNew = False
                                End If
                            End If

                            If thenClose Then
                                ' A failed save asks whether to close anyway and always exits; a
                                ' successful save closes the book straight away.
                                If Not bIsSave Then
                                    If EchoQuestionInExcel(LoadResString(gc_IDS_FILE_IS_NOT_SAVE, gc_bTRUE), MessageBoxButtons.YesNo, MessageBoxDefaultButton.Button2) _
                                       .Equals(Windows.Forms.DialogResult.Yes) Then
                                        Me.CloseBook(oTmpBook.FullName, True, False, False, "")
                                    End If
                                    Exit Sub
                                Else
                                    Me.CloseBook(oTmpBook.FullName, True, False, False, "")
                                End If
                            Else
                                ' When the book stays open, only a successful save refreshes the
                                ' window caption.
                                If bIsSave Then
                                    g_oOperator.SetCaption(BookCaption_(oTmpBook.BookType, oTmpBook.RtName, False, False, False), True)
                                End If
                            End If

                        Case Enum_ESCBase.CESEnum_SaveChoice.eChoiceCancel
                            ' cancel lets the caller abort whatever triggered the save, such as
                            ' closing the book.
                            cancel = True
                            Exit Sub
                        Case Enum_ESCBase.CESEnum_SaveChoice.eChoiceClose
                            Me.CloseBook(oTmpBook.FullName, True, False, False, "")
                            Exit Sub
                    End Select
                Case CESEnum_BookType.BkCase
                    ' Case books keep the caller's thenClose and cancel, so CaseSave_ decides
                    ' about closing and cancelling.
                    CaseSave_(thenClose, True, False, True, False, cancel)
                Case Else
            End Select
            Exit Sub
        Catch ex As Exception
            ' Any exception cancels the operation and shows its message, so the caller does not go
            ' on as if the save succeeded.
            cancel = True
            EchoMsgInExcel(ex.Message, MessageBoxIcon.Exclamation)
            Exit Sub
        Finally
            If bEnabled Then
                g_oOperator.SetUiEnabled(True)
            End If
        End Try
    End Sub


    ''' <summary>
    ''' This registers rights for a temporary book through CMControl.TmpProp, using the fixed mode
    ''' value 2.
    ''' </summary>
    Private Sub TmpAuth(ByVal rtId As String, ByVal rtName As String)
        CMControl.TmpProp(rtId, rtName, 2)
    End Sub

    ''' <summary>
    ''' Format 0 uses the Excel filter and 3 the 97/95 filter. Format 2 and any other code choose by
    ''' Excel version: for example, 2 with XlVersion 12 gives the 97 filter, and an unknown code
    ''' with version 11 gives the XLS template filter.
    ''' </summary>
    Private Function SaveLocal(ByVal fileFormat As Integer) As String
        Dim sFile As String
        sFile = ""
        Dim sFilter As String
        sFilter = ""
        Select Case fileFormat
            Case 0
                sFilter = LoadResString(gc_IDS_EXCEL_FILE_FILTER)
            Case 2
                If AppInstance.XlVersion <= 11 Then
                    sFilter = LoadResString(gc_IDS_EXCEL_95_FILE_FILTER)
                Else
                    sFilter = LoadResString(gc_IDS_EXCEL_97_FILE_FILTER)
                End If
            Case 3
                sFilter = LoadResString(gc_IDS_EXCEL_97_95_FILE_FILTER)
            Case Else
                If AppInstance.XlVersion <= 11 Then
                    sFilter = LoadResString(gc_IDS_XLS_MODEL_FILE_FILTER)
                Else
                    sFilter = LoadResString(gc_IDS_XLT_MODEL_FILE_FILTER)
                End If
        End Select
        ' The path from the file dialog is returned as is, so the caller must handle a possibly
        ' empty selection.
        sFile = SelectFileDlg(sFilter, False, "")
        SaveLocal = sFile
    End Function

#End Region


End Class
