' Values for a column setting come in through the five-argument constructor or through
' SetPropFromRs, and both paths lead into Init. Init stores the five persisted fields, then calls
' InitColSetting to derive the display name and enum slot from the column key. The display name
' comes from ResourceExternal.LoadResString, using a resource ID chosen per column key. Key
' exposes the derived enum slot, so IBoHasKey lookups go by column type rather than by raw key
' text. The properties are plain field accessors with no validation or recomputation, so ColName
' and DefaultIndex match ColKey only when set through Init.
Option Explicit On

Imports CLDBCommon.CadPlugin
Imports ESCore

Namespace ESDm
''' <summary>
''' One user's display setting for one document-list column, from BAS_USER_COL_SETTING.
''' </summary>
Public Class DmColSetting
    Inherits Bo

    Implements IBoHasKey

    '定义该业务对象用到的私有数据变量
    Private ma_sColKey As String = ""                       'BAS_USER_COL_SETTING.COL_KEY
    Private ma_iUserId As Integer = 0                       'BAS_USER_COL_SETTING.USER_ID
    ''' <summary>
    ''' OrderNo and ShowCol are stored as given; nothing here checks their range or whether they are
    ''' unique across one user's columns.
    ''' </summary>
    Private ma_iOrderNo As Integer = 0                      'BAS_USER_COL_SETTING.ORDER_NO
    Private ma_iShowCol As Integer = 0                      'BAS_USER_COL_SETTING.SHOW_COL
    Private ma_iSorting As Integer = 0                      'BAS_USER_COL_SETTING.Sorting
    '在外部标明时，定义的标准属性。
    '---------------以下是标准的映射信息设置属性------------------------

    Private ma_sColName As String = ""
    '对应在枚举DOCCOLS中的名称
    Private ma_eDefaultIndex As CESEnum_DOCCOLS_DM

    ''' <summary>
    ''' Leaves ColName empty and DefaultIndex at the enum's zero value.
    ''' </summary>
    Public Sub New()

    End Sub
    '通过  colKey获取一个属性为该colKey的ColSetting
    Public Sub New(ByVal colKey As String, ByVal userId As Integer, ByVal orderNo As Integer, ByVal showCol As Integer, ByVal sorting As Integer)
        ' Unlike the parameterless constructor, this one resolves ColName and DefaultIndex from
        ' colKey straight away.
        Init(colKey, userId, orderNo, showCol, sorting)

    End Sub

    ''' <summary>
    ''' The column name and index are always derived from colKey here. Setting ColKey later does not
    ''' refresh ColName or DefaultIndex.
    ''' </summary>
    Private Sub Init(Optional ByVal colKey As String = "", Optional ByVal userId As Integer = 0, _
    Optional ByVal orderNo As Integer = 0, Optional ByVal showCol As Integer = 0, Optional ByVal sorting As Integer = 0)
        ' Every call overwrites all five persisted fields, so a reused object keeps nothing from
        ' an earlier row except, for an unrecognised key, the previous DefaultIndex.
        ma_sColKey = colKey
        ma_iUserId = userId
        ma_iOrderNo = orderNo
        ma_iShowCol = showCol
        ma_iSorting = sorting
        ' Worked example: after a record with COL_KEY "STATE" and then one with an unlisted key,
        ' ColName is empty but DefaultIndex is still State; on a fresh object the same unlisted
        ' key leaves DefaultIndex at the enum's zero value.
        InitColSetting(colKey, ma_sColName, ma_eDefaultIndex)


    End Sub

#Region "0.1.2、IBoHasKey之实现"
    '以Index为KEY
    Public ReadOnly Property Key() As Object Implements IBoHasKey.Key
        Get
            ' Keyed by the column's enum index, not by ColKey. All unknown keys therefore share
            ' the same index value.
            Key = ma_eDefaultIndex
            Exit Property
        End Get
    End Property
#End Region

