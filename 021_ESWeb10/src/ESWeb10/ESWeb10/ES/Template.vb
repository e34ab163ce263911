Imports System.Xml
Namespace ESWeb10.ESWeb10.ES
Partial Public Class Table
    Private m_tableNode As XmlElement    '模板文件中,表节点
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public Shared MAIN_TABLE As Short = 1
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public Shared ROW_DEATIL_TABLE As Short = 2
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public Shared COL_DEATIL_TABLE As Short = 3
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public Shared CROSS_TABLE As Short = 4
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Sub New(ByVal tableNode As XmlElement)
        m_tableNode = tableNode
    End Sub
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public ReadOnly Property tableCategory() As Short
        Get
            Return CShort(m_tableNode.GetAttribute("Type"))
        End Get
    End Property
#End If

End Class
Partial Public Class Field
    Private m_fieldTableNode As XmlElement    '字段节点的父节点:表节点
    Private m_fieldNode As XmlElement        '模板文件中,字段节点
    Private m_table As Table
    Private m_fieldId As String
    Private m_tabId As Integer
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public Shared PLAIN_FIELD As Short = 0
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public Shared CROSS_TABLE_ROW As Short = 1
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public Shared CROSS_TABLE_COLUMN As Short = 2
#End If

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Sub New(ByVal templateRoot As XmlElement, ByVal fieldId As String)
        m_fieldId = fieldId
        ' Only the first Field under a Tab whose Id matches is used. If none matches, m_fieldNode
        ' is Nothing and the next line throws.
        m_fieldNode = templateRoot.SelectSingleNode("Tab/Field[@Id='" & fieldId & "']")
        m_fieldTableNode = m_fieldNode.ParentNode
        ' The table Id attribute is converted to Integer here, so a missing or non-numeric Id
        ' throws.
        m_tabId = m_fieldTableNode.GetAttribute("Id")
    End Sub
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Sub New(ByVal fieldNode As XmlElement)
        m_fieldTableNode = fieldNode.ParentNode
        m_fieldId = fieldNode.GetAttribute("Id")
        m_fieldNode = fieldNode
        m_tabId = m_fieldTableNode.GetAttribute("Id")
    End Sub
#End If
    Private Function isNothingOrEmpty(ByVal str As String) As Boolean
        Return str Is Nothing Or str.Length = 0
    End Function
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ReadOnly Property tabId() As Integer
        Get
            Return m_tabId
        End Get
    End Property
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ReadOnly Property parentTable() As Table
        Get
            ' The Table wrapper is built on first use and reused after that.
            If m_table Is Nothing Then
                m_table = New Table(m_fieldTableNode)
            End If
            Return m_table
        End Get
    End Property
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ReadOnly Property tree() As String
        Get
            ' GetAttribute returns an empty string for an absent attribute, so absent and empty
            ' both give Nothing.
            If isNothingOrEmpty(m_fieldNode.GetAttribute("Tree")) Then
                Return Nothing
            Else
                Return m_fieldNode.GetAttribute("Tree")
            End If
        End Get
    End Property
