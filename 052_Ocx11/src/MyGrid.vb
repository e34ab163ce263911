Imports System.ComponentModel
Imports System.Xml

<System.Drawing.ToolboxBitmap(GetType(System.Windows.Forms.DataGridView))> Public Class MyGrid
    Inherits DataGridView

    ''' <summary>
    ''' Parsed form of one format XML string, built by CellFormat and cached in oFormatDic. Font
    ''' stays Nothing for the normal text style, and Bgcolor is filled only when iBgcolor is not -1,
    ''' which stands for no background.
    ''' </summary>
    Private Class DataFormatInfo
        ''数值型
        Public iClassType As MyGrid.CESEnum_FontClass
        Public iDigits As Integer '小数位
        Public bThousand As Boolean '千分位
        Public iNegative As CESEnum_FontNegative '负数
        ''时间型
        Public iDataType As CESEnum_FontDateTimeType '显示类型
        Public iTimeType As CESEnum_FontTimeType '时间显示类型
        ''自定义
        Public sCustomType As String = "" '自定义显示类型
        ''文本对齐方式
        Public iLevel As Integer
        ''文本属性
        Public iFont As Integer
        Public Font As Font
        ''背景颜色
        Public iColor As Integer
        Public iBgcolor As Integer
        Public Bgcolor As Color
    End Class
    ''数值型 日期时间型 时间型
    Friend Enum CESEnum_FontClass
        Normal = 1
        Numerial = 2
        DateTime = 3
        Time = 4
        Custom = 5
    End Enum
    ''对齐方式
    Friend Enum CESEnum_FontAlign
        MiddleLeft = 1
        MiddleCenter = 2
        MiddleRight = 3
    End Enum
    ''文本属性
    Friend Enum CESEnum_FontTxtFont
        Normal = 1
        Italic = 2          '斜体
        Bold = 3            '粗体
        BoldAndItalic = 4   '粗体+斜体
    End Enum
    ''负数显示格式
    Friend Enum CESEnum_FontNegative
        Format1 = 1 '-21345.679
        Format2 = 2 '(21345.679)
        Format3 = 3 '(21345.679)  红色
        Format4 = 4 '21345.679 红色
        Format5 = 5 '红色
    End Enum
    ''日期时间型
    Friend Enum CESEnum_FontDateTimeType
        Format1 = 1
        Format2 = 2
        Format3 = 3
        Format4 = 4
        Format5 = 5
        Format6 = 6
        Format7 = 7
        Format8 = 8
        Format9 = 9
    End Enum
    ''时间型
    Friend Enum CESEnum_FontTimeType
        Format1 = 1
        Format2 = 2
        Format3 = 3
        Format4 = 4
        Format5 = 5
        Format6 = 6
        Format7 = 7
        Format8 = 8
    End Enum

    ''' <summary>
    ''' The constructor reads this flag while it still holds its initial True, so alternating row
    ''' colours are set up at construction.
    ''' </summary>
    Private m_bSetAlternatingRowsColor As Boolean = True

    ''' <summary>
    ''' Grid行交叉变色标志
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <DefaultValue(True)>
    Public Property SetAlternatingRowsColor() As Boolean
        Get
            Return m_bSetAlternatingRowsColor
        End Get
        Set(value As Boolean)
            m_bSetAlternatingRowsColor = value
        End Set
    End Property

    '带筛选的标志
    Private m_bFilteringEnabledValue As Boolean = False

    ''' <summary>
    ''' 是否有排序空间
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>DataTable或者BindingSource不能设置筛选，否则AdoType，SortName、DataName、无法调用</remarks>
    <DefaultValue(False)>
    Public Property FilteringEnabled() As Boolean
        Get
            Return m_bFilteringEnabledValue
        End Get
        Set(value As Boolean)
            ' Read by the DataSourceChanged handler, so it has to be set before a data source is
            ' assigned for auto-filter header cells to be installed.
            m_bFilteringEnabledValue = value
        End Set
    End Property

    ''' <summary>
    ''' Sets grid defaults, scales sizes for DPI and wires the drag mouse-down handler; it goes
    ''' through the private ClearCols overload so no DataChanged event is raised during
    ''' construction.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        AllowUserToAddRows = False '可以添加行，为True，对于DataSource会有异常
        AllowUserToDeleteRows = False
        BackgroundColor = SystemColors.Window
        BorderStyle = BorderStyle.Fixed3D
        SelectionMode = DataGridViewSelectionMode.FullRowSelect
        ColumnHeadersHeightSizeMode = Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        RowTemplate.Resizable = DataGridViewTriState.[False]
        RowHeadersWidthSizeMode = Windows.Forms.DataGridViewRowHeadersWidthSizeMode.EnableResizing
        ResourceControl.GetDpi(Me)
        If ResourceControl.m_bUseDpi Then
            ' The GridConst widths are shared by every grid, so they are scaled only while the
            ' check-box width still holds its unscaled 30; at a factor of 1.5 it becomes 45 and
            ' later grids skip the block instead of scaling it again.
            If GridConst.cstColWidthChkBox = 30 Then
                GridConst.cstColWidthChkBox = CInt(GridConst.cstColWidthChkBox * ResourceControl.m_fDpi)
                GridConst.cstColWidthPopButton = CInt(GridConst.cstColWidthPopButton * ResourceControl.m_fDpi)
            End If
            ' The header height belongs to this instance, so it is scaled for each grid.
            ColumnHeadersHeight = CInt(ColumnHeadersHeight * ResourceControl.m_fDpi)
        End If
        ' Even rows use the window colour and odd rows the light grey in m_oOddColor; SetRowColor
        ' with eNoColor gives a row an empty back colour so it falls back to these.
        If m_bSetAlternatingRowsColor Then
            RowsDefaultCellStyle.BackColor = SystemColors.Window
            AlternatingRowsDefaultCellStyle.BackColor = m_oOddColor
        End If
        '增行
        If Not Me.ReadOnly Then
            ' With EditOnEnter a cell goes into edit mode as soon as it becomes current, which
            ' lets check-box and combo cells react to a single click.
            EditMode = DataGridViewEditMode.EditOnEnter
            EndEdit()
        End If

        m_bChkMultiSelect = False
        m_bAutoSort = True
        ' Column setup starts from an empty grid; AddCol adds the check column and the _Blank
        ' column again when the first column is added.
        ClearCols(False)
        AddHandler Me.MouseDown, AddressOf MyGrid_MouseDown
    End Sub

    ''' <summary>
    ''' Editing controls of the cell being edited; events are hooked in OnEditingControlShowing and
    ''' unhooked in OnCellEndEdit, so each stays Nothing while no pop-up or combo cell is in edit
    ''' mode.
    ''' </summary>
    Private m_oPopButton As DataGridViewPopButtonEditingControl
    Private m_oComboBox As DataGridViewComboBoxEditingControl

    ''' <summary>
    ''' Parsed formats keyed by the whole XML string, so columns that share the same format text
    ''' share one DataFormatInfo and each string is parsed once for the life of the grid.
    ''' </summary>
    Private oFormatDic As New Dictionary(Of String, DataFormatInfo)

    ''' <summary>
    ''' True only while SetDataSource binds a table; during that time column conversions do not
    ''' shift for the check column and OnRowEnter is suppressed.
    ''' </summary>
    Private m_bDataSource As Boolean = False

#Region "自定义事件定义"
    ''' <summary>
    ''' Raised from OnColumnHeaderMouseClick when AutoSort is off, carrying the column name and the
    ''' toggled direction; the grid does not sort in that case, so the handler has to.
    ''' </summary>
    Public Event headerClicked(sortName As String, sortMode As SortOrder)

    ''' <summary>
    ''' Raised from OnPopup after the event's column index has been converted to caller numbering.
    ''' </summary>
    Public Event popup(sender As Object, e As BtnPopupEventArgs)

    ''' <summary>
    ''' Raised from OnPopClear with the column in caller numbering.
    ''' </summary>
    Public Event popClear(rowIndex As Integer, columnIndex As Integer)

    ''' <summary>
    ''' Raised while a combo cell is being edited, giving the row, the caller column, the selected
    ''' value and the shown text.
    ''' </summary>
    Public Event SelectedIndexChanged(rowIndex As Integer, columnIndex As Integer, itemData As Object, text As String)

    ''' <summary>
    ''' Raised after a header check box has set every editable cell in its column; the event
    ''' arguments then hold the changed rows and the caller column number.
    ''' </summary>
    Public Event CheckBoxHeaderClicked As DataGridViewCheckBoxHeaderEventHander

    'MyGrid产生DataChanged事件给VBGrid, OcxGrid
    Public Event DataChanged()
#End Region

#Region "属性"

    '自动排序
    Private m_bAutoSort As Boolean
    ''' <summary>
    ''' Switching this changes every sortable column between Automatic, where the grid sorts on a
    ''' header click, and Programmatic, where OnColumnHeaderMouseClick raises headerClicked instead;
    ''' NotSortable columns such as hidden, check-box and image columns keep that mode.
    ''' </summary>
    Public Property AutoSort() As Boolean
        Get
            Return m_bAutoSort
        End Get
        Set(value As Boolean)
            If m_bAutoSort = value Then Return
            m_bAutoSort = value
            For i As Integer = 0 To ColumnCount - 1
                Dim oCol As DataGridViewColumn = Columns(i)
                If oCol.SortMode = DataGridViewColumnSortMode.NotSortable Then Continue For
                oCol.SortMode = CType(IIf(value, DataGridViewColumnSortMode.Automatic, DataGridViewColumnSortMode.Programmatic), DataGridViewColumnSortMode)
            Next i
        End Set
    End Property

    ''' <summary>
    ''' Settings a dialog's designer gives the grid: pasting into pop-up cells (this grid pastes into none), a click on a
    ''' cell checking its row and Ctrl/Shift selection checking rows (the dialogs that set them check rows themselves),
    ''' and rows dragged by their header only (see MyGrid_MouseDown).
    ''' </summary>
    Public Property CanPaste2Popup As Boolean
    Public Property ClickCellToChecked As Boolean
    Public Property CtrlShiftSelectMode As Boolean
    Public Property DragOnlyRowHeader As Boolean

    ''需要checkbox时，先AddColEx第一列，用法
    ''MyGrid1.AddColEx "名字", 100, eStyleCheckBox, 5,, vbLeftJustify, False, True, True, "NAME"
    Private m_bChkMultiSelect As Boolean

    ''' <summary>
    ''' Turning this on inserts the check column at grid index 0 through AddChkSelect; turning it
    ''' off removes column 0 and clears the colour of rows that were checked. In design mode only
    ''' the flag is stored.
    ''' </summary>
    Public Property ChkMultiSelect() As Boolean
        Get
            Return m_bChkMultiSelect
        End Get
        Set(value As Boolean)
            If m_bChkMultiSelect = value Then Return
            Dim sRows As String = ""
            If Not DesignMode Then
                ' The checked rows have to be collected before the flag changes and the column
                ' goes, because Checked reads column 0 only while the flag is on.
                If Not value Then sRows = CheckedRows()
            End If
            m_bChkMultiSelect = value
            If DesignMode Then Return
            If value Then
                AddChkSelect()
            Else
                ' Column 0 is taken to be the check column here, so it is removed without checking
                ' its name.
                If ColumnCount > 0 Then Columns.RemoveAt(0)
                If Not String.IsNullOrEmpty(sRows) Then
                    Dim rs() As String = sRows.Split(","c)
                    For i As Integer = 0 To rs.Length - 1
                        ' Rows that were checked carried the eChecked colour set by
                        ' OnCellValueChanged; eNoColor returns them to the grid defaults.
                        SetRowColor(CInt(rs(i)), CESEnum_GrdColor.eNoColor)
                    Next i
                End If
            End If
        End Set
    End Property
    ''新增行时，是否默认选中chk
    ''lbSign之前用，现在改用cell(0) 存放
    Private m_bMultiSelectChecked As Boolean = False
    ''' <summary>
    ''' Initial state of the header check box that AddChkSelect gives the check column.
    ''' </summary>
    Public Property MultiSelectChecked() As Boolean
        Get
            Return m_bMultiSelectChecked
        End Get
        Set(value As Boolean)
            m_bMultiSelectChecked = value
        End Set
    End Property

    ''chkbox是否被选中()
    ''<param name="rowIndex" "></param>
    ''<value>被选中的行数</value>
    Default Public Property [Checked](rowIndex As Integer) As Boolean
        Get
            ' Column 0 holds the check state only in multi-select mode, so without it, and for a
            ' row outside 0 to RowCount - 1, every row reads as unchecked.
            If Not m_bChkMultiSelect Then Return False
            If rowIndex < 0 OrElse rowIndex >= RowCount Then Return False
            ' EditedFormattedValue holds a click that has not been committed yet; Mono's check cell gives False there
            ' until it is clicked, whatever its value, so the value is read unless the cell was changed.
            Dim cell As DataGridViewCell = Rows(rowIndex).Cells(0)
            Dim editing As IDataGridViewEditingCell = TryCast(cell, IDataGridViewEditingCell)
            If cell.IsInEditMode AndAlso editing IsNot Nothing AndAlso editing.EditingCellValueChanged Then Return CBool(cell.EditedFormattedValue)
            Return CBool(cell.Value)
        End Get
        Set(value As Boolean)
            ' Out-of-range rows and grids without the check column are ignored rather than raising
            ' an error.
            If Not m_bChkMultiSelect Then Return
            If rowIndex < 0 Then Return
            If rowIndex >= RowCount Then Return
            Rows(rowIndex).Cells(0).Value = value
        End Set
    End Property
    ''返回已钩选的行数
    ''<value>返回已钩选的行数表示为正数，不是行数索引</value>
    Public ReadOnly Property CheckedRowsCount() As Integer
        Get
            ' Counts through the Checked property, so a click that has not been committed yet is
            ' counted too.
            Dim iCount As Integer = 0
            For r As Integer = 0 To RowCount - 1
                If [Checked](r) Then iCount += 1
            Next r
            Return iCount
        End Get
    End Property
