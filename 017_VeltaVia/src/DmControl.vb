' Opens a repository-properties dialog and returns its result, maps an integer node type to an
' icon key, and holds a tree node's ids, types and data filter on top of a base node class. Option
' Compare Text makes string comparisons in this file case-insensitive.
Option Compare Text

Imports ESFpCore
Imports ESCore

Public Class DmControl

    ''' <summary>
    ''' dmName is passed ByRef to ShowAndReturn, so the dialog can hand back a changed name. If
    ''' anything throws, the error is echoed and the function ends without a Return, giving
    ''' DialogResult.None (0).
    ''' </summary>
    Friend Shared Function RepositoryProp(ByVal dmId As Integer, ByRef dmName As String) As System.Windows.Forms.DialogResult
        Dim frmPrp As frmDm_DMRepositoryProp = Nothing
        Try
            frmPrp = New frmDm_DMRepositoryProp
            Return frmPrp.ShowAndReturn(dmId, dmName)
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, ex.Source, True, 0)
        Finally
            frmPrp = Nothing
        End Try
    End Function

End Class

Public Class DMKey

    ''' <summary>
    ''' Types 4 and 6 map to an empty key, meaning no icon; any unlisted type, such as 0 or 5, falls
    ''' to "folder".
    ''' </summary>
    Friend Shared Function NodeIcon(ByVal tp As Integer) As String
        Select Case tp
            Case 1
                Return "dbi"
            Case 2
                Return "arrange"
            Case 3
                Return "booki"
            Case 4, 6
                Return ""
            Case Else
                Return "folder"
        End Select
    End Function

End Class

Public Class DMNodeInfo
    Inherits CurrentNodeBase

    Private m_iDMID As Integer
    Private m_iFOLDERID As Integer
    Private m_iDMType As Integer
    Private m_iFolderType As Integer
    ''' <summary>
    ''' Starts empty rather than Nothing, so DataFilter reads as "" until it is set.
    ''' </summary>
    Private m_sDataFilter As String = ""

    Public Sub New()
        Init()
    End Sub

    ''' <summary>
    ''' Only the four integers go back to 0 after the base reset; DataFilter keeps its value across
    ''' Init.
    ''' </summary>
    Friend Overrides Sub Init()
        MyBase.Init()
        m_iDMID = 0
        m_iFOLDERID = 0
        m_iDMType = 0
        m_iFolderType = 0
    End Sub

    Friend Property DMID As Integer
        Get
            Return m_iDMID
        End Get
        Set(value As Integer)
            m_iDMID = value
        End Set
    End Property

    Friend Property FOLDERID As Integer
        Get
            Return m_iFOLDERID
        End Get
        Set(value As Integer)
            m_iFOLDERID = value
        End Set
    End Property

    Friend Property DMType As Integer
        Get
            Return m_iDMType
        End Get
        Set(value As Integer)
            m_iDMType = value
        End Set
    End Property

    Friend Property FolderType As Integer
        Get
            Return m_iFolderType
        End Get
        Set(value As Integer)
            m_iFolderType = value
        End Set
    End Property

    Friend Property DataFilter() As String
        Get
            Return m_sDataFilter
        End Get
        Set(ByVal value As String)
            m_sDataFilter = value
        End Set
    End Property

End Class
