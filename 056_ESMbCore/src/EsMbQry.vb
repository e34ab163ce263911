' Holds one ES_MbQry record, which is a query id with its condition text and description, and
' reads or replaces that record in the database. Conn connects the object through the base class's
' Connect with the given state. GetOne fills the fields from the row that matches an id. Save
' rewrites the record by deleting any row for QryId and then inserting the current values, all in
' one commit.
Imports ESCore.DataBase
Imports CLDBCommon

''' <summary>
''' [Generated]
''' 需要配置查询记录的索引
''' </summary>
Public Class ESMbQry
    Inherits Bo

    ' 来源于库表ES_MbQry的字段 [Fields sourced from "ES_MbQry"]
    Private m_sQryId As String ' 查询编号 [QryId]
    ''' <summary>
    ''' An empty IndexSpec makes Save delete the record without writing a new one.
    ''' </summary>
    Private m_sIndexSpec As String = "" ' 查询条件SQL [IndexSpec]
    Private m_sIndexDesc As String = "" ' 查询条件描述 [IndexDesc]

    Public Property QryId() As String
        Get
            Return (m_sQryId)
        End Get
        Set(ByVal Value As String)
            m_sQryId = Value
        End Set
    End Property
    Public Property IndexSpec() As String
        Get
            Return (m_sIndexSpec)
        End Get
        Set(ByVal Value As String)
            m_sIndexSpec = Value
        End Set
    End Property
    Public Property IndexDesc() As String
        Get
            Return (m_sIndexDesc)
        End Get
        Set(ByVal Value As String)
            m_sIndexDesc = Value
        End Set
    End Property

    ' 不来源于库表ES_MbQry的字段等属性 [Fields Not sourced from "ES_MbQry"]

    ''' <summary>
    ''' 获取表的信息，并显示在TextBox控件中
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Sub Conn(ByVal connState As CESTypeConnState)
        ' 连接数据库 [Connect to DataBase]
        MyBase.Connect(connState, "")
    End Sub

    ''' <summary>
    ''' 保存数据
    ''' 1、检查必输字段
    ''' 2、调用AddLog保存数据变更日志
    ''' 3、保存数据库记录
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Save() As Boolean
        Try
            m_err.Reset()

            Dim oParams As CLDBCommon.cESParams
            oParams = New CLDBCommon.cESParams()
            oParams.SetText(0, "QryId", QryId)
            ' Because Save deletes and then inserts, it replaces the row whatever it held before,
            ' so it serves as both insert and update keyed on QryId.
            If Not m_oDba.DeleteTable("ES_MbQry", oParams) Then
                Throw New Exception(m_oDba.errDescription)
            End If

            ' When IndexSpec is empty, for example after a condition is cleared, only the delete
            ' runs, and the commit removes the record.
            If m_sIndexSpec <> "" Then
                Dim iIndex As Integer
                iIndex = -1
                Dim oInsParams As New CLDBCommon.cESParams()
                With oInsParams
                    iIndex += 1 : .SetText(iIndex, "QryId", m_sQryId)
                    iIndex += 1 : .SetText(iIndex, "IndexSpec", m_sIndexSpec)
                    iIndex += 1 : .SetText(iIndex, "IndexDesc", m_sIndexDesc)
                End With
                If Not m_oDba.InsertTable("ES_MbQry", oInsParams) Then
                    Throw New Exception(m_oDba.errDescription)
                End If
            End If

            ' The delete and the insert become permanent together in this commit. Any failure
            ' before this point throws and is recorded as error -1.
            If Not m_oDba.CommitTrans() Then
                Throw New Exception(m_oDba.errDescription)
            End If

            Return (True)
        Catch ex As Exception
            m_err.SetError(ex, -1)
        End Try

        Return (False)
    End Function

    Public Function GetOne(ByVal qryId As String) As Boolean
        Try
            m_err.Reset()

            Dim oParams As New CLDBCommon.cESParams()
            oParams.SetText(0, "QryId", qryId)
            Dim rs As CLDBCommon.IESRecordset = m_oDba.SelectTable("ES_MbQry", "*", oParams, "", "")
            ' An id that is not found still counts as success and leaves the current field values
            ' unchanged, so the result alone does not tell a hit from a miss.
            If rs.rowCount = 0 Then
                Return (True)
            End If

            ' Only the current (first) row of the recordset is read.
            m_sQryId = rs.fields("QryId").ToString()
            m_sIndexSpec = rs.fields("IndexSpec").ToString()
            m_sIndexDesc = rs.fields("IndexDesc").ToString()

            Return (True)
        Catch ex As Exception
            m_err.SetError(ex, -1)
        End Try

        Return (False)
    End Function

End Class
