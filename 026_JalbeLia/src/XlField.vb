' Holds the definition and runtime state of one worksheet field: identity and sheet, validation,
' locking, links to runtime tables, standard lists, barcode, signature, fingerprint and file
' settings. The class is Serializable, but members tagged NonSerialized are skipped by binary
' serialization and come back as Nothing or zero-valued enums after deserialization, so they must
' be set again. InitRng places the field by setting both Rng0 and Rng. Status, True by default,
' lets savers such as SaveTable leave an inactive field out.
Imports Ocx11.Ent

<Serializable()> _
Public Class XlField
    Public fldId As Integer
    Public FldName As String
    Public LocalName As String
    Public sheetId As Integer
    Public headMark As Integer
    ''' <summary>
    ''' Not kept across serialization; a deserialized field has the zero value of this enum until
    ''' reassigned.
    ''' </summary>
    <NonSerialized()> _
    Public CtlType As ObtaTor.CESxlEnum_ctlType
    Public stdName As String
    Public notNull As Boolean
    Public notNullPrompt As String
    Public Level As Integer
    Public isLock As Boolean
    Public lockeFormulaDone As Boolean
    Public isHidden As Boolean
    Public linkRtId As String
    Public linkRtName As String
    Public linkUrl As String
    Public linkPara As String
    Public linkEditMode As Integer
    Public LinkIgnoreFill As Boolean
    Public LinkCheckAuth As Boolean
    Public triggerRule As String
    Public linkRtSql As String
    Public linkRtAciU As Integer
    Public linkRtAciC As Integer
    Public stdObject As Object
    Public TreeSeparateFill As Boolean
    Public StdFilter As String
    Public StdFilterSpec As String
    Public StdMia As Boolean
    Public ListFill As String
    Public NoClear As Boolean
    Public isMerge As Boolean
    Public MergeDependFld As Integer
    Public multiSel As Boolean
    Public Parent As Object
    Public FldSpecial As Boolean
    Public listGrpSpec As String
    Public filterNoMatch As Boolean
    Public treeRtnType As Integer
    Public isUrl As Boolean
    Public CheckDescendant As Boolean
    Public opCondSpec As String
    '字段对于第一个子表的行列值
    Private m_oRng0 As New CellRange
    '字段在本地表的行列值
    Private m_oRng As New CellRange
    ''' <summary>
    ''' New fields start active; only an explicit Status = False excludes them from saving.
    ''' </summary>
    Private m_bStatus As Boolean = True
    Public triggerAutoId As String
    Public triggerBarcode As String
    Public is2dBarcode As Boolean
    Public fld2dBarcodeType As Integer
    Public triggerSign As String
    Public isSignature As Boolean
    Public InputFingerPrint As Boolean
    Public RtnOnFpMatched As String
    Public RtnOnFpMatchFail As String
    Public RtfIdForFpMatch As Integer
    Public fpTmpSource As Long
    Public fpTmpTable As Long
    Public fpTmpFld As Long
    Public ShowFld As Long
    Public OpCondSpecLinkRt As String
    Public FileSizeLimit As String
    Public FileExt As String
    Public TimeFmt As CESEnum_TimeFmt
    Public BaseType As CESEnum_BaseType
    ''' <summary>
    ''' Starts True, so fill dates show unless a caller turns them off.
    ''' </summary>
    Public ShowFillDate As Boolean = True
    Public IsMulti As Boolean
    <NonSerialized()> _
    Public LinkType As Enum_LinkType
    <NonSerialized()> _
    Public StdType As CESEnum_StdType
    <NonSerialized()> _
    Public m_oFldStdList As ESRtFldStds
    <NonSerialized()> _
    Public m_oFldIdBinds As ESRtFldStdBindList
    <NonSerialized()> _
    Public RtnTypeOnFpMatched As CESEnum_RtnTypeOnFpMatched
    <NonSerialized()> _
    Public ScopeOfFpMatch As CESEnum_ScopeOfFpMatch
    <NonSerialized()> _
    Public FldMeanForFpMatch As CESEnum_FldMeanForFpMatch
    <NonSerialized()> _
    Public m_oFldLinks As ESRtFldLinks
    <NonSerialized()> _
    Public locType As CESEnum_LocType

    Public Property Rng0() As CellRange
        Get
            Return m_oRng0
        End Get
        Set(value As CellRange)
            m_oRng0 = value
        End Set
    End Property

    Public Property Rng() As CellRange
        Get
            Return m_oRng
        End Get
        Set(value As CellRange)
            m_oRng = value
        End Set
    End Property

    Public Property Status() As Boolean
        Get
            Return m_bStatus
        End Get
        Set(value As Boolean)
            m_bStatus = value
        End Set
    End Property

    ''' <summary>
    ''' Writes the same bounds into both ranges tagged with the current sheetId, so sheetId must be
    ''' set first; the two ranges can later diverge through the Rng0 and Rng setters.
    ''' </summary>
    Public Sub InitRng(ByVal r1_ As Integer, ByVal c1_ As Integer, ByVal r2_ As Integer, ByVal c2_ As Integer)
        m_oRng0.SetRng(r1_, c1_, r2_, c2_, sheetId)
        m_oRng.SetRng(r1_, c1_, r2_, c2_, sheetId)
    End Sub

End Class
