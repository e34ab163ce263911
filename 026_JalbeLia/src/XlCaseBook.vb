' Holds the state of one case workbook built on the XlBook base: workflow, work-item, record and
' kk identifiers, permission and mode flags, undo/redo flags, rule holders, and the table, field
' and value currently active. Nearly every property just reads or writes its own private field, so
' callers share state through this instance with no validation or side effects. The second
' constructor runs the base Init with the connection and operator before it replaces the base
' table set and stores the rtId. ChangeLinksToNewKK works on the local database through
' m_oDbaLocal: for case_link and then case_pic it rebuilds file paths for the rows under the
' current kk, detaches their numbers into fromNo and finally moves the rows to the new kk.
Imports System.Threading
Imports System.Xml
Imports ESCore3
Imports CLDBCommon

Partial Friend Class XlCaseBook
    Inherits XlBook

    ''' <summary>
    ''' Plain Integer values named for Excel appearance and format options; cstXLPRINTER and
    ''' cstXLBITMSP share the value 2.
    ''' </summary>
    Private Const cstXLSCREEN As Integer = 1
    Private Const cstXLPRINTER As Integer = 2
    Private Const cstXLPICTURE As Integer = -4147
    Private Const cstXLBITMSP As Integer = 2

    ''' <summary>
    ''' Values named for the clipboard format and image-copy flag arguments taken by the user32
    ''' declarations below.
    ''' </summary>
    Private Const cstCFBITMAP As Integer = &H2
    Private Const cstIMAGEBITMAP As Integer = &H0
    Private Const cstLRCOPYRETURNORG As Integer = &H4

    Private Const cstCFENHMETAFILE As Integer = 14

    ''' <summary>
    ''' Win32 clipboard and image functions, declared with Integer for handles and results. As the
    ''' Win32 clipboard API requires, OpenClipboard must succeed before GetClipboardData or
    ''' EmptyClipboard, and CloseClipboard must follow.
    ''' </summary>
    Private Declare Function OpenClipboard Lib "user32" (ByVal hwnd As Integer) As Integer
    Private Declare Function EmptyClipboard Lib "user32" () As Integer
    Private Declare Function GetClipboardData Lib "user32" (ByVal wFormat As Integer) As Integer
    Private Declare Function CloseClipboard Lib "user32" () As Integer
    Private Declare Function IsClipboardFormatAvailable Lib "user32" (ByVal wFormat As Integer) As Integer
    Private Declare Function CopyImage Lib "user32" (ByVal handle As Integer, ByVal un1 As Integer, ByVal n1 As Integer, ByVal n2 As Integer, ByVal un2 As Integer) As Integer
    ''' <summary>
    ''' A Declare with no Ansi or Unicode modifier marshals strings as ANSI, which matches the
    ''' CopyEnhMetaFileA entry named by the Alias.
    ''' </summary>
    Private Declare Function CopyEnhMetaFile Lib "gdi32" Alias "CopyEnhMetaFileA" (ByVal hemfSrc As Integer, ByVal lpszFile As String) As Integer

#Region "属性部分"
    Private m_oFillProp As CESType_FillProp

    Private m_sRcId As String
    Private m_iWftId As Integer
    Private m_sWftName As String
    Private m_sWiId As String
    Private m_bChanged As Boolean
    Private m_sKk As String
    Private m_sProtectSheetIds As String

    Private m_sPiId As String
    Private m_bReadOnly As Boolean
    Private m_bWiIsTempSaved As Boolean
    Private m_bIsFirst As Boolean
    ''' <summary>
    ''' These four flags start False and print permission starts True before any setter runs.
    ''' </summary>
    Private m_bLogoutAfterCommit As Boolean = False
    Private m_bSaveRetData As Boolean = False
    Private m_bQryOnly As Boolean = False
    Private m_bWiIsReadOnly As Boolean = False
    Private m_bPrtEnabled As Boolean = True
    Private m_iDDSheetIndex As Integer
    Private m_iDDSheetMaxCol As Integer
    ''' <summary>
    ''' Created empty with each instance, so lookups need no null check.
    ''' </summary>
    Private m_hNames As New Dictionary(Of String, Integer)


    Public Property PrtEnabled As Boolean
        Get
            Return m_bPrtEnabled
        End Get
        Set(ByVal value As Boolean)
            m_bPrtEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' Backed by m_iBannerId, which is declared with the members further down.
    ''' </summary>
    Public Property BannerId As Integer
        Get
            Return m_iBannerId
        End Get
        Set(ByVal value As Integer)
            m_iBannerId = value
        End Set
    End Property

    ''' <summary>
    ''' Backed by m_bIsCaxForm, which is declared with the members further down.
    ''' </summary>
    Friend Property IsCaxForm As Boolean
        Get
            Return m_bIsCaxForm
        End Get
        Set(ByVal value As Boolean)
            m_bIsCaxForm = value
        End Set
    End Property

#End Region


#Region "成员"
    Private m_oXlTabs As New XlTables
    Private m_oRuleAgent As cRuleAgent
    Private m_oRuleQrys As cRuleQrys  '查询规则
    Private m_oRuleMail As cRuleInsDTs
    Private m_oRuleUpdsManualExec As cRules
    Private m_oTmp As cTmp
    ''' <summary>
    ''' Created with the instance, unlike m_oTmp and m_oTmpProp, which start as null.
    ''' </summary>
    Private m_oRtRepo As New cTmpRepo
    Private m_oTmpProp As cTmpProp
    Private m_bBookProtected As Boolean
    ''' <summary>
    ''' Starts as an empty string rather than null, so string comparisons on it work before the
    ''' first assignment.
    ''' </summary>
    Private m_sSheetIdsProtected As String = ""
    Private m_bEventEnabled As Boolean
    Private m_bXlRefreshDisabled As Boolean
    Private m_oActT As XlTable
    Private m_oActF As XlField
    Private m_oActV As Object
    Private m_bHasPicFld As Boolean
    Private m_bHasLinkFld As Boolean
    Private m_bHasSpecialFld As Boolean
    Private m_sSpecialFlds As String
    Private m_bHasLinkTo As Boolean
    Private m_sFldsHasLinkTo As String
    Private m_bHasNoClearFld As Boolean

    Private m_bCanPrint As Boolean
    Private m_bCanExport As Boolean
    Private m_bCanDeleteDetails As Boolean
    Private m_bMakeweb As Boolean
    Private m_oTpRoot As XmlElement
    Private m_bExpended As Boolean
    Private m_bSaveLocal As Boolean
    Private m_sLocalFileName As String
    Private m_sNextWftsUsers As String

    Private m_bIsCaxForm As Boolean
    Public m_oCaxCaller As Object
    Private m_iBannerId As Integer
    Private m_sHiddenFlds As String
    ''' <summary>
    ''' A SortedList keeps its entries ordered by key, so iterating it yields the time rules in key
    ''' order.
    ''' </summary>
    Private m_oTimeRulesBySort As New SortedList
    ''' <summary>
    ''' Nothing on a DateTime gives DateTime.MinValue, so this field is never null.
    ''' </summary>
    Private m_dTimingSaveDate As DateTime = Nothing

    ''' <summary>
    ''' Calls GetPrtPropRoot_ on every read, and no result is cached in this class.
    ''' </summary>
    Friend ReadOnly Property PrtPropRoot() As XmlElement
        Get
            Return Me.GetPrtPropRoot_()
        End Get
    End Property

    Friend ReadOnly Property SaveLocal() As Boolean
        Get
            Return m_bSaveLocal
        End Get
    End Property



    Friend Property LocalFileName() As String
        Get
            Return m_sLocalFileName
        End Get
        Set(ByVal value As String)
            m_sLocalFileName = value
        End Set
    End Property


    Friend Property NextWftsUsers() As String
        Get
            Return m_sNextWftsUsers
        End Get
        Set(ByVal value As String)
            m_sNextWftsUsers = value
        End Set
    End Property


    Friend ReadOnly Property CanPrint() As Boolean
        Get
            Return m_bCanPrint
        End Get
    End Property


    Friend ReadOnly Property QryOnly() As Boolean
        Get
            Return m_bQryOnly
        End Get
    End Property


    Friend ReadOnly Property CanExport() As Boolean
        Get
            Return m_bCanExport
        End Get
    End Property

    Friend ReadOnly Property CanDeleteDetails() As Boolean
        Get
            Return m_bCanDeleteDetails
        End Get
    End Property


    Friend Property CanUpd() As Boolean
        Get
            Return m_bCanUpd
        End Get
        Set(ByVal value As Boolean)
            m_bCanUpd = value
        End Set
    End Property

    Friend Property CanRedo() As Boolean
        Get
            Return m_bCanRedo
        End Get
        Set(ByVal value As Boolean)
            m_bCanRedo = value
        End Set
    End Property




    Friend Property ActT() As XlTable
        Get
            ' Both branches hand back m_oActT itself, so the getter returns null until a table is
            ' assigned.
            If Not m_oActT Is Nothing Then
                Return m_oActT
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As XlTable)
            ' Either branch stores value, so assigning Nothing clears the active table.
            If Not value Is Nothing Then
                m_oActT = value
            Else
                m_oActT = Nothing
            End If
        End Set
    End Property


    ''' <summary>
    ''' Follows the same pattern as ActT: Nothing in gives Nothing out.
    ''' </summary>
    Friend Property ActF() As XlField
        Get
            If Not m_oActF Is Nothing Then
                Return m_oActF
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As XlField)
            If Not value Is Nothing Then
                m_oActF = value
            Else
                m_oActF = Nothing
            End If
        End Set
    End Property


    ''' <summary>
    ''' Untyped and stored exactly as given, with no null handling.
    ''' </summary>
    Friend Property ActV() As Object
        Get
            Return m_oActV
        End Get
        Set(ByVal value As Object)
            m_oActV = value
        End Set
    End Property


    Friend ReadOnly Property RuleQrys() As cRuleQrys
        Get
            Return m_oRuleQrys
        End Get
    End Property






    Friend ReadOnly Property RuleUpdsManualExec() As cRules
        Get
            Return m_oRuleUpdsManualExec
        End Get
    End Property

    Friend ReadOnly Property HasNoClearFld() As Boolean
        Get
            Return m_bHasNoClearFld
        End Get
    End Property


    Friend ReadOnly Property RuleAgent() As cRuleAgent
        Get
            Return m_oRuleAgent
        End Get
    End Property

    Public Property IsReadonly() As Boolean
        Get
            Return m_bReadOnly
        End Get
        Set(ByVal value As Boolean)
            m_bReadOnly = value
        End Set
    End Property

    Public Property WiIsTempSaved() As Boolean
        Get
            Return m_bWiIsTempSaved
        End Get
        Set(ByVal value As Boolean)
            m_bWiIsTempSaved = value
        End Set
    End Property

    Public Property IsFirst() As Boolean
        Get
            Return m_bIsFirst
        End Get
        Set(ByVal value As Boolean)
            m_bIsFirst = value
        End Set
    End Property


    Public Property LogoutAfterCommit() As Boolean
        Get
            Return m_bLogoutAfterCommit
        End Get
        Set(ByVal value As Boolean)
            m_bLogoutAfterCommit = value
        End Set
    End Property


    Public Property SaveRetData() As Boolean
        Get
            Return m_bSaveRetData
        End Get
        Set(ByVal value As Boolean)
            m_bSaveRetData = value
        End Set
    End Property

    Public Property PiId() As String
        Get
            Return m_sPiId
        End Get
        Set(ByVal value As String)
            m_sPiId = value
        End Set
    End Property

    Public Property RcId() As String
        Get
            Return m_sRcId
        End Get
        Set(ByVal value As String)
            m_sRcId = value
        End Set
    End Property


    Public Property WftId() As Integer
        Get
            Return m_iWftId
        End Get
        Set(ByVal value As Integer)
            m_iWftId = value
        End Set
    End Property


    Public Property WftName() As String
        Get
            Return m_sWftName
        End Get
        Set(ByVal value As String)
            m_sWftName = value

        End Set
    End Property


    Public Property WiId() As String
        Get
            Return m_sWiId
        End Get
        Set(ByVal value As String)
            m_sWiId = value
        End Set
    End Property

    Friend Property ProtectSheetIds() As String
        Get
            Return m_sProtectSheetIds
        End Get
        Set(ByVal value As String)
            m_sProtectSheetIds = value
        End Set
    End Property

    ''' <summary>
    ''' m_oXlTabs is assigned only at its declaration, so the reference returned stays the same for
    ''' the life of the book.
    ''' </summary>
    Public ReadOnly Property XlTables() As XlTables
        Get
            Return m_oXlTabs
        End Get
    End Property

    Public Property KK() As String
        Get
            Return m_sKk
        End Get
        Set(ByVal value As String)
            m_sKk = value
        End Set
    End Property


    ''' <summary>
    ''' Reads m_oRuleAgent directly, so the rule agent must be set before this is used.
    ''' </summary>
    Public ReadOnly Property HasRulesWating() As Boolean
        Get
            Return Not m_oRuleAgent.IsEmpty
        End Get
    End Property


    Public Property WiIsReadOnly() As Boolean
        Get
            Return m_bWiIsReadOnly
        End Get
        Set(ByVal value As Boolean)
            m_bWiIsReadOnly = value
        End Set
    End Property



#End Region

#Region "函数"
    Friend ReadOnly Property TmpProp() As cTmpProp
        Get
            Return m_oTmpProp
        End Get
    End Property

#End Region



#Region "条码"
    ''' <summary>
    ''' Not created at its declaration, so it is null until assigned.
    ''' </summary>
    Private m_hBarcodeTabs As Dictionary(Of String, String)
    Private m_sBarcodeTabs As String = ""  ' detId;detId
