' Module helpers that set up and close the remote event connection and wrap PubFunc's
' dictionary/string conversions. OpenEventsConnect stores the connection state globally, then
' builds fresh security, core and cache objects that other code reads.
Option Explicit On
Imports System.Runtime.InteropServices
Imports ESBasic
Imports ESBasic.Security
Imports ESBasic.Helpers
Imports ESBasic.Db.Dao
Imports ESBasic.Xml
Imports System.Transactions
Imports ESCommonCtrl
Imports ESDistributeClient
Imports gdb = VeltaVia.gModule
Imports ESEventProvider

Partial Module ModESClient

    ''' <summary>
    ''' 统一的未知错误
    ''' </summary>
    ''' <remarks></remarks>
    Public Const er_UnKnow = "未知错误"

#Region "远程连接"
    ''' <summary>
    ''' 打开一个远程连接
    ''' </summary>
    ''' <param name="conn"></param>
    ''' <remarks></remarks>
    Public Sub OpenEventsConnect(conn As newConnStr)
        ' Stored first; CVbaPub instances created afterwards take their connection from this
        ' state.
        gdb.g_newConnState = conn
        '记录最后一次登录用户的信息

        CESSec.g_oSec = New CESSecurity
        ' The security object gets the app settings before the core object is created.
        CESSec.g_oSec.appSetting = gdb.g_oAppSetting
        g_oES = New CESCore
        g_oES.SecModelStr = "GROUP="
        DaoErrMng.InitNewErrCtns()
        g_oCESCacheProvider = New CCESCacheProvider
    End Sub



    ''' <summary>
    ''' 关闭远程数据库连接
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub closeEventsConnect()
        ' Only the CS version has a connection to close; otherwise the call does nothing.
        If PubModule.gbIsCSVersion Then
            gfrmEnterprise.CloseConnect()
        End If
    End Sub

#End Region


#Region "HASH函数"
    ''' <summary>
    ''' 将一个HAHS变成一个字符串
    ''' </summary>
    ''' <param name="m_hash">需要连接的HASH控件</param>
    ''' <param name="itemSprtr">各项之间的分割符</param>
    ''' <param name="valueSprtr">项与值之间的分割符</param>
    ''' <param name="valueFirst">值在前还是枚举项值在前，默认为True表示 "值"="项"，反之，为 "项"="值" </param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function JoinHash(ByRef m_hash As Dictionary(Of String, String), Optional itemSprtr As String = ",", Optional valueSprtr As String = "=", Optional valueFirst As Boolean = False) As String
        ' Passes all arguments through to PubFunc.JoinHash; TransData calls it with valueFirst
        ' True.
        Return PubFunc.JoinHash(m_hash, itemSprtr, valueSprtr, valueFirst)
    End Function

    Public Function CHG_StringToHashtable(strFlds As String, Optional itemSprtr As String = vbCrLf, Optional valueFirst As Boolean = False) As Dictionary(Of String, String)
        Return PubFunc.CHG_StringToHashtable(strFlds, itemSprtr, valueFirst)
    End Function

#End Region

End Module
