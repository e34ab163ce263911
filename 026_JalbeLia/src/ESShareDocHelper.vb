' Keeps one share-doc web-service client per case id and forwards the case lifecycle to it.
' UseShareDoc loads the setting from the repository the first time it is needed. OnCaseOpen
' creates a client, opens it against the configured server URL and registers it under rcId. The
' open-end, save and close methods then look the client up by rcId and forward the event. Close
' also removes the entry. The dictionary is shared state: open, save-end and close take
' m_instancesLock, and save-end may run on a thread-pool thread through AsynOnCaseSaveEnd.
Imports ESCore3.Model.Repository
Imports ESCore3.Model.Entity

Public Class ESShareDocHelper
    ''' <summary>
    ''' The key is the case id and each key has at most one client. An entry is added only after the
    ''' client's OnCaseOpen returned True.
    ''' </summary>
    Private m_dInstances As New Dictionary(Of String, ESShareDocWsClient)
    Private m_shareDocSetting As ESShareDocSetting
    Private ReadOnly m_instancesLock As New Object()

    Public Function UseShareDoc() As Boolean
        ' The setting is cached after the first non-Nothing load. If the repository returns
        ' Nothing, nothing is cached, so the next call queries again.
        If m_shareDocSetting Is Nothing Then
            Dim repo As New ESSysSettingRepo()
            repo.Connect(AppState.ConnState, "", "")
            m_shareDocSetting = repo.GetShareDocSetting()
            If m_shareDocSetting Is Nothing Then
                Return False
            End If
        End If
        Return m_shareDocSetting.UseShareDoc
    End Function

    Public Function OnCaseOpen(rcId As String, applyUpdStack As PubDelegate.dl_3(Of String, Integer, String)) As Boolean
        Try
            If Not UseShareDoc() Then
                Return False
            End If
            Dim wsClient = New ESShareDocWsClient()
            SyncLock m_instancesLock
                ' When a client is already registered for rcId, it is closed and removed. The
                ' variable then points to that old client, so the new open below runs on it
                ' instead of on the fresh instance.
                If m_dInstances.ContainsKey(rcId) Then
                    '显然有问题
                    wsClient = m_dInstances(rcId)
                    wsClient.OnCaseClose()
                    m_dInstances.Remove(rcId)
                End If
            End SyncLock

            ' The lock is not held during the network open, so other cases can be opened or closed
            ' meanwhile.
            Dim url = m_shareDocSetting.GetShareDocServerUrl(AppState.ConnState)
            If Not wsClient.OnCaseOpen(url, rcId, AppState.ConnState.loginInfo.sesId, AppState.ConnState.loginInfo.authToken, applyUpdStack) Then
                Return False
            End If

            SyncLock m_instancesLock
                ' If another entry for rcId was added between the two locks, Add throws
                ' ArgumentException. The Catch logs it and the method returns False.
                m_dInstances.Add(rcId, wsClient)
            End SyncLock

            Return True
        Catch ex As Exception
            ' Any failure, including one from the repository or the server, is logged and turned
            ' into a False result.
            ESCore3.Public.CesDebug.UnitTest_DEBUG(ex.ToString(), "ces_cax_log.txt", True, "")
        End Try
        Return False
    End Function

    Public Sub OnCaseOpenEnd(rcId As String)
        ' An unknown rcId is ignored; this covers share docs being disabled or the open having
        ' failed.
        If Not m_dInstances.ContainsKey(rcId) Then
            Exit Sub
        End If

        Dim wsClient = m_dInstances(rcId)
        If wsClient Is Nothing Then
            Exit Sub
        End If
        wsClient.OnCaseOpenEnd()
    End Sub

    Public Function OnCaseSaveBegin(rcId As String) As Boolean
        If Not m_dInstances.ContainsKey(rcId) Then
            Return False
        End If
        Dim wsClient = m_dInstances(rcId)
        ' Returns the client's answer, and False when no client is registered for rcId.
        If wsClient.OnCaseSaveBegin() Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub OnCaseSaveCancel(rcId As String)
        If Not m_dInstances.ContainsKey(rcId) Then
            Exit Sub
        End If
        Dim wsClient = m_dInstances(rcId)
        wsClient.OnCaseSaveCancel()
    End Sub

    Private Sub OnCaseSaveEnd(rcId As String, updId As Integer, updStack As String)
        ' The lock is held for the whole client call, so OnCaseClose cannot remove the client
        ' while its save-end is running.
        SyncLock m_instancesLock
            If Not m_dInstances.ContainsKey(rcId) Then
                Exit Sub
            End If
            Dim wsClient = m_dInstances(rcId)
            wsClient.OnCaseSaveEnd(updId, updStack)
        End SyncLock
    End Sub

    Public Sub AsynOnCaseSaveEnd(rcId As String, updId As Integer, updStack As String)
        ' BeginInvoke runs OnCaseSaveEnd on a thread-pool thread and returns at once. There is no
        ' callback and EndInvoke is never called, so the caller sees neither completion nor
        ' exceptions.
        Dim method As New PubDelegate.dl_3(Of String, Integer, String)(AddressOf OnCaseSaveEnd)
        method.BeginInvoke(rcId, updId, updStack, Nothing, Nothing)
    End Sub

    Public Sub OnCaseClose(rcId As String)
        Try
            SyncLock m_instancesLock
                If Not m_dInstances.ContainsKey(rcId) Then
                    Exit Sub
                End If
                Dim wsClient = m_dInstances(rcId)
                If wsClient Is Nothing Then
                    Exit Sub
                End If

                ' The entry is removed only after the client's close returns. If that close
                ' throws, the entry stays and the exception is swallowed.
                wsClient.OnCaseClose()
                m_dInstances.Remove(rcId)
            End SyncLock
        Catch ex As Exception

        End Try

    End Sub
End Class
