' Base class for workbook wrappers that implement _xlBook. It holds the book's type, file names,
' runtime table list and print settings, and forwards live questions to an xlOperator: the active
' sheet, the selection, the changed flag and user messages. Init must run before those forwarding
' members are used, because it stores the operator and connection string and creates the local
' database accessor. Disconnect drops the operator, after which those members have no operator to
' call. Temporary actions are loaded from g_oXlMain on first use and then cached.
Imports System.Xml

Friend MustInherit Class XlBook
    Implements _xlBook

    Protected m_iBkType As CESEnum_BookType
    Protected m_sRtId As String = "" 'this is the sysid of the workbench with output all books to the same directory
    Protected m_sRtName As String = ""
    Protected m_iFileFormat As CESEnum_fileFormat = CESEnum_fileFormat.xls
    Protected m_iSheetNum As Integer = 0 '所包含Sheet(sheet+form)的数量
    Protected m_bIsNewFile As Boolean = False
    Protected m_sFileName As String = ""
    Protected m_sFullName As String = ""
    Protected m_bIsNew As Boolean = False
    Protected m_bNeedRestoreWorkBench As Boolean = False
    Protected m_sOpenName As String = String.Empty

    'In a ESXlFile object, it is used to save all the workbooks
    'PrtIni.xml存放的节点，可能是Book节点，也可能是ESXlFile节点
    Protected m_oPrtPropRoot As XmlElement
    Protected m_oPrtPropRepo As ESSheetPropRepo
    Protected m_oSheetsPageSetup As XmlElement
    Protected m_oTabs As New ESRtTables
    Protected m_oOperator As xlOperator
    Protected m_err As New CesError
    Protected m_conn As String
    Protected m_oDbaLocal As CLDBCommon.IDBAccessor
    Protected m_oXml As New XmlDocument

    Protected m_oTmpActions As Dictionary(Of Object, TmpAction)


    Public Sub New(bookType As CESEnum_BookType)
        m_iBkType = bookType
    End Sub

    Public ReadOnly Property ErrDescription As String
        Get
            Return m_err.ErrDescription
        End Get
    End Property

    Public ReadOnly Property ErrNumber As Integer
        Get
            Return m_err.ErrNumber
        End Get
    End Property


    Public Function CheckCellInFld(sheetId As Integer, r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer, ByRef rtfId As Integer, ByRef rtfName As String, Optional ByRef bt As CESEnum_BaseType = 0, Optional ByRef style As CESEnum_TabStyle = 0) As Boolean Implements _xlBook.CheckCellInFld

    End Function

    Public ReadOnly Property BookType As CESEnum_BookType Implements _xlBook.BookType
        Get
            Return m_iBkType
        End Get
    End Property

    Public Property RtId As String Implements _xlBook.RtId
        Get
            Return m_sRtId
        End Get
        Set(value As String)
            m_sRtId = value
        End Set
    End Property

    Public Property RtName As String Implements _xlBook.RtName
        Get
            Return m_sRtName
        End Get
        Set(value As String)
            m_sRtName = value
        End Set
    End Property


    Public Property SheetNum As Integer
        Get
            Return m_iSheetNum
        End Get
        Set(value As Integer)
            m_iSheetNum = value
        End Set
    End Property

    Public ReadOnly Property FileName() As String
        Get
            FileName = m_sFileName
        End Get
    End Property

    ''' <summary>
    ''' Setting FullName also derives FileName from the last path segment, so "reports\q1.xls" gives
    ''' "q1.xls", and an empty value clears FileName. m_sOpenName takes the value only while it is
    ''' still empty, so it keeps the first non-empty name the book received.
    ''' </summary>
    Public Property FullName() As String
        Get
            FullName = m_sFullName
        End Get
        Set(ByVal newValue As String)
            m_sFullName = newValue
            If Not String.IsNullOrEmpty(newValue) Then
                m_sFileName = IO.Path.GetFileName(newValue)
            Else
                m_sFileName = ""
            End If
            If String.IsNullOrEmpty(m_sOpenName) Then
                m_sOpenName = newValue
            End If
        End Set
    End Property

    Public Property IsNew As Boolean
        Get
            Return m_bIsNew
        End Get
        Set(value As Boolean)
            m_bIsNew = value
        End Set
    End Property

    Public Property IsNewFile As Boolean
        Get
            Return m_bIsNewFile
        End Get
        Set(value As Boolean)
            m_bIsNewFile = value
        End Set
    End Property


    Public Property FileFormat As CESEnum_fileFormat Implements _xlBook.FileFormat
        Get
            Return m_iFileFormat
        End Get
        Set(value As CESEnum_fileFormat)
            m_iFileFormat = value
        End Set
    End Property

    Public ReadOnly Property ActiveSheetId As Integer Implements _xlBook.ActiveSheetId
        Get
            Return m_oOperator.activeSheetId
        End Get
    End Property


    ''' <summary>
    ''' Each read builds a new XlRng from the operator's current selection. The sheet id comes first
    ''' from activeSelection but is passed last to SetRng.
    ''' </summary>
    Public ReadOnly Property ActiveRng As XlRng Implements _xlBook.ActiveRng
        Get
            Dim iRowFr As Integer = 0
            Dim iColFr As Integer = 0
            Dim iRowLast As Integer = 0
            Dim iColLast As Integer = 0
            Dim sheetid As Integer = 0
            m_oOperator.activeSelection(sheetid, iRowFr, iColFr, iRowLast, iColLast)
            Dim oRng As New XlRng()
            oRng.SetRng(iRowFr, iColFr, iRowLast, iColLast, sheetid)
            Return oRng
        End Get
    End Property

    Public ReadOnly Property Changed As Boolean Implements _xlBook.Changed
        Get
            Return m_oOperator.changed
        End Get
    End Property

    Public ReadOnly Property Tables As ESRtTables Implements _xlBook.Tables
        Get
            Return m_oTabs
        End Get
    End Property

    ''' <summary>
    ''' Loaded lazily from g_oXlMain on first read and cached. LoadTmpActions does the same eagerly,
    ''' and neither reloads once the dictionary is set.
    ''' </summary>
    Public ReadOnly Property TmpActions As Dictionary(Of Object, TmpAction) Implements _xlBook.TmpActions
        Get
            If m_oTmpActions Is Nothing Then
                m_oTmpActions = g_oXlMain.LoadTmpActions()
            End If
            Return m_oTmpActions
        End Get
    End Property
    Public Sub LoadTmpActions() Implements _xlBook.LoadTmpActions
        If m_oTmpActions Is Nothing Then
            m_oTmpActions = g_oXlMain.LoadTmpActions()
        End If
    End Sub

    Public ReadOnly Property Conn As String
        Get
            Return m_conn
        End Get
    End Property

    Public ReadOnly Property JalbeLiaOperator As xlOperator
        Get
            Return m_oOperator
        End Get
    End Property
    ''' <summary>
    ''' 恢复工作台
    ''' </summary>
    ''' <remarks></remarks>
    Public Property NeedRestoreWorkBench As Boolean
        Get
            Return m_bNeedRestoreWorkBench
        End Get
        Set(value As Boolean)
            m_bNeedRestoreWorkBench = value
        End Set
    End Property


    ''' <summary>
    ''' Stores the connection and operator that the forwarding members and prompt helpers rely on.
    ''' An override that skips calling this leaves m_oOperator and m_oDbaLocal unset.
    ''' </summary>
    Public Overridable Sub Init(ByVal conn As String, xlOperator As xlOperator)
        m_conn = conn
        m_oOperator = xlOperator
        m_oDbaLocal = DBHelper.CreateDba2Local(m_conn, "")
    End Sub

    Public Sub Disconnect()
        m_oOperator = Nothing
    End Sub

    ''' <summary>
    ''' Both prompt helpers go through m_oOperator, so they need Init to have run and Disconnect not
    ''' to have.
    ''' </summary>
    Protected Sub EchoMsgInExcel(msg As String, Optional icon As System.Windows.Forms.MessageBoxIcon = MessageBoxIcon.Information)
        m_oOperator.EchoMsg(msg, icon)
    End Sub

    Protected Function EchoQuestionInExcel(msg As String, buttons As System.Windows.Forms.MessageBoxButtons, Optional defaultButton As System.Windows.Forms.MessageBoxDefaultButton = MessageBoxDefaultButton.Button2) As System.Windows.Forms.DialogResult
        Return m_oOperator.EchoQuestion(msg, buttons, defaultButton)
    End Function

End Class
