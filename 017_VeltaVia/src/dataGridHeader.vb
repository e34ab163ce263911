' Finds the control columns of a grid recordset and reports which columns a grid should hide.
' Option Compare Text makes the Select Case name matching below case-insensitive, so a field named
' RCID still fills rcId. Init zeroes every position. GetHiddenCols then records the 1-based
' position of each known control field when bHead is True, and returns the comma-separated
' positions of all columns to hide.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Windows.Forms
Imports System.Drawing.Printing
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports ESSir
Imports [Shared]
Imports CLDBCommon
Imports ESBASE.Constants
Imports ADODB
Public Structure dataGridHeader
    ''' <summary>
    ''' Each field holds the 1-based column position of the recordset field with the same name, or 0
    ''' when that field was not found; these are column indexes, not field values.
    ''' </summary>
    Dim rcId, lstFiller, wiId, lockState, dlDate, state1, canUpdate As Integer
    Dim CanDelete As Integer
    Dim canExport As Integer
    Dim canPrint As Integer
    Dim isFirst As Integer
    Dim noticeState As Integer
    Dim canLock, canUnlock, lockDeleteState As Integer
    Dim Rn As Integer
    Dim Cn As Integer

    Dim canWatchWfProc As Integer
    Dim canPrintDeal As Integer
    Dim canPrintRead As Integer
    Dim read As Integer
    Dim tId As Integer

    Dim canReturn As Integer
    Dim saveRetData As Integer
    ''' <summary>
    ''' Resets every position to 0, because GetHiddenCols never clears a position whose field is
    ''' absent, so a reused structure would otherwise keep stale indexes.
    ''' </summary>
    Friend Sub Init()
        rcId = 0 : lstFiller = 0 : wiId = 0 : lockState = 0 : lockDeleteState = 0
        dlDate = 0
        state1 = 0
        canUpdate = 0 : CanDelete = 0 : canExport = 0 : canPrint = 0 : isFirst = 0 : noticeState = 0
        canLock = 0 : canUnlock = 0 : Rn = 0 : Cn = 0 : canWatchWfProc = 0 : canPrintDeal = 0 : canPrintRead = 0
        read = 0 : tId = 0 : canReturn = 0 : saveRetData = 0
    End Sub

    ''' <summary>
    ''' hiddenCols is an extra list of field names, each wrapped in single quotes, such as
    ''' 'Memo','Remark'. With bHead False the positions are left unchanged and only the hidden list
    ''' is built.
    ''' </summary>
    Friend Function GetHiddenCols(ByRef rs As CLDBCommon.IESRecordset, Optional ByVal hiddenCols As String = "", Optional ByVal bHead As Boolean = True) As String
        Dim isHidden As Boolean
        Dim nFieldCount As Integer
        Dim i As Integer

        nFieldCount = rs.fieldCount

        GetHiddenCols = ""
        ' i is 1-based while fieldName takes a 0-based index, so the field at index 0 is reported
        ' as column 1; a recordset with no fields returns an empty string.
        For i = 1 To nFieldCount
            isHidden = False

            Select Case rs.fieldName(i - 1)
                ' The single-line If guards only the position assignment; isHidden on the next
                ' line is set whatever bHead is, so every known control field is hidden.
                Case "rcId" : If bHead = True Then rcId = i
                    isHidden = True

                Case "lstFiller" : If bHead = True Then lstFiller = i
                    isHidden = True

                Case "wiId" : If bHead = True Then wiId = i
                    isHidden = True

                Case "lockState" : If bHead = True Then lockState = i
                    isHidden = True

                Case "dlDate" : If bHead = True Then dlDate = i
                    isHidden = True

                Case "state1" : If bHead = True Then state1 = i
                    isHidden = True

                Case "canUpdate" : If bHead = True Then canUpdate = i
                    isHidden = True
                Case "CanDelete" : If bHead = True Then CanDelete = i
                    isHidden = True
                Case "canExport" : If bHead = True Then canExport = i
                    isHidden = True
                Case "canPrint" : If bHead = True Then canPrint = i
                    isHidden = True

                Case "isFirst" : If bHead = True Then isFirst = i
                    isHidden = True
                Case "noticeState" : If bHead = True Then noticeState = i
                    isHidden = True

                Case "canLock" : If bHead = True Then canLock = i
                    isHidden = True
                Case "canUnlock" : If bHead = True Then canUnlock = i
                    isHidden = True
                ' These fields are hidden but no position is kept for them.
                Case "pubFlag"
                    isHidden = True
                Case "dlSource"
                    isHidden = True
                Case "innerId"
                    isHidden = True
                Case "rwNeedRead"  '2014.04.18由于数据库删除没有及时更新
                    isHidden = True

                Case "Rn" : If bHead = True Then Rn = i
                    isHidden = True
                Case "Cn" : If bHead = True Then Cn = i
                    isHidden = True

                Case "lockDeleteState" : If bHead = True Then lockDeleteState = i
                    isHidden = True

                Case "canWatchWfProc" : If bHead = True Then canWatchWfProc = i
                    isHidden = True

                Case "canPrintDeal" : If bHead = True Then canPrintDeal = i
                    isHidden = True

                Case "canPrintRead" : If bHead = True Then canPrintRead = i
                    isHidden = True

                Case "read" : If bHead = True Then read = i
                    isHidden = True

                Case "tId" : If bHead = True Then tId = i
                    isHidden = True

                Case "canReturn" : If bHead = True Then canReturn = i
                    isHidden = True
                Case "saveRetData" : If bHead = True Then saveRetData = i

                    isHidden = True
                Case Else
                    ' Quoting the name stops partial matches, so a field Memo is not hidden by
                    ' 'Memo2', and CompareMethod.Text ignores case. For example, a listed field
                    ' Memo at index 3 adds column 4.
                    If InStr(1, hiddenCols, "'" & rs.fieldName(i - 1) & "'", CompareMethod.Text) > 0 Then
                        isHidden = True
                    End If

            End Select

            ' Each hidden position is handed to AppItemToList with a comma separator, building the
            ' function's return value in column order.
            If isHidden = True Then
                Call AppItemToList((CStr(i)), GetHiddenCols, ",", False)
            End If
        Next i
    End Function
End Structure