#Region "Image属性"

    ''得到/设置当前cell ImageValue属性
    ''该cell所在的列应为ImageColumn时有效，否则ImageValue的返回为Nothing
    Public Property ImageValue() As Object
        Get
            ' Cells that are not image cells give Nothing, and the setter leaves them unchanged.
            If CurrentCell Is Nothing Then Return Nothing
            If Not TypeOf CurrentCell Is DataGridViewImageCell Then Return Nothing
            Return CurrentCell.Value
        End Get
        Set(value As Object)
            If CurrentCell Is Nothing Then Return
            If TypeOf CurrentCell Is DataGridViewImageCell Then CurrentCell.Value = value
        End Set
    End Property

    ''得到/设置当前行指定列的ImageValue
    ''<param name="columnIndex_">指定的列索引，基1</param>
    Public Property ImageValue(columnIndex_ As Integer) As Object
        Get
            If CurrentRow Is Nothing Then Return Nothing
            ' Passes the caller's 1-based column on; the (row, column) overload does the
            ' conversion.
            Return ImageValue(CurrentRow.Index, columnIndex_)
        End Get
        Set(value As Object)
            If CurrentRow Is Nothing Then Return
            ImageValue(CurrentRow.Index, columnIndex_) = value
        End Set
    End Property

    ''得到/设置指定行、指定列的ImageValue
    ''<param name="rowIndex">指定行，基0</param>
    ''<param name="columnIndex_">指定的列索引，基1</param>
    Property ImageValue(rowIndex As Integer, columnIndex_ As Integer) As Object
        Get
            ' Column 1 is the first caller column; ColumnInGridBaseZero moves it past the check
            ' column when that column is present. A row or column out of range, or a cell that is
            ' not an image cell, gives Nothing.
            If columnIndex_ <= 0 Or rowIndex < 0 Then Return Nothing
            columnIndex_ = ColumnInGridBaseZero(columnIndex_)
            If columnIndex_ > ColumnCount Then Return Nothing
            If rowIndex >= RowCount Then Return Nothing
            If Not TypeOf Rows(rowIndex).Cells(columnIndex_) Is DataGridViewImageCell Then Return Nothing
            Return Rows(rowIndex).Cells(columnIndex_).Value
        End Get
        Set(value As Object)
            If columnIndex_ <= 0 Or rowIndex < 0 Then Return
            columnIndex_ = ColumnInGridBaseZero(columnIndex_)
            If columnIndex_ > ColumnCount Then Return
            If rowIndex >= RowCount Then Return
            If Not TypeOf Rows(rowIndex).Cells(columnIndex_) Is DataGridViewImageCell Then Return
            Rows(rowIndex).Cells(columnIndex_).Value = value
        End Set
    End Property

    ''得到/设置当前行指定列的ImageValue
    ''对于数据源管理的grid，可基于BindSource表更新数据
    ''<param name="columnName">列名</param>
    Public Property ImageValue(columnName As String) As Object
        Get
            If CurrentRow Is Nothing Then Return Nothing
            Return ImageValue(CurrentRow.Index, columnName)
        End Get
        Set(value As Object)
            If CurrentRow Is Nothing Then Return
            ImageValue(CurrentRow.Index, columnName) = value
        End Set
    End Property

    ''得到/设置指定行、指定列的ImageValue
    ''对于数据源管理的grid，可基于BindSource表更新数据
    ''<param name="rowIndex">指定行，基0</param>
    ''<param name="columnName">列名</param>
    Public Property ImageValue(rowIndex As Integer, columnName As String) As Object
        Get
            ' Addressing by name needs no offset because the check column has a name of its own; a
            ' blank name or an out-of-range row gives Nothing.
            If rowIndex < 0 Or Trim(columnName) = "" Then Return Nothing
            If rowIndex >= RowCount Then Return Nothing
            If Not TypeOf Rows(rowIndex).Cells(columnName) Is DataGridViewImageCell Then Return Nothing
            Return Rows(rowIndex).Cells(columnName).Value
        End Get
        Set(value As Object)
            If rowIndex < 0 Or Trim(columnName) = "" Then Return
            If rowIndex >= RowCount Then Return
            If Not TypeOf Rows(rowIndex).Cells(columnName) Is DataGridViewImageCell Then Return
            Rows(rowIndex).Cells(columnName).Value = value
        End Set
    End Property

    ''得到/设置当前cell ValueIsIcon属性
    ''该cell所在的列应为ImageColumn时有效，否则ImageValue的返回为Nothing
    Public Property ValueIsIcon() As Boolean
        Get
            ' ValueIsIcon tells the cell to expect an Icon rather than an Image; SetImageValue
            ' reads it to decide which kind of object to load.
            If CurrentCell Is Nothing Then Return False
            If Not TypeOf CurrentCell Is DataGridViewImageCell Then Return False
            Return CType(CurrentCell, DataGridViewImageCell).ValueIsIcon
        End Get
        Set(value As Boolean)
            If CurrentCell Is Nothing Then Return
            If Not TypeOf CurrentCell Is DataGridViewImageCell Then Return
            CType(CurrentCell, DataGridViewImageCell).ValueIsIcon = value
        End Set
    End Property

    ''得到/设置当前行指定列的ValueIsIcon
    ''<param name="columnIndex_">指定的列索引，基1</param>
    Public Property ValueIsIcon(columnIndex_ As Integer) As Boolean
        Get
            If CurrentRow Is Nothing Then Return False
            Return ValueIsIcon(CurrentRow.Index, columnIndex_)
        End Get
        Set(value As Boolean)
            If CurrentRow Is Nothing Then Return
            ValueIsIcon(CurrentRow.Index, columnIndex_) = value
        End Set
    End Property

    ''得到/设置指定行、指定列的ValueIsIcon
    ''<param name="rowIndex">指定行，基0</param>
    ''<param name="columnIndex_">指定的列索引，基1</param>
    Public Property ValueIsIcon(rowIndex As Integer, columnIndex_ As Integer) As Boolean
        Get
            ' Same range and type checks as ImageValue; any cell that is not an image cell reads
            ' as False.
            If columnIndex_ <= 0 Or rowIndex < 0 Then Return False
            columnIndex_ = ColumnInGridBaseZero(columnIndex_)
            If columnIndex_ > ColumnCount Then Return False
            If rowIndex >= RowCount Then Return False
            If Not TypeOf Rows(rowIndex).Cells(columnIndex_) Is DataGridViewImageCell Then Return False
            Return CType(Rows(rowIndex).Cells(columnIndex_), DataGridViewImageCell).ValueIsIcon
        End Get
        Set(value As Boolean)
            If columnIndex_ <= 0 Or rowIndex < 0 Then Return
            columnIndex_ = ColumnInGridBaseZero(columnIndex_)
            If columnIndex_ > ColumnCount Then Return
            If rowIndex >= RowCount Then Return
            If Not TypeOf Rows(rowIndex).Cells(columnIndex_) Is DataGridViewImageCell Then Return
            CType(Rows(rowIndex).Cells(columnIndex_), DataGridViewImageCell).ValueIsIcon = value
        End Set
    End Property

    ''得到/设置当前行指定列的ValueIsIcon
    ''对于数据源管理的grid，可基于BindSource表更新数据
    ''<param name="columnName">列名</param>
    Public Property ValueIsIcon(columnName As String) As Boolean
        Get
            If CurrentRow Is Nothing Then Return False
            Return ValueIsIcon(CurrentRow.Index, columnName)
        End Get
        Set(value As Boolean)
            If CurrentRow Is Nothing Then Return
            ValueIsIcon(CurrentRow.Index, columnName) = value
        End Set
    End Property

    ''得到/设置指定行、指定列的ValueIsIcon
    ''对于数据源管理的grid，可基于BindSource表更新数据
    ''<param name="rowIndex">指定行，基0</param>
    ''<param name="columnName">列名</param>
    Public Property ValueIsIcon(rowIndex As Integer, columnName As String) As Boolean
        Get
            ' A blank name or an out-of-range row gives False, and the setter does nothing in
            ' those cases.
            If rowIndex < 0 Or Trim(columnName) = "" Then Return False
            If rowIndex >= RowCount Then Return False
            If Not TypeOf Rows(rowIndex).Cells(columnName) Is DataGridViewImageCell Then Return False
            Return CType(Rows(rowIndex).Cells(columnName), DataGridViewImageCell).ValueIsIcon
        End Get
        Set(value As Boolean)
            If rowIndex < 0 Or Trim(columnName) = "" Then Return
            If rowIndex >= RowCount Then Return
            If Not TypeOf Rows(rowIndex).Cells(columnName) Is DataGridViewImageCell Then Return
            CType(Rows(rowIndex).Cells(columnName), DataGridViewImageCell).ValueIsIcon = value
        End Set
    End Property

    ''得到/设置指定列的ValuesAreIcons
    ''<param name="columnIndex_">指定的列索引，基1</param>
    Public Property ValuesAreIcons(columnIndex_ As Integer) As Boolean
        Get
            ' Works on the whole column rather than one cell; columns that are not image columns
            ' read as False and are left unchanged.
            If columnIndex_ <= 0 Then Return False
            columnIndex_ = ColumnInGridBaseZero(columnIndex_)
            If columnIndex_ > ColumnCount Then Return False
            If Not TypeOf Columns(columnIndex_) Is DataGridViewImageColumn Then Return False
            Return CType(Columns(columnIndex_), DataGridViewImageColumn).ValuesAreIcons
        End Get
        Set(value As Boolean)
            If columnIndex_ <= 0 Then Return
            columnIndex_ = ColumnInGridBaseZero(columnIndex_)
            If columnIndex_ > ColumnCount Then Return
            If Not TypeOf Columns(columnIndex_) Is DataGridViewImageColumn Then Return
            CType(Columns(columnIndex_), DataGridViewImageColumn).ValuesAreIcons = value
        End Set
    End Property

    ''得到/设置指定列的ValuesAreIcons
    ''对于数据源管理的grid，可基于BindSource表更新数据
    ''<param name="columnName">列名</param>
    Public Property ValuesAreIcons(columnName As String) As Boolean
        Get
            ' A name that matches no column, or a column that is not an image column, reads as
            ' False.
            If Trim(columnName) = "" Then Return False
            If Not TypeOf Columns(columnName) Is DataGridViewImageColumn Then Return False
            Return CType(Columns(columnName), DataGridViewImageColumn).ValuesAreIcons
        End Get
        Set(value As Boolean)
            If Trim(columnName) = "" Then Return
            If Not TypeOf Columns(columnName) Is DataGridViewImageColumn Then Return
            CType(Columns(columnName), DataGridViewImageColumn).ValuesAreIcons = value
        End Set
    End Property

#End Region

#Region "格式化的值FormattedValue"

    ''由FormattedValue属性返回的当前单元格中显示的格式化值
    ''得到/设置当前cell FormattedValue
    Public ReadOnly Property FormattedValue() As String
        Get
            ' FormattedValue is the text the cell shows after formatting, including what
            ' CellFormatting wrote, so it can differ from Value.
            If CurrentCell Is Nothing Then Return ""
            If CurrentCell.FormattedValue Is Nothing Then Return ""
            Return CurrentCell.FormattedValue.ToString
        End Get
    End Property

    ''得到/设置当前行指定列的FormattedValue
    ''<param name="columnIndex_">指定的列索引，基1</param>
    Public ReadOnly Property FormattedValue(columnIndex_ As Integer) As String
        Get
            If CurrentRow Is Nothing Then Return ""
            ' The current row is combined with the caller column; with no current row the result
            ' is an empty string.
            Return FormattedValue(CurrentRow.Index, columnIndex_)
        End Get
    End Property

    ''得到/设置指定行、指定列的FormattedValue
    ''<param name="rowIndex">指定行，基0</param>
    ''<param name="columnIndex_">指定的列索引，基1</param>
    Public ReadOnly Property FormattedValue(rowIndex As Integer, columnIndex_ As Integer) As String
        Get
            If columnIndex_ <= 0 Or rowIndex < 0 Then Return FormattedValue
            columnIndex_ = ColumnInGridBaseZero(columnIndex_)
            If columnIndex_ > ColumnCount Then Return FormattedValue
            If rowIndex >= RowCount Then Return FormattedValue
            ' A cell whose formatted value is Nothing gives an empty string rather than an error.
            If Rows(rowIndex).Cells(columnIndex_).FormattedValue Is Nothing Then Return ""
            Return Rows(rowIndex).Cells(columnIndex_).FormattedValue.ToString
        End Get
    End Property

    ''得到/设置当前行指定列的FormattedValue
    ''对于数据源管理的grid，可基于BindSource表更新数据
    ''<param name="columnName">列名</param>
    Public ReadOnly Property FormattedValue(columnName As String) As String
        Get
            ' With no current row the result is an empty string.
            If CurrentRow Is Nothing Then Return ""
            Return FormattedValue(CurrentRow.Index, columnName)
        End Get
    End Property

    ''得到/设置指定行、指定列的FormattedValue
    ''对于数据源管理的grid，可基于BindSource表更新数据
    ''<param name="rowIndex">指定行，基0</param>
    ''<param name="columnName">列名</param>
    Public ReadOnly Property FormattedValue(rowIndex As Integer, columnName As String) As String
        Get
            If columnName.Length = 0 Or rowIndex < 0 Then Return FormattedValue
            If rowIndex >= RowCount Then Return FormattedValue
            ' A cell whose formatted value is Nothing gives an empty string.
            If Rows(rowIndex).Cells(columnName).FormattedValue Is Nothing Then Return ""
            Return Rows(rowIndex).Cells(columnName).FormattedValue.ToString
        End Get
    End Property

#End Region

#Region "Text属性"


    ''得到/设置当前cell的text属性
    Public Overrides Property Text() As String
        Get
            ' Returns the current cell's raw value as text; an empty grid or no current cell gives
            ' an empty string.
            If RowCount = 0 Then Return ""
            If CurrentCell Is Nothing Then Return ""
            If CurrentCell.Value Is Nothing Then
                ' An empty check-box cell reads as the text of False, so callers always get a
                ' Boolean string from a check-box column.
                If TypeOf CurrentCell Is DataGridViewCheckBoxCell Then Return CStr(False)
                Return ""
            End If
            Return CurrentCell.Value.ToString
        End Get
        Set(value As String)
            If CurrentCell Is Nothing Then Return
            CurrentCell.Value = value
        End Set
    End Property

    ''得到/设置当前行指定列的Text
    ''<param name="columnIndex_">指定的列索引，基1</param>
    Public Overloads Property Text(columnIndex_ As Integer) As String
        Get
            If CurrentRow Is Nothing Then Return ""
            ' Resolves against the current row; with none the getter returns an empty string and
            ' the setter does nothing.
            Return Text(CurrentRow.Index, columnIndex_)
        End Get
        Set(value As String)
            If CurrentRow Is Nothing Then Return
            Text(CurrentRow.Index, columnIndex_) = value
        End Set
    End Property

    ''得到/设置指定行、指定列的Text
    ''<param name="rowIndex">指定行，基0</param>
    ''<param name="columnIndex_">指定的列索引，基1</param>
    Public Overloads Property Text(rowIndex As Integer, columnIndex_ As Integer) As String
        Get
            ' Column 1 is the first caller column; an out-of-range row or column gives the base
            ' control's Text instead of a cell value.
            If columnIndex_ <= 0 Or rowIndex < 0 Then Return MyBase.Text
            columnIndex_ = ColumnInGridBaseZero(columnIndex_)
            If columnIndex_ > ColumnCount Then Return MyBase.Text
            If rowIndex >= RowCount Then Return MyBase.Text
            If Rows(rowIndex).Cells(columnIndex_).Value Is Nothing Then
                ' As with the current-cell Text, an empty cell in a check-box column reads as the
                ' text of False.
                If TypeOf Columns(columnIndex_) Is DataGridViewCheckBoxColumn Then Return CStr(False)
                Return ""
            End If
            Return Rows(rowIndex).Cells(columnIndex_).Value.ToString
        End Get
        Set(value As String)
            If columnIndex_ <= 0 Or rowIndex < 0 Then Return
            columnIndex_ = ColumnInGridBaseZero(columnIndex_)
            If columnIndex_ > ColumnCount Then Return
            If rowIndex >= RowCount Then Return
            ' The string is stored as given; the grid converts it to the column's ValueType only
            ' when it formats or parses the cell.
            Rows(rowIndex).Cells(columnIndex_).Value = value
        End Set
    End Property

    ''得到/设置指定行指定列critem存储获得的checked属性
    ''<param name="rOfDataBaseZero">指定行，基0</param>
    ''<param name="cBaseOne">指定列，基1</param>
    Public Property CheckedCell(rOfDataBaseZero As Integer, cBaseOne As Integer) As Boolean
        Get
            ' ValidRC_ rejects a bad row and turns the 1-based column into a grid index through
            ' its ByRef parameter, so cBaseZero holds the grid index only after the check.
            ' EditedFormattedValue is read so that a click not yet committed counts.
            Dim cBaseZero As Integer = cBaseOne
            If Not ValidRC_(rOfDataBaseZero, cBaseZero) Then Return False
            Return CBool(Rows(rOfDataBaseZero).Cells(cBaseZero).EditedFormattedValue)
        End Get
        Set(value As Boolean)
            Dim cBaseZero As Integer = cBaseOne
            If Not ValidRC_(rOfDataBaseZero, cBaseZero) Then Return
            Rows(rOfDataBaseZero).Cells(cBaseZero).Value = value
        End Set
    End Property

    ''得到/设置当前行指定列的Text
    ''对于数据源管理的grid，可基于BindSource表更新数据
    ''<param name="columnName">列名</param>
    Public Overloads Property Text(columnName As String) As String
        Get
            If CurrentRow Is Nothing Then Return ""
            ' Resolves against the current row; with none the getter returns an empty string and
            ' the setter does nothing.
            Return Text(CurrentRow.Index, columnName)
        End Get
        Set(value As String)
            If CurrentRow Is Nothing Then Return
            Text(CurrentRow.Index, columnName) = value
        End Set
    End Property

    ''得到/设置指定行、指定列的Text
    ''对于数据源管理的grid，可基于BindSource表更新数据
    ''<param name="rowIndex">指定行，基0</param>
    ''<param name="columnName">列名</param>
    ''得到指定行、指定列显示的文字(如链接的标题)，空时为defaultText
    Public Overloads ReadOnly Property Text(rowIndex As Integer, columnIndex_ As Integer, defaultText As String) As String
        Get
            ' Reads the shown text rather than the value, so a link cell gives its caption; a row
            ' or column out of range, or an empty shown text, gives defaultText.
            If columnIndex_ <= 0 Or rowIndex < 0 Or rowIndex >= RowCount Then Return defaultText
            columnIndex_ = ColumnInGridBaseZero(columnIndex_)
            If columnIndex_ >= ColumnCount Then Return defaultText
            Dim shown As Object = Rows(rowIndex).Cells(columnIndex_).FormattedValue
            If shown Is Nothing OrElse CStr(shown) = "" Then Return defaultText
            Return CStr(shown)
        End Get
    End Property

    Public Overloads Property Text(rowIndex As Integer, columnName As String) As String
        Get
            ' By name no column offset is needed; a blank name or an out-of-range row gives the
            ' base control's Text.
            If rowIndex < 0 Or Trim(columnName) = "" Then Return MyBase.Text
            If rowIndex >= RowCount Then Return MyBase.Text
            If Rows(rowIndex).Cells(columnName).Value Is Nothing Then
                ' An empty cell in a check-box column reads as the text of False, as in the
                ' indexed overloads.
                If TypeOf Columns(columnName) Is DataGridViewCheckBoxColumn Then Return CStr(False)
                Return ""
            End If
            Return Rows(rowIndex).Cells(columnName).Value.ToString
        End Get
        Set(value As String)
            If rowIndex < 0 Or Trim(columnName) = "" Then Return
            If rowIndex >= RowCount Then Return
            Rows(rowIndex).Cells(columnName).Value = value
        End Set
    End Property


#End Region

#Region "value属性"

    ''得到/设置当前cell Value属性
    Public Property Value() As Object
        Get
            ' An empty grid or no current cell gives Nothing; an empty check-box cell gives False
            ' and any other empty cell an empty string.
            If RowCount = 0 Then Return Nothing
            If CurrentCell Is Nothing Then Return Nothing
            If CurrentCell.Value Is Nothing Then
                If TypeOf CurrentCell Is DataGridViewCheckBoxCell Then Return False
                Return ""
            End If
            Return CurrentCell.Value
        End Get
        Set(value As Object)
            If CurrentCell Is Nothing Then Return
            CurrentCell.Value = value
        End Set
    End Property

    ''得到/设置指定行、指定列的Value
    ''<param name="rowIndex">指定行，基0</param>
    ''<param name="columnIndex_">指定的列索引，基1</param>
    Property Value(rowIndex As Integer, columnIndex_ As Integer) As Object
        Get
            ' Unlike the current-cell Value, an empty cell here gives Nothing rather than False or
            ' an empty string.
            If columnIndex_ <= 0 Or rowIndex < 0 Then Return Nothing
            columnIndex_ = ColumnInGridBaseZero(columnIndex_)
            If columnIndex_ > ColumnCount Then Return Nothing
            If rowIndex >= RowCount Then Return Nothing
            Return Rows(rowIndex).Cells(columnIndex_).Value
        End Get
        Set(value As Object)
            If columnIndex_ <= 0 Or rowIndex < 0 Then Return
            columnIndex_ = ColumnInGridBaseZero(columnIndex_)
            If columnIndex_ > ColumnCount Then Return
            If rowIndex >= RowCount Then Return
            Rows(rowIndex).Cells(columnIndex_).Value = value
        End Set
    End Property

#End Region

#Region "ReadOnly属性"

    ''得到/设置cell的ReadOnly
    ''<param name="rowIndex">指定行，基0</param>
    ''<param name="columnIndex_">指定的列索引，基1</param>
    Property CellReadonly(rowIndex As Integer, columnIndex_ As Integer) As Boolean
        Get
            ' An out-of-range position reads as read-only. Column 0 reaches the check column when
            ' ChkMultiSelect is on, because ColumnInGridBaseZero maps it to grid index 0.
            If columnIndex_ < 0 Or rowIndex < 0 Then Return True
            columnIndex_ = ColumnInGridBaseZero(columnIndex_)
            If columnIndex_ > ColumnCount Then Return True
            If rowIndex >= RowCount Then Return True
            Return Rows(rowIndex).Cells(columnIndex_).ReadOnly
        End Get
        Set(value As Boolean)
            If columnIndex_ < 0 Or rowIndex < 0 Then Return
            columnIndex_ = ColumnInGridBaseZero(columnIndex_)
            If columnIndex_ > ColumnCount Then Return
            If rowIndex >= RowCount Then Return
            Dim oCell As DataGridViewCell
            oCell = Rows(rowIndex).Cells(columnIndex_)
            oCell.ReadOnly = value
            ' Repaint is needed because CellPainting draws read-only check-box cells as lock
            ' images instead of check boxes.
            InvalidateCell(oCell)
        End Set
    End Property

