Option Explicit On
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


#Region "手写签批"

#End Region
End Module
