' Abstract base for one workbook wrapper that keeps its identity (book type, Rt id and name), file
' path data and error state, and forwards live questions to a late-bound operator object. Init
' must run first: it stores the connection string and the operator and builds the local database
' accessor, and ActiveSheetId, ActiveRng, Changed and the Echo helpers all call through that
' operator. Disconnect drops the operator, so those members fail until Init runs again. Subclasses
' reach the protected fields directly and use the Echo helpers to show messages and questions
' through the operator.
Imports CLDBCommon
Imports System.Xml

Friend MustInherit Class XlBook
    Implements _xlBook
    ''' <summary>
    ''' Set only by the constructor and exposed read-only through BookType, so a book never changes
    ''' type.
    ''' </summary>
    Protected m_iBkType As CESEnum_BookType    '--Book第一功能区分
    Protected m_sRtId As String = ""     '--Book第二功能区分
    Protected m_sRtName As String = ""

    ''' <summary>
    ''' Defaults to Xls until a caller sets FileFormat.
    ''' </summary>
    Protected m_iFileFormat As CESEnum_fileFormat = CESEnum_fileFormat.Xls
    Protected m_iSheetNum As Integer = 0

    Protected m_bIsNewFile As Boolean = False

    Protected m_sFileName As String = ""
    Protected m_sFullName As String = ""
    Protected m_bIsNew As Boolean = False

    ''' <summary>
    ''' Only stored and returned here.
    ''' </summary>
    Protected m_bNeedRestoreWorkBench As Boolean = False

    ''' <summary>
    ''' Set by the first FullName assignment that finds it empty, so it keeps the first name the
    ''' book received.
    ''' </summary>
    Protected m_sOpenName As String = String.Empty

    ' Book节点属性
    Protected m_oPrtPropRoot As XmlElement ' Excel根节点
    Protected m_oPrtPropRepo As ESSheetPropRepo

    Protected m_oSheetsPageSetup As XmlElement
    ' ---End

    Protected m_oTabs As New ESRtTables
    ''' <summary>
    ''' Typed Object, so every call on it is late-bound and resolved at run time.
    ''' </summary>
    Protected m_oOperator As Object

    ''' <summary>
    ''' Backs ErrNumber and ErrDescription.
    ''' </summary>
    Protected m_err As New CesError
    Protected m_conn As String
    Protected m_oDbaLocal As IDBAccessor

    Protected m_oXml As New XmlDocument
   
    ''' <summary>
    ''' The book type can only be given here.
    ''' </summary>
    Public Sub New(ByVal bookType As CESEnum_BookType)
        m_iBkType = bookType
    End Sub

    Public ReadOnly Property ErrDescription() As String Implements _xlBook.ErrDescription
        Get
            Return m_err.ErrDescription
        End Get
    End Property

    Public ReadOnly Property ErrNumber() As Integer Implements _xlBook.ErrNumber
        Get
            Return m_err.ErrNumber
        End Get
    End Property

    ' ------------------------------------------------
    Public Property FileFormat() As CESEnum_fileFormat Implements _xlBook.FileFormat
        Get
            Return m_iFileFormat
        End Get
        Set(ByVal Value As CESEnum_fileFormat)
            m_iFileFormat = Value
        End Set
    End Property

    Public ReadOnly Property BookType() As CESEnum_BookType Implements _xlBook.BookType
        Get
            Return m_iBkType
        End Get
    End Property

    Public Property RtId() As String Implements _xlBook.RtId
        Get
            Return m_sRtId
        End Get
        Set(ByVal Value As String)
            m_sRtId = Value
        End Set
    End Property

    Public Property RtName() As String Implements _xlBook.RtName
        Get
            Return m_sRtName
        End Get
        Set(ByVal Value As String)
            m_sRtName = Value
        End Set
    End Property

    ' Sheet数量
    Public Property SheetNum() As Integer Implements _xlBook.SheetNum
        Get
            Return m_iSheetNum
        End Get
        Set(ByVal Value As Integer)
            m_iSheetNum = Value
        End Set
    End Property

    Public ReadOnly Property FileName() As String Implements _xlBook.FileName
        Get
            Return m_sFileName
        End Get
    End Property

    Public Property FullName() As String Implements _xlBook.FullName
        Get
            Return m_sFullName
        End Get
        Set(ByVal Value As String)
            m_sFullName = Value
            If Not String.IsNullOrEmpty(Value) Then
                ' Keeps FileName in step with FullName, e.g. "C:\rep\a.xls" gives "a.xls".
                m_sFileName = IO.Path.GetFileName(Value)
            Else
                m_sFileName = ""
            End If
            ' An empty Value leaves m_sOpenName empty, so the next non-empty FullName is captured
            ' instead.
            If String.IsNullOrEmpty(m_sOpenName) Then
                m_sOpenName = Value
            End If
        End Set
    End Property

    Public Property IsNew() As Boolean Implements _xlBook.IsNew
        Get
            Return m_bIsNew
        End Get
        Set(ByVal Value As Boolean)
            m_bIsNew = Value
        End Set
    End Property

    Public Property IsNewFile() As Boolean Implements _xlBook.IsNewFile
        Get
            Return m_bIsNewFile
        End Get
        Set(ByVal Value As Boolean)
            m_bIsNewFile = Value
        End Set
    End Property

    ' 当前激活Sheet页ID
    Public ReadOnly Property ActiveSheetId() As Integer Implements _xlBook.ActiveSheetId
        Get
            ' Fails if Init has not supplied an operator or Disconnect has cleared it.
            Return CInt(m_oOperator.ActiveSheetId)
        End Get
    End Property

    ' 当前激活区域
    Public ReadOnly Property ActiveRng() As XlRng Implements _xlBook.ActiveRng
        Get
            Dim sheetId As Integer = 0
            Dim r1 As Integer = 0
            Dim c1 As Integer = 0
            Dim r2 As Integer = 0
            Dim c2 As Integer = 0

            ' GetSelect fills the five variables by reference; any it leaves untouched stay 0.
            m_oOperator.GetSelect(sheetId, r1, c1, r2, c2)
            Dim rng As New XlRng
            ' Argument order differs from GetSelect: corners first, sheet id last.
            rng.SetRng(r1, c1, r2, c2, sheetId)
            Return rng
        End Get
    End Property

    ' Excel是否编辑
    Public ReadOnly Property Changed() As Boolean Implements _xlBook.Changed
        Get
            ' Cast with CBool because the late-bound call returns Object.
            Return CBool(m_oOperator.Changed)
        End Get
    End Property

    Public ReadOnly Property Tables() As ESRtTables Implements _xlBook.Tables
        Get
            Return m_oTabs
        End Get
    End Property

    Public Property NeedRestoreWorkBench() As Boolean Implements _xlBook.NeedRestoreWorkBench
        Get
            Return m_bNeedRestoreWorkBench
        End Get
        Set(ByVal Value As Boolean)
            m_bNeedRestoreWorkBench = Value
        End Set
    End Property

    Public Function CheckCellInFld(ByVal sheetId As Integer, _
            ByVal r1 As Integer, ByVal c1 As Integer, _
            ByVal r2 As Integer, ByVal c2 As Integer, _
            ByRef rtfId As Integer, ByRef rtfName As String, _
            Optional ByRef bt As CESEnum_BaseType = 0, _
            Optional ByRef style As CESEnum_TabStyle = 0) As Boolean Implements _xlBook.CheckCellInFld

    End Function

    Public Overridable Sub Init(ByVal conn As String, ByVal xlOperator As Object) Implements _xlBook.Init
        m_conn = conn
        m_oOperator = xlOperator
        ' Second argument is passed as an empty string; the accessor is built from the stored
        ' connection string.
        m_oDbaLocal = DBHelper.CreateDba2Local(m_conn, "")
    End Sub

    ''' <summary>
    ''' After this, members that use the operator fail until Init is called again.
    ''' </summary>
    Public Sub Disconnect()
        ' 断开和Excel的连接
        m_oOperator = Nothing
    End Sub

    Protected Sub EchoMsgInExcel(ByVal msg As String, _
            Optional ByVal icon As System.Windows.Forms.MessageBoxIcon = System.Windows.Forms.MessageBoxIcon.Information)
        ' The icon defaults to Information when the caller omits it.
        m_oOperator.EchoMsg(msg, icon)
    End Sub

    Protected Function EchoQuestionInExcel(ByVal msg As String, ByVal buttons As System.Windows.Forms.MessageBoxButtons, _
            Optional ByVal defaultButton As System.Windows.Forms.MessageBoxDefaultButton = System.Windows.Forms.MessageBoxDefaultButton.Button2) As System.Windows.Forms.DialogResult
        ' Button2 is the default button unless the caller passes another.
        Return m_oOperator.EchoQuestion(msg, buttons, defaultButton)
    End Function
End Class