#End Region

#Region "HeaderText属性"

    ''得到/设置指定列的HeaderText
    ''<param name="columnIndex_">指定的列索引，基1</param>
    Property HeaderText(columnIndex_ As Integer) As String
        Get
            ' Column 1 is the first caller column; column numbers of 0 or less give an empty
            ' string.
            If columnIndex_ <= 0 Then Return ""
            columnIndex_ = ColumnInGridBaseZero(columnIndex_)
            If columnIndex_ > ColumnCount Then Return ""
            Return Columns(columnIndex_).HeaderText
        End Get
        Set(value As String)
            If columnIndex_ <= 0 Then Return
            columnIndex_ = ColumnInGridBaseZero(columnIndex_)
            If columnIndex_ > ColumnCount Then Return
            Columns(columnIndex_).HeaderText = value
        End Set
    End Property

    ''得到/设置指定列的HeaderText
    ''<param name="columnName">指定列的列名</param>
    Property HeaderText(columnName As String) As String
        Get
            ' A name that matches no column gives Nothing from the collection, so an empty string
            ' is returned and the setter does nothing.
            Dim oCol As DataGridViewColumn = Columns(columnName)
            If oCol Is Nothing Then Return ""
            Return oCol.HeaderText
        End Get
        Set(value As String)
            Dim oCol As DataGridViewColumn = Columns(columnName)
            If oCol Is Nothing Then Return
            oCol.HeaderText = value
        End Set
    End Property

#End Region

#Region "排序信息"

    ''得到设置的排序列的名字
    Private m_sSortName As String
    ''' <summary>
    ''' Set by SortColumn and by header clicks while AutoSort is off; ClearSort empties it.
    ''' </summary>
    Public ReadOnly Property SortName() As String
        Get
            Return m_sSortName
        End Get
    End Property

    ''得到设置的排序方式
    Private m_oSortMode As SortOrder
    ''' <summary>
    ''' Ascending or Descending after a header click with AutoSort off, or whatever SortColumn last
    ''' recorded.
    ''' </summary>
    Public ReadOnly Property SortMode() As SortOrder
        Get
            Return m_oSortMode
        End Get
    End Property

#End Region

#Region "选中行信息"

    ''得到被选中的行里最小的行索引，如果没有被选中的行，则返回-1
    Public ReadOnly Property FristSelectedRowIndex() As Integer
        Get
            ' Both ends come from one pass over SelectedRows; -1 when no row is selected.
            Dim nFristIndex, nLastIndex As Integer
            GetFristAndLastSelectedRowIndex(nFristIndex, nLastIndex)
            Return nFristIndex
        End Get
    End Property

    ''得到被选中的行里最大的行索引，如果没有被选中的行，则返回-1
    Public ReadOnly Property LastSelectedRowIndex() As Integer
        Get
            Dim nFristIndex, nLastIndex As Integer
            ' The arguments go in swapped order, so the variable named nFristIndex receives the
            ' largest selected index and is returned as the last one.
            GetFristAndLastSelectedRowIndex(nLastIndex, nFristIndex)
            Return nFristIndex
        End Get
    End Property

#End Region

#End Region

#Region "Image Cell 操作"

    ''设置当前cell图片
    ''<param name="fileName">图片文件</param>
    Public Sub SetImageValue(fileName As String)
        ' The cell's ValueIsIcon decides whether GetImage loads an Icon or a Bitmap; an empty file
        ' name or a current cell that is not an image cell leaves the value unchanged.
        If fileName.Length = 0 Then Return
        If CurrentCell Is Nothing Then Return
        If Not TypeOf CurrentCell Is DataGridViewImageCell Then Return
        CurrentCell.Value = GetImage(fileName, CType(CurrentCell, DataGridViewImageCell).ValueIsIcon)
    End Sub

    ''设置当前行指定列的图片
    ''<param name="columnIndex_">指定的列索引，基1</param>
    ''<param name="fileName">图片文件</param>
    Public Sub SetImageValue(columnIndex_ As Integer, fileName As String)
        If CurrentRow Is Nothing Then Return
        SetImageValue(CurrentRow.Index, columnIndex_, fileName)
    End Sub

    ''设置指定cell的图片
    ''<param name="columnIndex_">指定的列索引，基1</param>
    ''<param name="fileName">图片文件</param>
    Public Sub SetImageValue(rowIndex As Integer, columnIndex_ As Integer, fileName As String)
        ' An empty file name, a bad position or a non-image cell leaves the cell as it is; a file
        ' that cannot be loaded gives a value of Nothing, since GetImage resumes past errors.
        If fileName.Length = 0 Then Return
        If columnIndex_ <= 0 Or rowIndex < 0 Then Return
        columnIndex_ = ColumnInGridBaseZero(columnIndex_)
        If columnIndex_ > ColumnCount Then Return
        If rowIndex >= RowCount Then Return
        If Not TypeOf Rows(rowIndex).Cells(columnIndex_) Is DataGridViewImageCell Then Return
        Rows(rowIndex).Cells(columnIndex_).Value = GetImage(fileName, CType(Rows(rowIndex).Cells(columnIndex_), DataGridViewImageCell).ValueIsIcon)
    End Sub

    ''设置当前行指定列的图片
    ''对于数据源管理的grid，可基于BindSource表更新数据
    ''<param name="columnName">列名</param>
    ''<param name="fileName">图片文件</param>
    Public Sub SetImageValue(columnName As String, fileName As String)
        If CurrentRow Is Nothing Then Return
        SetImageValue(CurrentRow.Index, columnName, fileName)
    End Sub

    ''设置指定行、指定列的图片
    ''对于数据源管理的grid，可基于BindSource表更新数据
    ''<param name="rowIndex">指定行，基0</param>
    ''<param name="columnName">列名</param>
    ''<param name="fileName">图片文件</param>
    Public Sub SetImageValue(rowIndex As Integer, columnName As String, fileName As String)
        ' Addressing by name skips the column conversion; the same empty and range checks apply as
        ' in the indexed overload.
        If fileName.Length = 0 Then Return
        If rowIndex < 0 Or Trim(columnName) = "" Then Return
        If rowIndex >= RowCount Then Return
        If Not TypeOf Rows(rowIndex).Cells(columnName) Is DataGridViewImageCell Then Return
        Rows(rowIndex).Cells(columnName).Value = GetImage(fileName, CType(Rows(rowIndex).Cells(columnName), DataGridViewImageCell).ValueIsIcon)
    End Sub

#End Region

#Region "方法"

#Region "排序相关"
    ''消除排序标记,内部使用
    Public Sub ClearSort()
        ' Records SortOrder.None through SortColumn, which also clears the sort glyph of the named
        ' column, then forgets the name; no rows are reordered.
        SortColumn(m_sSortName, SortOrder.None)
        m_sSortName = ""
    End Sub
#End Region


#Region "添加列"

    ''添加列
    ''<param name="header">表头文字</param>
    ''<param name="width">列宽度  post: 如果width是负数，则其绝对值是自动调整宽度的最小宽度</param>
    ''<param name="style">使用Enum CESEnum_GridColEditStyle的值</param>
    ''<param name="dataType">使用Enum CESEnum_GridColDataType的值</param>
    ''<param name="headAlign">标题对齐方式，使用DataGridViewContentAlignment的值</param>
    ''<param name="columnIndex_">插入列的位置，缺省时在末尾加列(基1)</param>
    ''<param name="sortMode">排序方式，使用DataGridViewColumnSortMode的值</param>
    ''<param name="valuesAreIcons">DataGridViewImageColumn时，使得单元格中的所有Value属性包含System.Drawing.Icon类型，故初始化时默认为False</param>
    ''<param name="showCheckBox">标题是否显示CheckBox</param>
    ''<param name="checked">当showCheckBox为true时，指示checkBox是否被勾选，即是否全选</param>
    ''<param name="name">列名</param>
    ''<param name="ImageLayout">针对DataGridViewImageColumn调整Image的显示，使用DataGridViewImageCellLayout的值</param>
    ''<param name="frozen">Whether the column stays in place when the grid scrolls sideways</param>
    ''<param name="minimumWidth">The least width the column may be given (0: the column's own)</param>
    ''<returns>添加的列index</returns>
    ''<remarks></remarks>
    Public Enum CESEnum_GridColEditStyle
        ''' <summary>
        ''' AddCol turns eStyleGeneral into a read-only text column, eStyleText into an editable
        ''' text column, eStyleCheckBox into a check-box column, eStyleDropDown into a combo column,
        ''' eStylePopup into a pop-up button column, eStylePopDate into a calendar column,
        ''' eStyleImage into a read-only image column and eStyleLink into a read-only link column.
        ''' </summary>
        eStyleGeneral = 0
        eStyleText = 1
        eStyleCheckBox = 2
        eStyleDropDown = 3
        eStylePopup = 4
        eStylePopDate = 5
        eStyleImage = 6
        eStyleLink = 7
        ' The same values under the other names the calling forms use.
        CESEGridEsReadOnly = eStyleGeneral
        CESGC_ETReadOnly = eStyleGeneral
        CESGesNone = eStyleGeneral
        CES_ReadOnly = eStyleGeneral
        CS_GridEditStyle_Normal = eStyleGeneral
        Disable = eStyleGeneral
        EDITSTYLE_NONE = eStyleGeneral
        EDIT_Normal = eStyleGeneral
        ESC_locked = eStyleGeneral
        ESEditStyle_Label = eStyleGeneral
        ESEnum_GridEdit_Normal = eStyleGeneral
        ES_Lbl = eStyleGeneral
        ES_TextBox_Disabled = eStyleGeneral
        ES_TextBox_ReadOnly = eStyleGeneral
        EdNon = eStyleGeneral
        EditNormal = eStyleGeneral
        Edit_ReadOnly = eStyleGeneral
        Esgcd_ReadOnly = eStyleGeneral
        GES_NoEdit = eStyleGeneral
        HideText = eStyleGeneral
        Lock = eStyleGeneral
        Normal = eStyleGeneral
        UnModify = eStyleGeneral
        cCEnormal = eStyleGeneral
        eEditStyleLabel = eStyleGeneral
        egcesNothing = eStyleGeneral
        egrdNone = eStyleGeneral
        esEditNone = eStyleGeneral
        gesNone = eStyleGeneral
        CESGC_ETEdit = eStyleText
        EDIT_LYEDIT = eStyleText
        ESEnum_GridEdit_TextBox = eStyleText
        ESMyGridControlTextBox = eStyleText
        EditBox = eStyleText
        GridColEditStyleTextBox = eStyleText
        Manual = eStyleText
        Num = eStyleText
        TexBox = eStyleText
        Text = eStyleText
        TextBox = eStyleText
        TextBox_MyGrid = eStyleText
        cesText = eStyleText
        eEditStyleInbox = eStyleText
        egcesTextBox = eStyleText
        enumText = eStyleText
        gECSTxt = eStyleText
        CESEGridEsCheckBox = eStyleCheckBox
        CESGC_ETCheck = eStyleCheckBox
        Check = eStyleCheckBox
        CheckBox = eStyleCheckBox
        CheckBox_MyGrid = eStyleCheckBox
        ES_Chk = eStyleCheckBox
        Edit_CheckBox = eStyleCheckBox
        GES_CheckBox = eStyleCheckBox
        GridColEditStyleCheckBox = eStyleCheckBox
        cCEchkbox = eStyleCheckBox
        eCheckBox = eStyleCheckBox
        gesCheck = eStyleCheckBox
        CESGesCombList = eStyleDropDown
        Combo = eStyleDropDown
        ComboBox = eStyleDropDown
        DropdownList = eStyleDropDown
        ESEditStyle_DropDown = eStyleDropDown
        ESGRID_COL_GVEECBO = eStyleDropDown
        ESMyGridControlCombo = eStyleDropDown
        ES_CbList_Free = eStyleDropDown
        ES_Cbo = eStyleDropDown
        EditDropList = eStyleDropDown
        GrdCbo = eStyleDropDown
        cCEdropdownlist = eStyleDropDown
        cstgsCbo = eStyleDropDown
        gesList = eStyleDropDown
        CESGesButton = eStylePopup
        ESC_Button = eStylePopup
        ESGRID_COL_GVEEBTNCBO = eStylePopup
        ESMyGridControlPopup = eStylePopup
        GrdPopup = eStylePopup
        PopButton = eStylePopup
        cesPopup = eStylePopup
        egcesChooseEditor = eStylePopup
        gesPopup = eStylePopup
        ePictureBox = eStyleImage
        image = eStyleImage
    End Enum

    Public Enum CESEnum_GridColDataType
        ''' <summary>
        ''' AdoType maps these to Int32, Decimal, DateTime and String value types; the aliases below
        ''' share those numbers, so [Long] also gives Int32 and ColDataTypeTime gives DateTime.
        ''' </summary>
        eColIsString = 0
        eColIsInt = 1
        eColIsDecimal = 2
        eColIsDate = 3
        ' The same values under the other names the calling forms use.
        CESEGridDataStr = eColIsString
        CESGD_DTString = eColIsString
        CESGdtText = eColIsString
        CES_FIELD_TYPE_STRING = eColIsString
        DATATYPE_STRING = eColIsString
        DataTypeString = eColIsString
        ESCString = eColIsString
        ES_S = eColIsString
        Esgdt_String = eColIsString
        GDT_String = eColIsString
        GridColDataTypeString = eColIsString
        METString = eColIsString
        [String] = eColIsString
        String_MyGrid = eColIsString
        TVarChar = eColIsString
        TYPE_String = eColIsString
        Text = eColIsString
        cdString = eColIsString
        cesString = eColIsString
        egcdtString = eColIsString
        egrdDataGen = eColIsString
        enumString = eColIsString
        esTypeString = eColIsString
        gCDTString = eColIsString
        [Integer] = eColIsInt
        [Long] = eColIsInt
        ColDataTypeTime = eColIsDate
    End Enum
    ''' <summary>
    ''' Builds a column of the requested style, names, sizes, aligns and inserts it, then returns
    ''' its position in caller numbering; any error during the work is caught by the handler at L1
    ''' and gives -1.
    ''' </summary>
    Public Function AddCol(header As String, Optional width As Integer = 100, Optional style As CESEnum_GridColEditStyle = CESEnum_GridColEditStyle.eStyleGeneral,
            Optional dataType As CESEnum_GridColDataType = CESEnum_GridColDataType.eColIsString, Optional headAlign As DataGridViewContentAlignment = DataGridViewContentAlignment.MiddleCenter,
            Optional columnIndex_ As Integer = -1, Optional sortMode As DataGridViewColumnSortMode = DataGridViewColumnSortMode.Automatic, Optional valuesAreIcons As Boolean = False, Optional showCheckBox As Boolean = True,
            Optional [checked] As Boolean = False, Optional name As String = "", Optional ImageLayout As DataGridViewImageCellLayout = DataGridViewImageCellLayout.Normal,
            Optional frozen As Boolean = False, Optional minimumWidth As Integer = 0) As Integer
        Dim oCol As DataGridViewColumn
        On Error GoTo L1
        ' The first column added to an empty grid brings the check column, when multi-select is
        ' on, and the trailing _Blank column. The flag stops the nested AddCol inside AddChkSelect
        ' from running this block again.
        If ColumnCount = 0 AndAlso Not m_bAddDefaultColumn Then
            m_bAddDefaultColumn = True
            If m_bChkMultiSelect Then AddChkSelect()
            AddBlankColumn()
            m_bAddDefaultColumn = False
        End If
        Select Case style
            Case CESEnum_GridColEditStyle.eStyleGeneral, CESEnum_GridColEditStyle.eStyleText
                Dim column As New DataGridViewTextBoxColumn()
                column.ReadOnly = (style = CESEnum_GridColEditStyle.eStyleGeneral)
                oCol = column
            Case CESEnum_GridColEditStyle.eStyleCheckBox '显示checkbox
                ' Remembered so that CellPainting takes its check-box path, which paints read-only
                ' check cells as lock images.
                m_bHasCheckboxColumn = True
                Dim column As New DataGridViewCheckBoxColumn()
                column.ReadOnly = False
                If showCheckBox Then
                    Dim checkBoxHeaderCell As DataGridViewCheckBoxHeaderCell =
                          New DataGridViewCheckBoxHeaderCell()

                    ' The header check box starts in the state given by the caller, and its clicks
                    ' go through OnCheckBoxHeaderClicked, which sets the whole column.
                    checkBoxHeaderCell.Checked = [checked]
                    AddHandler checkBoxHeaderCell.OnCheckBoxHeaderClicked, New DataGridViewCheckBoxHeaderEventHander(AddressOf OnCheckBoxHeaderClicked)
                    column.HeaderCell = checkBoxHeaderCell
                    ' Position 0 is the check column made by AddChkSelect, which gets no caption
                    ' and a fixed width; other check-box columns get three leading spaces so the
                    ' caption clears the header check box.
                    If columnIndex_ <> 0 Then '不是第一列的chk
                        column.HeaderText = "   " & header
                    Else
                        column.HeaderText = String.Empty
                        column.Resizable = DataGridViewTriState.[False]
                    End If
                ElseIf columnIndex_ <> 0 Then
                    column.HeaderText = header
                End If

                ' Check-box columns never go narrower than the shared check-box width, which the
                ' constructor may have scaled for DPI.
                column.MinimumWidth = GridConst.cstColWidthChkBox
                oCol = column
            Case CESEnum_GridColEditStyle.eStyleDropDown
                Dim column As New DataGridViewComboBoxColumn()
                column.ReadOnly = False
                ' With DisplayStyle Nothing the combo cell draws like plain text and shows its
                ' drop-down only while it is being edited.
                column.DisplayStyle = DataGridViewComboBoxDisplayStyle.Nothing
                oCol = column
            Case CESEnum_GridColEditStyle.eStylePopDate
                Dim column As New DataGridViewCalendarColumn()
                column.ReadOnly = False
                oCol = column
            Case CESEnum_GridColEditStyle.eStyleImage '显示image
                Dim column As New DataGridViewImageColumn()
                column.ReadOnly = True
                column.ValuesAreIcons = valuesAreIcons
                ' Setting NullValue to Nothing makes an empty image cell draw nothing instead of
                ' the grid's default missing-image picture.
                column.DefaultCellStyle.NullValue = Nothing
                column.MinimumWidth = GridConst.cstColWidthChkBox
                column.ImageLayout = ImageLayout
                oCol = column
            Case CESEnum_GridColEditStyle.eStyleLink '显示链接
                Dim column As New DataGridViewLinkColumn()
                column.ReadOnly = True
                oCol = column
            Case CESEnum_GridColEditStyle.eStylePopup
                Dim column As New DataGridViewPopButtonColumn()
                ' Pop-up columns are widened to at least the pop-up button width so the button
                ' always fits.
                If width < GridConst.cstColWidthPopButton Then width = GridConst.cstColWidthPopButton
                column.MinimumWidth = GridConst.cstColWidthPopButton
                oCol = column
            Case Else
                Dim column As New DataGridViewTextBoxColumn
                column.ReadOnly = True
                oCol = column
        End Select
        '标题位置
        oCol.HeaderCell.Style.Alignment = headAlign
        ' Without a name the header text becomes the name, so Columns(header) finds the column;
        ' two columns with the same header then share a name.
        If String.IsNullOrEmpty(name) Then
            name = header
        End If
        ' Check-box headers were already set in the style branch, so they are not overwritten
        ' here.
        If style <> CESEnum_GridColEditStyle.eStyleCheckBox Then
            oCol.HeaderText = header

        End If
        oCol.Name = name
        oCol.Frozen = frozen
        If minimumWidth > 0 Then oCol.MinimumWidth = minimumWidth

        ' Only positive widths are scaled for DPI: 100 at 1.25 becomes 125. Width 0 hides the
        ' column and also makes it fixed and unsortable. A width below the column's minimum is
        ' raised to it, as Windows Forms does (Mono throws instead).
        If width > 0 AndAlso ResourceControl.m_bUseDpi Then
            oCol.Width = CInt(width * ResourceControl.m_fDpi)
        Else
            oCol.Width = Math.Max(width, oCol.MinimumWidth)
        End If
        oCol.Visible = width <> 0
        ' Hidden columns, check-box columns and image columns are never sortable; every other
        ' column takes the sortMode argument.
        oCol.SortMode = CType(IIf(Not oCol.Visible Or style = CESEnum_GridColEditStyle.eStyleCheckBox Or style = CESEnum_GridColEditStyle.eStyleImage,
             DataGridViewColumnSortMode.NotSortable, sortMode), DataGridViewColumnSortMode)
        If width = 0 Then
            oCol.Resizable = DataGridViewTriState.[False]
        End If
        ' The ValueType from AdoType drives the grid's parsing of typed-in text and the DateTime
        ' test in MyGrid_CellFormatting.
        oCol.ValueType = AdoType(dataType)
        ' Check-box and image cells are centred, integer and decimal columns right-aligned and
        ' every other column left-aligned, whatever headAlign says.
        If style = CESEnum_GridColEditStyle.eStyleCheckBox Or style = CESEnum_GridColEditStyle.eStyleImage Then
            oCol.CellTemplate.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        Else
            If dataType = CESEnum_GridColDataType.eColIsInt Or dataType = CESEnum_GridColDataType.eColIsDecimal Then
                oCol.CellTemplate.Style.Alignment = DataGridViewContentAlignment.MiddleRight
            Else
                oCol.CellTemplate.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
            End If
        End If
        ' -1 inserts just before the last grid column so _Blank stays last: with a check column,
        ' one data column and _Blank the new column goes to index 2. 0 inserts at grid index 0,
        ' and positive values are caller positions converted to grid indexes.
        If columnIndex_ = -1 Then
            columnIndex_ = ColumnCount - 1
        ElseIf columnIndex_ > 0 Then
            columnIndex_ = ColumnInGridBaseZero(columnIndex_)
        End If
        Columns.Insert(columnIndex_, oCol)
        AddCol = columnIndex_
        ' The grid index is turned back into caller numbering; in the example above it gives 2
        ' with or without the check column.
        AddCol = ColumnIndexDefinedBaseOne(AddCol)
