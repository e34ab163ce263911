' Describes template tables found in a workbook and keeps them in a collection. XlTable holds a
' table's id, names, storage style, original and current ranges, record counts, extension flags
' and its fields. The fields sit in a Collection keyed by each field's LocalName. InitRng fills
' both ranges and derives the record count from Style, so Style and SheetId must be set before it.
' XlTables stores tables keyed by LocalName, takes the key once at Add, and can look tables up by
' TabId or search all of them for a field.
Option Compare Text

<Serializable()> _
Public Class XlTable
    Dim m_iTabId As Integer
    Dim m_sTabName As String
    Dim m_sLocalName As String
    Dim m_iStyle As CESEnum_TabStyle
    ''' <summary>
    ''' Rng0 and Rng are separate objects; InitRng gives them equal bounds, and later changes to one
    ''' do not reach the other.
    ''' </summary>
    Dim m_oRng0 As New XlRng
    Dim m_oRng As New XlRng

    Dim m_iRecNum0 As Integer
    Dim m_iRecNum As Integer

    Dim m_iStep As Integer
    Dim m_iSheetId As Integer

    Dim m_bIsCross As Boolean
    Dim m_oCFlds As New Collection
    Dim m_iExtendable As Integer
    Dim m_iExtendable1 As Integer
    Dim m_sFlds As String
    Dim m_iMaxRn As Integer
    Dim m_bCreated As Boolean
    ''' <summary>
    ''' Starts True; FieldCount falls back to the live field count only while this stays True.
    ''' </summary>
    Dim m_bStatus As Boolean = True
    ''' <summary>通过Gettables函数，获取的表格，字段数量</summary>
    Dim m_iFldCount As Integer
    Private m_bRequired As Boolean

    ''' <summary>通过模板文件获取表格时，标记是否必填的表格</summary>
    Public Property Required() As Boolean
        Get
            Return m_bRequired
        End Get
        Set(ByVal value As Boolean)
            m_bRequired = value
        End Set
    End Property

    ''' <summary>标识表格是否已被创建，若无记录则未被创建</summary>
    Public Property Created() As Boolean
        Get
            Return m_bCreated
        End Get
        Set(ByVal value As Boolean)
            m_bCreated = value
        End Set
    End Property
    ''' <summary>模板表格唯一编号</summary>
    Public Property TabId() As Integer
        Get
            Return m_iTabId
        End Get
        Set(ByVal value As Integer)
            m_iTabId = value
            ' Any LocalName set earlier is overwritten here, so a custom LocalName must be
            ' assigned after TabId.
            m_sLocalName = "ESTAB_" & value
        End Set
    End Property
    ''' <summary>模板表格名称</summary>
    Public Property TabName() As String
        Get
            Return m_sTabName
        End Get
        Set(ByVal value As String)
            m_sTabName = value
        End Set
    End Property
    ''' <summary>文档中定义的表格名称，唯一性；如果2个以上重名，无法定位唯一</summary>
    Public Property LocalName() As String
        Get
            Return m_sLocalName
        End Get
        Set(ByVal value As String)
            m_sLocalName = value
        End Set
    End Property
    ''' <summary>是否按行或列存储</summary>
    Public Property Style() As CESEnum_TabStyle
        Get
            Return m_iStyle
        End Get
        Set(ByVal value As CESEnum_TabStyle)
            m_iStyle = value
        End Set
    End Property
    ''' <summary>sheet表索引</summary>
    Public Property SheetId() As Integer
        Get
            Return m_iSheetId
        End Get
        Set(ByVal value As Integer)
            m_iSheetId = value
        End Set
    End Property
    ''' <summary>表格初始数据区域，包括抬头</summary>
    Public Property Rng0() As XlRng
        Get
            Return m_oRng0
        End Get
        Set(ByVal value As XlRng)
            m_oRng0 = value
        End Set
    End Property
    ''' <summary>表格数据期初区域，不含抬头</summary>
    Public Property Rng() As XlRng
        Get
            Return m_oRng
        End Get
        Set(ByVal value As XlRng)
            m_oRng = value
        End Set
    End Property
    ''' <summary>初始数据区域的行数</summary>
    Public Property RecNum0() As Integer
        Get
            Return m_iRecNum0
        End Get
        Set(ByVal value As Integer)
            m_iRecNum0 = value
        End Set
    End Property
    ''' <summary>当前数据区域的行数</summary>
    Public Property RecNum() As Integer
        Get
            Return m_iRecNum
        End Get
        Set(ByVal value As Integer)
            m_iRecNum = value
        End Set
    End Property
    ''' <summary>数据写入时，指定行数；0--默认，自动判断；1...模板轮询定义步数</summary>
    Friend Property Step_Renamed() As Integer
        Get
            Return m_iStep
        End Get
        Set(ByVal value As Integer)
            m_iStep = value
        End Set
    End Property

    Public ReadOnly Property FieldNum() As Integer
        Get
            Return m_oCFlds.Count
        End Get
    End Property
    Public Property FieldCount() As Integer
        Get
            ' A nonzero stored count always wins. With 0 stored, it returns Fields.Count when
            ' Status is True and 0 when it is False.
            Return IIf(m_iFldCount = 0 And m_bStatus, m_oCFlds.Count, m_iFldCount)
        End Get
        Set(value As Integer)
            m_iFldCount = value
        End Set
    End Property
    Default Public ReadOnly Property Fld(ByVal index) As XlField
        Get
            ' index may be a 1-based position or a LocalName key; a missing entry yields Nothing
            ' instead of raising.
            On Error Resume Next
            Return m_oCFlds(index)
        End Get
    End Property
    ''' <summary>The case book's and the facade's names of Fld.</summary>
    Public ReadOnly Property Item(ByVal index) As XlField
        Get
            Return Fld(index)
        End Get
    End Property
    Public ReadOnly Property Field(ByVal index) As XlField
        Get
            Return Fld(index)
        End Get
    End Property
    ''' <summary>The fields, keyed by their LocalName.</summary>
    Public ReadOnly Property Fields() As Collection
        Get
            Return m_oCFlds
        End Get
    End Property
    ''' <summary>交叉表</summary>
    Public Property IsCross() As Boolean
        Get
            Return m_bIsCross
        End Get
        Set(ByVal value As Boolean)
            m_bIsCross = value
        End Set
    End Property
    ''' <summary>是否可以向下延伸</summary>
    Public Property ExtDownward() As Boolean
        Get
            ' True only when the stored flag is exactly 1; the setter writes 1 or 0.
            Return m_iExtendable = 1
        End Get
        Set(ByVal value As Boolean)
            m_iExtendable = IIf(value, 1, 0)
        End Set
    End Property
    ''' <summary>是否可以向右延伸</summary>
    Public Property ExtRightward() As Boolean
        Get
            Return m_iExtendable1 = 1
        End Get
        Set(ByVal value As Boolean)
            m_iExtendable1 = IIf(value, 1, 0)
        End Set
    End Property
    ''' <summary>建议的表格最大延伸行数</summary>
    Public Property MaxRn() As Integer
        Get
            Return m_iMaxRn
        End Get
        Set(ByVal value As Integer)
            m_iMaxRn = value
        End Set
    End Property
    ''' <summary>表格的一级表格的字段列表，编号</summary>
    Public Property FldsList() As String
        Get
            Return m_sFlds
        End Get
        Set(ByVal value As String)
            m_sFlds = value
        End Set
    End Property
    ''' <summary>可用？</summary>
    Public Property Status() As Boolean
        Get
            Return m_bStatus
        End Get
        Set(ByVal value As Boolean)
            m_bStatus = value
        End Set
    End Property

    Sub AddFld(ByVal itm As XlField)
        ' A second field with the same LocalName (compared case-insensitively) makes
        ' Collection.Add raise; there is no handler here.
        m_oCFlds.Add(itm, itm.LocalName)
    End Sub

    Sub InitRng(ByVal r1_ As Integer, ByVal c1_ As Integer, ByVal r2_ As Integer, ByVal c2_ As Integer)
        ' The sheet comes from m_iSheetId. SetRng ignores a sheet index of 0 or less, so both
        ' ranges keep their previous sheet in that case.
        m_oRng0.SetRng(r1_, c1_, r2_, c2_, m_iSheetId)
        m_oRng.SetRng(r1_, c1_, r2_, c2_, m_iSheetId)
        ' Rows 5..9 in byRow give 5 records, columns 2..4 in byCol give 3, and simple always gives
        ' 1. Any other style leaves RecNum0 unchanged.
        If m_iStyle = CESEnum_TabStyle.simple Then
            m_iRecNum0 = 1
        ElseIf m_iStyle = CESEnum_TabStyle.byRow Then
            m_iRecNum0 = r2_ - r1_ + 1
        ElseIf m_iStyle = CESEnum_TabStyle.byCol Then
            m_iRecNum0 = c2_ - c1_ + 1
        End If
        ' The current count restarts from the initial count on every call.
        m_iRecNum = m_iRecNum0
    End Sub