#End Region
    Private m_bOnGetFingerPrintValue As Boolean

#Region "撤销/重做"
    ' 能更新的控件标志 
    Private m_bCanUpd As Boolean

    ' 可以重做 
    Private m_bCanRedo As Boolean



    Private m_oSignRcs As ESSignRcInfos

#End Region
    ''' <summary>
    ''' A list of file names, created empty with the instance.
    ''' </summary>
    Private m_oClearFiles As New List(Of String)
#Region "mian"

    ''' <summary>
    ''' An OrderedDictionary keeps insertion order and also allows access by index.
    ''' </summary>
    Private m_hOrder As Collections.Specialized.OrderedDictionary




#End Region

#Region "远程修改，类 Client5的Rpc功能"










#End Region


    ''' <summary>
    ''' This constructor sets m_bEventEnabled to True. The constructor below leaves it at False.
    ''' </summary>
    Public Sub New()
        ' Passing BkCase marks the base book as a case book in both constructors.
        MyBase.New(CESEnum_BookType.BkCase)
        m_bEventEnabled = True
        ' Both constructors turn m_bMakeweb on.
        m_bMakeweb = True
    End Sub

    Public Sub New(ByVal conn As String, ByVal xlOperator As xlOperator, ByVal rtId As String, ByVal tables As ESRtTables)
        MyBase.New(CESEnum_BookType.BkCase)
        ' Init receives the connection string and operator, and rtId and tables are applied only
        ' after it returns.
        MyBase.Init(conn, xlOperator)
        ' The tables are assigned after Init, so the passed set replaces anything Init leaves
        ' in m_oTabs.
        MyBase.m_oTabs = tables
        Me.m_sRtId = rtId
        Me.m_bMakeweb = True
    End Sub

#Region "更换kk"
    ''' <summary>
    ''' Moves every stored picture and link of the current kk to newKK, for case_link then
    ''' case_pic. m_sKk itself is not changed here, so a second call still looks under the old
    ''' key and finds nothing left.
    ''' </summary>
    Public Sub ChangeLinksToNewKK(newKK As String)
        ' oWhere is reused for the kk filter, the path update and the final kk filter, so it is
        ' cleared before each new set of parameters.
        Dim oValues As New CESParams
        Dim oWhere As New CESParams
        ' Each table goes through all three steps before the next one starts, so case_link is
        ' fully moved before case_pic is touched.
        For Each strTable In {"case_link", "case_pic"}
            oWhere.Clear()
            ' Index 0 binds the single ? placeholder in the query below to the current kk.
            oWhere.SetText(0, "kk", m_sKk)
            ' Only rows with a non-empty no get their file path rebuilt. Rows with an empty no
            ' are still moved to the new key by the updates after the loop.
            Dim rs As IESRecordset = m_oDbaLocal.ExecQuery($"select no,path from {strTable} where no<>'' and kk=?", oWhere)
            Dim picNo As String, picPath As String
            ' Each pass reads no and path of one row and must reach MoveNext in both the skip
            ' branch and the update branch, or the loop would not advance.
            Do While (Not rs.eof())
                picNo = rs.fieldsText("no")
                picPath = rs.fieldsText("path")
                ' A path that already contains the current kk was rebuilt before and is kept,
                ' so a rerun does not copy the file again.
                If picPath <> "" AndAlso picPath.Contains(m_sKk) Then      '已经改变过的路径
                    rs.MoveNext()
                    Continue Do
                End If
                ' Mode 2 is passed for case_link rows and 1 for case_pic rows.
                picPath = g_oEMnew.picToLocal(picNo, IIf(strTable = "case_link", 2, 1))
                oWhere.Clear()
                oWhere.SetText(0, "path", picPath)
                oWhere.SetText(1, "no", picNo)
                ' Each path is updated by no, so every no is expected to be unique within its
                ' table.
                m_oDbaLocal.ExecSql($"update {strTable} set path=? where no=?", oWhere)
                rs.MoveNext()
            Loop
            ' With kk A1 and newKK B2, a row (kk=A1, no=P5) becomes (kk=A1, fromNo=P5, no=null) in
            ' the next statement and then (kk=B2, fromNo=P5, no=null) in the last one.
            oWhere.Clear()
            oWhere.SetText(0, "kk", m_sKk)
            ' This must run while the rows still carry the old kk, because both updates select
            ' by kk=old. After this, no is null and the old number is kept only in fromNo.
            m_oDbaLocal.ExecSql($"update {strTable} set fromNo=no,no=null where kk=?", oWhere)
            ' oValues holds only the new kk, so UpdateTable changes that one column.
            oValues.Clear()
            oValues.SetText(0, "kk", newKK)
            ' oWhere still holds the old kk from the step above, so only the rows just
            ' detached are given newKK.
            m_oDbaLocal.UpdateTable(strTable, oValues, oWhere)
        Next
    End Sub
#End Region

End Class