L0:
        oCol = Nothing
        Exit Function
' Any failure from building through inserting the column lands here and yields -1.
L1:
        AddCol = -1
        Resume L0

    End Function
    ''返回列的数据类型
    Private Shared Function AdoType(baseType As CESEnum_GridColDataType) As Type
        ' Unknown values fall to the String type, so only int, date and decimal produce other
        ' types.
        If baseType = CESEnum_GridColDataType.eColIsInt Then
            AdoType = Type.[GetType]("System.Int32")
        ElseIf baseType = CESEnum_GridColDataType.eColIsDate Then
            AdoType = Type.[GetType]("System.DateTime")
        ElseIf baseType = CESEnum_GridColDataType.eColIsDecimal Then
            AdoType = Type.[GetType]("System.Decimal")
        Else
            AdoType = Type.[GetType]("System.String")
        End If


    End Function

#End Region
    ''返回插入列在真实界面的位置
    Public Function ColumnIndex(c As Integer) As Integer
        ' Converts a 1-based caller column to the grid index, counting the check column when it is
        ' present.
        Return ColumnInGridBaseZero(c)
    End Function
    '在真实界面中列号和MGrid中列号不一致
    Public Function RealColumnIndex(c As Integer) As Integer
        ' Converts a grid index back to the 1-based caller column.
        Return ColumnIndexDefinedBaseOne(c)
    End Function

#Region "添加数据"

    ''整理界面基0列索引，实际可插入的列索引
    Private Function ColumnInGridBaseZero(cBaseOne As Integer) As Integer
        ' Adds one for the check column while ChkMultiSelect is on and no binding is in progress,
        ' then moves from base 1 to base 0: with the check column caller column 1 is grid index 1,
        ' without it grid index 0.
        ColumnInGridBaseZero = cBaseOne + IIf(m_bChkMultiSelect AndAlso Not m_bDataSource, 1, 0) - 1
    End Function
    ''对于界面基0的列索引，整理成用户定义的基1的列索引
    Private Function ColumnIndexDefinedBaseOne(cBaseZero As Integer) As Integer
        ' The inverse of ColumnInGridBaseZero: with the check column grid index 1 is caller column
        ' 1, without it grid index 0 is caller column 1.
        ColumnIndexDefinedBaseOne = cBaseZero - IIf(m_bChkMultiSelect AndAlso Not m_bDataSource, 1, 0) + 1
    End Function

    ''创建一个含有数据的DataView，并显示到列表中，没有主键的表使用的默认主键为rowid
    ''<param name="rs">数据表</param>
    ''<param name="hiddenCols">coma-delimited string containing the fields that should not be displayed</param>
    ''<param name="sortName">DataGridViewColumn中的Name</param>
    ''<param name="sortMode">排序类型，升降序</param>
    ''<param name="dataFormat">各个字段的数据格式，用于CellFormatting事件中设定DefaultCellStyle。
    '' 可用 CF.CellFormatter（Dim CF As New CF.CellFormatter、CF.ReadFormatSting）读取创建Hashtable -- Key：列名 Value：列的数据格式字符串 </param>
    Public Sub SetDataSource(rs As DataTable,
        Optional hiddenCols As String = "",
        Optional sortName As String = "",
        Optional sortMode As SortOrder = SortOrder.None,
        Optional dataFormat As Hashtable = Nothing)

        Dim column As DataGridViewColumn
        On Error GoTo L0
        ' Binds a table and configures the generated columns; every exit, whether normal, on a
        ' Nothing table or through an error, goes through L0, which restores the cursor, resets
        ' the binding flag, re-adds the check column and sets the first current cell.
        Me.UseWaitCursor = True
        Me.Cursor = Cursors.WaitCursor
        ' The public ClearCols removes old columns and the old source and raises DataChanged
        ' before the new table is bound.
        ClearCols()
        AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None

        ' With no table the method still runs the L0 tail, so the grid is left empty with the
        ' cursor restored.
        If rs Is Nothing Then GoTo L0
        ' While this is True, column conversions ignore the check column and OnRowEnter is
        ' suppressed; the check column is only added after the flag is cleared.
        m_bDataSource = True
        ' Format strings from a previous binding are dropped; the CellFormatting handler uses them
        ' only while this table has any.
        m_hDataFormat.Clear()

        ' bM0070
        If Not rs.Columns.Contains("_blank") Then rs.Columns.Add(New DataColumn("_blank"))
        ' The caller's DataTable gains a "_blank" column unless it already holds one, so this
        ' method changes the table it is given. That column becomes the last grid column and
        ' soaks up leftover width.
        Dim bindSource As New BindingSource(rs, Nothing)
        ' Assigning the source lets the grid generate one column per table column, named after the
        ' table column, so Columns(Hvis) finds each one below.
        DataSource = bindSource
        Dim dft As Integer = -1 '获取列宽自适应的第一列索引
        Dim j As Integer
        ' Every table column except the last is configured; the last grid column is turned into
        ' the fill column after the loop.
        Dim nFieldNums As Integer = rs.Columns.Count - 2
        Dim Hvis As String
        For j = 0 To nFieldNums
            Hvis = rs.Columns(j).ColumnName '(j)
            column = Columns(Hvis)
            With column
                ' For Decimal fields the DataColumn Caption carries a .NET format string; it is
                ' moved into the column's cell style and cleared on the table.
                If rs.Columns(j).DataType.Equals(System.Type.GetType("System.Decimal")) Then
                    If Not String.IsNullOrEmpty(rs.Columns(j).Caption) Then
                        column.DefaultCellStyle.Format = rs.Columns(j).Caption
                        rs.Columns(j).Caption = String.Empty
                    End If
                    .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                End If
                .ReadOnly = True
                ' Take away the marker from Excel fields.
                If Strings.Left(Hvis, 12) = "ExcelServer_" Then
                    .HeaderText = Mid(Hvis, 13)
                End If
                ' hiddenCols lists 1-based table positions, so with "2,5" the second and fifth
                ' fields are hidden; a field named __clientsysrowid__ in any letter case is hidden
                ' as well.
                column.Visible = Not f_itemExists(CStr(j + 1), hiddenCols, ",") AndAlso Not (Hvis.ToLower = "__clientsysrowid__")
                .Resizable = DataGridViewTriState.[True]
                ' Hidden columns cannot be resized, and dft records the first visible column as
                ' the target for the first current cell.
                If Not .Visible Then
                    .Resizable = DataGridViewTriState.[False]
                ElseIf dft = -1 Then
                    dft = j
                End If
                .HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            End With

            '将数据格式收集起来
            If dataFormat IsNot Nothing AndAlso dataFormat.ContainsKey(Hvis) Then
                ' A column with an XML format has its own Format cleared so the CellFormatting
                ' handler alone decides the shown text; the XML is stored under the 0-based table
                ' position.
                column.DefaultCellStyle.Format = ""
                m_hDataFormat.Add(j, dataFormat(Hvis))
            End If
        Next
        ' bM0070
        column = CType(Columns(ColumnCount - 1), DataGridViewTextBoxColumn)
        ' The last generated column is converted into the fill column, which renames it _Blank and
        ' sets Fill sizing.
        BlankColumnProp(CType(column, DataGridViewTextBoxColumn))
        ' When no column was visible dft takes the loop's end value, which is the index of the
        ' fill column.
        If dft = -1 Then dft = j

        '排序
        SortColumn(sortName, sortMode)

' Reached both after a normal binding and from any error raised above, so the steps below always
' run.
L0:
        '首先分配均等宽度，再自定义shink列宽
        CustomResizeColumns(rs)
        ' Clearing the flag before AddChkSelect lets the check column be inserted at grid index 0
        ' and restores the usual column offset.
        m_bDataSource = False

        Me.Cursor = Cursors.Default
        Me.UseWaitCursor = False
        ' The check column is always re-added after binding and becomes the column of the first
        ' current cell.
        If m_bChkMultiSelect Then
            AddChkSelect()
            dft = 0
        End If
        '绑定数据之后跳到第一行
        If dft = -1 Then dft = ColumnCount - 1
        ' Only a grid with rows gets a current cell; when dft was never set the last column is
        ' used.
        If RowCount > 0 Then CurrentCell = Rows(0).Cells(dft)
    End Sub

    ''使用基于查询生成的datatable，合理设置列宽
    Private Sub CustomResizeColumns(dt As DataTable)

        ' Relies on grid column i matching table column i, which holds while the check column has
        ' not been inserted yet, as when called from SetDataSource.
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return

        Dim nLength, nColLength As Integer
        Dim colMaxLength() As Integer = New Integer(ColumnCount - 1) {}
        '记录其值可使的行索引，避免出现多行被选中
        Dim colMaxLenghIdx() As Integer = New Integer(ColumnCount - 1) {}
        Dim nRowIdx, nColIdx, k As Integer
        ' Hidden columns get -1 so the row scan skips them.
        For nColIdx = 0 To ColumnCount - 1
            If Columns(nColIdx).Visible Then
                colMaxLength(nColIdx) = 0
            Else
                colMaxLength(nColIdx) = -1
            End If
        Next nColIdx
        k = dt.Columns.Count - 1
        nRowIdx = 0
        For Each row As DataRow In dt.Rows
            For nColIdx = 0 To k
                If Not (colMaxLength(nColIdx) = -1) Then
                    Dim currentValue As String = row(nColIdx).ToString()
                    ' ComputeLength is at most twice the character count, so a value whose doubled
                    ' length cannot beat the current best is skipped without being measured.
                    If currentValue.Length * 2 > colMaxLength(nColIdx) Then
                        nColLength = ComputeLength(currentValue)
                        ' Ties go to the later row, so among equally long values the last one
                        ' decides which row is measured.
                        If nColLength >= colMaxLength(nColIdx) Then
                            colMaxLength(nColIdx) = nColLength
                            colMaxLenghIdx(nColIdx) = nRowIdx
                        End If
                    End If
                End If
            Next
            nRowIdx += 1
        Next
        '最大列宽自适应
        For nColIdx = 0 To ColumnCount - 1
            If Columns(nColIdx).Visible Then
                ' The widest-looking cell is measured by the grid's own PreferredSize, and a
                ' column is only ever widened, never narrowed; a column with no non-empty value
                ' measures row 0.
                nLength = Rows(colMaxLenghIdx(nColIdx)).Cells(nColIdx).PreferredSize.Width
                If Columns(nColIdx).Width < nLength Then
                    Columns(nColIdx).Width = nLength
                End If
            End If
        Next nColIdx
    End Sub

    ''计算字符串长度，中文字符按2计
    Public Function ComputeLength(txt As String) As Integer
        ' Characters above code 255 count as 2 and all others as 1, so "ab" plus one Chinese
        ' character gives 4.
        Dim len As Integer = 0
        For i As Integer = 0 To txt.Length - 1
            If AscW(txt.Chars(i)) > 255 Then
                len += 2
            Else
                len += 1
            End If
        Next
        Return len
    End Function

#End Region

#Region "AutoSize相关"

    Public Overloads Sub AutoResizeColumns()
        ' Disabling user resizing for the call makes MyGrid_ColumnWidthChanged return early, so
        ' automatic width changes raise no ColumnWidthChanged event.
        AllowUserToResizeColumns = False
        MyBase.AutoResizeColumns()
        AllowUserToResizeColumns = True
    End Sub

    Public Overloads Sub AutoResizeColumn(columnName As String)
        Dim oCol As DataGridViewColumn = Columns(columnName)
        ' An unknown name finds no column and nothing is resized.
        If oCol IsNot Nothing Then MyBase.AutoResizeColumn(oCol.Index)
        oCol = Nothing
    End Sub

    Public Overloads Sub AutoResizeColumn(columnIndex As Integer)
        ' These overloads take caller column numbers and convert them before calling the base
        ' method.
        MyBase.AutoResizeColumn(ColumnInGridBaseZero(columnIndex))
    End Sub

    Public Overloads Sub AutoResizeColumn(columnIndex As Integer, autoSizeColumnMode As DataGridViewAutoSizeColumnMode)
        MyBase.AutoResizeColumn(ColumnInGridBaseZero(columnIndex), autoSizeColumnMode)
    End Sub

    Public Overloads Sub AutoResizeColumn(columnIndex As Integer, autoSizeColumnMode As DataGridViewAutoSizeColumnMode, fixedHeight As Boolean)
        MyBase.AutoResizeColumn(ColumnInGridBaseZero(columnIndex), autoSizeColumnMode, fixedHeight)
    End Sub

    Public Overloads Sub AutoResizeColumn(columnName As String, autoSizeColumnMode As DataGridViewAutoSizeColumnMode)
        Dim oCol As DataGridViewColumn = Columns(columnName)
        If oCol IsNot Nothing Then MyBase.AutoResizeColumn(oCol.Index, autoSizeColumnMode)
        oCol = Nothing
    End Sub

    Public Overloads Sub AutoResizeColumn(columnName As String, autoSizeColumnMode As DataGridViewAutoSizeColumnMode, fixedHeight As Boolean)
        Dim oCol As DataGridViewColumn = Columns(columnName)
        If oCol IsNot Nothing Then MyBase.AutoResizeColumn(oCol.Index, autoSizeColumnMode, fixedHeight)
        oCol = Nothing
    End Sub

#End Region

#Region "排序相关"

    Public Sub SortColumn(columnName As String, sortMode As SortOrder)
        '排序
        Dim newSort As SortOrder = SortOrder.None
        ' Records the sort column and direction and sets its header glyph; it reorders no rows. An
        ' unknown name records SortOrder.None while keeping the previous name, and an empty name
        ' clears both.
        If columnName <> "" Then
            Dim oCol As DataGridViewColumn = Columns(columnName)
            If oCol IsNot Nothing Then
                oCol.HeaderCell.SortGlyphDirection = sortMode
                m_sSortName = oCol.Name
                newSort = sortMode
            End If
        Else
            m_sSortName = ""
        End If
        m_oSortMode = newSort
    End Sub

    Public Sub Sort(name As String, sortMode As SortOrder)
        Dim column As DataGridViewColumn = Me.Columns(name)
        Dim direction As System.ComponentModel.ListSortDirection

        ' SortOrder.None leaves the direction at its default, Ascending.
        If (sortMode = SortOrder.Ascending) Then
            direction = System.ComponentModel.ListSortDirection.Ascending

        ElseIf (sortMode = SortOrder.Descending) Then
            direction = System.ComponentModel.ListSortDirection.Descending
        End If
        MyBase.Sort(column, direction)
    End Sub

