' Describes one user's setting for a column in the document grid: its key, position, visibility
' and sort value. The display name and a column enum are derived from the key whenever Init runs.
' The enum value serves as the key.
Imports CLDBCommon
Imports ESCore

Public Class DmColSetting
    Inherits Bo
    Implements IBoHasKey

    ''' <summary>
    ''' Skips Init, so ColName stays empty and DefaultIndex keeps the enum's zero value until the
    ''' properties are set.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal colKey As String, ByVal userId As Integer, ByVal orderNo As Integer, ByVal showCol As Integer, Optional ByVal sorting As Integer = 0)
        Init(colKey, userId, orderNo, showCol, sorting)
    End Sub

#Region "初始化属性"
    ''' <summary>
    ''' Private, so only the constructor and SetPropFromRs can derive the name and index. Assigning
    ''' ColKey later does not update ColName or DefaultIndex.
    ''' </summary>
    Private Sub Init(Optional ByVal colKey As String = "", Optional ByVal userId As Integer = 0, Optional ByVal orderNo As Integer = 0, Optional ByVal showCol As Integer = 0, Optional ByVal sorting As Integer = 0)
        m_sColKey = colKey
        m_iUserId = userId
        m_iOrderNo = orderNo
        m_iShowCol = showCol
        m_iSorting = sorting
        GetGridColName(colKey, m_sColName, m_iDefaultIndex)
    End Sub

#End Region

#Region "主键"
    ''' <summary>
    ''' The key is the enum index, not ColKey, so settings for keys that GetGridColName does not
    ''' recognize can end up with the same key.
    ''' </summary>
    ReadOnly Property Key() As Object Implements IBoHasKey.Key
        Get
            Return m_iDefaultIndex
        End Get
    End Property
#End Region
#Region "属性定义"
    Private m_sColKey As String = ""
    Private m_iUserId As Integer = 0
    Private m_iOrderNo As Integer = 0
    Private m_iShowCol As Integer = 0
    Private m_iSorting As Integer = 0
    Private m_sColName As String = ""
    Private m_iDefaultIndex As CESEnum_DOCCOLS_DM

    Property ColKey() As String
        Get
            Return m_sColKey
        End Get
        Set(ByVal value As String)
            m_sColKey = value
        End Set
    End Property

    Property UserId() As Integer
        Get
            Return m_iUserId
        End Get
        Set(ByVal value As Integer)
            m_iUserId = value
        End Set
    End Property

    Property OrderNo() As Integer
        Get
            Return m_iOrderNo
        End Get
        Set(ByVal value As Integer)
            m_iOrderNo = value
        End Set
    End Property

    Public Property ShowCol() As Integer
        Get
            Return m_iShowCol
        End Get
        Set(ByVal value As Integer)
            m_iShowCol = value
        End Set
    End Property
    Public Property ColName() As String
        Get
            Return m_sColName
        End Get
        Set(ByVal value As String)
            m_sColName = value
        End Set
    End Property

    Public Property DefaultIndex() As CESEnum_DOCCOLS_DM
        Get
            Return m_iDefaultIndex
        End Get
        Set(ByVal value As CESEnum_DOCCOLS_DM)
            m_iDefaultIndex = value
        End Set
    End Property

    Public Property Sorting() As Integer
        Get
            Return m_iSorting
        End Get
        Set(ByVal value As Integer)
            m_iSorting = value
        End Set
    End Property
#End Region

#Region "从RecordSet设置属性"
    ''' <summary>
    ''' Reads the current row, including the "Sorting" column, without advancing the recordset.
    ''' </summary>
    Public Sub SetPropFromRs(ByVal rs As CLDBCommon.IESRecordset)
        Init(rs.fieldsText("COL_KEY"), rs.fieldsInt("USER_ID"), rs.fieldsInt("ORDER_NO"), rs.fieldsInt("SHOW_COL"), rs.fieldsInt("Sorting"))
    End Sub
#End Region

    ''' <summary>
    ''' UCase makes the match case-insensitive, so "doc_name" also maps to DocName. An unrecognized
    ''' key gets an empty name, and defaultIndex is left as it was because it is passed by reference
    ''' to the field.
    ''' </summary>
    Private Sub GetGridColName(ByVal colKey As String, ByRef colName As String, ByRef defaultIndex As CESEnum_DOCCOLS_DM)
        Select Case UCase(colKey)
            Case "DOC_NAME"
                colName = ResourceExternal.LoadResString("R57801", "文档名称")
                defaultIndex = CESEnum_DOCCOLS_DM.DocName

            Case "PATH_NAME"
                colName = ResourceExternal.LoadResString("R57802", "文档库路径")
                defaultIndex = CESEnum_DOCCOLS_DM.Path

            Case "FILENAME_USER"
                colName = ResourceExternal.LoadResString("R57803", "文件名")
                defaultIndex = CESEnum_DOCCOLS_DM.FileName

            Case "CAXDOCTYPE"
                colName = ResourceExternal.LoadResString("R57804", "文档类型")
                defaultIndex = CESEnum_DOCCOLS_DM.DocType

            Case "STATE"
                colName = ResourceExternal.LoadResString("R57805", "状态")
                defaultIndex = CESEnum_DOCCOLS_DM.State

            Case "VERSION"
                colName = ResourceExternal.LoadResString("R57806", "当前版本号")
                defaultIndex = CESEnum_DOCCOLS_DM.VersionDM

            Case "OPERATE_TIME"
                colName = ResourceExternal.LoadResString("R57807", "更新时间")
                defaultIndex = CESEnum_DOCCOLS_DM.OperateTime

            Case "LOCAL_PATH"
                colName = ResourceExternal.LoadResString("R57808", "本地副本")
                defaultIndex = CESEnum_DOCCOLS_DM.CopyLoc

            Case "CHECKOUT_BY_NAME"
                colName = ResourceExternal.LoadResString("R57810", "签出人")
                defaultIndex = CESEnum_DOCCOLS_DM.CheckoutByName

            Case Else
                colName = ""
        End Select
    End Sub

End Class
