' Keeps page-setup state for printing: it lists the default printer's paper forms through
' winspool, registers custom forms, and reads and writes per-sheet print properties in a
' template's XML. GetPaperInfo sets gsPrintName, ghPaperName and gaPaperSize together, and
' AddNewPaper then opens the printer that gsPrintName names. Each print property is a PROPERTY
' element under RPT_DEF/RPT_NORMAL/SHEET[@ID]. Print_getSheetNode finds or creates that sheet
' node, SetNode writes or removes a property, and Print_getPropVal reads one back. Property names
' come from gaPrintPropName, indexed by esPropName, so the enum values and the name list must stay
' in step.
Option Compare Text
Option Explicit On

Imports System.Drawing.Printing
Imports Microsoft.VisualBasic.ErrObject
Imports System.Collections.Specialized
Imports System.Xml
Imports System.Runtime.InteropServices

Module ModPrint
Enum esPrintProp
    eCopies = 0
    eRange = 1
    eTarget = 2
End Enum

'单元格数据参数
Enum esPropName
    ''' <summary>
    ''' Each value indexes gaPrintPropName, so the order must match cstEsPrintPropName. For example,
    ''' eZoom = 4 gives "Zoom" and ePaperNo = 14 gives "PaperSize". Aliases share a value, so they
    ''' read and write the same stored name.
    ''' </summary>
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
    ' The page-setup dialog's names for the same properties (frmDgn_PrintProp).
    pageOrien = eOrientation
    ePageMargin = eMargin
    ignoreColor = eIgnoreColor
    ewebHeader = eWebPageHeader
    eweFooter = eWebPageFooter
    ePaperUnit = ePaperSizeUnit
    ePrintRowHeight = eRefreshHeight
    ePrintZoom = eZoom
    ' The case book's names for a paper's orientation and size (XlCaseBook.ExpandTable).
    PropName_Orientation = eOrientation
    PropName_PaperWidth = ePaperWidth
    PropName_PaperHeight = ePaperHeight
    ' The facade's page set-up (CveltaVia.Print): the paper by its number, and the title rows and print quality, which
    ' no dialog writes yet (read as empty).
    ePrptPaperSize = ePaperNo
    ''' <summary>
    ''' Values 29 to 31 follow eFitToPagesTall so that they index "PrintTitleRows", "PrintQuality"
    ''' and "NotNewRcTab", the last three names in the list.
    ''' </summary>
    ePrintTitleRows = 29
    PrintQuality = 30
    ' The case book's print (XlCaseBook.CasePrint): a sheet's tables that print no new record
    eNotNewRcTab = 31
End Enum
''' <summary>The separator of the four margins ("10|20|10|20", as ESBasePrint reads them).</summary>
Class esDelimiter
    Public Const gc_SEPARATOR As String = "|"
End Class
''' <summary>The separators of the ids and of the names of the fields that a print property lists.</summary>
Public Const g_Delimiter_IdSeparator As String = ","
Public Const g_Delimiter_ValueSeparator As String = ","
''' <summary>The XPath of a sheet's print properties under the template's print root, before and after the sheet number.</summary>
Public Const gCstNdTmp_Print_Prop_Saxage As String = "RPT_DEF/RPT_NORMAL/SHEET[@ID='"
Public Const gCstNdTmp_Print_Prop_Tail As String = "']"

''' <summary>Sets the print property pName of a sheet's node (a PROPERTY child: type, value, second value, display
''' value); an empty value removes it, as PopulateRTPrintProp does.</summary>
Public Sub SetNode(ByVal sheetNode As XmlElement, ByVal propType As Integer, ByVal pName As String, ByVal value As String, ByVal value2 As String, ByVal displayValue As String)
    ' The lookup goes by PN, so a sheet holds at most one PROPERTY per name as long as writes go
    ' through here.
    Dim propNode As XmlElement = sheetNode.SelectSingleNode("PROPERTY[@PN='" & pName & "']")
    If value = "" Then
        If propNode IsNot Nothing Then sheetNode.RemoveChild(propNode)
        Exit Sub
    End If
    If propNode Is Nothing Then propNode = sheetNode.AppendChild(sheetNode.OwnerDocument.CreateElement("PROPERTY"))
    propNode.SetAttribute("PT", propType)
    propNode.SetAttribute("PN", pName)
    propNode.SetAttribute("PV", value)
    propNode.SetAttribute("PV2", value2)
    propNode.SetAttribute("DV", displayValue)
End Sub

