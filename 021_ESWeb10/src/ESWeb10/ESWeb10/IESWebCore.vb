' Wraps a handful of back-end calls for the web layer: it loads a user's macro functions and to-do
' menu templates, polls for messages, checks whether a user may create a case, reads a query's
' index description and changes a password. Each method builds its own back-end object from the
' connection it is given and then calls it. On failure it copies the error into m_err and returns
' Nothing, "" or False, so callers should read err after such a result. GetInstance keeps one
' instance per thread, so all calls on a thread share one error holder.
#If Not CLIENT_IN_JS Then
Imports System.Data.SqlClient
Imports CLDBCommon
Imports ESMbCore
Imports ESWeb10.CLCaseInf
Imports ESCal3.CESEnum
Imports ESBP10
Imports GardaLia

Namespace ESWeb10.ESWeb10
Public Class IESWebCore
    <ThreadStatic> Private Shared instance As IESWebCore

    ''' <summary>
    ''' Backs err. Failure paths below write into it, and nothing in this class resets it between
    ''' calls.
    ''' </summary>
    Private m_err As New ESDm.CesError
    Public ReadOnly Property err As ESDm.ICesError
        Get
            Return m_err
        End Get
    End Property

    ''' <summary>
    ''' Created on first call per thread and kept in a thread-static field, so callers on one thread
    ''' use one instance and err reports the last error set on that thread.
    ''' </summary>
    Public Shared Function GetInstance() As IESWebCore
        If instance Is Nothing Then instance = New IESWebCore
        Return instance
    End Function

    Public Function GetMbFuncsOfUser(conn As CESTypeConnState, userId As Integer, forTodoWi As Boolean) As DataMbFuncs
        Dim macroBOSet As New ESMbCore.EsMbFuncs
        macroBOSet.Connect(conn)
        ' On success the connected EsMbFuncs object is handed back inside DataMbFuncs, and Nothing
        ' signals failure.
        If macroBOSet.GetAllOfUser(userId, forTodoWi) = False Then
            m_err.CheckExecIsOk(macroBOSet)
            Return Nothing
        End If
        Return New DataMbFuncs With {.MbFuncs = macroBOSet}
    End Function

    Public Function GetMenuWiTodo(conn As CESTypeConnState, userId As Integer) As DataMbTmpsWiTodo
        Dim mbCore As New ESMbCore.EsMbCore(conn)
        Dim rst As IESRecordset = mbCore.GetMenuMbTmpsWiTodo(userId)
        ' ErrNumber is tested as a Boolean, so any nonzero value counts as an error.
        If mbCore.ErrNumber Then
            m_err.CheckExecIsOk(mbCore)
            Return Nothing
        End If

        Dim res As New DataMbTmpsWiTodo()
        ' Copies the first three columns of each row until eof. An empty recordset yields an empty
        ' list, not Nothing.
        While rst.eof = False
            res.list.Add(New DataMbTmpsWiTodo.DataMbTmpWiTodo(rst.fields(0), rst.fields(1), rst.fields(2)))
            rst.MoveNext()
        End While
        Return res
    End Function

    Public Function GetMessages(conn As CESTypeConnState, userId As Integer, lastQryDate As Date, ByRef hasData As Boolean) As DataMessages
        hasData = False
        Dim res As New DataMessages
        ' Stamped with local time before the query runs, so it is never later than the moment the
        ' query read the data.
        res.lastQryTime = Now

        Dim curRows As Integer = 0

        Dim esc As New cESM
        Dim ret As String = ""
        esc.Connect(conn)
        ' The message payload comes back through ret by reference.
        curRows = esc.GetCurrentMsgNum(userId, lastQryDate, ret)
        If esc.ErrNumber Then
            m_err.CheckExecIsOk(esc)
            Return Nothing
        End If

        ' A successful poll with no new text returns an empty DataMessages with hasData False.
        ' Nothing is returned only on error.
        If Not String.IsNullOrEmpty(ret) Then
            hasData = True
            res.AddItem(ret)
        End If

        Return res
    End Function

    Public Function UserCanNewCase(conn As CESTypeConnState, rtId As String, userId As Integer) As Boolean
        Try
            Dim m_ACMgt As New cACMgr()
            m_ACMgt.Connect(conn)
            Dim errStr As String = ""
            ' errStr is discarded. A denial returns False without touching m_err, so False alone
            ' does not separate a denial from a caught exception.
            Return m_ACMgt.UserCanNewCase(CESEnum_KeyName.KN_RT, rtId, userId, errStr)
        Catch ex As Exception
            m_err.SetError(ex)
            Return False
        End Try
    End Function

    Public Function GetQryIndexDesc(conn As connInfo, qryId As Integer) As String
        Try
            Dim qryMgr As New ESMbCore.ESMbQry()
            qryMgr.Conn(conn.m_stateForEsCore3)
            If qryMgr.GetOne(qryId) = False Then
                m_err.CheckExecIsOk(qryMgr)
                Return ""
            End If
            Return qryMgr.IndexDesc
        Catch ex As Exception
            m_err.SetError(ex)
            Return ""
        End Try
    End Function

    Public Function ChgPwd(connInfo As connInfo, oldPwd As String, newPwd As String) As Boolean
        Dim conn As New CESTypeConnState
        ' The connection is built from the session's server, port and db through the pre-login
        ' helper, replacing the fresh CESTypeConnState created above.
        conn = DBHelper.GetConnBeforeLogin(connInfo.m_stateForEsCore3.server, connInfo.m_stateForEsCore3.port, connInfo.m_stateForEsCore3.db)
        Dim esUserRepo As New ESUserRepo
        esUserRepo.Connect(conn)
        ' The user is identified by the login name stored in the session, not by an id.
        If esUserRepo.ChgPwd(oldPwd, newPwd, connInfo.m_stateForEsCore3.loginInfo.userLogin) = False Then
            m_err.SetError(esUserRepo.ErrNumber, esUserRepo.ErrDescription)
            Return False
        End If
        Return True
    End Function
End Class
End Namespace
#End If