#End If

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ReadOnly Property tpara() As String
        Get
            If isNothingOrEmpty(m_fieldNode.GetAttribute("Tpara")) Then
                Return Nothing
            Else
                Return m_fieldNode.GetAttribute("Tpara")
            End If
        End Get
    End Property
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ReadOnly Property coordinates() As String
        '获取该字段的坐标,
        '例如:
        '第8行第1列的坐标为"8,1";
        '第10行第2列的坐标为"10,2".
        Get
            ' The row comes from the parent element's "r" attribute minus one, and the column is
            ' "C" as written. For example, r="9" and C="1" give "8,1". A missing "r" makes CDbl
            ' throw.
            Return CDbl(CType(m_fieldNode.ParentNode, XmlElement).GetAttribute("r")) - 1 & "," & m_fieldNode.GetAttribute("C")
        End Get
    End Property
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ReadOnly Property coordinatesEx(Optional ByVal tId As Integer = 0) As String
        '这个函数是对coordinates的补充对于扩展表,当需要获取任意一个副本上的字段坐标时要使用本函数.
        Get
            ' And and Or evaluate both sides, so fieldCategory and parentTable.tableCategory are
            ' always both read. A missing Type attribute on either node throws.
            If Me.fieldCategory = Field.PLAIN_FIELD And _
               Me.parentTable.tableCategory = Table.MAIN_TABLE Then
                Return Me.coordinates
            ElseIf Me.fieldCategory = Field.CROSS_TABLE_ROW Or _
                   Me.parentTable.tableCategory = Table.ROW_DEATIL_TABLE Then
                ' With tId 0 or the field's own table, the short "r-1,C" form is returned. Any
                ' other tId appends the clone offset, for example "8,1,3".
                If tId = 0 OrElse m_tabId = tId Then
                    Return CDbl(CType(m_fieldNode.ParentNode, XmlElement).GetAttribute("r")) - 1 & "," & m_fieldNode.GetAttribute("C")
                Else
                    Return CDbl(CType(m_fieldNode.ParentNode, XmlElement).GetAttribute("r")) - 1 & "," & _
                            m_fieldNode.GetAttribute("C") & "," & m_fieldNode.GetAttribute("cloneC")
                End If
            ElseIf Me.fieldCategory = Field.CROSS_TABLE_COLUMN Or _
                    Me.parentTable.tableCategory = Table.COL_DEATIL_TABLE Then
                ' Column cases always carry cloneR. Another table's tId also appends cloneC,
                ' giving four parts, for example "8,1,2,3".
                If tId = 0 OrElse m_tabId = tId Then
                    Return CDbl(CType(m_fieldNode.ParentNode, XmlElement).GetAttribute("r")) - 1 & "," & _
                            m_fieldNode.GetAttribute("C") & "," & m_fieldNode.GetAttribute("cloneR")
                Else
                    Return CDbl(CType(m_fieldNode.ParentNode, XmlElement).GetAttribute("r")) - 1 & "," & _
                            m_fieldNode.GetAttribute("C") & "," & m_fieldNode.GetAttribute("cloneR") & "," & m_fieldNode.GetAttribute("cloneC")
                End If
            Else
                Return Me.coordinates
            End If
        End Get
    End Property
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ReadOnly Property fieldId() As String
        '获取字段Id
        Get
            Return m_fieldId
        End Get
    End Property
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    ReadOnly Property fieldCategory() As Short
        '获取字段类型
        Get
            Return CShort(m_fieldNode.GetAttribute("Type"))
        End Get
    End Property
#End If
End Class
End Namespace

Namespace ESWeb10.ESWeb10
Partial Public Class xlField
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public fldId As Integer
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public FldName As String
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public LocalName As String 'FldName is Local
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public BaseType As CESEnum_BaseType
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public TimeFmt As String
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public LocType As String
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public sheetId As Integer
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public headMark As Integer
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public stdName As String       'base type
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public hasFormula As Boolean
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public notNull As Boolean
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public notNullPrompt As String
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public l As Integer
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public isLock As Boolean
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public isHidden As Boolean
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public linkType As Enum_LinkType
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public linkRtId As String
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public linkRtName As String
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public linkUrl As String
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public linkPara As String
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public linkEditMode As Integer
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public triggerRule As String
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public linkRtSql As String
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public linkRtAciU As Integer
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public stdObject     'for field std (c500 list)
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public TreeSeparateFill As Boolean
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public StdId As String            '如果自动填充值需要指定一个枚举的std值，可以通过设置此属性。注意，设置此属性时，StdType应设置为SpecEnumItem。
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public StdType As CESEnum_StdType
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public StdFilter As String
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public StdFilterSpec As String '用于repChange事件的过滤指定,这对于list放大显示时有意义
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public StdMia As Integer
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public ListFill As String         'used for list type of std, like c500 list,defined by sys user
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public NoClear As Boolean
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public isMerge As Boolean
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public mergeDependFld As Integer
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public multiSelList As Boolean
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public Parent As Object 'XlTable
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public EditStyle As editStyle
#End If
    Private L0rng As New xlRng
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Private m_Rng As New xlRng
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public m_oFldStdList As ESRtFldStds
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public opCondSpec As String 'used by grid,in fact,used for column
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public m_oFldIdBinds As ESRtFldStdBindList
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public isUrl As Boolean 'for esdatagrid Only
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public Is2dBarcode As Boolean
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public IsSignature As Boolean
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public InputFingerPrint As Boolean
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public RtnTypeOnFpMatched As CESEnum_RtnTypeOnFpMatched
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public RtnOnFpMatched As String
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public RtnOnFpMatchFail As String
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public ScopeOfFpMatch As CESEnum_ScopeOfFpMatch
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public RtfIdForFpMatch As Integer
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public FldMeanForFpMatch As CESEnum_FldMeanForFpMatch
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public TriggerAutoId As String
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public TriggerEncode As String
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public SpecialBaseType As Integer
#End If

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public Property rng0() As xlRng
        Get
            Return L0rng
        End Get
        Set(ByVal Value As xlRng)
            Me.L0rng = Value
        End Set
    End Property
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Property rng() As xlRng
        Get
            Return m_Rng
        End Get
        Set(ByVal Value As xlRng)
            Me.m_Rng = Value
        End Set
    End Property
