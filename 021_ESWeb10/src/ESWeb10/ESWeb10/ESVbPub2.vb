Imports ESCalCln10


Namespace ESWeb10.ESWeb10
Partial Public Module ESVbPub2
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public Sub AddLog(ByRef thisConn As connInfo, ByVal funcName As String, ByVal desc As String)
        ' Entries are always tagged with the Web application and the Log type.
        Dim thisLog As New ESLogItem(funcName, desc, CESEnum_AppNo.Web, CESEnum_LogType.Log)
        Dim esLogRepo As New ESLogRepo
        With esLogRepo
            .Connect(thisConn.m_stateForEsCore3)
            .Add(thisLog)
        End With
    End Sub
#End If

End Module
End Namespace