#End Region

#Region "添加下拉框"

    ''设置下拉列表cell的下拉选择
    ''<param name="columnIndex_">指定的列索引，基1</param>
    Public Sub SetDropDown(columnIndex_ As Integer, ByRef arr As Object)
        ' Converts a 2-D array into CboItem entries with GetArrayList before binding them; columns
        ' that are not combo columns are left unchanged.
        If ColumnCount = 0 Then Return
        columnIndex_ = ColumnInGridBaseZero(columnIndex_)
        If columnIndex_ > ColumnCount Then Return

        If TypeOf Columns(columnIndex_) Is DataGridViewComboBoxColumn Then
            Dim equipmentNum As DataGridViewComboBoxColumn = CType(Columns(columnIndex_), DataGridViewComboBoxColumn)
            Dim arlDrop As ArrayList = GetArrayList(arr)

            SetDropDown(equipmentNum, arlDrop)
        End If
    End Sub

    Public Shared Sub SetDropDown(column As DataGridViewComboBoxColumn, ByRef arr As ArrayList)

        If column Is Nothing Then Return
        ' The combo column binds to the list and reads each entry's "text" member for display and
        ' "item" member for the stored value.
        column.DataSource = arr
        column.DisplayMember = "text"
        column.ValueMember = "item"
    End Sub

    ''设置下拉列表cell的下拉选择
    ''<param name="columnIndex_">指定的列索引，基1</param>
    Public Sub SetDropDown(columnIndex_ As Integer, ByRef arr As ArrayList)
        ' Takes a prepared list; the caller column number is converted first.
        If ColumnCount = 0 Then Return
        columnIndex_ = ColumnInGridBaseZero(columnIndex_)
        If columnIndex_ > ColumnCount Then Return

        If TypeOf Columns(columnIndex_) Is DataGridViewComboBoxColumn Then
            SetDropDown(CType(Columns(columnIndex_), DataGridViewComboBoxColumn), arr)
        End If
    End Sub

    ''设置下拉列表cell的下拉选择
    ''对于数据源管理的grid，可基于BindSource表更新数据
    ''<param name="columnName">列名</param>
    Public Sub SetDropDown(columnName As String, ByRef arr As Object)
        ' An empty grid or an empty name does nothing, and a name that is not a combo column is
        ' skipped.
        If ColumnCount = 0 Then Return
        If columnName = "" Then Return

        If TypeOf Columns(columnName) Is DataGridViewComboBoxColumn Then
            Dim columnItem As DataGridViewComboBoxColumn = CType(Columns(columnName), DataGridViewComboBoxColumn)
            Dim arlDrop As ArrayList = GetArrayList(arr)
            SetDropDown(columnItem, arlDrop)
        End If
    End Sub

    ''设置下拉列表cell的下拉选择
    Public Sub SetDropDown(columnName As String, ByRef arr As ArrayList)
        If ColumnCount = 0 Then Return
        If columnName = "" Then Return

        If TypeOf Columns(columnName) Is DataGridViewComboBoxColumn Then
            SetDropDown(CType(Columns(columnName), DataGridViewComboBoxColumn), arr)
        End If
    End Sub

#End Region

#Region "删除行"

    Public Sub ClearCols()
        ' Clears columns and data source, then raises DataChanged so listeners refresh.
        ClearCols(True)
        RaiseEvent DataChanged()
    End Sub

#End Region

#Region "设置行格式"

    ''对指定行、指定列设置Text / Value
    ''<param name="rowIndex">指定行，基0</param>
    ''<param name="columnIndex_">指定的列索引，基1</param>
    Public Sub SetText(rowIndex As Integer, columnIndex_ As Integer, value As String)
        Text(rowIndex, columnIndex_) = value
    End Sub

    Public Sub SetValue(rowIndex As Integer, columnIndex_ As Integer, value As Object)
        Me.Value(rowIndex, columnIndex_) = value
    End Sub

    ''对指定行进行设值
    ''<param name="rowIndex">指定行，基0</param>
    Public Sub SetRow(rowIndex As Integer, ParamArray values() As Object)

        ' Values are written from the first grid cell on; when the check column is present a False
        ' is placed before them so the first value lands in caller column 1.
        If rowIndex < 0 Then Return
        If rowIndex > RowCount - 1 Then Return
        '第0列为chk
        Dim i As Integer = UBound(values, 1)
        ' The row is left unchanged when there are more values than columns to hold them, counting
        ' the check column: three values with a check column need at least four columns.
        If i + 1 + IIf(m_bChkMultiSelect, 1, 0) > ColumnCount Then Return

        If m_bChkMultiSelect Then
            Dim row(i + 1) As Object
            row(0) = False
            values.CopyTo(row, 1)
            Rows(rowIndex).SetValues(row)
        Else
            Rows(rowIndex).SetValues(values)
        End If

    End Sub

    ''对指定行进行设值
    ''<param name="rowIndex">指定行，基0</param>
    ''<param name="multiSelected">multiSelected值，是否被选中，一般使用chk(0)</param>
    Public Sub SetRow(rowIndex As Integer, multiSelected As Boolean, ParamArray values() As Object)
        If rowIndex < 0 Then Return
        If rowIndex > RowCount - 1 Then Return
        '第0列为chk
        Dim i As Integer = UBound(values, 1)
        If i + 1 + IIf(m_bChkMultiSelect, 1, 0) > ColumnCount Then Return

        ' The multiSelected flag goes into the check column, or into a leading check-box column
        ' even when multi-select mode is off.
        If m_bChkMultiSelect Then
            Dim row(i + 1) As Object
            row(0) = multiSelected
            values.CopyTo(row, 1)
            Rows(rowIndex).SetValues(row)
        ElseIf TypeOf Columns(0) Is DataGridViewCheckBoxColumn Then
            Dim row(i + 1) As Object
            row(0) = multiSelected
            values.CopyTo(row, 1)
            Rows(rowIndex).SetValues(row)
        Else
            Rows(rowIndex).SetValues(values)
        End If

    End Sub

#End Region
    ''全选
    ''<param name="columnIndex_">指定的列索引，基1</param>
    ''<param name="checked">该列所有行单元格设为checked</param>
    ''<param name="colIsChkBoxSel">为chk 列</param>
    Public Sub CheckedAllCol(columnIndex_ As Integer, [checked] As Boolean, Optional colIsChkBoxSel As Boolean = False)
        If RowCount = 0 Then Return
        ' Column 0 or colIsChkBoxSel targets grid column 0 directly, which is the check column;
        ' other numbers are caller columns.
        If columnIndex_ = 0 Or colIsChkBoxSel Then
            columnIndex_ = 0
        Else
            columnIndex_ = ColumnInGridBaseZero(columnIndex_)
        End If

        For Each row As DataGridViewRow In Rows
            ' Sets every row regardless of ReadOnly, unlike the header check box, which skips
            ' read-only cells.
            row.Cells(columnIndex_).Value = [checked]
        Next
    End Sub

    ''查找位于指定列指定值所在的行（基0），没有则返回-1
    ''<param name="columnIndex_">指定的列索引，基1</param>
    ''<param name="value">值</param>
    ''<param name="firstRow"></param>
    ''<returns>匹配的行索引</returns>
    Public Function FindRow(columnIndex_ As Integer, value As Object, Optional firstRow As Integer = 0) As Integer
        ' Compares each row's Text with value.ToString() from firstRow on and returns the first
        ' match, or -1 when none matches or firstRow is past the last row.
        FindRow = -1
        If firstRow >= RowCount Then Exit Function

        Dim row As Integer
        For row = firstRow To RowCount - 1
            If Text(row, columnIndex_) = value.ToString() Then
                FindRow = row
                Exit For
            End If
        Next row

    End Function

#Region "获取行列信息"
    ''获取当前行索引
    ''如果没有当前行，返回0
    ''如果有当前行，则返回当前行的Index，是RowIndex，不是CurrentRow.Cells("Index")
    Public ReadOnly Property CurrentRowIndex() As Integer
        Get
            ' With no current row this gives 0, the same as for row 0.
            If CurrentRow Is Nothing Then Return 0
            Return CurrentRow.Index
        End Get
    End Property

    ''获取单元格的EditedFormattedValue
    ''<returns>cell的EditedFormattedValue</returns>
    ''<param name="rowIndex">指定行，基0</param>
    ''<param name="colIndex">指定列，基1</param>
    Public Function EditedFormattedValue(rowIndex As Integer, colIndex As Integer) As Object
        ' Reads the edited value, so text typed but not yet committed is included.
        EditedFormattedValue = Rows(rowIndex).Cells(ColumnInGridBaseZero(colIndex)).EditedFormattedValue
    End Function


#End Region

    ''调整宽度
    ''<param name="columnIndex_">指定的列索引，基1</param>
    Public WriteOnly Property autoSizeMode(columnIndex_ As Integer) As DataGridViewAutoSizeColumnMode
        Set(value As DataGridViewAutoSizeColumnMode)
            Dim column As DataGridViewColumn = Columns(ColumnInGridBaseZero(columnIndex_))
            ' Pinning MinimumWidth to the current width keeps the new auto-size mode from making
            ' the column narrower than it is now.
            column.MinimumWidth = column.Width
            column.AutoSizeMode = value
            column = Nothing
        End Set
    End Property
    ''上移下移指定行
    ''<param name="rowIndex">指定行，基0，默认为允许多选上下移</param>
    Public Sub UpRow(Optional rowIndex As Integer = -1)
        Dim rowIndexs As String = ""

        ' With no argument every selected row except row 0 moves, gathered in ascending order so a
        ' row moved first does not land on one still waiting to move.
        If rowIndex = -1 Then
            For i As Integer = 0 To Rows.Count - 1
                Dim row As DataGridViewRow = Rows(i)
                If row.Selected AndAlso row.Index <> 0 Then
                    rowIndexs = CStr(IIf(rowIndexs = "", "", rowIndexs + ",") & row.Index)
                End If
            Next i
        Else
            rowIndexs = CStr(rowIndex)
        End If

        If rowIndexs = "" Then Return
        Dim i_c, ii_c As Integer
        i_c = CurrentCell.RowIndex
        ii_c = CurrentCell.ColumnIndex
        Dim dou, doc As Boolean
        dou = False : doc = False
        Dim strs() As String = rowIndexs.Split(","c)
        For i As Integer = 0 To strs.Length - 1
            ' Tracks where the current cell ends: if its row moves it goes up by one, and if the
            ' row just below it moves up it is pushed down by one.
            If CDbl(strs(i)) = i_c Then dou = True
            If CDbl(strs(i)) = i_c + 1 Then doc = True
            ' Each row swaps with the one above. Selected rows 2 and 3 with the current cell on
            ' row 3 end at rows 1 and 2, with the current cell on row 2.
            UpDownRow(CInt(strs(i)), -1)
        Next i
        ClearSelection()
        Dim i2 As Integer
        If dou Then
            i2 = i_c - 1
        ElseIf doc Then
            i2 = i_c + 1
        Else
            i2 = i_c
        End If

        CurrentCell = Rows(i2).Cells(ii_c)

        ''设置多选
        For i As Integer = 0 To strs.Length - 1
            ' Each moved row now sits one index higher up, so it is reselected there.
            Rows(CInt(CDbl(strs(i)) - 1)).Selected = True
        Next i
    End Sub

    ''下移
    ''<param name="rowIndex">指定行，基0</param>
    Public Sub DownRow(Optional rowIndex As Integer = -1)
        Dim rowIndexs As String = ""

        If rowIndex = -1 Then
            ' Rows are gathered from the bottom up, with the last row excluded, so lower rows move
            ' first and do not collide with rows above them.
            For i As Integer = Rows.Count - 1 To 0 Step -1
                Dim row As DataGridViewRow = Rows(i)
                If row.Selected AndAlso row.Index <> RowCount - 1 Then
                    rowIndexs = CStr(IIf(rowIndexs = "", "", rowIndexs + ",") & row.Index)
                End If
            Next i
        Else
            rowIndexs = CStr(rowIndex)
        End If

        If rowIndexs = "" Then Return
        Dim i_c, ii_c As Integer
        i_c = CurrentCell.RowIndex
        ii_c = CurrentCell.ColumnIndex
        Dim doc, dou As Boolean
        dou = False : doc = False
        Dim strs() As String = rowIndexs.Split(","c)
        For i As Integer = 0 To strs.Length - 1
            ' Mirrors UpRow: a moved current row goes down by one, and a row moving down onto it
            ' from just above pushes it up by one.
            If CDbl(strs(i)) = i_c Then dou = True
            If CDbl(strs(i)) = i_c - 1 Then doc = True
            UpDownRow(CInt(strs(i)), 1)
        Next i
        ClearSelection()
        Dim i2 As Integer
        If dou Then
            i2 = i_c + 1
        ElseIf doc Then
            i2 = i_c - 1
        Else
            i2 = i_c
        End If

        CurrentCell = Rows(i2).Cells(ii_c)

        ''设置多选
        For i As Integer = 0 To strs.Length - 1
            ' Each moved row now sits one index lower, so it is reselected there.
            Rows(CInt(CDbl(strs(i)) + 1)).Selected = True
        Next i
    End Sub

    ''移动选中的行
    Public Sub UpSelectedRows()
        ' 移动之前的Active行
        Dim cRow As Integer = CurrentCell.RowIndex
        Dim cColumn As Integer = CurrentCell.ColumnIndex

        Dim rowMinIndex As Integer = -1
        Dim rowMaxIndex As Integer = -1

        Dim tempSelectedRows As New List(Of DataGridViewRow)()
        Dim indexOfRows As New List(Of Integer)()

        ' 对于Check选中的行
        For index As Integer = 0 To RowCount - 1
            ' Rows that are selected or checked (Me(index) reads the Checked property) move
            ' together; without the check column only selection counts.
            If Rows(index).Selected OrElse Me(index) Then
                indexOfRows.Add(Rows(index).Index)
            End If
        Next

        If indexOfRows.Count = 0 Then
            Return
        End If

        ' Descending order lets RemoveAt take rows from the bottom up, so the indexes still to be
        ' removed stay valid.
        indexOfRows.Sort()
        indexOfRows.Reverse()

        rowMinIndex = indexOfRows(indexOfRows.Count - 1)
        rowMaxIndex = indexOfRows(0)

        For index2 As Integer = 0 To indexOfRows.Count - 1
            Dim tempSelectedRow As DataGridViewRow = Rows(indexOfRows(index2))
            tempSelectedRows.Add(tempSelectedRow)
            Rows.RemoveAt(indexOfRows(index2))
        Next
        ClearSelection()

        ' The block goes just above its topmost row, or stays at the top when that row is 0.
        rowMinIndex = CInt(IIf(rowMinIndex = 0, 0, rowMinIndex - 1))


        ' Inserting the rows, highest first, at one position keeps their original order: rows 2
        ' and 4 end up at 1 and 2.
        For index3 As Integer = 0 To tempSelectedRows.Count - 1
            Rows.Insert(rowMinIndex, tempSelectedRows(index3))
        Next

        CurrentCell = Rows(rowMinIndex).Cells(cColumn)

        For index4 As Integer = 0 To tempSelectedRows.Count - 1
            tempSelectedRows(index4).Selected = True
        Next
    End Sub

    Public Sub DownSelectedRows()

        Dim cRow As Integer = CurrentCell.RowIndex
        Dim cColumn As Integer = CurrentCell.ColumnIndex

        Dim indexOfRows As New List(Of Integer)()
        ' 对于Check选中的行
        For index As Integer = 0 To RowCount - 1
            ' Same gathering as UpSelectedRows: rows that are selected or checked.
            If Rows(index).Selected OrElse Me(index) Then
                indexOfRows.Add(Rows(index).Index)
            End If
        Next

        If indexOfRows.Count = 0 Then
            Return
        End If

        indexOfRows.Sort()
        indexOfRows.Reverse()
        Dim rowMinIndex As Integer = indexOfRows(indexOfRows.Count - 1)
        Dim rowMaxIndex As Integer = indexOfRows(0)

        Dim tempSelectedRows As New List(Of DataGridViewRow)()
        For index As Integer = 0 To indexOfRows.Count - 1
            tempSelectedRows.Add(Rows(indexOfRows(index)))
        Next

        ' When the block already reaches the last or second-to-last row, the rows are moved to the
        ' very end instead.
        If rowMaxIndex = RowCount - 1 OrElse rowMaxIndex = RowCount - 2 Then
            For index As Integer = 0 To indexOfRows.Count - 1
                Rows.RemoveAt(indexOfRows(index))
            Next
            ' Walking the descending list backwards appends them in their original order.
            For rowIndex As Integer = tempSelectedRows.Count - 1 To 0 Step -1
                Rows.Add(tempSelectedRows(rowIndex))
            Next

            CurrentCell = Rows(RowCount - 1).Cells(cColumn)
        Else
            ' The row just below the block is remembered so the block can be reinserted right
            ' after it once the block has been removed.
            rowMaxIndex += 1

            Dim insertBefore As DataGridViewRow = Rows(rowMaxIndex)

            For index As Integer = 0 To indexOfRows.Count - 1
                Rows.RemoveAt(indexOfRows(index))
            Next

            ' With six rows and rows 1 and 3 chosen, the remembered row moves from index 4 to 2,
            ' so the block is inserted at 3 and rows 1 and 3 end at 3 and 4.
            Dim insertValue As Object = insertBefore.Index + 1
            For rowIndex As Integer = 0 To tempSelectedRows.Count - 1
                Me.Rows.Insert(insertValue, tempSelectedRows(rowIndex))
            Next
            CurrentCell = Rows(rowMaxIndex).Cells(cColumn)
        End If
        For index As Integer = 0 To tempSelectedRows.Count - 1
            tempSelectedRows(index).Selected = True
        Next
    End Sub

    ''过滤
    ''<param name="filter">条件表达式</param>
    Public Sub SetFilter(filter As String)
        If DataSource Is Nothing Then Return
        Try
            ' Works when the source implements IBindingListView, such as a BindingSource; any
            ' exception, including one from a source that does not, is swallowed and leaves the
            ' current filter.
            TryCast(DataSource, IBindingListView).Filter = filter
        Catch ex As Exception
        End Try

    End Sub

    Public Sub SelectedRow(rowIndex As Integer)
        If rowIndex < 0 Or rowIndex > RowCount - 1 Then Return
        Try
            ' The current column is kept so the move changes only the row; errors, such as when no
            ' cell is current, are written to the console.
            Dim colIndexWillSaved As Integer = CurrentCell.ColumnIndex
            ClearSelection()

            CurrentCell = Rows(rowIndex).Cells(colIndexWillSaved)
            Rows(rowIndex).Selected = True
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try

    End Sub