#End If
    Friend Shared Function FieldLocalName(ByVal fieldIdValue As Integer) As String
        Return "FLD" & fieldIdValue
    End Function

End Class
Partial Public Class xlTable
    Private m_tabId As Integer 'tabid属性值
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public TabName As String    '表名
#End If
    Private m_localName As String 'LocalName,tabName is Local
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public Style As CESEnum_TabStyle    '表类型
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public rng0 As New xlRng    '原始位置
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public rng As New xlRng     '扩展后的位置矩阵
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public RecNum0 As Integer
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public RecNum As Integer    '记录个数
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public iStep As Integer    '一个记录占几行
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public SheetId As Integer   '所在的工作表索引号
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public IsCross As Boolean
#End If
    Private m_fields As New Collection 'xlFields
    Private m_extDownward As Integer
    Private m_extRightward As Integer
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public fldsList As String  '表域id集合
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public MaxRn As Integer     '最大可扩展行数
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public required As Boolean  '是否要求输入/扫描
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public Property tabId() As Integer
        Get
            Return m_tabId
        End Get
        Set(ByVal Value As Integer)
            m_tabId = Value
            ' Setting tabId overwrites LocalName with "Tab" plus the id. Set LocalName after tabId
            ' to keep a different one. Collection keys ignore case, so "Tab5" matches the "TAB5"
            ' built by TableLocalName.
            m_localName = "Tab" & CStr(Value)
        End Set
    End Property
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public Property LocalName() As String
        Get
            Return m_localName
        End Get
        Set(ByVal Value As String)
            m_localName = Value
        End Set
    End Property
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public ReadOnly Property fieldNum() As Integer
        Get
            Return Me.m_fields.Count
        End Get
    End Property
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public ReadOnly Property fld(ByVal indexBaseOneOrName) As xlField
        Get
            ' Any numeric value, including a string such as "3", is taken as a 1-based position
            ' and not as a key.
            If IsNumeric(indexBaseOneOrName) Then
                Return CType(Me.m_fields.Item(indexBaseOneOrName), xlField)
            ElseIf Me.m_fields.Contains(CStr(indexBaseOneOrName)) Then
                Return CType(Me.m_fields.Item(indexBaseOneOrName), xlField)
            End If
            Return Nothing
        End Get
    End Property
#End If
    Friend Sub AddField(ByVal field As xlField)
        ' Fields are keyed by LocalName. Adding a second field with the same LocalName throws.
        Me.m_fields.Add(field, field.LocalName, Nothing, Nothing)
    End Sub

    '为了在创建XBRL文档时能正确恢复表域的扩展,
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public Property ExtDownward() As Boolean
        Get
            Return (Me.m_extDownward = 1)
        End Get
        Set(ByVal Value As Boolean)
            ' The flag is stored as 1 or 0, and only 1 reads back as True.
            Me.m_extDownward = IIf(Value, 1, 0)
        End Set
    End Property
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public Property ExtRightward() As Boolean
        Get
            Return (Me.m_extRightward = 1)
        End Get
        Set(ByVal Value As Boolean)
            Me.m_extRightward = IIf(Value, 1, 0)
        End Set
    End Property
#End If
    Friend Shared Function TableLocalName(ByVal tableIdValue As Integer) As String
        Return "TAB" & tableIdValue
    End Function