''' <summary>The print properties' node of sheet sheetNo under root (gCstNdTmp_Print_Prop_*), made where it is missing.</summary>
Public Function Print_getSheetNode(ByVal root As XmlElement, ByVal sheetNo As String) As XmlElement
    Dim sheetNode As XmlElement = root.SelectSingleNode(gCstNdTmp_Print_Prop_Saxage & sheetNo & gCstNdTmp_Print_Prop_Tail)
    If sheetNode IsNot Nothing Then Return sheetNode
    Dim parent As XmlElement = root
    ' Existing RPT_DEF and RPT_NORMAL nodes are reused, so repeated calls add no duplicate
    ' parents. Unlike PopulateRTPrintProp, no RTID attribute is set.
    For Each name As String In {"RPT_DEF", "RPT_NORMAL"}
        Dim child As XmlElement = parent.SelectSingleNode(name)
        If child Is Nothing Then child = parent.AppendChild(root.OwnerDocument.CreateElement(name))
        parent = child
    Next
    sheetNode = parent.AppendChild(root.OwnerDocument.CreateElement("SHEET"))
    sheetNode.SetAttribute("ID", sheetNo)
    Return sheetNode
End Function
Enum esMargin
    ''' <summary>
    ''' Index order of the four margins in the "|" string: for "10|20|10|20", MarginT (1) selects
    ''' 20.
    ''' </summary>
    MarginL = 0
    MarginT = 1
    MarginR = 2
    MarginB = 3
End Enum

''' <summary>
''' These values match the Win32 DeviceCapabilities indexes DC_PAPERS, DC_PAPERSIZE, DC_MINEXTENT,
''' DC_MAXEXTENT and DC_PAPERNAMES.
''' </summary>
Public Const cstDcMaxExtent As Integer = 5
Public Const cstDcMinExtent As Integer = 4
Public Const cstDcPaperNames As Integer = 16
Public Const cstDcPapers As Integer = 2
Public Const cstDcPaperSize As Integer = 3

'MS文档库保留属性
Public Const cstPrtPageNumber As String = "PageNumber"
Public Const cstPrtTotalPage As String = "TotalPage"
Public Const cstPrtPrintTime As String = "PrintTime"
Public Const cstPrtSumInPage As String = "SumInPage"

Enum esPrintTarget
    ePrintSheet = 1
    ePrintBook = 0
End Enum

Enum rngType
    Specific = 0
    All = 1
    None = 2
End Enum

Enum ENumPaperSizeUnit
    esCM = 0
    esInch = 1
    esPound = 2
    esTenthsOfMM = 3
End Enum
'Control
Public Const cstEsPrintPropName As String = "PageHeader|PageFooter|Margin|Orientation|Zoom|" & _
                                            "WebPageHeader|WebPageFooter|IgnoreColor|IgnoreLine|" & _
                                            "PrintArea|MarginL|MarginT|MarginR|MarginB|" & _
                                            "PaperSize|PaperWidth|PaperHeight|PaperSizeUnit|" & _
                                            "Overprint|PrintFlds|NotPrint_rngType|FldsNotPrint|" & _
                                            "ComputerName|PaperName|FooterFixed|RptFooterFixed|" & _
                                            "RefreshHeight|FitToPagesWide|FitToPagesTall|PrintTitleRows|PrintQuality|NotNewRcTab"

''' <summary>
''' Built once when the module loads, and the position of each name equals its esPropName value.
''' </summary>
Public gaPrintPropName() As String = Split(cstEsPrintPropName, "|", -1, CompareMethod.Text)
''' <summary>
''' GetPaperInfo fills this group. gbPrtServiceRunning is set once a printer opens and is not
''' cleared in this module.
''' </summary>
Public glNumForms As Integer
Public gsPrintName As String
Public gbPrtServiceRunning As Boolean
Public ghPaperName As New OrderedDictionary

Public Structure POINTS
    Dim x As Integer
    Dim y As Integer
End Structure
Public gaPaperSize() As POINTS
Structure SIZEL
    Dim cx As Integer
    Dim cy As Integer
End Structure

Structure RECTL
    Dim Left As Integer
    Dim Top As Integer
    Dim Right As Integer
    Dim Bottom As Integer
End Structure
Structure FORM_INFO_1
    ''' <summary>
    ''' Same layout as the winspool FORM_INFO_1, with the name as a 32-bit pointer and sizes in
    ''' thousandths of a millimetre.
    ''' </summary>
    Dim flags As Integer
    Dim pName As Integer ' returns type String
    Dim Size As SIZEL
    Dim ImageableArea As RECTL
