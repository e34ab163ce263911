' Holds the baselines of one repository as DmBaseLine objects. GetAll clears the collection,
' selects every ES_DMBASELINE row with the given repository id and loads each row into a new
' DmBaseLine through SetPropFromRs; failures go to m_err with a False result.
Option Strict Off
Option Explicit On

Imports ESCommonClass.xlsAddInClass
Imports System.Runtime.InteropServices
Imports ESMessage.MSComctlLib
Imports System.Windows.Forms
Imports ESSystemDesign.OrgClass
Imports System.Diagnostics.Debug
Imports CLDBCommon
Imports ESCore
Imports ESCore.ADODB
Imports CLDBCommon.CadPlugin
Imports ESCore.CESEnum
Imports CLDBCommon.CESEnum_DBCallType
Imports ESCore.CCocCreatorClass
Imports ESSystemDesign.CESDBCpy
Imports ESSystemDesign
Imports ESDm

Namespace ESDm
Public Class DmBaseLines
    Inherits Bos(Of DmBaseLine)

#Region "0.1、DmBaseLines类的新建"

    Public Sub New()
        MyBase.New(True)
    End Sub

    Public Sub New(ByVal conn As CESTypeConnState)
        Me.New(conn, "")
    End Sub
    Public Sub New(ByVal conn As CESTypeConnState, ByVal sDbUserName As String)
        MyBase.New(conn, sDbUserName, True)
    End Sub

#End Region


#Region "1.1_2.1获取文档库下所有的基准"
    '%----------------------------------------------------------------------------

    '%功能描述：获取文档库下所有的基准

    '%输出参数：true 成功；False：失败。

    '%         即：Err.Number和Err.Description

    '%输入参数： 
    '             repositoryId：文档库Id

    '%----------------------------------------------------------------------------
    Public Function GetAll(ByVal repositoryId As Integer) As Boolean
        m_err.Reset()
        Try
            ' Cleared first, so each call replaces the previous contents; a failed call leaves the
            ' collection empty or partly filled.
            Me.Clear()
            Dim baseLine As DmBaseLine
            Dim rs As IESRecordset
            Dim params As cESParams
            params = New cESParams
            params.SetInt(0, "REPOSITORY_ID", repositoryId)

            rs = m_oDba.SelectTable("ES_DMBASELINE", "*", params)
            If Not m_err.CheckExecIsOk(m_oDba, Me.ToString()) Then GetAll = False : Exit Function     '出错
            ' A repository without baselines returns True with an empty collection.
            If rs.eof Then GetAll = True : Exit Function       '无记录

            baseLine = Nothing
            Do While Not rs.eof
                ' Each baseline gets this collection's connection state and is filled from the
                ' current row before the cursor advances.
                baseLine = New DmBaseLine(m_oConnState)
                baseLine.SetPropFromRs(rs)
                Me.Add(baseLine)
                rs.MoveNext()
            Loop
            GetAll = True
            Exit Function
        Catch oEx As COMException
            m_err.SetError(oEx)
        Catch ex As Exception
            m_err.SetError(kCesErrDmBaseLinesFnGetAll, ex.Message)
        End Try
        Return False
    End Function

#End Region


End Class
End Namespace
