Imports System.Runtime.InteropServices
Imports Extensibility
Imports Microsoft.Office.Core

''' <summary>
''' The add-in as the host loads it (registered under Software\Microsoft\Office\Excel\Addins\JalbeLia.Connect, which
''' ESClientAuto and the environment monitor look for): it hands the host's application to ConnectBase, offers itself
''' to other programs as the add-in's object (COMAddIn.Object), and relays the ribbon's callbacks.
''' </summary>
<ComVisible(True), ProgId("JalbeLia.Connect")>
Public Class Connect
    Inherits StandardOleMarshalObject
    Implements IDTExtensibility2, IRibbonExtensibility

    Private m_oConnectBase As ConnectBase

    Public Sub OnConnection(Application As Object, ConnectMode As ext_ConnectMode, AddInInst As Object, ByRef custom As Array) Implements IDTExtensibility2.OnConnection
        m_oXl = CType(Application, Microsoft.Office.Interop.Excel.Application)
        AddInInst.Object = Me
        m_oConnectBase = New ConnectBase
        m_oConnectBase.OnConnect()
    End Sub

    Public Sub OnDisconnection(RemoveMode As ext_DisconnectMode, ByRef custom As Array) Implements IDTExtensibility2.OnDisconnection
        m_oConnectBase.OnDisconnect()
        m_oXl = Nothing
    End Sub

    Public Sub OnAddInsUpdate(ByRef custom As Array) Implements IDTExtensibility2.OnAddInsUpdate
    End Sub

    Public Sub OnStartupComplete(ByRef custom As Array) Implements IDTExtensibility2.OnStartupComplete
    End Sub

    Public Sub OnBeginShutdown(ByRef custom As Array) Implements IDTExtensibility2.OnBeginShutdown
    End Sub

    Public Function GetCustomUI(RibbonID As String) As String Implements IRibbonExtensibility.GetCustomUI
        Return CustomUiBuilder.BuildCustomUiXml()
    End Function

    Public Sub Ribbon_Load(ribbonUI As IRibbonUI)
        RibbonController.SetRibbonUi(ribbonUI)
    End Sub

    ''' <summary>A ribbon command goes to the add-in's operator, whose ButtonClick ConnectBase dispatches by the command's
    ''' onAction in CustomUIState (the login, help, about, the dynamic menus, else buttonClick).</summary>
    Public Sub Button_Click(control As IRibbonControl)
        AppState.XlOperator.Click(control.Id)
    End Sub

    ''' <summary>A dynamic menu's items: the recent templates to fill (TopMenu_2) or to open for design (TopMenu_3).</summary>
    Public Function GetContent(control As IRibbonControl) As String
        Return If(control.Id = "TopMenu_3", CustomUiBuilder.GetDesignMenuXml(), CustomUiBuilder.GetReportsMenuXml())
    End Function

    ''' <summary>An item of the dynamic menus, by the callback its node names: the operator's ButtonClick dispatches it.</summary>
    Public Sub newCase_Click(control As IRibbonControl)
        AppState.XlOperator.Click(control.Id)
    End Sub

    Public Sub openTmp_Click(control As IRibbonControl)
        AppState.XlOperator.Click(control.Id)
    End Sub

    ''' <summary>A command's node in the ribbon's state says whether it shows (as buttonClick reads it).</summary>
    Public Function getVisible(control As IRibbonControl) As Boolean
        Dim node As Xml.XmlElement = CustomUIState.getNode(control.Id.Replace("_Shape_", "_").Replace("_Picture_", "_"))
        Return node IsNot Nothing AndAlso CBool(node.GetAttribute("Visible"))
    End Function

    ''' <summary>Starts the desktop client, which signs in and calls outerLogin back (ESClientAuto).</summary>
    Public Function Login(server As String, port As Integer, appDb As String, uid As String, pwd As String) As Boolean
        Return m_oConnectBase.login(True, server, port, appDb, uid, pwd)
    End Function

    Public Function outerLogin(ByRef esclient11OperatorObj As Object) As Boolean
        Return m_oConnectBase.outerLogin(esclient11OperatorObj)
    End Function

    Public Function checkUserLogin(server As String, port As Integer, appDb As String, uid As String) As Boolean
        Return m_oConnectBase.checkUserLogin(server, port, appDb, uid)
    End Function

    Public Sub DealWi(rcId As String, wiId As String)
        m_oConnectBase.dealWi(rcId, wiId)
    End Sub
End Class