End Structure
Structure sFORM_INFO_1
    ''' <summary>
    ''' Holds the name as characters and serves only as staging in AddNewForm; its fields are copied
    ''' into a FORM_INFO_1 before the call.
    ''' </summary>
    Dim flags As Integer
    Dim pName() As Char
    Dim Size As SIZEL
    Dim ImageableArea As RECTL
End Structure

'*************************************************************************
'Win32 API Functions and Constants
'*************************************************************************
Public Declare Function OpenPrinter Lib "winspool.drv" Alias "OpenPrinterA" (ByVal pPrinterName As String, ByRef phPrinter As Integer, ByVal pDefault As Integer) As Integer
Public Declare Function ClosePrinter Lib "winspool.drv" (ByVal hPrinter As Integer) As Integer
''' <summary>
''' One overload writes into a FORM_INFO_1 and the other into a byte buffer. A call with cbBuf 0
''' only reports the needed size in pcbNeeded.
''' </summary>
Public Declare Function EnumForms Lib "winspool.drv" Alias "EnumFormsA" (ByVal hPrinter As Integer, ByVal level As Integer, ByRef pForm As FORM_INFO_1, ByVal cbBuf As Integer, ByRef pcbNeeded As Integer, ByRef pcReturned As Integer) As Integer
Public Declare Function EnumForms Lib "winspool.drv" Alias "EnumFormsA" (ByVal hPrinter As Integer, ByVal level As Integer, ByRef pForm As Byte, ByVal cbBuf As Integer, ByRef pcbNeeded As Integer, ByRef pcReturned As Integer) As Integer
Public Declare Function AddForm Lib "winspool.drv" Alias "AddFormA" (ByVal hPrinter As Integer, ByVal level As Integer, ByRef pForm As Byte) As Integer
Public Declare Sub CopyMemory Lib "kernel32" Alias "RtlMoveMemory" (ByRef destination As FORM_INFO_1, ByRef hpvSource As Byte, ByVal length As Integer)
Public Declare Sub CopyMemory Lib "kernel32" Alias "RtlMoveMemory" (ByRef destination As Byte, ByRef hpvSource As sFORM_INFO_1, ByVal length As Integer)
Public Declare Function Lstrcpy Lib "kernel32" Alias "lstrcpyA" (ByVal lpString1 As String, ByVal lpString2 As IntPtr) As Integer

Public Sub GetPaperInfo()
On Error GoTo EchoErr
Dim I As Integer
Dim cbFInfo As Integer
Dim hPrinter As Integer
Dim udtToForms1() As FORM_INFO_1
Dim ToFinforms1 As New FORM_INFO_1
Dim ToFinforms2() As Byte
Dim lResult As Integer
Dim spName As String

    ' Counts and names are reset first, so if no valid default printer exists the method returns
    ' with zero forms and an empty printer name.
    glNumForms = 0
    gsPrintName = ""
    Dim setting As New Drawing.Printing.PrinterSettings
    If setting.IsValid = False Then
        Exit Sub
    End If
    
    gsPrintName = setting.PrinterName
    If ghPaperName.Count > 0 Then ghPaperName.Clear()
    If OpenPrinter(gsPrintName, hPrinter, 0) = 0 Then
    Else
        gbPrtServiceRunning = True
        'first get how much space we need --
        ReDim udtToForms1(1)
        ' First pass: a zero-size buffer makes EnumForms report the needed byte count in cbFInfo.
        lResult = EnumForms(hPrinter, 1, udtToForms1(0), 0, cbFInfo, glNumForms)
        
        'set array size--
        ReDim ToFinforms2(cbFInfo)
        ' The bound is cbFInfo divided by the struct size, rounded, plus the extra element that
        ' ReDim bounds add, so the array covers at least cbFInfo bytes for the CopyMemory below.
        ReDim udtToForms1((cbFInfo / Len(ToFinforms1)))
        
        'now get the info --
        lResult = EnumForms(hPrinter, 1, ToFinforms2(0), cbFInfo, cbFInfo, glNumForms)
        
        ' Reinterprets the raw buffer as an array of FORM_INFO_1 records, one per form.
        Call CopyMemory(udtToForms1(0), ToFinforms2(0), cbFInfo)
        
        ' With zero forms this makes an empty array and the loop below does not run.
        ReDim gaPaperSize(glNumForms - 1)
        For I = 1 To glNumForms
            With udtToForms1(I - 1)
                spName = PtrCtoVbString(.pName)
                If PaperNameExists(spName) Then
                    ' A repeated name is made unique by its 1-based position; for example, a
                    ' duplicate third form becomes "paper_3".
                    spName = "paper_" & I
                End If
                ghPaperName.Add(I, spName)
                ' Dividing by 100 turns thousandths of a millimetre into tenths: an A4 width of
                ' 210000 becomes 2100.
                gaPaperSize(I - 1).x = .Size.cx / 100
                gaPaperSize(I - 1).y = .Size.cy / 100
            End With
        Next
        Call ClosePrinter(hPrinter)
    End If
   
