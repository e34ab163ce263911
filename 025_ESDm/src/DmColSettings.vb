' Loads, resets, saves and deletes one user's document-list column settings, held as a collection
' of DmColSetting rows in table ES_DMCOL_SETTING. GetAll reads the user's rows in ORDER_NO order;
' if their count is not nine it deletes them and fills the collection with nine default columns in
' memory only. Save deletes the user's rows through the shared accessor without committing,
' inserts, then commits once. Delete commits by itself only when no accessor is passed in.
Option Strict Off
Option Explicit On 

Imports CLDBCommon
Imports ESCore
Imports ESCore.ErrHandler
Imports ESCore.Converter

Public Class DmColSettings
    Inherits Bos(Of DmColSetting)

    ''' <summary>
    ''' Expected row count per user, matching the nine defaults added in GetAll; for example, 7
    ''' stored rows fail this check and cause a delete and reset.
    ''' </summary>
    Private Const COL_NUM As Integer = 9

    Public Sub New()
        MyBase.New(True, False)
    End Sub
    'constructor
    Public Sub New(ByVal connstate As CESTypeConnState)
        MyClass.New(connstate, "")
    End Sub

    'constructor
    Public Sub New(ByVal connState As CESTypeConnState, ByVal otherDb As String)
        MyBase.New(connState, otherDb, True, False)
    End Sub

    ''' <summary>
    ''' Clears the collection first, so on any failure it may be left empty or partly filled;
    ''' returns False and records the error in m_err.
    ''' </summary>
    Public Overloads Function GetAll(ByVal userId As Integer) As Boolean
        m_err.Reset()
        Try
            Me.Clear()
            Dim oRS As IESRecordset
            Dim oParams As New cESParams
            oParams.SetInt(0, "USER_ID", userId)
            oRS = m_oDba.SelectTable(
                "ES_DMCOL_SETTING", "*", oParams, "ORDER_NO")
            If Not m_err.CheckExecIsOk(m_oDba, Me.ToString) Then
                Return False
            End If

            Dim isReset As Boolean = False
            ' A user with no rows also has rowCount 0, so this path deletes (a no-op) and then
            ' uses defaults.
            If oRS.rowCount <> COL_NUM Then
                If Not Delete(userId) Then
                    Return False
                End If
                isReset = True
            End If

            ' Defaults get ORDER_NO 0 to 8 and show flag 1; they are not written to the table
            ' here, so they persist only if Save is called later.
            If isReset OrElse oRS.eof Then
                Me.Add(New DmColSetting("DOC_NAME", userId, 0, 1))
                Me.Add(New DmColSetting("PATH_NAME", userId, 1, 1))
                Me.Add(New DmColSetting("FILENAME_USER", userId, 2, 1))
                Me.Add(New DmColSetting("CAXDOCTYPE", userId, 3, 1))
                Me.Add(New DmColSetting("STATE", userId, 4, 1))
                Me.Add(New DmColSetting("VERSION", userId, 5, 1))
                Me.Add(New DmColSetting("OPERATE_TIME", userId, 6, 1))
                Me.Add(New DmColSetting("LOCAL_PATH", userId, 7, 1))
                Me.Add(New DmColSetting("CHECKOUT_BY_NAME", userId, 8, 1))
            Else
                Dim oCtrl As DmColSetting = Nothing
                ' Rows arrive sorted by ORDER_NO from the select above, so the collection order
                ' follows the stored column order.
                While Not oRS.eof
                    oCtrl = New DmColSetting
                    oCtrl.SetPropFromRs(oRS)
                    Me.Add(oCtrl)
                    oRS.MoveNext()
                End While
            End If

            Return True
        Catch oEx As System.Runtime.InteropServices.COMException
            m_err.SetError(oEx)
        Catch ex As Exception
            m_err.SetError(kCesErrDmColSettingsFnGetAll, ex.Message, "")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Passing m_oDba to Delete stops it from committing, so the delete and the insert are
    ''' committed together at the CommitTrans below. Delete's return value is not checked here.
    ''' </summary>
    Public Function Save(ByVal userId As Integer) As Boolean
        m_err.Reset()
        Try
            '----------------- deelete first
            Delete(userId, m_oDba)
            '---------------------------------
            Dim oParams As New cESParams
            Dim indx As Integer
            Dim oInfo As DmColSetting
            For i As Integer = 0 To Count - 1
                oInfo = CType(Me(i), DmColSetting)
                ' The index restarts at -1 for each item, so each item's five fields go into slots
                ' 0 to 4 of the same oParams.
                indx = -1
                With oParams
                    indx += 1
                    .SetText(indx, "COL_KEY", oInfo.ColKey)
                    indx += 1
                    .SetInt(indx, "USER_ID", oInfo.UserId)
                    indx += 1
                    .SetInt(indx, "ORDER_NO", oInfo.OrderNo)
                    indx += 1
                    .SetInt(indx, "SHOW_COL", oInfo.ShowCol)
                    indx += 1
                    .SetInt(indx, "Sorting", oInfo.Sorting)
                End With
            Next

            ' On insert failure it returns without calling CommitTrans; CheckExecIsOk copies the
            ' accessor's error into m_err.
            If Not m_oDba.InsertTable("ES_DMCOL_SETTING", oParams) Then
                m_err.CheckExecIsOk(m_oDba, Me.ToString)
                Return False
            End If

            If Not m_oDba.CommitTrans Then
                m_err.CheckExecIsOk(m_oDba, Me.ToString)
                Return False
            End If

            Return True
        Catch oEx As System.Runtime.InteropServices.COMException
            m_err.SetError(oEx)
        Catch ex As Exception
            m_err.SetError(kCesErrDmColSettingsFnSave, ex.Message, "")
        End Try

        Return False
    End Function

    ''' <summary>
    ''' With dba given, the caller owns the transaction and must commit; without it, m_oDba is used
    ''' and committed here.
    ''' </summary>
    Public Function Delete(ByVal userId As Integer, Optional ByRef dba As IDBAccessor = Nothing) As Boolean
        m_err.Reset()
        Try
            Dim useOwnTrans As Boolean = False
            Dim oDba As IDBAccessor
            If Not dba Is Nothing Then
                oDba = dba
            Else
                oDba = m_oDba
                useOwnTrans = True
            End If

            Dim oParams As New cESParams
            oParams.SetInt(0, "USER_ID", userId)
            oDba.DeleteTable(
                "ES_DMCOL_SETTING",
                oParams)
            ' A caller-supplied accessor returns True without committing, leaving the delete
            ' pending in the caller's transaction.
            If Not useOwnTrans Then
                Return True
            End If

            If Not oDba.CommitTrans() Then
                m_err.CheckExecIsOk(oDba, "")
                Return False
            End If
            Return True
        Catch oEx As System.Runtime.InteropServices.COMException
            m_err.SetError(oEx)
        Catch ex As Exception
            m_err.SetError(kCesErrDmColSettingsFnDelete, ex.Message, "")
        End Try

        Return False
    End Function

End Class
