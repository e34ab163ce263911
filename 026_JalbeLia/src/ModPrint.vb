' Reads the paper forms known to the default printer's spooler, adds new forms to it, and reads
' print settings stored as Prop elements under a sheet's XML node. GetPaperInfo fills the shared
' gsPrintName, ghPaperName, gaPaperSize and glNumForms, and AddNewPaper later opens whichever
' printer gsPrintName names. Form sizes move between the spooler's thousandths of a millimetre and
' this module's tenths of a millimetre by a factor of 100. Print property names are looked up
' through esPropName, whose values index gaPrintPropName.
Imports System.Runtime.InteropServices
Imports System.Drawing.Printing
Imports System.Data.SqlClient
Imports System.Xml
Imports Microsoft.VisualBasic.FileIO


Friend Module ModPrint
#Region "Windows API"

    ''' <summary>
    ''' Capability indices with the values used by the Win32 DeviceCapabilities call.
    ''' </summary>
    Public Const cstDcMinExtent As Integer = 4
    Public Const cstDcMaxExtent As Integer = 5
    Public Const cstDcPaperNames As Integer = 16 '  Paper Names (64 chars)
    Public Const cstDcPapers As Integer = 2 '  Supported paper sizes
    Public Const cstDcPaperSize As Integer = 3 '  Paper sizes, 10mths/mm

    Public Structure POINTS
        '  Structure of data passed to API and Common Dialog functions
        Public x As Integer
        Public y As Integer
    End Structure

    Declare Function OpenPrinter Lib "winspool.drv" Alias "OpenPrinterA" (ByVal pPrinterName As String, ByRef phPrinter As IntPtr, ByVal pDefault As Int32) As Int32
    Declare Function ClosePrinter Lib "winspool.drv" (ByVal hPrinter As IntPtr) As Int32
    ''' <summary>
    ''' EnumForms has two overloads. The FORM_INFO_1 overload serves the size query with a
    ''' zero-length buffer. The Byte overload passes the first byte of a buffer ByRef so the API
    ''' writes the whole buffer. CopyMemory likewise has one overload per copy direction.
    ''' </summary>
    Declare Function EnumForms Lib "winspool.drv" Alias "EnumFormsA" (ByVal hPrinter As IntPtr, ByVal level As Int32, ByRef pForm As FORM_INFO_1, ByVal cbBuf As Int32, ByRef pcbNeeded As Int32, ByRef pcReturned As Int32) As Integer
    Declare Function EnumForms Lib "winspool.drv" Alias "EnumFormsA" (ByVal hPrinter As IntPtr, ByVal level As Int32, ByRef pForm As Byte, ByVal cbBuf As Int32, ByRef pcbNeeded As Int32, ByRef pcReturned As Int32) As Integer
    Declare Function AddForm Lib "winspool.drv" Alias "AddFormA" (ByVal hPrinter As IntPtr, ByVal level As Int32, ByRef pForm As Byte) As Int32
    Declare Sub CopyMemory Lib "kernel32" Alias "RtlMoveMemory" (ByRef destination As FORM_INFO_1, ByRef hpvSource As Byte, ByVal length As Int32)
    Declare Sub CopyMemory Lib "kernel32" Alias "RtlMoveMemory" (ByRef destination As Byte, ByRef hpvSource As sFORM_INFO_1, ByVal length As Int32)
    Declare Function Lstrcpy Lib "kernel32" Alias "lstrcpyA" (ByVal lpString1 As String, ByVal lpString2 As IntPtr) As Integer

    Public Structure SIZEL
        Dim cx As Int32, cy As Int32
    End Structure
    ''' The RECTL Structure 
    ''' 
    ''' The RECTL structure defines the coordinates of the upper-left and 
    ''' lower-right corners of a rectangle.

    ''' 
    Public Structure RECTL
        Dim Left As Int32, Top As Int32, Right As Int32, Bottom As Int32
    End Structure

    ''' <summary>
    ''' Matches the Win32 FORM_INFO_1 layout: pName holds the address of the form name, and Size and
    ''' ImageableArea are in thousandths of a millimetre.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> Structure FORM_INFO_1
        Dim flags As Int32
        Dim pName As IntPtr
        Dim Size As SIZEL
        Dim ImageableArea As RECTL
    End Structure

    ''' <summary>
    ''' Keeps the form name inline as 50 chars, not as an address; AddForm gets a FORM_INFO_1 built
    ''' from it whose pName points at the name.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> Structure sFORM_INFO_1
        Dim flags As Int32
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=50)> Dim pName() As Char
        Dim Size As SIZEL
        Dim ImageableArea As RECTL
    End Structure
#End Region

#Region "esPrintPropName"
    Public Const cstEsPrintPropName As String = "PageHeader|PageFooter|Margin|Orientation|Zoom|WebPageHeader|WebPageFooter|IgnoreColor|IgnoreLine|PrintArea|MarginL|MarginT|MarginR|MarginB|PaperSize|PaperWidth|PaperHeight|PaperSizeUnit|Overprint|PrintFlds|NotPrint_rngType|FldsNotPrint|ComputerName|PaperName|FooterFixed|RptFooterFixed|RefreshHeight|FitToPagesWide|FitToPagesTall"
    ''' <summary>
    ''' The order must match esPropName, because its values are used as indices here: ePaperNo = 14
    ''' picks "PaperSize". cstEsPrintPropName holds the same names.
    ''' </summary>
    Public gaPrintPropName() As String = Split("PageHeader|PageFooter|Margin|Orientation|Zoom|WebPageHeader|WebPageFooter|IgnoreColor|IgnoreLine|PrintArea|MarginL|MarginT|MarginR|MarginB|PaperSize|PaperWidth|PaperHeight|PaperSizeUnit|Overprint|PrintFlds|NotPrint_rngType|FldsNotPrint|ComputerName|PaperName|FooterFixed|RptFooterFixed|RefreshHeight|FitToPagesWide|FitToPagesTall", "|")

    Enum esPropName
        ePageHeader = 0
        ePageFooter = 1
        eMargin = 2
        eOrientation = 3
        eZoom = 4
        eWebPageHeader = 5
        eWebPageFooter = 6
        eIgnoreColor = 7
        eIgnoreLine = 8
        ePrintArea = 9
        LMargin = 10
        TMargin = 11
        RMargin = 12
        BMargin = 13
        ePaperNo = 14
        ePaperWidth = 15
        ePaperHeight = 16
        ePaperSizeUnit = 17
        eOverprint = 18
        ePrintFlds = 19
        eNotPrint_rngType = 20
        eFldsNotPrint = 21
        eComputerName = 22
        ePaperName = 23
        eFooterFixed = 24
        eRptFooterFixed = 25
        eRefreshHeight = 26
        eFitToPagesWide = 27
        eFitToPagesTall = 28
    End Enum

#End Region
#Region "Public constants"
    '可以在页面中使用的变量名
    Public Const cstPrtPageNumber = "PageNumber"
    Public Const cstPrtTotalPage = "TotalPage"
    Public Const cstPrtPrintTime = "PrintTime"
    Public Const cstPrtSumInPage = "SumInPage"
    Public gsPrintName As String
    Public gbPrtServiceRunning As Boolean

    Enum ENumPaperSizeUnit
        esCM = 0
        esInch
        esPound
        esTenthsOfMM
    End Enum
    'Paper
    Public gaPaperSize() As POINTS
    ''' <summary>
    ''' GetPaperInfo refills these together with gaPaperSize. Key i (1-based) in ghPaperName names
    ''' the form whose size is gaPaperSize(i - 1), in tenths of a millimetre.
    ''' </summary>
    Public ghPaperName As New System.Collections.Specialized.OrderedDictionary
    Public glNumForms As Integer

#End Region

    ''' <summary>
    ''' Replaces the cached form list with the forms of the default printer. With no valid default
    ''' printer it exits with gsPrintName empty and glNumForms 0, leaving ghPaperName as it was. A
    ''' runtime error shows a message and closes the printer handle if one was opened.
    ''' </summary>
    Public Sub GetPaperInfo()
        On Error GoTo Error_Handler
        Dim hPrinter As IntPtr, i As Integer, _
            Cbneeded As Integer, pName As String,
            aForm_Size() As FORM_INFO_1, aForm_Buf() As Byte, lRes As Integer
        Dim iForm As FORM_INFO_1
        glNumForms = 0
        gsPrintName = ""

        Dim settings As New System.Drawing.Printing.PrinterSettings
        If Not settings.IsValid Then Exit Sub
        gsPrintName = settings.PrinterName
        If ghPaperName.Count > 0 Then ghPaperName.Clear()


        ' Open Windows Printer Spooler.
        If (OpenPrinter(gsPrintName, hPrinter, 0) <> 0) Then
            gbPrtServiceRunning = True
            ReDim aForm_Size(1), aForm_Buf(0)
            ' Get Buffer Length Required
            lRes = EnumForms(hPrinter, 1, aForm_Size(0), 0, Cbneeded, glNumForms)

            'There are some paper defined
            ReDim aForm_Buf(Cbneeded)
            'Redim aForm_Size to hold all papers
            ReDim aForm_Size(Cbneeded / Marshal.SizeOf(iForm))
            ' The second call fills the byte buffer. Its leading FORM_INFO_1 records are then
            ' copied over aForm_Size so their fields can be read, and their pName addresses point
            ' into aForm_Buf.
            lRes = EnumForms(hPrinter, 1, aForm_Buf(0), Cbneeded, Cbneeded, glNumForms)
            'turn aForm_Buf into array of FORM_INFO_1 aForm_Size
            CopyMemory(aForm_Size(0), aForm_Buf(0), Cbneeded)

            ReDim gaPaperSize(glNumForms - 1)
            For i = 1 To glNumForms

                pName = PtrCtoVbString(aForm_Size(i - 1).pName)
                ' Names must be unique among the values, so a repeated name becomes "knownPaper"
                ' plus the 1-based index; a second "Letter" at i = 7 becomes "knownPaper7".
                If ghPaperName.Values.Cast(Of Object)().Contains(pName) Then
                    pName = "knownPaper" & i
                End If
                ghPaperName.Add(i, pName)

                ' Converts thousandths of a millimetre to tenths, so an A4 width of 210000 becomes
                ' 2100. The Double that / produces is rounded on assignment to Integer.
                gaPaperSize(i - 1).x = aForm_Size(i - 1).Size.cx / 100 '1000th cm * 10000
                gaPaperSize(i - 1).y = aForm_Size(i - 1).Size.cy / 100
            Next i
            ClosePrinter(hPrinter) 'to avoid memory leak
        End If
        Exit Sub