Exit Sub
EchoErr:
    Call MsgBox("开发人员注意，此提示的作用是检测Non-VB原因导致的BUG，如果有此贴出的BUG" & _
                vbCrLf & "Err: " & Err.Description, _
                MsgBoxStyle.Critical, "")
    ' The handle is closed on the error path as well, when it was opened.
    If hPrinter <> 0 Then Call ClosePrinter(hPrinter)
End Sub

Private Function PaperNameExists(ByVal name As String) As Boolean
    Dim v As Object
    For Each v In ghPaperName.Values
        ' Under Option Compare Text this comparison ignores case, so "A4" and "a4" count as the
        ' same name.
        If CStr(v) = name Then Return True
    Next
    Return False
End Function

Public Function PtrCtoVbString(ByVal add As IntPtr) As String
    Dim RetStr As String
    Dim x As Integer
    
    ' The C string is copied into a 512-space buffer and cut at the first NUL; if no NUL is found,
    ' the result is "".
    RetStr = Space(512)
    x = Lstrcpy(RetStr, add)
    If InStr(1, RetStr, vbNullChar, vbTextCompare) = 0 Then
        PtrCtoVbString = ""
    Else
        PtrCtoVbString = Left(RetStr, InStr(1, RetStr, vbNullChar, vbTextCompare) - 1)
    End If
End Function

Public Function AddNewPaper(ByVal paperName As String, ByVal x As Integer, ByVal y As Integer) As Boolean
Dim hPrinter As Integer
Dim formSize As SIZEL
Dim bAdded As Boolean
    
    'get the printer handle --
    If OpenPrinter(gsPrintName, hPrinter, 0) = 0 Then
    Else
        ' x and y are in tenths of a millimetre, the unit GetPaperInfo produces, and are scaled to
        ' thousandths: 2100 × 2970 becomes 210000 × 297000. If the printer cannot be opened, the
        ' result is False.
        formSize.cx = x * 100
        formSize.cy = y * 100
        bAdded = AddNewForm(hPrinter, formSize, paperName)
        
        Call ClosePrinter(hPrinter)
    End If
    
    AddNewPaper = bAdded

End Function

Public Function AddNewForm(ByRef printerHandle As Integer, ByRef formSize As SIZEL, ByRef formName As String) As Boolean
Dim lResult As Integer
Dim ToFinforms1 As New sFORM_INFO_1
Dim udtForm As New FORM_INFO_1
' The name goes into unmanaged ANSI memory, and its address is stored in the pName field. It is
' freed only after AddForm returns.
Dim pNameAddr As IntPtr = Marshal.StringToHGlobalAnsi(formName)
Dim ToFinforms2() As Byte

    ToFinforms1.flags = 0
    ToFinforms1.pName = formName

    ToFinforms1.Size.cx = formSize.cx
    ToFinforms1.Size.cy = formSize.cy

    'print area

    ToFinforms1.ImageableArea.Left = 0
    ToFinforms1.ImageableArea.Top = 0
    ToFinforms1.ImageableArea.Right = ToFinforms1.Size.cx
    ToFinforms1.ImageableArea.Bottom = ToFinforms1.Size.cy

    'set array size--
            
    ReDim ToFinforms2(Len(ToFinforms1))
            
    udtForm.flags = ToFinforms1.flags
    udtForm.pName = pNameAddr.ToInt32()
    udtForm.Size = ToFinforms1.Size
    udtForm.ImageableArea = ToFinforms1.ImageableArea
    ' FormInfoToBytes marshals the struct into the byte layout that AddFormA receives.
    ToFinforms2 = FormInfoToBytes(udtForm)
            
    lResult = AddForm(printerHandle, 1, ToFinforms2(0))
    If lResult = 0 Then
        ' Win32 error 80 (the file or form already exists) counts as success, so re-adding a known
        ' paper returns True.
        If Err.LastDllError = 80 Then
            AddNewForm = True
        Else
            If Err.LastDllError = 5 Then
                Call MsgBox("Access denied to this paper for printer " & gsPrintName, MsgBoxStyle.Exclamation, "Add Form Error")
            Else
                Call MsgBox("Add Form Error." & vbNewLine & "Error Number: " & Err.LastDllError & vbNewLine & _
                            "Form name: " & formName & vbNewLine & _
                            "Paper units x: " & ToFinforms1.Size.cx & vbNewLine & _
                            "Paper units y: " & ToFinforms1.Size.cy)
            End If
            AddNewForm = False
        End If
    Else
        AddNewForm = True
    End If
    Marshal.FreeHGlobal(pNameAddr)
