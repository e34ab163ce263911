Imports CLDBCommon

Namespace ESWeb10
    ''' <summary>
    ''' What a page sends back to the mobile client: its content as a Hashtable.
    ''' </summary>
    Public Interface IClassSendToMb
        Function ToJson() As Hashtable
    End Interface
End Namespace

Namespace ESWeb10.ESWeb10

    ''' <summary>
    ''' One logged-in web session: the core's connection state and what the pages keep beside it.
    ''' Held in Session("conn").
    ''' </summary>
    Public Class connInfo
        Public m_stateForEsCore3 As CESTypeConnState
        Public localDBKey As String = ""
        Public localDba As IDBAccessor
        Public loginType As CESEnum_LoginType
        Public loginAppName As String = ""
        Public UserLoginName As String = ""
        Public clnVersion As String = ""
        Public feature As Integer
        Public m_oUserOption As CESType_UserOption
        Public workByReplacer As Boolean
        Public replacerId As Integer
        Public replacerName As String = ""
        Public connCount As Integer
        Public addLogOnLogout As Boolean
        Public hostname As String = ""
        Public HasWorkFlow As Boolean

        ''' <summary>The session's local database, under the names the form code uses for it.</summary>
        Public Property localDBConn As IDBAccessor
            Get
                Return localDba
            End Get
            Set(value As IDBAccessor)
                localDba = value
            End Set
        End Property

        Public Property OwIcKvnIVD As IDBAccessor
            Get
                Return localDba
            End Get
            Set(value As IDBAccessor)
                localDba = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' The case a form shows: template, case, work item and what the template allows on it.
    ''' WebBook.NewBook fills it from the opened or created case.
    ''' </summary>
    <Serializable()>
    Public Class BookProp
        Public Visible As Boolean = True
        Public IsNew As Boolean
        Public RtId As String = ""
        Public RcId As String = ""
        Public WiId As String = ""
        Public OpenWiId As String = ""
        Public IsReadOnly As Boolean
        Public Flag As String = ""
        Public RtName As String = ""
        Public RtNo As String = ""
        Public version As Long
        Public fn As String = ""
        Public kk As String = ""
        Public piId As String = ""
        Public wftId As Integer
        Public wftName As String = ""
        Public Para As String = ""
        Public IsNotice As Boolean
        Public IsLink As Boolean
        Public hasTransData As Boolean
        Public isFirst As Boolean
        Public IsNewWi As Boolean
        Public WiIsTempSaved As Boolean
        Public bWiIsReadOnly As Boolean
        Public bLogoutAfterCommit As Boolean
        Public bSaveRetData As Boolean
        Public CanSaveTempWi As Boolean
        Public CanUntreadWi As Boolean
        Public NoTempSave As Boolean
        Public CanWatchWfProc As Boolean
        Public CanDeleteDetails As Boolean
        Public ForbidCopy As Boolean
        Public QryOnly As Boolean
        Public LockFormula As Boolean
        Public PromptNext As Boolean
        Public PromptNextSilent As Boolean
        Public NoPromptAfterSave As Boolean
        Public TipDelay As Long
        Public RulesManul As String = ""
        Public RulesMenu As String = ""
        Public RulesInterval As String = ""
        Public hasRulesMenu As Boolean
        Public hasRulesManual As Boolean
        Public BtnSaveCaption As String = ""

        Public Sub New()
        End Sub

        Public Sub New(visible As Boolean, rtId As String, rcId As String, wiId As String, isReadOnly As Boolean)
            Me.Visible = visible
            Me.RtId = rtId
            Me.RcId = rcId
            Me.WiId = wiId
            Me.OpenWiId = wiId
            Me.IsReadOnly = isReadOnly
        End Sub
    End Class
End Namespace

Namespace ESWeb10.ESWeb10
    ''' <summary>The template's workflow row (ES_WorkFlow) that BaseBook.LoadWorkFlowInfo reads: five codes and the type.</summary>
    Friend Structure KBJVyKepT43RIRBbCL
        Public EKhSzuZfq6 As String
        Public HIuc6Tjum7 As String
        Public XaocabqL0p As String
        Public qOTclPyrtG As String
        Public OoIcSO2ODt As String
        Public fbucchm5sp As Integer
    End Structure

    ''' <summary>The cells a book leaves out of calculation; BaseBook holds one.</summary>
    Friend Class NoCalCellsInfo
    End Class
End Namespace