#Region "0.1.3、基本属性："
    Public Property ColKey() As String
        Get
            ColKey = ma_sColKey
        End Get
        Set(ByVal Value As String)
            ' Assigning here leaves the derived ColName and DefaultIndex, and so Key, tied to
            ' whatever key last passed through Init.
            ma_sColKey = Value
        End Set
    End Property

    Public Property UserId() As Integer
        Get
            UserId = ma_iUserId
        End Get
        Set(ByVal Value As Integer)
            ma_iUserId = Value
        End Set
    End Property
    Public Property OrderNo() As Integer
        Get
            OrderNo = ma_iOrderNo
        End Get
        Set(ByVal Value As Integer)
            ma_iOrderNo = Value
        End Set
    End Property
    Public Property ShowCol() As Integer
        Get
            ShowCol = ma_iShowCol
        End Get
        Set(ByVal Value As Integer)
            ma_iShowCol = Value
        End Set
    End Property
    Public Property ColName() As String
        Get
            ColName = ma_sColName
        End Get
        Set(ByVal Value As String)
            ma_sColName = Value
        End Set
    End Property
    Public Property DefaultIndex() As CESEnum_DOCCOLS_DM

        Get
            DefaultIndex = ma_eDefaultIndex
        End Get
        Set(ByVal Value As CESEnum_DOCCOLS_DM)
            ' Because Key returns this field, assigning DefaultIndex also changes the object's
            ' Key.
            ma_eDefaultIndex = Value
        End Set
    End Property


    Public Property Sorting() As Integer
        Get
            Sorting = ma_iSorting
        End Get
        Set(ByVal Value As Integer)
            ma_iSorting = Value
        End Set
    End Property


#End Region

#Region "_2.1、DmColSetting.SetPropFromRs 由记录集中设置属性"

    Public Sub SetPropFromRs(ByVal rs As CLDBCommon.IESRecordset)
        ' Reads COL_KEY as text and the other four columns as integers, then reuses Init so a
        ' loaded row gets the same name and index derivation as the constructor.
        Init(rs.fieldsText("COL_KEY"), rs.fieldsInt("USER_ID"), _
       rs.fieldsInt("ORDER_NO"), rs.fieldsInt("SHOW_COL"), rs.fieldsInt("Sorting"))
    End Sub

#End Region

    ''' <summary>
    ''' Maps a stored column key to its display name and enum slot. Keys are matched
    ''' case-insensitively: "doc_name" and "DOC_NAME" both give DocName.
    ''' </summary>
    Private Sub InitColSetting(ByVal sColKey As String, ByRef sColName As String, ByRef eDefaultIndex As CESEnum_DOCCOLS_DM)
        Dim sUCColKey As String
        ' Only case is normalised and the key is not trimmed, so a value such as "STATE " with a
        ' trailing space reaches Case Else.
        sUCColKey = UCase(sColKey)
        Select Case sUCColKey
            Case "DOC_NAME"
                ' Each branch sets both outputs together; a column key without its own branch
                ' falls to Case Else.
                sColName = ResourceExternal.LoadResString("R57801", "文档名称")
                eDefaultIndex = CESEnum_DOCCOLS_DM.DocName
            Case "PATH_NAME"
                sColName = ResourceExternal.LoadResString("R57802", "文档库路径")
                eDefaultIndex = CESEnum_DOCCOLS_DM.Path
            Case "FILENAME_USER"
                sColName = ResourceExternal.LoadResString("R57803", "文件名")
                eDefaultIndex = CESEnum_DOCCOLS_DM.FileName
            Case "CAXDOCTYPE"
                sColName = ResourceExternal.LoadResString("R57804", "文档类型")
                eDefaultIndex = CESEnum_DOCCOLS_DM.DocType
            Case "STATE"
                sColName = ResourceExternal.LoadResString("R57805", "状态")
                eDefaultIndex = CESEnum_DOCCOLS_DM.State
            Case "VERSION"
                sColName = ResourceExternal.LoadResString("R57806", "当前版本号")
                eDefaultIndex = CESEnum_DOCCOLS_DM.VersionDM
            Case "OPERATE_TIME"
                sColName = ResourceExternal.LoadResString("R57814", "修改时间")
                eDefaultIndex = CESEnum_DOCCOLS_DM.OperateTime
            Case "LOCAL_PATH"
                sColName = ResourceExternal.LoadResString("R57808", "本地副本")
                eDefaultIndex = CESEnum_DOCCOLS_DM.CopyLoc
            Case "CHECKOUT_BY_NAME"
                sColName = ResourceExternal.LoadResString("R57810", "签出人")
                eDefaultIndex = CESEnum_DOCCOLS_DM.CheckoutByName
            Case "CREATOR_NAME"
                sColName = ResourceExternal.LoadResString("R57811", "创建人")
                eDefaultIndex = CESEnum_DOCCOLS_DM.CreatorName
            Case "CREATE_TIME"
                sColName = ResourceExternal.LoadResString("R57812", "创建时间")
                eDefaultIndex = CESEnum_DOCCOLS_DM.CreateTime
            Case "OPERATOR_NAME"
                sColName = ResourceExternal.LoadResString("R57813", "修改人")
                eDefaultIndex = CESEnum_DOCCOLS_DM.OperatorName
            ' An unknown key clears the name but leaves eDefaultIndex unchanged from its previous
            ' value.
            Case Else
                sColName = ""
        End Select



    End Sub


End Class
End Namespace
