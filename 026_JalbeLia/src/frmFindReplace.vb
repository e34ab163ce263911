' Shared helpers for an Excel add-in, all working through the application object m_oXl. They
' remove the add-in's entries from the current user's Add-in Manager and Options registry keys,
' turn the running version and host executable into the g_b global flags, and bind or clear
' shortcut keys through OnKey. They also switch menus and toolbars on or off from CustomUIState,
' and export worksheet shapes as XML. setAppInfo has to run before DealHotKey_CtrlV, because the
' Ctrl+V binding reads the g_bIsWps flag it sets. GetShapeAttribute both returns XML and fills a
' caller's hashtable, keyed by the same HANDLE string written into each element, so XML entries
' can be mapped back to live shapes.
Option Explicit On
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports eaApp = Microsoft.Office.Interop.Excel.Application
Friend Class ExcelAddin

    ''' <summary>
    ''' Standard Win32 values: CF_BITMAP is the bitmap clipboard format, and IMAGE_BITMAP and
    ''' LR_COPYRETURNORG are the image type and flag accepted by CopyImage.
    ''' </summary>
    Private Const CF_BITMAP As Integer = 2
    Private Const IMAGE_BITMAP As Integer = 0
    Private Const LR_COPYRETURNORG As Integer = 4
    Private Declare Function OpenClipboard Lib "user32" (ByVal hwnd As Integer) As Integer
    Private Declare Function EmptyClipboard Lib "user32" () As Integer
    Private Declare Function GetClipboardData Lib "user32" (ByVal wFormat As Integer) As Integer
    Private Declare Function CloseClipboard Lib "user32" () As Integer
    Private Declare Function IsClipboardFormatAvailable Lib "user32" (ByVal wFormat As Integer) As Integer
    Private Declare Function CopyImage Lib "user32" (ByVal handle As Integer, ByVal un1 As Integer, ByVal n1 As Integer, ByVal n2 As Integer, ByVal un2 As Integer) As Integer
    ''' <summary>
    ''' Removes the add-in's registration in the Add-in Manager key and the Options key of the
    ''' running Excel version. Each pass has its own Try, so a failure in the first still lets the
    ''' Options cleanup run. Exceptions are swallowed, and only the opened subkeys are closed in
    ''' Finally.
    ''' </summary>
    Friend Shared Sub delRegKey()
        Dim rKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser
        Dim subKeyPath As String

        Dim latestXlSubKey As Microsoft.Win32.RegistryKey = Nothing
        Dim ESFunc10AddIn1 As String
        ' Full path of the .xla beside the running assembly. Add-in Manager uses it as a value
        ' name, while Options stores it as value data wrapped in double quotes.
        ESFunc10AddIn1 = My.Application.Info.DirectoryPath & "\ESFunc10.xla"
        Dim ESFunc10AddIn2_CName As String
        ESFunc10AddIn2_CName = "EsXlFunc.MyFunctions"


        Dim hkey As Integer, retCode As Integer
        Try

            latestXlSubKey = rKey.OpenSubKey("Software\Microsoft\Office\" & m_oXl.Version & "\Excel\Add-in Manager", True)
            If Not latestXlSubKey Is Nothing Then
                If latestXlSubKey.GetValue(ESFunc10AddIn1) IsNot Nothing Then
                    latestXlSubKey.DeleteValue(ESFunc10AddIn1)
                End If
            End If

            hkey = 0

            ' The native pass enumerates every value name, so entries ending with the xla file
            ' name or the class name are removed whatever their folder or case. For example,
            ' C:\Old\ESFunc10.XLA matches after ToLower. Return codes of RegDeleteValue are
            ' ignored, so deleting an already removed name has no effect here.
            retCode = NativeMethods.RegOpenKeyEx(NativeMethods.HKEY_CURRENT_USER, "Software\Microsoft\Office\" & m_oXl.Version & "\Excel\Add-in Manager", 0, 131079, hkey)

            If retCode = 0 Then
                Dim ss As String() = GetValueNames(hkey)
                If ss IsNot Nothing Then
                    Dim s As String
                    For Each s In ss
                        If s.ToLower.EndsWith("esfunc10.xla") OrElse s.ToLower.EndsWith(ESFunc10AddIn2_CName.ToLower) Then
                            NativeMethods.RegDeleteValue(hkey, s)
                        End If
                    Next
                End If

                NativeMethods.RegDeleteValue(hkey, ESFunc10AddIn1)
                NativeMethods.RegDeleteValue(hkey, ESFunc10AddIn2_CName)

            End If
        Catch ex As System.Exception
        Finally
            If latestXlSubKey IsNot Nothing Then
                latestXlSubKey.Close()
                latestXlSubKey = Nothing
            End If
        End Try
        Try
            ' Options holds numbered values whose data names files to open. Only the first value
            ' whose data equals the quoted path is deleted, then the scan stops.
            latestXlSubKey = rKey.OpenSubKey("Software\Microsoft\Office\" & m_oXl.Version & "\Excel\Options", True)
            If Not latestXlSubKey Is Nothing Then
                Dim ssOptions As String() = latestXlSubKey.GetValueNames
                Dim sOptions As String
                For Each sOptions In ssOptions
                    If latestXlSubKey.GetValue(sOptions).Equals("""" & ESFunc10AddIn1 & """") Then
                        latestXlSubKey.DeleteValue(sOptions)
                        Exit For
                    End If
                Next
            End If
        Catch ex As System.Exception
        Finally
            If latestXlSubKey IsNot Nothing Then
                latestXlSubKey.Close()
                latestXlSubKey = Nothing
            End If
        End Try

        ' Closes the HKEY_CURRENT_USER root handle after both passes have finished with it.
        rKey.Close()
        rKey = Nothing
    End Sub

    ''' <summary>
    ''' Calls RegEnumValue with an index starting at 0 and increasing until the call returns
    ''' nonzero, collecting each name. Returns an empty array rather than Nothing when the key has
    ''' no values.
    ''' </summary>
    Private Shared Function GetValueNames(ByVal hkey As Integer) As String()
        Dim index As Integer
        Dim valueLen As Integer, dataLen As Integer, type As Integer
        Dim valueType As Integer, data As Integer
        Dim retCode As Integer
        Dim sc As New Specialized.StringCollection
        GetValueNames = New String() {}

        Dim name As New System.Text.StringBuilder(255)

        If hkey.Equals(IntPtr.Zero) Then

            Throw New ApplicationException("Cannot access a closed registry key")

        End If

        Do
            ' A fresh buffer and reset lengths on every pass, because RegEnumValue overwrites
            ' valueLen with the length it wrote. A name that does not fit in 255 characters makes
            ' the call return nonzero, which ends the loop.
            name = New System.Text.StringBuilder(255)
            valueLen = 255
            dataLen = 255
            type = 255
            retCode = NativeMethods.RegEnumValue(hkey, index, name, valueLen, 0, valueType, data, dataLen)
            If retCode <> 0 Then
                Exit Do
            Else
                sc.Add(name.ToString)
                index += 1
            End If
        Loop

        If sc.Count > 0 Then
            ReDim GetValueNames(sc.Count - 1)
            sc.CopyTo(GetValueNames, 0)
        End If

    End Function

    ''' <summary>
    ''' Derives the feature flags from the major version. For example, Version "16.0" gives 16,
    ''' which sets every flag to True and triggers the licensing check; "12.0" sets only the first
    ''' two flags.
    ''' </summary>
    Friend Shared Sub setAppInfo()
        Dim versionNumber As Integer
        versionNumber = ExcelAddin.getVersionNumber(m_oXl.Version)


        g_bRibbonX = (versionNumber >= 12)
        g_bEqualOrGreaterExcel2007 = (versionNumber >= 12)
        g_bEqualOrGreaterExcel2010 = (versionNumber >= 13)
        g_bEqualOrGreaterExcel2013 = (versionNumber >= 15)
        g_bEqualOrGreaterExcel2016 = (versionNumber >= 16)
        If g_bEqualOrGreaterExcel2016 Then
            g_bIsOffice365 = IsMsOffice365()
        End If

        Dim sExeName As String
        ' The host is identified by its executable name, so any process ending in et.exe or
        ' wps.exe counts, in any case.
        sExeName = Process.GetCurrentProcess.MainModule.FileName.ToLower
        g_bIsWps = ((sExeName.EndsWith("et.exe") OrElse sExeName.EndsWith("wps.exe")))
    End Sub
    ''' <summary>
    ''' Reads value names under LicensingNext in the 64-bit registry view. The first name containing
    ''' "2019" gives False, and the first containing "o365" gives True, so the order of names
    ''' decides. A missing key, or no matching name, gives False.
    ''' </summary>
    Private Shared Function IsMsOffice365() As Boolean
        Dim latestXlSubKey As Microsoft.Win32.RegistryKey = Nothing
        latestXlSubKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.CurrentUser, Microsoft.Win32.RegistryView.Registry64).OpenSubKey("Software\Microsoft\Office\16.0\Common\Licensing\LicensingNext")
        If Not latestXlSubKey Is Nothing Then
            Dim names As String() = latestXlSubKey.GetValueNames
            For index As Integer = 0 To names.Length - 1
                If names(index).IndexOf("2019", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    Return False
                ElseIf names(index).IndexOf("o365", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function
    ''' <summary>
    ''' Keeps the text before the first dot, so "16.0" becomes "16", and relies on implicit
    ''' conversion to Integer on return. A string with no dot, or with a dot only at position 0, is
    ''' used whole.
    ''' </summary>
    Private Shared Function getVersionNumber(ByVal versionStr As String) As Integer
        Dim versionNumberStr As String
        versionNumberStr = versionStr
        If versionNumberStr.IndexOf(".") > 0 Then versionNumberStr = versionNumberStr.Substring(0, versionNumberStr.IndexOf("."))
        getVersionNumber = versionNumberStr
    End Function

    ''' <summary>
    ''' Compares the dotted parts of theVersion with Version &amp; "." &amp; Build, left to right;
    ''' missing or non-numeric parts count as 0, and the first difference decides. For example,
    ''' "16.0.4266" against a current "16.0.4229" gives False at the third part, since 4229 is less
    ''' than 4266.
    ''' </summary>
    Friend Shared Function EqualOrGreaterTheVersion(ByVal theVersion As String)
        Dim strVerList() As String = theVersion.Split(".")

        Dim sCurVer As String
        sCurVer = (m_oXl.Version & "." & m_oXl.Build)
        ' Exact text equality is the only route to True for equal versions. "16.0.4229" returns
        ' True here, while a numerically equal "16.00.4229" runs through every part without a
        ' difference and returns False.
        If theVersion = sCurVer Then Return True
        Dim sCurVerList() As String = sCurVer.Split(".")
        Dim nLen As Integer
        nLen = sCurVerList.Length
        Dim nVer As Integer
        Dim nCurVer As Integer
        For i As Integer = 0 To nLen
            nVer = 0
            nCurVer = 0
            If i < strVerList.Length Then
                Integer.TryParse(strVerList(i), nVer)
            End If
            If i < sCurVerList.Length Then
                Integer.TryParse(sCurVerList(i), nCurVer)

            End If

            If nCurVer > nVer Then Return True
            If nCurVer < nVer Then Return False

        Next
        Return False


    End Function
    ''' <summary>
    ''' Walks CommandBars in order and fills a ByRef slot only while it is still Nothing, so callers
    ''' must pass Nothing to have it filled. Names are trimmed and compared case-insensitively. Id
    ''' and Id1 receive the first two Cell or Cell Popup Menu bars. The scan stops at the first List
    ''' Range Layout Popup, so bars after it are never examined.
    ''' </summary>
    Friend Shared Sub cellPopupId_(ByRef Id As Object, ByRef Id1 As Object, ByRef listId As Object, ByRef listId1 As Object)
        Dim cmdBar As Microsoft.Office.Core.CommandBar
        For Each cmdBar In m_oXl.CommandBars
            If UCase(Trim(cmdBar.Name)) = "CELL" Or _
                UCase(Trim(cmdBar.Name)) = "CELL POPUP MENU" Then
                If Id Is Nothing Then
                    Id = cmdBar.Index
                ElseIf Id1 Is Nothing Then
                    Id1 = cmdBar.Index
                End If
            End If
            If UCase(Trim(cmdBar.Name)) = UCase("List Range Popup") Then
                If listId Is Nothing Then listId = cmdBar.Index
            End If
            If UCase(Trim(cmdBar.Name)) = UCase("List Range Layout Popup") Then
                If listId1 Is Nothing Then
                    listId1 = cmdBar.Index
                    Exit For
                End If
            End If
        Next
    End Sub
    Friend Shared Sub saveBook(ByVal fileName As String)
        m_oXl.ActiveWorkbook.Save()
    End Sub
    ''' <summary>
    ''' True for chart sheets, for any other non-worksheet sheet, and for a Nothing ActiveSheet,
    ''' because TypeOf on Nothing is False.
    ''' </summary>
    Friend Shared Function activeNotWorkSheet() As Boolean
        activeNotWorkSheet = Not (TypeOf m_oXl.ActiveSheet Is Excel.Worksheet)
    End Function
    ''' <summary>
    ''' OnKey with a procedure name binds the key to that macro, OnKey without one restores Excel's
    ''' default, and an empty string disables the key. Enabling always binds Ctrl+Shift+Z, but
    ''' disabling turns off only Ctrl+V and leaves that binding in place. Errors are swallowed.
    ''' </summary>
    Friend Shared Sub DealHotKey_CtrlV(ByVal enable As Boolean, ByVal keepFormula As Boolean)
        Try
            If enable Then
                If keepFormula AndAlso Not g_bIsWps Then
                    m_oXl.Application.OnKey("^v", "OnCtrlV")

                Else
                    m_oXl.Application.OnKey("^v")
                End If
                m_oXl.Application.OnKey("+^z", "PastePicFromClipboard")
            Else
                m_oXl.Application.OnKey("^v", "")
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Alt+F11 keeps its default action unless CustomUIState.Security is set, in which case the key
    ''' is disabled.
    ''' </summary>
    Friend Shared Sub DealHotKey_AltF11()
        Try
            If Not CustomUIState.Security Then
                m_oXl.Application.OnKey("%{F11}")
            Else
                m_oXl.Application.OnKey("%{F11}", "")
            End If

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' The sheet commands follow NotCaseBook. VBA, macro and protection commands, and the named
    ''' toolbars, are enabled only while Security is off. Toolbar customization is blocked in the
    ''' same Security state.
    ''' </summary>
    Friend Shared Sub dealExlMenu()


        modAddin.dealExlMenu(CustomUIState.NotCaseBook, CESEnum_ExlMenu.DeleteSheet, CESEnum_ExlMenu.insertSheet, CESEnum_ExlMenu.renameSheet,
                               CESEnum_ExlMenu.moveSheet, CESEnum_ExlMenu.Cut, CESEnum_ExlMenu.Top_InsertSheet,
                               CESEnum_ExlMenu.hideSheet, CESEnum_ExlMenu.unHideSheet)

        Dim bVBH As Boolean
        bVBH = CustomUIState.Security

        modAddin.EnableExlTool(Not bVBH, "Visual Basic", "Protection", "Forms", "Control Toolbox")
        modAddin.dealExlMenu(Not bVBH, CESEnum_ExlMenu.protectMenu, CESEnum_ExlMenu.ExlVba, CESEnum_ExlMenu.canEdit, CESEnum_ExlMenu.protectSheet, CESEnum_ExlMenu.protectWorkBook,
                               CESEnum_ExlMenu.ShareWorkBook, CESEnum_ExlMenu.Macro,
                               CESEnum_ExlMenu.REC, CESEnum_ExlMenu.Safety, CESEnum_ExlMenu.VBAEditor, CESEnum_ExlMenu.viewCode)

        m_oXl.CommandBars.DisableCustomize = bVBH
    End Sub
    ''' <summary>
    ''' When IsAllSheet is False, the loop variable is replaced by the active sheet and the loop
    ''' exits after one pass. It returns the empty root if the active sheet is not a worksheet, or
    ''' if the workbook has no worksheets, so the loop never runs.
    ''' </summary>
    Friend Shared Function GetShapeAttribute(Optional ByVal IsAllSheet As Boolean = False, Optional ByRef picHash As Hashtable = Nothing) As String
        Dim xmlDoc As New Xml.XmlDocument
        Dim shapeType As Integer = 0
        Dim xmlRoot As Xml.XmlElement = xmlDoc.CreateElement("ShapeAttribute")
        xmlDoc.AppendChild(xmlRoot)
        For Each shapeSheet As Excel.Worksheet In m_oXl.Worksheets
            If Not IsAllSheet Then
                shapeSheet = TryCast(m_oXl.ActiveSheet, Excel.Worksheet)
                If shapeSheet Is Nothing Then Return xmlDoc.OuterXml
            End If
            If shapeSheet.Shapes.Count > 0 Then
                For Each shp As Excel.Shape In shapeSheet.Shapes
                    ' Auto shapes, comments, form controls and lines are skipped. OLE controls get
                    ' Type 2 and every other shape gets 0.
                    If shp.Type = Microsoft.Office.Core.MsoShapeType.msoAutoShape Then Continue For
                    If shp.Type = Microsoft.Office.Core.MsoShapeType.msoComment Then Continue For
                    If shp.Type = Microsoft.Office.Core.MsoShapeType.msoFormControl Then Continue For
                    If shp.Type = Microsoft.Office.Core.MsoShapeType.msoLine Then Continue For
                    shapeType = IIf(shp.Type = Microsoft.Office.Core.MsoShapeType.msoOLEControlObject, 2, 0)
                    ' The handle is sheet index plus shape ID, for example "2_1025". Hashtable.Add
                    ' throws on a key it already holds, so picHash must be a live table without
                    ' these handles.
                    Dim shapeHandle As String = shapeSheet.Index & "_" & shp.ID
                    picHash.Add(shapeHandle, shp)
                    Dim xmlShape As Xml.XmlElement = xmlRoot.OwnerDocument.CreateElement("Shape")
                    xmlShape.InnerText = shp.Name
                    xmlRoot.AppendChild(xmlShape)
                    With shp
                        xmlShape.SetAttribute("Sheet", shapeSheet.Index)
                        xmlShape.SetAttribute("TopLeftCellRow", .TopLeftCell.Row)
                        xmlShape.SetAttribute("TopLeftCellCol", .TopLeftCell.Column)
                        xmlShape.SetAttribute("BottomRightCellRow", .BottomRightCell.Row)
                        ' Top and Left are offsets from the top-left cell. For example, a shape at
                        ' Top 130 over a cell at Top 120 is stored as 10.
                        xmlShape.SetAttribute("Top", .Top - CDbl(.TopLeftCell.Top))
                        xmlShape.SetAttribute("Left", .Left - CDbl(.TopLeftCell.Left))
                        xmlShape.SetAttribute("Width", .Width)
                        xmlShape.SetAttribute("Height", .Height)
                        Try
                            xmlShape.SetAttribute("Zorder", .ZOrderPosition)
                        Catch ex As Exception
                            xmlShape.SetAttribute("Zorder", 1)
                        End Try
                        xmlShape.SetAttribute("HANDLE", shapeHandle)
                        xmlShape.SetAttribute("Type", shapeType)
                    End With

                Next
            End If
            If Not IsAllSheet Then Exit For
        Next
        Return xmlDoc.OuterXml
    End Function

End Class
''' <summary>
''' Fixed format strings and registry path fragments. OfficeKey, then a version such as "16.0", then
''' AddinManager gives the same path that delRegKey builds inline.
''' </summary>
Friend Class XlConst
    Friend Const AppType As Integer = 1

    Friend Const m_sGeneral As String = "G/通用格式"

    Friend Const m_sDateFormat As String = "m/d/yyyy"

    Friend Const OfficeKey As String = "Software\Microsoft\Office\"
    Friend Const AddinManager As String = "\Excel\Add-in Manager"
    Friend Const Options As String = "\Excel\Options"
    Friend Const sDateFormat As String = ""


End Class