Error_Handler:
        MsgBox("Error in getting paper info on this computer: " & vbCrLf & Err.Description, MsgBoxStyle.Critical, "")
        If hPrinter <> IntPtr.Zero Then ClosePrinter(hPrinter)
    End Sub

    ''' <summary>
    ''' Copies the null-terminated ANSI text at add into a 512-space buffer and keeps what precedes
    ''' the first null char. If the buffer holds no null char, the result is an empty string.
    ''' </summary>
    Public Function PtrCtoVbString(ByVal add As IntPtr) As String
        Dim Ret As Integer
        Dim msg As String
        msg = Space(512)
        Ret = Lstrcpy(msg, add)
        If InStr(1, msg, vbNullChar) = 0 Then
            PtrCtoVbString = ""
        Else
            PtrCtoVbString = Left(msg, InStr(1, msg, vbNullChar) - 1)
        End If
    End Function

    ''' <summary>
    ''' x and y are in tenths of a mm, the same unit as gaPaperSize. The result is AddNewForm's, False
    ''' where the printer does not open.
    ''' </summary>
    Public Function AddNewPaper(paperName As String, x As Integer, y As Integer) As Boolean
        Dim ptr As IntPtr
        Dim added As Boolean
        '  Open Windows Printer Spooler.
        If (OpenPrinter(gsPrintName, ptr, 0) <> 0) Then
            Dim pSize As SIZEL
            ' Tenths of a millimetre times 100 gives the spooler's thousandths, so x = 2100
            ' becomes 210000.
            pSize.cx = x * 100 '1000th cm
            pSize.cy = y * 100
            added = AddNewForm(ptr, pSize, paperName)
            ClosePrinter(ptr) 'to avoid memory leak
        End If
        Return added
    End Function

    ''' <summary>
    ''' Adds one user form (flags 0) to the printer behind printerHandle, with the whole sheet as
    ''' its printable area. Returns True when the form is added or when the spooler reports error 80
    ''' (the name already exists). Error 5 and other codes show a message and return False.
    ''' </summary>
    Public Function AddNewForm(ByRef printerHandle As IntPtr, _
                       ByRef formSize As SIZEL, _
                       ByRef formName As String) As Boolean
        ' Fills out a new entry on the Valid Forms list using the passed
        ' paper name, length, and width values...

        Dim newForm As sFORM_INFO_1, pBuff() As Byte
        Dim Res As Integer
        newForm.flags = 0 ' &H0
        newForm.pName = formName ' the form NAME
        newForm.Size.cx = formSize.cx ' length...
        newForm.Size.cy = formSize.cy ' width...
        newForm.ImageableArea.Left = 0
        newForm.ImageableArea.Top = 0
        newForm.ImageableArea.Right = newForm.Size.cx
        newForm.ImageableArea.Bottom = newForm.Size.cy
        ' The spooler reads a FORM_INFO_1 whose pName points at the name text.
        Dim info As FORM_INFO_1
        ' The spooler reads the ANSI name through this address, so it lives in unmanaged memory
        ' and is freed only after AddForm returns.
        Dim pNameAddr As IntPtr = Marshal.StringToHGlobalAnsi(formName)
        info.pName = pNameAddr
        info.Size = newForm.Size
        info.ImageableArea = newForm.ImageableArea
        ' The structure is marshalled into a byte array so its first byte can be passed ByRef to
        ' the Byte overload of AddForm, which then reads the whole record.
        ReDim pBuff(Marshal.SizeOf(info) - 1)
        Dim pInfo As IntPtr = Marshal.AllocHGlobal(pBuff.Length)
        Marshal.StructureToPtr(info, pInfo, False)
        Marshal.Copy(pInfo, pBuff, 0, pBuff.Length)
        Marshal.FreeHGlobal(pInfo)

        ' Add the form to the list
        Res = AddForm(printerHandle, 1, pBuff(0))
        ' Read at once, before FreeHGlobal or MsgBox can make other API calls that reset the last
        ' error.
        Dim lastDllError As Integer = Err.LastDllError
        Marshal.FreeHGlobal(pNameAddr)
        If Res = 0 Then
            ' Give some info on failure
            If lastDllError = 80 Then ' 80 = Already Exists
                Return True
            ElseIf lastDllError = 5 Then
                ' Access Denied...
                MsgBox("You   do   not   have   permissions   to   add   a   form   to   " + gsPrintName, vbExclamation, "Access   Denied!")
            Else
                MsgBox("Error:" & lastDllError & _
                        " Error   Adding   Form " & _
                        formName & _
                        "(" & _
                        newForm.Size.cx & ", " & newForm.Size.cy & ")")
            End If
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Turns an Excel range address into its row part. "Sheet1!$B$2:$B$10" loses the sheet prefix,
    ''' and each end is split on "$" with its row piece taken, giving "2:10". A whole-row end like
    ''' "$2" has only one "$", so the second piece is used. A single cell "$B$5" gives "5", and
    ''' "5:5" collapses to "5".
    ''' </summary>
    Public Sub Print_getAddress(selectionAddress As String, ByRef cellAddress As String, ByRef rowAddress As String)
        ' selectionAddress = "Sheet1!$B$2:$B$10, Sheet1!$B$32:$B$38"
        'cellAddress = "$B$2:$B$10, $B$32:$B$38"
        Dim vTmp() As String

        cellAddress = selectionAddress
        If InStr(1, cellAddress, "!") > 0 Then cellAddress = Mid$(cellAddress, InStr(1, cellAddress, "!") + 1)

        If InStr(1, cellAddress, ":") > 0 Then
            vTmp = Split(cellAddress, ":")
            If InStrRev(vTmp(0), "$") > 1 Then
                rowAddress = Split(vTmp(0), "$")(2) & ":" & _
                     Split(vTmp(1), "$")(2)
            Else
                rowAddress = Split(vTmp(0), "$")(1) & ":" & Split(vTmp(1), "$")(1)
            End If
        Else
            rowAddress = Split(cellAddress, "$")(2)
        End If
        If InStr(1, rowAddress, ":") > 0 Then
            vTmp = Split(rowAddress, ":")
            If vTmp(0) = vTmp(1) Then rowAddress = vTmp(0)
        End If
    End Sub

    ''' <summary>
    ''' Finds the Prop child of sheetNode whose PropName is gaPrintPropName(eName) and returns its
    ''' PropValue1, or "" when that attribute is missing. v2 and displayValue are written only when
    ''' their attributes exist, so the caller's values otherwise survive. defaultV applies only when
    ''' no Prop element exists, not when one has an empty value.
    ''' </summary>
    Public Function Print_getPropVal(ByVal sheetNode As XmlElement,
                   ByVal eName As esPropName,
                   Optional ByRef v2 As String = "",
                   Optional ByRef displayValue As String = "",
                   Optional ByVal defaultV As String = "") As String
        Dim sPropName As String, propNode As XmlElement
        Dim Ret As String = ""
        sPropName = gaPrintPropName(eName)
        propNode = sheetNode.SelectSingleNode("Prop[@PropName='" & sPropName & "']")
        If Not propNode Is Nothing Then
            Ret = propNode.GetAttribute("PropValue1")
            If propNode.Attributes.GetNamedItem("PropValue2") IsNot Nothing Then v2 = propNode.GetAttribute("PropValue2")
            If propNode.Attributes.GetNamedItem("DisplayValue") IsNot Nothing Then displayValue = propNode.GetAttribute("DisplayValue")
        ElseIf defaultV <> "" Then
            Ret = defaultV
        End If
        Return Ret
    End Function

#Region "PRINT_PROPS"
    Public Enum esPrintTarget
        ePrintSheet = 1
        ePrintBook = 0
    End Enum
    Enum esPrintProp
        eCopies
        eRange
        eTarget
    End Enum
    Enum rngType
        Specific
        All
        None
    End Enum

#End Region

    Enum esMargin
        MarginL
        MarginT
        MarginR
        MarginB
    End Enum


End Module