#Region "设置背景色"

    Public Sub SetRowColor(r1 As Integer)
        SetRowColor(r1, 0, CESEnum_GrdColor.eNoColor, -1)
    End Sub

    Public Sub SetRowColor(r1 As Integer, r2 As Integer)
        SetRowColor(r1, r2, CESEnum_GrdColor.eNoColor, -1)
    End Sub

    Public Sub SetRowColor(r1 As Integer, colorType As CESEnum_GrdColor)
        SetRowColor(r1, 0, colorType, -1)
    End Sub

    Public Sub SetRowColor(r1 As Integer, r2 As Integer, colorType As CESEnum_GrdColor)
        SetRowColor(r1, r2, colorType, -1)
    End Sub

    Public Sub SetRowColor(r1 As Integer, colorType As CESEnum_GrdColor, color As Integer)
        SetRowColor(r1, 0, colorType, color)
    End Sub

    Public Sub SetRowColor(r1 As Integer, r2 As Integer, colorType As CESEnum_GrdColor, color As Integer)
        ' r2 of 0 means the single row r1; both ends have to be valid rows, and r1 greater than r2
        ' colours nothing.
        If r2 = 0 Then r2 = r1
        If Not (ValidR_(r1) And ValidR_(r2)) Then Return
        Dim back As Color, fore As Color
        ' eCustomColor turns the integer into an ARGB colour, so -16776961 gives opaque blue;
        ' every other type uses a fixed colour from the grid or Moccasin.
        If colorType = CESEnum_GrdColor.eCustomColor Then
            back = System.Drawing.Color.FromArgb(color)
            fore = ForeColor
        ElseIf colorType = CESEnum_GrdColor.eNoColor Then
            ' Nothing becomes Color.Empty, which leaves the row's back colour unset so it falls
            ' back to the grid's default and alternating row colours.
            back = Nothing
            fore = ForeColor
        ElseIf colorType = CESEnum_GrdColor.eSelectedColor Then
            back = DefaultCellStyle.SelectionBackColor
            fore = DefaultCellStyle.SelectionForeColor
        ElseIf colorType = CESEnum_GrdColor.eChecked Then
            back = System.Drawing.Color.Moccasin
            fore = ForeColor
        End If
        ' One style object is shared by all rows in the range.
        Dim cellStyle As New DataGridViewCellStyle()
        cellStyle.BackColor = back
        cellStyle.ForeColor = fore
        For i As Integer = r1 To r2
            Rows(i).DefaultCellStyle = cellStyle
        Next i
    End Sub

#End Region
    ''设置列宽
    Public Sub SetColumnWidth(columnIndex1 As Integer, width As Integer)
        ' Column 0 is ignored, so the check column cannot be sized here; other numbers are caller
        ' columns.
        If columnIndex1 = 0 Then Return
        Dim oCol As Object = Columns(ColumnInGridBaseZero(columnIndex1))
        If oCol Is Nothing Then Return
        ' Width 0 hides the column; a hidden column is shown again before its width is set.
        If width = 0 Then
            oCol.visible = False
        ElseIf oCol.visible = False Then
            oCol.visible = True
            '如果之前隐藏了，最小化列宽再放宽，可能宽度不变
            If oCol.Width = width Then Return
        End If
        oCol.Width = width
    End Sub

    Public Sub SetColumnWidth(columnName As String, width As Integer)
        If columnName Is Nothing Then Return
        Dim oCol As DataGridViewTextBoxColumn = CType(Columns(columnName), DataGridViewTextBoxColumn)
        If oCol Is Nothing Then Return
        oCol.Width = width
    End Sub

#End Region

#Region "重写方法"

    Protected Overrides Sub OnColumnHeaderMouseClick(e As DataGridViewCellMouseEventArgs)
        Dim oCol As DataGridViewColumn = Columns(e.ColumnIndex)
        ' Mono's grid raises only this event for a header click, so the header cell's own mouse
        ' handlers (check box, filter button) are called from here there.
        If GridConst.IsMono AndAlso oCol IsNot Nothing Then
            For Each sHandler As String In {"OnMouseDown", "OnMouseClick"}
                GetType(DataGridViewCell).GetMethod(sHandler, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic, Nothing,
                    {GetType(DataGridViewCellMouseEventArgs)}, Nothing).Invoke(oCol.HeaderCell, {e})
            Next
        End If
        If oCol IsNot Nothing Then
            ' A click that opened an auto-filter drop-down list must not also sort.
            Dim oHeaderCell As DataGridViewAutoFilterColumnHeaderCell = TryCast(oCol.HeaderCell, DataGridViewAutoFilterColumnHeaderCell)
            If oHeaderCell IsNot Nothing Then
                If oHeaderCell.DropDownListBoxClicked Then
                    Return
                End If
            End If
        End If

        ' With AutoSort off a left click on a sortable header toggles the direction and raises
        ' headerClicked; every other click goes to the base, which sorts Automatic columns itself.
        If Not m_bAutoSort AndAlso e.Button.Equals(MouseButtons.Left) Then
            If oCol IsNot Nothing Then

                If oCol.SortMode <> DataGridViewColumnSortMode.NotSortable Then
                    ' Only a second click on the column already sorted ascending gives descending;
                    ' a new column, or one sorted descending, starts ascending.
                    If m_sSortName = oCol.Name AndAlso m_oSortMode = SortOrder.Ascending Then
                        m_oSortMode = SortOrder.Descending
                    Else
                        m_oSortMode = SortOrder.Ascending
                    End If
                    m_sSortName = oCol.Name
                    RaiseEvent headerClicked(m_sSortName, m_oSortMode)
                End If
            End If
        Else
            MyBase.OnColumnHeaderMouseClick(e)
        End If

    End Sub

    Protected Overrides Sub OnCellContentClick(e As DataGridViewCellEventArgs)
        ' Clicks on header cells are dropped so content-click handlers see only data cells.
        If e.RowIndex < 0 Then Return
        MyBase.OnCellContentClick(e)
    End Sub

    Protected Overrides Sub OnEditingControlShowing(e As DataGridViewEditingControlShowingEventArgs)
        If TypeOf e.Control Is DataGridViewPopButtonEditingControl Then
            ' Handlers added here are removed in OnCellEndEdit, because the grid reuses its
            ' editing controls and would otherwise call each handler once more per edit.
            m_oPopButton = DirectCast(e.Control, DataGridViewPopButtonEditingControl)
            AddHandler m_oPopButton.popClear, AddressOf OnPopClear
            AddHandler m_oPopButton.Popup, AddressOf OnPopup
        ElseIf TypeOf e.Control Is DataGridViewComboBoxEditingControl Then
            m_oComboBox = DirectCast(e.Control, DataGridViewComboBoxEditingControl)
            ' The list style limits the choice to listed items, and the control starts on the
            ' value of the current cell.
            m_oComboBox.DropDownStyle = ComboBoxStyle.DropDownList
            m_oComboBox.SelectedValue = Value
            AddHandler m_oComboBox.SelectedIndexChanged, AddressOf OnSelectedIndexChanged
        End If

        MyBase.OnEditingControlShowing(e)
    End Sub

    Protected Overrides Sub OnRowEnter(e As DataGridViewCellEventArgs)
        ' Row-enter events are suppressed while SetDataSource binds.
        If m_bDataSource Then Return
        MyBase.OnRowEnter(e)
    End Sub

    Protected Overrides Sub OnCellEndEdit(e As DataGridViewCellEventArgs)
        ' Unhooks what OnEditingControlShowing added and forgets the controls, so
        ' OnSelectedIndexChanged ignores later changes.
        If m_oPopButton IsNot Nothing Then
            RemoveHandler m_oPopButton.Popup, AddressOf OnPopup
            RemoveHandler m_oPopButton.popClear, AddressOf OnPopClear
            m_oPopButton = Nothing
        End If
        If m_oComboBox IsNot Nothing Then
            RemoveHandler m_oComboBox.SelectedIndexChanged, AddressOf OnSelectedIndexChanged
            m_oComboBox = Nothing
        End If

        MyBase.OnCellEndEdit(e)
    End Sub

    Protected Overrides Sub OnCurrentCellDirtyStateChanged(e As EventArgs)
        MyBase.OnCurrentCellDirtyStateChanged(e)
        ' Committing at once makes a check-box click raise CellValueChanged right away instead of
        ' when the cell is left, so row colours follow each click.
        If m_bChkMultiSelect AndAlso IsCurrentCellDirty Then
            CommitEdit(DataGridViewDataErrorContexts.Commit)
        End If
    End Sub

    Protected Overrides Sub OnCellValueChanged(e As DataGridViewCellEventArgs)
        MyBase.OnCellValueChanged(e)
        If Not m_bChkMultiSelect Then Return
        If e.RowIndex < 0 Then Return
        ' Any value change in a row re-reads its check cell and colours the row Moccasin when
        ' checked or back to the defaults when not.
        If [Checked](e.RowIndex) Then
            SetRowColor(e.RowIndex, CESEnum_GrdColor.eChecked)
        Else
            SetRowColor(e.RowIndex, CESEnum_GrdColor.eNoColor)
        End If
    End Sub

#End Region
    ''获取被选中的行
    Private Function CheckedRows() As String
        ' Gives the checked rows as a comma-separated list such as "0,3"; the leading comma from
        ' the first append is cut off.
        If Not ChkMultiSelect Then Return ""
        CheckedRows = ""
        For i As Integer = 0 To RowCount - 1
            If [Checked](i) Then CheckedRows += "," & i.ToString
        Next i
        If Not String.IsNullOrEmpty(CheckedRows) Then CheckedRows = CheckedRows.Substring(1)
    End Function

    ''获取被选中的行里最小的行索引，如果没有被选中的行，则返回-1
    Private Sub GetFristAndLastSelectedRowIndex(ByRef fristIndex As Integer, ByRef lastIndex As Integer)
        ' The first selected row seeds both ends, then one pass finds the smallest and largest
        ' index.
        If SelectedRows.Count = 0 Then
            fristIndex = -1
            lastIndex = -1
            Return
        End If

        fristIndex = SelectedRows.Item(0).Index
        lastIndex = SelectedRows.Item(0).Index
        For Each oSelRow As DataGridViewRow In SelectedRows
            If fristIndex > oSelRow.Index Then
                fristIndex = oSelRow.Index
            End If
            If lastIndex < oSelRow.Index Then
                lastIndex = oSelRow.Index
            End If
        Next
    End Sub

    Private Sub MyGrid_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles Me.DataError
        ' Handling this event keeps the grid from showing its own error dialog for bad values, and
        ' Cancel is set on every data error.
        e.Cancel = True
    End Sub


    ''数据加载完成后需添加一列充当列宽自适应的多余，默认隐藏，否则左右移动时效果无效
    Private Sub AddBlankColumn()
        Dim oCol As DataGridViewTextBoxColumn
        oCol = New DataGridViewTextBoxColumn()
        ' The fill column absorbs leftover width so the other columns keep their set widths when
        ' the grid is resized.
        BlankColumnProp(oCol)
        Columns.Add(oCol)
    End Sub

    ''' <summary>
    ''' Fill sizing makes this column take the remaining width; it is read-only, unsortable and
    ''' fixed, and MyGrid_ColumnWidthChanged ignores it.
    ''' </summary>
    Private Shared Sub BlankColumnProp(ByRef column As DataGridViewTextBoxColumn)
        With column
            .ReadOnly = True
            .Name = "_Blank"
            .HeaderText = ""
            .SortMode = DataGridViewColumnSortMode.NotSortable
            .Resizable = DataGridViewTriState.[False]
            .Width = GridConst.cstColWidthChkBox
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        End With
    End Sub

    ''获取图片或ICON
    Private Shared Function GetImage(fileName As String, valueIsIcon As Boolean) As Object
        ' Errors are resumed past, so a file that cannot be read gives Nothing; ValueIsIcon
        ' chooses between an Icon and a Bitmap.
        On Error Resume Next
        If valueIsIcon Then
            GetImage = New Icon(fileName)
            Exit Function
        End If
        ' Image.FromFile keeps the file open for as long as the image lives, so a copy is
        ' returned and the loaded image is disposed straight away.
        Dim oImg As Image = Image.FromFile(fileName)
        GetImage = New Bitmap(oImg)
        oImg.Dispose()
    End Function
    ''添加chk列用于行多选
    Private Sub AddChkSelect()
        Dim i As Integer
        Dim idxColFrozen As Integer = -1
        ' Frozen columns must stay together at the left, so all are unfrozen before a column is
        ' inserted at index 0, and the rightmost one is remembered.
        For i = Columns.Count - 1 To 0 Step -1
            If Columns(i).Frozen Then
                Columns(i).Frozen = False
                If idxColFrozen = -1 Then
                    idxColFrozen = i '记录最右边被冻结的列
                End If
            End If
        Next i
        ' Position 0 inserts the check column at grid index 0, and its header check box starts in
        ' the MultiSelectChecked state.
        AddCol("_chkMultiSelect", GridConst.cstColWidthChkBox, CESEnum_GridColEditStyle.eStyleCheckBox, , DataGridViewContentAlignment.MiddleCenter,
            0, DataGridViewColumnSortMode.Automatic, False, True, m_bMultiSelectChecked)
        If idxColFrozen <> -1 Then
            ' The remembered column has shifted one place right; freezing it freezes every column
            ' to its left again, the new check column included.
            Columns(idxColFrozen + 1).Frozen = True
        End If
    End Sub
    Public Event ColumnWidthChanged(columnIndex As Integer, Name As String, headerText As String, width As Integer)
    Private Sub MyGrid_ColumnWidthChanged(sender As Object, e As DataGridViewColumnEventArgs) Handles MyBase.ColumnWidthChanged
        ' Only user-made width changes are reported: resizing turned off, as in AutoResizeColumns,
        ' suppresses the event, and so do the fill column, the check column and hidden columns.
        If Not AllowUserToResizeColumns Then Return

        '多余列宽度
        If e.Column.Index = ColumnCount - 1 Then Return
        If m_bChkMultiSelect AndAlso e.Column.Index = 0 Then Return

        '隐藏了的单元格
        If e.Column.Visible = False Then Return

        ' The column index is reported in caller numbering.
        RaiseEvent ColumnWidthChanged(ColumnIndexDefinedBaseOne(e.Column.Index), e.Column.Name, e.Column.HeaderText, e.Column.Width)
    End Sub

    Private Sub MyGrid_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs) Handles Me.CellFormatting
        If e.RowIndex < 0 Then Return
        ''时间显示中，只有日期但是没有时间，则只显示日期
        If Columns(e.ColumnIndex).ValueType IsNot Nothing AndAlso Columns(e.ColumnIndex).ValueType.Equals(System.Type.GetType("System.DateTime")) AndAlso
                Not IsDBNull(e.Value) AndAlso Not String.IsNullOrEmpty(CStr(e.Value)) Then
            ' A value less than one whole day from 1899-12-30 is shown with the short time pattern
            ' "t", so 1899-12-30 14:30 appears as a time only.
            If (CDate(e.Value) - CDate("1899-12-30")).Days = 0 Then
                e.CellStyle.Format = "t"
            End If
        End If
        ''Excel格式化
        If m_hDataFormat.Count > 0 Then
            ' XML formats exist only after SetDataSource received a dataFormat table that named at
            ' least one of its columns.
            CellFormat(e.RowIndex, e.ColumnIndex, e.Value)
        End If
    End Sub

    Private Sub MyGrid_DataSourceChanged(sender As Object, e As EventArgs) Handles Me.DataSourceChanged
        ' Auto-filter header cells are installed only when filtering is enabled and the new source
        ' is a BindingSource with rows; each visible column but the _blank one wraps its current
        ' header cell.
        If Not m_bFilteringEnabledValue Then Return
        If DataSource Is Nothing Then Return
        If Not TypeOf DataSource Is BindingSource OrElse CType(DataSource, BindingSource).Count = 0 Then Return
        For Each column As DataGridViewColumn In Columns
            If column.Visible AndAlso Not column.Name.Equals("_blank") Then
                column.HeaderCell = New DataGridViewAutoFilterColumnHeaderCell(column.HeaderCell)
            End If
        Next
    End Sub

    ''处理按键事件Alt + 方向键 时打开AutoFilter筛选下拉列表框
    Private Sub MyGrid_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' Alt with Up or Down opens the auto-filter list of the current column when its header is
        ' a filter cell, and marks the key as handled.
        If e.Alt Then
            If CurrentCell IsNot Nothing AndAlso (e.KeyCode = Keys.Down OrElse e.KeyCode = Keys.Up) Then
                Dim oHeaderCell As DataGridViewAutoFilterColumnHeaderCell = TryCast(CurrentCell.OwningColumn.HeaderCell, DataGridViewAutoFilterColumnHeaderCell)
                If oHeaderCell IsNot Nothing Then
                    oHeaderCell.ShowDropDownList()
                    e.Handled = True
                End If
            End If
        End If
        ' The Ctrl and Shift state is kept on every key down and key up for KeyDownCtrl and
        ' KeyDownShift.
        m_bKeyDownCtrl = e.Control
        m_bKeyDownShift = e.Shift
    End Sub

    Private Sub MyGrid_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        m_bKeyDownCtrl = e.Control
        m_bKeyDownShift = e.Shift
    End Sub

    Private Sub MyBase_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles Me.CellPainting
        If e.RowIndex < 0 Then Return

        Dim bDone As Boolean = False

        ' Row headers are painted normally and then given the 1-based row number, right-aligned
        ' and inset by 2 pixels, so row index 0 shows "1".
        If e.ColumnIndex < 0 Then
            e.Paint(e.ClipBounds, DataGridViewPaintParts.All)
            Dim rc As Rectangle = e.CellBounds
            rc.Inflate(-2, -2)
            TextRenderer.DrawText(e.Graphics, (e.RowIndex + 1).ToString, e.CellStyle.Font, rc, e.CellStyle.ForeColor, TextFormatFlags.Right Or TextFormatFlags.VerticalCenter)
            bDone = True
        ElseIf m_bHasCheckboxColumn OrElse m_bChkMultiSelect Then
            Dim oCell As DataGridViewCell = Rows(e.RowIndex).Cells(e.ColumnIndex)
            ''oCell.ReadOnly为true且columnType = DataGridViewColumnChkBox，那么单元格显示的是图片，而且不带文本，而Checked是布尔类型的，不需要转换
            If oCell.ReadOnly AndAlso TypeOf oCell Is DataGridViewCheckBoxCell Then
                ' A read-only check-box cell is painted by hand: background in the selection or
                ' normal colour, the border, then a locked checked or unchecked image.
                Dim oBrush As Brush
                If oCell.Selected Then
                    oBrush = New SolidBrush(e.CellStyle.SelectionBackColor)
                Else
                    oBrush = New SolidBrush(e.CellStyle.BackColor)
                End If
                Using oBrush
                    Dim rBack As Rectangle = e.CellBounds
                    e.Graphics.FillRectangle(oBrush, rBack)
                    e.Paint(e.ClipBounds, DataGridViewPaintParts.Border)

                    ' EditedFormattedValue is used so the image follows a value that has not been
                    ' committed yet.
                    Dim nImage As ResourceExternal.CESEnum_ResImage = DirectCast(IIf(DirectCast(oCell.EditedFormattedValue, Boolean), ResourceExternal.CESEnum_ResImage.CHECKEDLOCK, ResourceExternal.CESEnum_ResImage.UNCHECKEDLOCK), ResourceExternal.CESEnum_ResImage)
                    Dim img As Image = ResourceExternal.LoadResImage(nImage)

                    ' The image is scaled by the DPI factor and centred: an image 16 pixels wide
                    ' at 1.25 is drawn 20 wide, half its width left of the cell's centre.
                    rBack.X += CInt(rBack.Width / 2 - img.Width * ResourceControl.m_fDpi / 2)
                    rBack.Y += CInt(rBack.Height / 2 - img.Height * ResourceControl.m_fDpi / 2)
                    rBack.Height = CInt(img.Height * ResourceControl.m_fDpi)
                    rBack.Width = CInt(img.Width * ResourceControl.m_fDpi)
                    e.Graphics.DrawImage(img, rBack)
                End Using

                bDone = True
            End If
        End If

        ' Setting Handled stops the grid from painting over the row number or lock image.
        If bDone Then e.Handled = True
    End Sub

    Private Sub OnSelectedIndexChanged(sender As Object, e As EventArgs)
        ' Combo changes are passed on only while a combo cell is being edited.
        If m_oComboBox Is Nothing Then Return
        If TypeOf CurrentCell Is DataGridViewComboBoxCell Then
            RaiseEvent SelectedIndexChanged(CurrentCell.RowIndex, ColumnIndexDefinedBaseOne(CurrentCell.ColumnIndex), m_oComboBox.SelectedValue, m_oComboBox.Text)
        End If
    End Sub

    Private Sub OnPopup(sender As Object, e As BtnPopupEventArgs)
        ' The grid column in the arguments is rewritten to caller numbering before listeners see
        ' it.
        e.ColumnIndex = ColumnIndexDefinedBaseOne(e.ColumnIndex)
        RaiseEvent popup(Me, e)
    End Sub

    Private Sub OnPopClear(rowIndex As Integer, columnIndex As Integer)
        ' The column is converted to caller numbering before the event is raised.
        RaiseEvent popClear(rowIndex, ColumnIndexDefinedBaseOne(columnIndex))
    End Sub
    ''将二维数组转为一位百列表 参数说明
    ''参数arr 第一行是Item 第二行为 实际值 比如 
    ''maxlength    性别 性别
    ''0.00         男   0.00
    ''100.00       女   100.00
    Private Shared Function GetArrayList(arr As Object) As ArrayList
        Dim aryList As New ArrayList
        Dim item As CboItem
        Dim i As Integer
        ' Each array column i is one entry: the row-1 element as a string and the row-0 element
        ' are passed to CboItem, and columns where either is Nothing are skipped.
        Dim c As Integer = UBound(arr, 2)
        For i = 0 To c
            If arr(0, i) Is Nothing Then Continue For
            If arr(1, i) Is Nothing Then Continue For
            item = New CboItem(arr(1, i).ToString(), arr(0, i))
            aryList.Add(item)
        Next
        GetArrayList = aryList
    End Function

    Private Sub UpDownRow(rowIndex As Integer, upDown As Integer)
        Try

            ' An unbound grid moves the DataGridViewRow itself; a bound grid moves the data
            ' instead, because rows of a bound grid cannot be removed and reinserted directly.
            If DataSource Is Nothing Then
                Dim row As DataGridViewRow = Rows(rowIndex)

                Rows.RemoveAt(rowIndex)
                Rows.Insert(rowIndex + upDown, row)
            Else
                ' The source is taken to be a BindingSource over a DataTable; the row's values are
                ' copied into a new DataRow, the old one is removed and the copy inserted one
                ' place up or down. Errors are written to the console.
                Dim dt As DataTable = CType(CType(DataSource, BindingSource).DataSource, DataTable)
                Dim orgRow As DataRow = dt.Rows(rowIndex)
                Dim newRow As DataRow = dt.NewRow
                newRow.ItemArray = orgRow.ItemArray
                dt.Rows.Remove(orgRow)
                dt.Rows.InsertAt(newRow, rowIndex + upDown)
            End If

        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
    End Sub

    Private Sub ClearCols(withChk As Boolean)
        On Error Resume Next
        ' Errors are resumed past so clearing always finishes; dropping the data source before
        ' clearing lets the bound columns be removed.
        m_bHasCheckboxColumn = False
        DataSource = Nothing
        If ColumnCount > 0 Then Columns.Clear()
    End Sub

    Private Sub OnCheckBoxHeaderClicked(sender As Object, e As DataGridViewCheckBoxHeaderEventArgs)
        Dim oldEditMode As DataGridViewEditMode
        Dim cItem As String
        Dim cText As String
        oldEditMode = EditMode
        ' Edit mode is switched away from EditOnEnter while the column is updated and restored
        ' afterwards.
        EditMode = DataGridViewEditMode.EditOnKeystrokeOrF2
        ' This is necessary to ensure the new value is commited right away;
        ' otherwise, the value would be commited when the DataGridView loses focus.
        EndEdit()
        cText = ""
        For Each row As DataGridViewRow In Rows
            ' Rows whose value differs from the new state are collected as a comma list such as
            ' "0,2" for ChangedRows.
            Dim cell As DataGridViewCell = row.Cells(e.ColumnIndex)
            If cell.Value <> e.CheckState Then
                cItem = CStr(IIf(cText <> "", cText & ",", "") & row.Index)
                cText = cItem
            End If
            ' Read-only cells keep their value.
            If Not cell.ReadOnly Then cell.Value = e.CheckState
            cell = Nothing
        Next
        e.ChangedRows = cText
        EditMode = oldEditMode

        ' The column is converted to caller numbering before the event goes out.
        e.ColumnIndex = ColumnIndexDefinedBaseOne(e.ColumnIndex)
        RaiseEvent CheckBoxHeaderClicked(sender, e)
    End Sub

    Private Shared Function f_itemExists(itemName As String, ByRef itemList As String, Optional splitChar As String = ",") As Boolean
        If Len(itemList) = 0 Then Return False
        ' Wrapping both strings in the separator makes only whole items match: "2" is found in
        ' ",2,5," but not in ",12,5,".
        f_itemExists = InStr(splitChar & itemList & splitChar, splitChar & itemName & splitChar) > 0
    End Function
    ''是否有效行
    Private Function ValidR_(rOfData As Integer) As Boolean
        ' A row index is valid from 0 to RowCount - 1.
        If rOfData < 0 OrElse rOfData >= RowCount Then Return False
        Return True
    End Function

    ''为行列号等的有效性
    Private Function ValidRC_(rOfDataBaseZero As Integer, ByRef cBaseOne As Integer) As Boolean
        If rOfDataBaseZero < 0 OrElse rOfDataBaseZero >= RowCount Then Return False
        ' The 1-based column is converted through the ByRef parameter, so a caller that passes a
        ' variable gets the grid index back; it must then fall between 0 and ColumnCount - 1.
        cBaseOne = ColumnInGridBaseZero(cBaseOne)
        If cBaseOne < 0 OrElse cBaseOne >= ColumnCount Then Return False
        Return True
    End Function