End Class
Partial Public Class xlTables
    Private m_tables As New Collection

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public Function Count() As Integer
        Return m_tables.Count
    End Function
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public Sub Remove(ByVal index)
        ' Removing a missing index is ignored.
        On Error Resume Next
        m_tables.Remove(index)
    End Sub
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public Function exists(ByVal index) As Boolean
        Dim tmp As xlTable
        ' A failed lookup leaves tmp as Nothing, so exists returns False and does not throw.
        On Error Resume Next
        tmp = CType(m_tables.Item(index), xlTable)
        If tmp Is Nothing Then
            exists = False
        Else
            exists = True
        End If
    End Function
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public Function item(ByVal index) As xlTable
        ' A missing index returns Nothing.
        On Error Resume Next
        item = CType(m_tables.Item(index), xlTable)
    End Function
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public Sub Add(ByVal itm As xlTable)
        On Error GoTo reDeclare
        m_tables.Add(itm, itm.LocalName, Nothing, Nothing)
        Exit Sub
reDeclare:
        ' Error 457 means the key is already in the collection. The retry with the same key fails
        ' silently, so the table already stored is kept and itm is dropped. Other errors also end
        ' the call without adding.
        If Err.Number = 457 Then '重复声明错误
            On Error Resume Next
            m_tables.Add(itm, itm.LocalName, Nothing, Nothing)
        End If
    End Sub
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public Sub clear()
        Dim index As Integer
        On Error GoTo reDeclare
        ' Removing from the end keeps the remaining indexes valid. Any error stops the loop
        ' silently.
        For index = m_tables.Count To 1 Step -1
            m_tables.Remove(index)
        Next
        Exit Sub
reDeclare:
    End Sub
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public Function GetFld(ByVal rtfId As Integer) As xlField
        Dim s_rfd_localName As String

        ' The key is built the same way as xlField.FieldLocalName, "FLD" plus the id.
        s_rfd_localName = "FLD" & rtfId
        Return GetFld(s_rfd_localName)
    End Function
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public Function ExistsFld(ByVal rtfId As Integer, Optional ByRef rttId As Integer = 0) As Boolean
        Dim field As xlField
        ' For id 0 the method returns before rttId is reset, so the caller's value is left
        ' unchanged.
        If rtfId = 0 Then Return False
        rttId = 0
        field = Me.GetFld(rtfId)
        If Not field Is Nothing Then
            rttId = TryCast(field.Parent, xlTable).tabId
        End If
        Return Not field Is Nothing
    End Function
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public Function GetFld(ByVal localName As String) As xlField
        Dim index As Integer
        Dim table As xlTable
        Dim field As xlField = Nothing
        ' A numeric name is sent to the Integer overload, so "5" looks up "FLD5".
        If IsNumeric(localName) Then
            Return GetFld(CInt(localName))
        End If
        ' Tables are searched in the order they were added, and the first match wins.
        For index = 1 To m_tables.Count
            table = CType(m_tables.Item(index), xlTable)
            field = table.fld(localName)
            If Not field Is Nothing Then Return field
        Next
        Return field
    End Function
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
    Public Function GetIsMergeFldsOnRC(ByVal flag As String, ByVal ROrC As Integer) As String
        'flag:"r",if ROrC indicate a Row,get the merged fld on this Row
        '    "c",if ROrC indicate a Column,get the merged fld on this Column
        'returns "," splited fldsList
        Dim b As Boolean = False
        Dim i As Integer
        Dim field As xlField
        Dim fieldList As String = ""
        Dim table As xlTable
        For Each table In m_tables
            ' Only extended list tables with "r" and extended cross tables with "c" are scanned.
            ' Any other flag returns an empty string.
            If Not ((table.Style = CESEnum_TabStyle.ExtListTab AndAlso flag = "r") OrElse _
                    (table.Style = CESEnum_TabStyle.ExtCrossTab AndAlso flag = "c")) Then Continue For
            For i = 1 To table.fieldNum
                field = table.fld(i)
                If field.isMerge Then
                    If flag = "r" Then
                        ' The bounds are inclusive. With r1=4 and r2=6, rows 4, 5 and 6 all match.
                        b = If(field.rng.r1 > ROrC OrElse field.rng.r2 < ROrC, False, True)
                    Else
                        b = If(field.rng.c1 > ROrC OrElse field.rng.c2 < ROrC, False, True)
                    End If
                    If b Then
                        Call PubWeb.f_appItemToList(field.LocalName, fieldList, ",", True)
                    End If
                End If
            Next
        Next
        Return fieldList
    End Function
#End If

End Class
End Namespace