End Class

<Serializable()> _
Public Class XlTables
    Implements IEnumerable

    ''' <summary>
    ''' Tables keyed by their LocalName at the time of Add; later renaming a table does not change
    ''' its key.
    ''' </summary>
    Dim m_oSet As New Collection
    <NonSerialized()> _
    Dim m_oErr As New CesError

    Function Count() As Integer
        Return m_oSet.Count
    End Function

    Sub Remove(ByVal index)
        On Error Resume Next
        ' A numeric string such as "3" is treated as a position, not a key. Unknown keys or
        ' positions are ignored.
        If TypeOf index Is String AndAlso Not IsNumeric(index) Then
            m_oSet.Remove(CStr(index))
        Else
            m_oSet.Remove(CInt(index))
        End If
    End Sub

    Function Exists(ByVal index As String) As Boolean
        ' Checks only the key, case-insensitively under Collection rules; a 1-based position is
        ' not accepted.
        Return m_oSet.Contains(index)
    End Function
    Function Item(ByVal index) As XlTable
        On Error Resume Next
        ' Returns Nothing when the key or position is absent.
        Return m_oSet(index)
    End Function

    Function ItemById(ByVal tabId As Integer) As XlTable
        Dim it As XlTable
        ' Linear scan in insertion order; the first table with a matching TabId wins, and Nothing
        ' is returned when none matches.
        For Each it In m_oSet
            If it.TabId = tabId Then
                Return it
            End If
        Next
        Return Nothing
    End Function

    Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return m_oSet.GetEnumerator
    End Function

    Sub Add(ByVal itm As XlTable)
        On Error GoTo errExit
        ' A duplicate LocalName is skipped without error, so the table added first stays in the
        ' set.
        If m_oSet.Contains(itm.LocalName) Then
            Exit Sub
        Else
            m_oSet.Add(itm, itm.LocalName)
        End If
        Exit Sub
errExit:
        If Err.Number = 457 Then
            On Error Resume Next
        End If
    End Sub

    Sub Clear()
        m_oSet.Clear()
    End Sub

    Function GetFld(rtfId As Integer) As XlField
        Dim t As XlTable = Nothing, f As XlField = Nothing
        Dim i As Integer
        ' Looks up the key "ESFLD_" & rtfId in each table in order, so rtfId 12 finds only a field
        ' whose LocalName is ESFLD_12. The first hit wins, and Nothing is returned when no table
        ' has it or the set is empty.
        For i = 1 To m_oSet.Count
            t = m_oSet(i)
            f = t("ESFLD_" & rtfId)
            If Not f Is Nothing Then
                Exit For
            End If
        Next
        Return f
    End Function

End Class