#Region "grid的Drag Drop"
    ''鼠标按下时，记录拖动的行、拖动起始框和已选中的行。
    Private Sub MyGrid_MouseDown(sender As Object, e As MouseEventArgs)
        ' Drag state is recorded only when AllowDrop is on; a press outside any row, or outside a
        ' row header while DragOnlyRowHeader is set, clears the drag box so no drag can start.
        If Not AllowDrop Then Return
        Dim hti As HitTestInfo = HitTest(e.X, e.Y)
        m_iIndexToDrag = hti.RowIndex
        m_arrOnMouseDownSelectedRowIndexs = Nothing
        If Not ValidR_(m_iIndexToDrag) OrElse (DragOnlyRowHeader AndAlso hti.Type <> DataGridViewHitTestType.RowHeader) Then
            m_oDragBoxFromMouseDown = Rectangle.Empty
            Return
        End If
        ' The drag starts once the pointer leaves a drag-size box centred on this point.
        Dim dragSize As Size = SystemInformation.DragSize
        ' The box is centred on the press point; with a 4 by 4 drag size a press at (100, 50)
        ' gives a box from (98, 48).
        m_oDragBoxFromMouseDown = New Rectangle(New Point(e.X - dragSize.Width \ 2, e.Y - dragSize.Height \ 2), dragSize)
        ' Pressing on a row of a multi-row selection keeps that selection for the drag.
        If SelectedRows.Count > 1 AndAlso Rows(m_iIndexToDrag).Selected Then
            ' Indexes are kept rather than rows so the selection can be rebuilt in
            ' MyGrid_MouseMove once the drag starts.
            m_arrOnMouseDownSelectedRowIndexs = (From r As DataGridViewRow In SelectedRows Select r.Index).ToArray()
        End If
    End Sub

    ''鼠标放开时，释放掉节点。
    Private Sub MyGrid_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp
        If Not AllowDrop Then Return
        ' Releasing the button without dragging clears both the drag box and the saved selection.
        m_oDragBoxFromMouseDown = Rectangle.Empty
        m_arrOnMouseDownSelectedRowIndexs = Nothing
    End Sub

    ''鼠标移动时拖动节点。
    Private Sub MyGrid_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        If Not AllowDrop Then Return
        ' A drag starts only with the left button held, after the pointer leaves the box set on
        ' mouse down, and from a valid row.
        If (e.Button And MouseButtons.Left) <> MouseButtons.Left Then Return
        If m_oDragBoxFromMouseDown = Rectangle.Empty Then Return
        If m_oDragBoxFromMouseDown.Contains(e.X, e.Y) Then Return
        If Not ValidR_(m_iIndexToDrag) Then Return
        If m_arrOnMouseDownSelectedRowIndexs IsNot Nothing Then
            ' The selection saved on mouse down is restored, so dragging from a multi-row
            ' selection moves all of its rows.
            ClearSelection()
            For Each rowIndex As Integer In m_arrOnMouseDownSelectedRowIndexs
                Rows(rowIndex).Selected = True
            Next
            m_arrOnMouseDownSelectedRowIndexs = Nothing
        End If
        Dim row As DataGridViewRow = Me.Rows(m_iIndexToDrag)
        ' DoDragDrop returns only when the drag ends, after which the drop marker is cleared.
        Dim de As DragDropEffects = Me.DoDragDrop(row, DragDropEffects.All)
        OnRowDragOver(-1)
    End Sub

    ''拖动节点时的高亮显示
    Private Sub MyGrid_DragOver(sender As Object, e As DragEventArgs) Handles Me.DragOver
        If Not AllowDrop Then Return

        Dim pos As Point = PointToClient(New Point(e.X, e.Y))
        Dim hti As HitTestInfo = HitTest(pos.X, pos.Y)
        ' Over anything other than a cell or row header and below the grid's Location.Y, the view
        ' scrolls down one row; hovering the first shown row scrolls up one.
        Dim boolRowHeader As Boolean = hti.Type <> DataGridViewHitTestType.Cell And hti.Type <> DataGridViewHitTestType.RowHeader
        If boolRowHeader And pos.Y > Me.Location.Y Then
            Me.FirstDisplayedScrollingRowIndex += 1
        End If
        If FirstDisplayedScrollingRowIndex = hti.RowIndex And FirstDisplayedScrollingRowIndex >= 1 Then
            FirstDisplayedScrollingRowIndex -= 1
        End If
        ' Dropping is refused over column headers and other non-row parts, and over a selected
        ' row; elsewhere a move is allowed and a line is drawn on the target row.
        If (hti.Type <> DataGridViewHitTestType.Cell AndAlso hti.Type <> DataGridViewHitTestType.RowHeader AndAlso hti.Type <> DataGridViewHitTestType.None) OrElse CheckRowInSelectedRows(hti.RowIndex) Then
            e.Effect = DragDropEffects.None
            OnRowDragOver(-1)
        Else
            e.Effect = DragDropEffects.Move
            OnRowDragOver(hti.RowIndex)
        End If
    End Sub

    ''释放节点时的对节点的插入。
    Private Sub MyGrid_DragDrop(sender As Object, e As DragEventArgs) Handles Me.DragDrop
        If Not AllowDrop Then Return

        Dim pos As Point = PointToClient(New Point(e.X, e.Y))
        Dim hti As HitTestInfo = HitTest(pos.X, pos.Y)
        ' Drops are accepted on a cell, a row header or empty space; empty space means the end of
        ' the grid.
        If hti.Type <> DataGridViewHitTestType.Cell AndAlso hti.Type <> DataGridViewHitTestType.RowHeader AndAlso hti.Type <> DataGridViewHitTestType.None Then Return
        ' Dropping on the row just below the dragged one would leave it where it is.
        If hti.RowIndex = m_iIndexToDrag + 1 Then Return
        m_iIndexToDrop = hti.RowIndex
        If hti.Type = DataGridViewHitTestType.None Then m_iIndexToDrop = RowCount

        '插入
        Dim selectedCount As Integer = GetRowNumAboveDrop()
        ' Selected rows above the drop point shift it up once they are removed: with rows 1 and 2
        ' selected and a drop on row 5, the target becomes 3, which is where the former row 5 sits
        ' afterwards.
        m_iIndexToDrop -= selectedCount
        Dim oldSelectRows(SelectedRows.Count - 1) As DataGridViewRow
        SelectedRows.CopyTo(oldSelectRows, 0)
        For Each oldSelectRow As DataGridViewRow In SelectedRows
            ' The rows are copied out first because removing them changes SelectedRows.
            Rows.RemoveAt(oldSelectRow.Index)
        Next
        For Each insertedRow As DataGridViewRow In oldSelectRows
            Rows.Insert(m_iIndexToDrop, insertedRow)
        Next

        ClearSelection()
        For Each oSelRow As DataGridViewRow In oldSelectRows
            oSelRow.Selected = True
        Next
    End Sub

    ''目标行上请画一条蓝色的粗横线。
    Private Sub MyGrid_RowPostPaint(sender As Object, e As DataGridViewRowPostPaintEventArgs) Handles Me.RowPostPaint
        If Not AllowDrop Then Return
        If e.RowIndex = m_iIndexOver Then
            e.Graphics.FillRectangle(Brushes.Blue, e.RowBounds.X, e.RowBounds.Y, e.RowBounds.Width, 2)
        End If
    End Sub

    ''指明目标行，并触发重画事件，使得该行上画上蓝线。
    ''<param name="rowIndex"></param>
    Private Sub OnRowDragOver(rowIndex As Integer)
        ' Only the rows that gain or lose the marker are repainted; -1 means no marker.
        If m_iIndexOver = rowIndex Then Return
        Dim stIndexOver As Integer = m_iIndexOver
        m_iIndexOver = rowIndex
        If stIndexOver > -1 Then InvalidateRow(stIndexOver)
        If rowIndex > -1 Then InvalidateRow(rowIndex)
    End Sub

    ''检查当前将要插入的行是否在多行选择范围之中
    ''不在范围之中
    Private Function CheckRowInSelectedRows(rowIndex As Integer) As Boolean
        ' True when the given row is one of the selected rows, which makes it an invalid drop
        ' target.
        For Each oSelRow As DataGridViewRow In SelectedRows
            If oSelRow.Index = rowIndex Then Return True
        Next
        Return False
    End Function

    ''选择了多行的情况下拖动行时，会有部分存在原位置之上，所以在插入时需要减去前面的部分行数
    Private Function GetRowNumAboveDrop() As Integer
        Dim selectedCount As Integer = 0
        For Each oSelRow As DataGridViewRow In SelectedRows
            ' Counts the selected rows above the drop index so MyGrid_DragDrop can correct the
            ' insert position.
            If oSelRow.Index < m_iIndexToDrop Then
                selectedCount += 1
            End If
        Next
        Return selectedCount
    End Function

#End Region

#Region "判断键盘按下什么键"
    ''' <summary>
    ''' Holds the Ctrl state from the last key event on the grid.
    ''' </summary>
    Public ReadOnly Property KeyDownCtrl() As Boolean
        Get
            Return m_bKeyDownCtrl
        End Get
    End Property

    ''' <summary>
    ''' Holds the Shift state from the last key event on the grid.
    ''' </summary>
    Public ReadOnly Property KeyDownShift() As Boolean
        Get
            Return m_bKeyDownShift
        End Get
    End Property
#End Region