End Function

Private Function FormInfoToBytes(ByVal info As FORM_INFO_1) As Byte()
    Dim size As Integer = Marshal.SizeOf(info)
    Dim buf(size - 1) As Byte
    Dim p As IntPtr = Marshal.AllocHGlobal(size)
    Try
        ' The struct is marshalled into a temporary unmanaged block and copied out, and the
        ' Finally block frees that block even when marshalling fails.
        Marshal.StructureToPtr(info, p, False)
        Marshal.Copy(p, buf, 0, size)
    Finally
        Marshal.FreeHGlobal(p)
    End Try
    Return buf
End Function

Public Sub Print_getAddress(ByVal selectionAddress As String, _
                            ByRef cellAddress As String, _
                            ByRef rowAddress As String)
    Dim sTemp() As String
    
    cellAddress = selectionAddress
    
    ' Strips everything up to the first underscore of the "ESSHEET_" marker. The stripped address
    ' is also returned through cellAddress.
    If InStr(1, cellAddress, "ESSHEET_", vbTextCompare) > 0 Then
    '去除前面的标识
        cellAddress = Mid(cellAddress, InStr(1, cellAddress, "_") + 1)
        
    End If
    
    If InStr(1, cellAddress, ":", vbTextCompare) > 0 Then
        sTemp = Split(cellAddress, ":", , vbTextCompare)
        ' An absolute address has a "$" past position 1, and its third "$" piece is the row. For
        ' "Sheet1!$A$3:$D$3", both ends give "3", so the row address is "3:3". Otherwise the text
        ' after "!" is taken from each end.
        If InStrRev(sTemp(0), "$", , vbTextCompare) > 1 Then
            rowAddress = Split(sTemp(0), "$")(2) & ":" & Split(sTemp(1), "$")(2)
        Else
            rowAddress = Split(sTemp(0), "!")(1) & ":" & Split(sTemp(1), "!")(1)
        End If
    Else
        rowAddress = Split(cellAddress, "$")(2)
    End If
    
    
    '检查是否代码范围内行列相同
    If InStr(1, rowAddress, ":") > 0 Then
        sTemp = Split(rowAddress, ":")
        ' A range that starts and ends on the same row collapses, so "3:3" becomes "3" and "2:5"
        ' is kept.
        If sTemp(0) = sTemp(1) Then rowAddress = sTemp(0)
    End If
    
End Sub

' Retrieve values from the sheet node
Public Function Print_getPropVal(ByVal sheetNode As XmlElement, _
                                 ByVal eName As esPropName, _
                                 Optional ByRef v2 As String = "", _
                                 Optional ByRef displayValue As String = "", _
                                 Optional ByVal defaultV As String = "") As String
' eName is mapped to its stored name and the matching PROPERTY is read. v2 and displayValue change
' only when their attributes exist, so otherwise the caller's values stand. defaultV is used only
' when the property is absent, for example eZoom with no node and "100" gives "100". A present
' property with an empty PV still returns "".
Dim propNode As XmlElement

    Print_getPropVal = ""
    
    Dim pName As String
        
    pName = gaPrintPropName(eName)
    
    
    propNode = sheetNode.SelectSingleNode("PROPERTY[@PN='" & pName & "']")
    
    If Not propNode Is Nothing Then
        Print_getPropVal = propNode.GetAttribute("PV")
                        
        If Not propNode.Attributes.GetNamedItem("PV2") Is Nothing Then
            v2 = propNode.GetAttribute("PV2")
        End If
        
        If Not propNode.Attributes.GetNamedItem("DV") Is Nothing Then
            displayValue = propNode.GetAttribute("DV")
        End If
        
    ElseIf defaultV <> "" Then
        Print_getPropVal = defaultV
        
    End If
    
    
End Function

End Module
