' Records an Operation-type log item tagged with the EsGv application number, reached from a
' connInfo by forwarding its ESCore3 connection state to a private overload.
Imports CLDBCommon
Imports ESCore3

Namespace ESWeb10.ESWeb10

Partial Public Module ESVbPub2

    Public Sub AddLog(ByRef thisConn As connInfo, ByVal funcName As String, ByVal desc As String)
        AddLog(thisConn.m_stateForEsCore3, funcName, desc)
    End Sub
    Private Sub AddLog(ByRef connStateForEsCore3 As CESTypeConnState, ByVal funcName As String, ByVal desc As String)
        ' A new item and repository are built on every call, so nothing is kept between log
        ' entries.
        Dim log As New ESLogItem(funcName, desc, CESEnum_AppNo.EsGv, CESEnum_LogType.Operation, "")
        Dim logOP As New ESLogRepo
        logOP.Connect(connStateForEsCore3, "", "")
        logOP.Add(log, Nothing)
    End Sub
End Module
End Namespace