#Region "拖动以及多行选中操作相关变量"

    ''' <summary>
    ''' Back colour of odd rows, set as the alternating row colour in the constructor.
    ''' </summary>
    Private m_oOddColor As Color = Color.FromArgb(224, 224, 224)

    ''设置自动添加行时，默认的列
    Private m_bAddDefaultColumn As Boolean = False

    ''是否存在checkboxcolumn列
    Private m_bHasCheckboxColumn As Boolean = False

    ''' <summary>
    ''' Row where the drag started, -1 when none; set on mouse down and read on mouse move and drop.
    ''' </summary>
    Private m_iIndexToDrag As Integer = -1
    ''' <summary>
    ''' Insert position computed in MyGrid_DragDrop and read by GetRowNumAboveDrop.
    ''' </summary>
    Private m_iIndexToDrop As Integer = -1
    ''' <summary>
    ''' Row that currently shows the drop line, -1 when none.
    ''' </summary>
    Private m_iIndexOver As Integer = -1
    ''' <summary>
    ''' Empty when no drag can start; otherwise the area the pointer must leave before dragging
    ''' begins.
    ''' </summary>
    Private m_oDragBoxFromMouseDown As Rectangle = Rectangle.Empty
    ''鼠标按下时选中的行索引，用于多行拖动时鼠标放开没有拖动时需要取消选择的情况
    Private m_arrOnMouseDownSelectedRowIndexs() As Integer = Nothing
    Private m_bKeyDownCtrl As Boolean = False
    Private m_bKeyDownShift As Boolean = False

#End Region


    Public Enum CESEnum_GrdColor
        ''' <summary>
        ''' eCustomColor takes its colour from SetRowColor's color argument; the aliases below map
        ''' onto the same four values.
        ''' </summary>
        eCustomColor = 0
        eNoColor = 1
        eSelectedColor = 2
        eChecked = 3
        ' The same values under the other names the calling forms use.
        CESColor_Normal = eNoColor
        egcWhite = eNoColor
        CESColor_Error = eChecked
        egcRed = eChecked
    End Enum

#Region "Excel格式化"

    ''' <summary>
    ''' Format XML strings keyed by the 0-based table column position, filled by SetDataSource and
    ''' read by CellFormat and FormatNumerial.
    ''' </summary>
    Private m_hDataFormat As New Hashtable
    Private m_uoSearchBox As SearchBoxControl

    ''' <summary>
    ''' Turns a value and a custom format into display text and fills m_hCustomStyle with colour
    ''' entries.
    ''' </summary>
    Private m_oCellCustomStyle As New CellCustomStyle
    ''' <summary>
    ''' Colour entries left by the last CellFormatCustom call, read by CellFormat right after it.
    ''' </summary>
    Private m_hCustomStyle As New Hashtable

    Public Function FormatNumerial(colIdx As Integer, v As Object, precision As Integer) As String
        ' Uses the column's XML number format when it gives text; otherwise falls back to a fixed
        ' number of decimals, so precision 2 turns 3.14159 into "3.14".
        FormatNumerial = ""
        FormatNumerial = _FormatNumerial(colIdx, v)
        If String.IsNullOrEmpty(FormatNumerial) Then
            FormatNumerial = CDbl(v).ToString("0." & New String("0"c, precision))
        End If
    End Function
    Private Function _FormatNumerial(colIdx As Integer, v As Object) As String
        _FormatNumerial = ""
        ' No format, or an empty one, gives an empty string so the caller uses its own fallback.
        If Not m_hDataFormat.ContainsKey(colIdx) OrElse m_hDataFormat(colIdx) = "" Then Return _FormatNumerial
        Dim ele As XmlElement
        Dim xdoc As XmlDocument
        Dim style As String
        Dim digits As Integer
        Dim isThousand As Boolean
        Dim negative As CESEnum_FontNegative
        Dim cell As DataGridViewCell

        xdoc = New XmlDocument
        ' With no resolver, external resources referenced by the XML are not fetched while it
        ' loads.
        xdoc.XmlResolver = Nothing
        style = ""
        xdoc.LoadXml(m_hDataFormat(colIdx))
        ele = xdoc.SelectSingleNode("root/numeral")
        ' The numeral element's attributes drive the number format; unlike CellFormat nothing is
        ' cached, so the XML is parsed on every call.
        digits = CInt(ele.GetAttribute("digits"))
        isThousand = ele.GetAttribute("thousand") = 1
        negative = CType(CInt(ele.GetAttribute("negative")), CESEnum_FontNegative)
        '自定义Style
        style = ele.GetAttribute("customType")
        ' A customType is used directly as a .NET number format; otherwise the digits, thousand
        ' and negative settings apply, with no cell so no colour is set.
        If Not String.IsNullOrEmpty(style) Then
            _FormatNumerial = CDbl(v).ToString(style)
        Else
            CellFormatNumerial(v, cell, digits, isThousand, negative)
            _FormatNumerial = CStr(v)
        End If
    End Function
    ''根据Excel设置的格式来对每个单元格进行定制化处理
    Private Sub CellFormat(row As Integer, col As Integer, ByRef v As Object)

        '''数据源形式的Grid其Multiselection的checkbox列隐藏为（0）
        If Me.ChkMultiSelect Then col -= 1
        ' In multi-select mode the grid column is one past the table position the format was
        ' stored under, so one is subtracted before the lookup and added back when the cell is
        ' fetched.
        If Not m_hDataFormat.ContainsKey(col) OrElse m_hDataFormat(col) = "" Then Return
        Dim cell As DataGridViewCell
        Dim data As DataFormatInfo
        data = Nothing

        Dim oData As DataFormatInfo
        Dim strKey As String
        strKey = m_hDataFormat(col)
        ' The XML string is the cache key, so each distinct format is parsed once and later cells
        ' reuse the cached object.
        If oFormatDic.ContainsKey(strKey) Then
            data = oFormatDic(strKey)
        Else
            data = New DataFormatInfo
            oFormatDic.Add(strKey, data)
            Dim xmldoc As XmlDocument
            Dim xrootnode As XmlElement
            Dim xjbxx As XmlElement
            Dim xkzcs As XmlElement
            Dim xbjxx As XmlElement
            xmldoc = New XmlDocument
            xmldoc.XmlResolver = Nothing
            xrootnode = Nothing
            xjbxx = Nothing
            xkzcs = Nothing
            xbjxx = Nothing
            ''获取cell的格式化字符串
            strKey = m_hDataFormat(col)
            xmldoc.LoadXml(strKey)
            oData = data
            ''获取XML中的值，按照CELD的xml处理方法
            xrootnode = xmldoc.SelectSingleNode("root/numeral")
            ' Each attribute is converted with CInt or compared with 1, so the XML is expected to
            ' hold numbers in all of them.
            oData.iClassType = CType(CInt(xrootnode.GetAttribute("class")), MyGrid.CESEnum_FontClass)
            oData.iDigits = CInt(xrootnode.GetAttribute("digits"))
            oData.bThousand = xrootnode.GetAttribute("thousand") = 1
            oData.iNegative = CType(CInt(xrootnode.GetAttribute("negative")), CESEnum_FontNegative)
            oData.iDataType = CType(CInt(xrootnode.GetAttribute("dataType")), CESEnum_FontDateTimeType)
            oData.iTimeType = CType(CInt(xrootnode.GetAttribute("timeType")), CESEnum_FontTimeType)
            ''自定义Style
            oData.sCustomType = xrootnode.GetAttribute("customType")

            ''对齐方式

            xkzcs = CType(xmldoc.SelectSingleNode("root/align"), XmlElement)
            oData.iLevel = CInt(xkzcs.GetAttribute("level"))
            ''文本属性

            xjbxx = CType(xmldoc.SelectSingleNode("root/font"), XmlElement)
            oData.iFont = CInt(xjbxx.GetAttribute("font"))
            oData.iColor = CInt(xjbxx.GetAttribute("color"))

            ' Font styles are derived from the grid's Font at parse time; a change of the grid's
            ' Font later does not reach cached entries.
            Select Case oData.iFont
                Case CESEnum_FontTxtFont.Italic
                    oData.Font = New Font(Font, FontStyle.Italic)
                Case CESEnum_FontTxtFont.Bold
                    oData.Font = New Font(Font, FontStyle.Bold)
                Case CESEnum_FontTxtFont.BoldAndItalic
                    oData.Font = New Font(Font, FontStyle.Bold Or FontStyle.Italic)
            End Select

            ''颜色属性
            xbjxx = CType(xmldoc.SelectSingleNode("root/fill"), XmlElement)
            oData.iBgcolor = CInt(xbjxx.GetAttribute("bgcolor"))
            ' A bgcolor of -1 leaves the cell's back colour unchanged; any other value is read as
            ' ARGB.
            If oData.iBgcolor <> -1 Then
                oData.Bgcolor = Color.FromArgb((oData.iBgcolor))
            End If
            oData = Nothing
        End If
        ' Converts the stored table position back to the grid column, one further right when the
        ' check column is present.
        cell = CType(Rows(row).Cells(IIf(ChkMultiSelect, col + 1, col)), DataGridViewCell)
        With data
            ' Clearing first ensures the colour entries read below come from this cell's
            ' formatting only.
            m_hCustomStyle.Clear()
            Select Case .iClassType
                Case CESEnum_FontClass.Numerial
                    CellFormatNumerial(v, cell, .iDigits, .bThousand, .iNegative)
                Case CESEnum_FontClass.DateTime
                    CellFormatDateTime(v, .iDataType)
                Case CESEnum_FontClass.Time
                    CellFormatTime(v, .iTimeType)
                Case CESEnum_FontClass.Custom
                    CellFormatCustom(v, .sCustomType)
            End Select
            '文本对齐方式
            Select Case .iLevel
                Case CESEnum_FontAlign.MiddleLeft
                    cell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
                Case CESEnum_FontAlign.MiddleCenter
                    cell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                Case CESEnum_FontAlign.MiddleRight
                    cell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
            End Select
            '字体
            If data.Font IsNot Nothing Then
                cell.Style.Font = data.Font
            End If

            Dim strUsed As String
            Dim strColor As String
            ' m_hCustomStyle holds the entries left by this cell's CellFormatCustom call, if any. "used"
            ' selects which "color" entry applies. Bracketed colour names in Chinese or English
            ' map to fixed colours; anything else uses the configured font colour.
            If m_hCustomStyle.ContainsKey("used") Then
                ' The "used" entry names which "color" entry applies, so with used 2 the key read
                ' is "color2".
                strUsed = m_hCustomStyle("used").ToString()
                strColor = ""
                If m_hCustomStyle.ContainsKey("color" & strUsed) Then
                    strColor = m_hCustomStyle("color" & strUsed).ToString()
                    Select Case strColor
                        Case "[黑色]", "[black]"
                            cell.Style.ForeColor = Color.Black
                        Case "[白色]", "[White]"
                            cell.Style.ForeColor = Color.White
                        Case "[红色]", "[red]"
                            cell.Style.ForeColor = Color.Red
                        Case "[青色]", "[cyan]"
                            cell.Style.ForeColor = Color.Cyan
                        Case "[蓝色]", "[blue]"
                            cell.Style.ForeColor = Color.Blue
                        Case "[黄色]", "[yellow]"
                            cell.Style.ForeColor = Color.Yellow
                        Case "[洋红]", "[fuchsia]"
                            cell.Style.ForeColor = Color.Fuchsia
                        Case "[绿色]", "[green]"
                            cell.Style.ForeColor = Color.Green
                        Case Else
                            ' A red fore colour set by the negative-number formats is kept;
                            ' otherwise the configured font colour is applied as ARGB.
                            If Not cell.Style.ForeColor = Color.Red Then cell.Style.ForeColor = Color.FromArgb(.iColor)
                    End Select
                Else
                    If Not cell.Style.ForeColor = Color.Red Then cell.Style.ForeColor = Color.FromArgb(.iColor)
                End If
            Else
                If Not cell.Style.ForeColor = Color.Red Then cell.Style.ForeColor = Color.FromArgb(.iColor)
            End If
            '背景色
            If .iBgcolor <> -1 Then cell.Style.BackColor = .Bgcolor
        End With

    End Sub

    ''数值格式
    Private Sub CellFormatNumerial(ByRef v As Object, ByRef cell As DataGridViewCell, digits As Integer, isThousand As Boolean, negative As CESEnum_FontNegative)
        '精度
        If Not IsNumeric(v) Then Return
        ' Non-numeric values are left as they are; numbers become text in the format built from
        ' the settings.
        Dim strFormat, strPoint As String
        strPoint = ""
        ' digits 3 gives ".000"; 0 or less gives no decimal part.
        If digits > 0 Then strPoint = "." + StrDup(digits, "0")
        '千分位
        If isThousand Then
            strFormat = "###,##0" & strPoint
        Else
            strFormat = "0" & strPoint
        End If
        ' -21345.679 with thousands and 2 digits becomes "-21,345.68", using the current culture's
        ' separators.
        v = CDbl(v).ToString(strFormat)
        ''负数
        If v < 0 Then
            ' The formatted text is compared with zero; negative formats act on the leading minus
            ' sign it carries.
            Select Case negative
                Case CESEnum_FontNegative.Format1 '' 不变
                Case CESEnum_FontNegative.Format2
                    ' Substring(1) drops the minus sign, so "-21345.679" becomes "(21345.679)".
                    v = "(" + v.ToString.Substring(1) + ")"
                Case CESEnum_FontNegative.Format3
                    v = "(" + v.ToString.Substring(1) + ")"
                    If cell IsNot Nothing Then cell.Style.ForeColor = Color.Red
                Case CESEnum_FontNegative.Format4
                    v = v.ToString.Substring(1)
                    If cell IsNot Nothing Then cell.Style.ForeColor = Color.Red
                Case CESEnum_FontNegative.Format5
                    If cell IsNot Nothing Then cell.Style.ForeColor = Color.Red
            End Select
        End If
    End Sub
    ''日期格式化
    Private Sub CellFormatDateTime(ByRef v As Object, dateType As CESEnum_FontDateTimeType)
        ' Values that are not dates are left as they are.
        If Not IsDate(v) Then Return
        Dim dtCell As Date
        dtCell = CDate(v)
        Select Case dateType
            Case CESEnum_FontDateTimeType.Format1 '2011-8-31
                ' "/" in a custom date format is replaced by the current culture's date separator,
                ' so the shown separator depends on the culture.
                v = Format(dtCell, "yyyy/M/dd")
            Case CESEnum_FontDateTimeType.Format2 '11-8-31
                v = Format(dtCell, "yy/M/dd")
            Case CESEnum_FontDateTimeType.Format3 '8-31
                v = Format(dtCell, "M/dd")
            Case CESEnum_FontDateTimeType.Format4 '8/31/11
                v = Format(dtCell, "M/dd/yy")
            Case CESEnum_FontDateTimeType.Format5 '31-Aug-11
                ' The month name comes from GetEnShortMonth, so it stays English whatever the
                ' culture.
                v = Format(dtCell, "dd") & "-" & GetEnShortMonth(dtCell.Month) & "-" & Format(dtCell, "yy")
            Case CESEnum_FontDateTimeType.Format6 '2011年8月31日
                v = Format(dtCell, "yyyy年M月dd日")
            Case CESEnum_FontDateTimeType.Format7 '2011-8-31 14:30:59
                v = Format(dtCell, "yyyy/M/dd H:mm:ss")
            Case CESEnum_FontDateTimeType.Format8 ''2011-08
                v = Format(dtCell, "yyyy/M")
            Case CESEnum_FontDateTimeType.Format9 ''2011年08月
                v = Format(dtCell, "yyyy年M月")
        End Select
    End Sub
    ''时间格式化
    Private Sub CellFormatTime(ByRef v As Object, timeType As CESEnum_FontTimeType)
        ''12/30/1899
        If Not IsDate(v) Then Return
        Dim dtCell As Date
        ' Both cultures are built with user overrides enabled; the indexed entries below are taken
        ' from the list of standard-format strings that DateTime.GetDateTimeFormats produces for
        ' that culture.
        Dim gbp As New Globalization.CultureInfo("en-GB", True) ''如 29 Mar 2005 
        Dim ch As New Globalization.CultureInfo("zh-CN", True)
        dtCell = CDate(v)
        Select Case timeType
            Case CESEnum_FontTimeType.Format1 ''	14:30
                v = Format(dtCell, "H:mm")
            Case CESEnum_FontTimeType.Format2 ''	29-Mar-05 
                ' The chosen entry is whatever the runtime lists at that position for en-GB.
                v = dtCell.GetDateTimeFormats(gbp)(73)
            Case CESEnum_FontTimeType.Format3 '': 14:30:59
                v = Format(dtCell, "H:mm:ss")
            Case CESEnum_FontTimeType.Format4 '	29 Mar 2005 14:30:59
                v = dtCell.GetDateTimeFormats(gbp)(77)
            Case CESEnum_FontTimeType.Format5 '14时30分
                v = Format(dtCell, "H时mm分")
            Case CESEnum_FontTimeType.Format6 '14时30分59秒
                v = Format(dtCell, "H时mm分ss秒")
            Case CESEnum_FontTimeType.Format7 ''2005年03月29日
                v = dtCell.GetDateTimeFormats(ch)(135)
            Case CESEnum_FontTimeType.Format8 ''2005年03月29日 14:30
                v = dtCell.GetDateTimeFormats(ch)(139)
        End Select
    End Sub
    ''英文日期中的月份缩写
    Private Function GetEnShortMonth(month As Integer) As String
        ' Months outside 1 to 12 give an empty string.
        GetEnShortMonth = ""
        Select Case month
            Case 1
                GetEnShortMonth = "Jan"
            Case 2
                GetEnShortMonth = "Feb"
            Case 3
                GetEnShortMonth = "Mar"
            Case 4
                GetEnShortMonth = "Apr"
            Case 5
                GetEnShortMonth = "May"
            Case 6
                GetEnShortMonth = "Jun"
            Case 7
                GetEnShortMonth = "Jul"
            Case 8
                GetEnShortMonth = "Aug"
            Case 9
                GetEnShortMonth = "Sep"
            Case 10
                GetEnShortMonth = "Oct"
            Case 11
                GetEnShortMonth = "Nov"
            Case 12
                GetEnShortMonth = "Dec"
        End Select
    End Function
    ''自定义类型格式化
    Private Sub CellFormatCustom(ByRef v As Object, customStyle As String)
        ' An empty style or a Nothing value leaves the value unchanged and m_hCustomStyle as
        ' CellFormat cleared it.
        If String.IsNullOrEmpty(customStyle) Then Return
        If v Is Nothing Then Return
        Dim strText As String
        strText = ""
        m_hCustomStyle.Clear()
        ' TransForm's result becomes the shown value, and the entries it puts in m_hCustomStyle
        ' select the fore colour in CellFormat.
        v = m_oCellCustomStyle.TransForm(v.ToString, customStyle, m_hCustomStyle, strText)
    End Sub

#End Region

End Class
