''' <summary>
''' The names the case book (XlCaseBook and 026's pieces), CVbaPub and the facade CveltaVia use. The local
''' tables are those the core's LocalDB creates (case_pic, case_link, the template's
''' ES_Rtts/ES_Rtfs/ES_RtfLink); the print XML is the one ModPrint and the print dialog write (tab[@sn]/sheet[@sn] with
''' PROPERTY[@PN] nodes). The print layout's XPath pieces have no writer here: each has the value its name gives, used
''' alike by every reader (a table node tab[@tabId][@tabName] under the canvas, its form items with "r"/"c" + Begin,
''' End, Min, Max attributes, the single cell node with row/rank/col/colrank entries).
''' </summary>
Friend Module CaseBookNames
    ''' <summary>The kk column of the case's local tables (the key F_delLocalTabBykk deletes by) and the SelectTable
    ''' parameter of a case's rows.</summary>
    Friend Const C_SQL_FIELD_CASE_Kk As String = ESConst.MainFieldName
    Friend Const cst_xls_OperationName As String = ESConst.MainFieldName
    Friend Const cst_xlsp_canme As String = ESConst.MainFieldName
    Friend Const cstrTemplate As String = ESConst.MainFieldName
    ''' <summary>A table's local table: "ESTAB_" and its id (as XlTable.TabId names it).</summary>
    Friend Const cSql_SelectTableName As String = t_RUL
    ''' <summary>The case book's tables by key (t_RUL and the table id); a cross table's data part adds "1".</summary>
    Friend Const C_STR_SLASH As String = t_RUL
    Friend Const g_csESSu1 As String = "1"
    ''' <summary>The lists the case book splits: "table:fld,fld" entries, fields, marks.</summary>
    Friend Const C_STR_LINK_FENGE As String = ","
    Friend Const cstSplit As String = ","
    Friend Const g_csxlmarkdot As String = ","
    Friend Const ACT_CASE_NEXTNEW As String = ","
    Friend Const ConstSplit2 As String = ","
    ''' <summary>A field list's field prefix, taken off before the fields are styled.</summary>
    Friend Const g_cs0 As String = g_c_ForFldNamePre
    ''' <summary>The local pictures, files and special fields of a case (the core's case_pic and case_link).</summary>
    Friend Const cstrCstTabCurDbPic As String = "case_pic"
    Friend Const cstrCstTabCurFlsPic As String = "case_link"
    Friend Const cstrCstTabCurSpecialPic As String = "case_pic"
    ''' <summary>The path column of a local picture or file.</summary>
    Friend Const cstrName As String = "path"
    ''' <summary>The template's sheets' tables, fields, field standards and links in the local database.</summary>
    Friend Const cstrTabStruSheet As String = "ES_Rtts"
    Friend Const cstrTabStruFld As String = "ES_Rtfs"
    Friend Const cstrTmpStruSheet As String = "ES_v_Rtfs"
    Friend Const cstrTmpStruLkFld As String = "ES_RtfLink"
    Friend Const cstrTmpStruLkTab As String = "ES_v_RtfLink"
    ''' <summary>The version mark of the current template's rows, and of a modified or pasted picture row.</summary>
    Friend Const cstCurrTmp As Integer = 1
    Friend Const cstModifyRecord As Integer = 1
    Friend Const cstPasteRecord As Integer = 2
    Friend Const cstOr As String = " Or "
    ''' <summary>The marks of a cell's first row and column in a picture row's values.</summary>
    Friend Const csrStartRow As String = "{r1}"
    Friend Const csrStartCol As String = "{c1}"
    ''' <summary>A cross table's head row number in its local table.</summary>
    Friend Const cNF_K_ As Integer = 0
    ''' <summary>The drop-down lists: their option separator, the first blank row, the text mark that forces a number
    ''' to stay text.</summary>
    Friend Const TBSys_CBO_SPLIT As String = ","
    Friend Const DeClareStrFirstChr1 As String = "'"
    ''' <summary>A tree pop-up's result: its values, and the parts of one value.</summary>
    Friend Const SEPARATE_BEGIN As String = ","
    Friend Const SEPARATE_MIDDLE As String = "|"
    ''' <summary>A linked document's name: its class and file name.</summary>
    Friend Const PROP_DLMT As String = "|"
    ''' <summary>A Notes document link, opened by the shell.</summary>
    Friend Const ENV_NOTES_SL_EXTENSION As String = ".ndl"
    ''' <summary>Where the facade's errors happened.</summary>
    Friend Const mErrTag As String = "CveltaVia"
    Friend Const msErrEvent As String = "CveltaVia "

    ' The print XML (XlCaseBook.CasePrint): a sheet's header nodes and their types, the watermark node ESWaterMarking writes,
    ' the range and data nodes, the report's root, the template read that was cancelled (cTmpRepo.GetCss's "a").
    Friend Const gc_sTabIdName As String = "tab/sheet"
    Friend Const ConstNodeNameHeader As String = "PageHeader"
    Friend Const ConstNodeNameCustomHeader As String = "CustomHeader"
    Friend Const ConstNodeNameWatermark As String = "WaterMarking"
    Friend Const ConstHeaderFooterDefault As String = "Default"
    Friend Const ConstHeaderFooterWaterText As String = "WaterText"
    Friend Const gc_sPrintCellRangeName As String = "rng"
    Friend Const gc_sCaseTabName As String = "tab[@sn!='"
    Friend Const gc_sCaseSheetName As String = "']/sheet[@sn!='"
    Friend Const gc_sPrintDataName As String = "']/data"
    Friend Const gc_sReportBodyName As String = "ReportBody"
    Friend Const gc_dataStart As String = "<d>"
    Friend Const gc_dataEnd As String = "</d>"
    Friend Const ConstLoadTemplateAborted As String = "a"

    ' The print layout (XlCaseBook.ExpandTable's ExpandTable0): attributes and XPath pieces.
    Friend Const gc18Spaces As String = "                  "
    Friend Const PROP_LAYOUTTYPE As String = "layoutType"
    Friend Const gcTABID As String = "tabId"
    Friend Const gcTABNAME As String = "tabName"
    Friend Const gcLOCALROW As String = "Begin"
    Friend Const gcLOCALCOL As String = "End"
    Friend Const gcLOCALMINI As String = "Min"
    Friend Const gcLOCALMAXI As String = "Max"
    Friend Const gcLOCALMINIY As String = "MinY"
    Friend Const gcQRYROWORDER As String = "rowOrder"
    Friend Const gcQRYCOLORDER As String = "colOrder"
    Friend Const gcQRYCANVASONETAB1 As String = "canvas/tab[@tabId='"
    Friend Const gcQRYCANVASONETAB1_1 As String = "' and @tabName='"
    Friend Const gcQRYCANVASONETAB1_2 As String = "canvas/text[@tabId='"
    Friend Const gcQRYCANVASONETAB1_2_1 As String = "' and @tabName='"
    Friend Const gcQRYFORMONETAB As String = "']/form/*[@"
    Friend Const gcQRYFORMONTAB As String = "']/form/*[@"
    Friend Const gcQRYFORMONCANVAS As String = "' and @"
    Friend Const gcQRYFORMONCANVASMINI As String = "' and @"
    Friend Const gcQRYBEGINAT As String = "Begin>="
    Friend Const gcQRYBEGINAT_1 As String = "Begin<"
    Friend Const gcQRYBEGINAT_2 As String = "End>="
    Friend Const gcQRYAFTERINSER_ROW As String = "]"
    Friend Const gcQRYAFTERINSER_COL As String = " and @"
    Friend Const gcQRYAFTERINSER_COL_1 As String = "]"
    Friend Const gcQRYAFTERINSER_RANK As String = "]"
    Friend Const gcQRYCANVASCELL As String = "canvas/cell[@tabName='"
    Friend Const gcQRYSNGCELLL As String = "']"
    Friend Const gcQRYSNGCELLROWS As String = "row[@Begin>="
    Friend Const gcQRYSNGCELLRANKS As String = "rank[@Min>="
    Friend Const gcQRYSNGCELLCOLS As String = "col[@Begin>="
    Friend Const gcQRYSNGCELLCOLRANKS As String = "colrank[@MinY>="
    Friend Const gcQRYCANVASCELLFLDSTR As String = "canvas/fields[@tabName='"
    Friend Const gcQRYCELLFLDSTR3 As String = "']"
    ''' <summary>A table's node in the print properties.</summary>
    Friend Const str1bis As String = "tab[@tabName='"
    Friend Const str2bis As String = "']"

    ' CVbaPub's XML of the fields handed between books (its own writer and reader), named as its XPaths read them
    ' (TABLE[@i], F[@i], rutTabs, k[@n], @v).
    Friend Const e_srcFlds As String = "srcFlds"
    Friend Const e_Flds As String = "TABLE"
    Friend Const e_Fld As String = "F"
    Friend Const e_F As String = "f"
    Friend Const e_K As String = "k"
    Friend Const e_vbaFM As String = "vbaFM"
    Friend Const e_vbaT As String = "rutTabs"
    Friend Const a_I As String = "i"
    Friend Const a_N As String = "n"
    Friend Const a_T As String = "t"
    Friend Const a_Tps As String = "tps"
    Friend Const a_St As String = "st"
    Friend Const a_RC As String = "rc"
    Friend Const a_SN As String = "sn"
    Friend Const a_V As String = "v"
End Module

''' <summary>The paper's display format for String.Format (XlCaseBook.ExpandTable's message of a paper whose size differs).</summary>
Friend NotInheritable Class ConstInf
    Friend Const gcDISPLAYFORMAT1 As String = "{0:0.00}"
End Class

''' <summary>The sheet nodes of the print properties (each with its PROPERTY nodes).</summary>
Friend NotInheritable Class ESPropList
    Friend Const Printer As String = "tab/sheet"
End Class

''' <summary>The case book's names of print properties (indexes into gaPrintPropName).</summary>
Friend Enum ESPrintPropery
    esp_header = esPropName.ePageHeader
    esp_notNewRcTab = esPropName.eNotNewRcTab
End Enum

''' <summary>The drop-down list's mark of an option with more text than the cell shows.</summary>
Friend NotInheritable Class TbSys_QxDict
    Friend Const m_sMoreTxtOpt As String = "..."
End Class

''' <summary>The first, blank row of a drop-down list.</summary>
Friend NotInheritable Class ModEnv
    Friend Const CONST_BLANK As String = ""
End Class

''' <summary>The case book's key of a table (t_RUL and its id).</summary>
Friend NotInheritable Class ModXlBook
    Friend Const C_STR_xlt As String = t_RUL
End Class

''' <summary>How a locked range is marked (the operator's SetRngLocked): no mark.</summary>
Friend Enum CESEnum_SetPromptStyleType
    None = 0
End Enum

''' <summary>The state of a case whose work item is kept while audited (appended to a rule's op list).</summary>
Friend Enum CESEnum_CaseStatus
    Auditing = 1
End Enum

''' <summary>The row types of a cross table's fields (XlField.headMark): a row head, a column head, the data.</summary>
Friend Enum XlRowsType
    cstHeadCross = 0
    cstHeadFld = 1
    cstHeadData = 2
End Enum

Partial Friend Class XlCaseBook
    ''' <summary>The separator of GetFldsAutoId's groups: "source%#%target".</summary>
    Private NotInheritable Class keys
        Friend Const K_SPLIT_BETWEEN_GROUPS As String = "%#%"
    End Class

    ''' <summary>The suffix of the server's formula-value table, and the local camera tables' name.</summary>
    Private ReadOnly m_sSuf As String = ""
    Private ReadOnly m_sCamName As String = "cam"
    ''' <summary>Set when a field's refresh is marked.</summary>
    Private MarkEnblRefresh As Boolean

    ''' <summary>A copy of picture src at dest, scaled so that its longer side is at most maxSide pixels and saved as JPEG
    ''' (AddPicture's picture over the size limit).</summary>
    Private Function CompressImage(src As String, dest As String, sizeLimit As String, maxSide As Integer) As Boolean
        Try
            Using img As Image = Image.FromFile(src)
                Dim k As Double = Math.Min(1.0, maxSide / Math.Max(img.Width, img.Height))
                Using bmp As New Bitmap(img, Math.Max(1, CInt(img.Width * k)), Math.Max(1, CInt(img.Height * k)))
                    IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(dest))
                    bmp.Save(dest, Imaging.ImageFormat.Jpeg)
                End Using
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>The host application, which the operator stands for.</summary>
    Private ReadOnly Property m_oApp As Object
        Get
            Return m_oOperator
        End Get
    End Property
End Class

Partial Public Class CVbaPub
    ''' <summary>The key and row columns of the local tables.</summary>
    Private Const m_sKKLocalName As String = ESConst.MainFieldName
    Private Const m_sRowLocalName As String = ESConst.RowId
End Class

Partial Public Class CveltaVia
    ''' <summary>The facade's open books and its VBA helper, on the signed-in user's connection (g_newConnState): every job
    ''' uses them, and nothing else creates them.</summary>
    Public Sub New()
        m_oBooks = New XlBooks
        m_oCVbaPub = New CVbaPub
    End Sub

    ''' <summary>Opens a case that a rule asks to open after a save: "rcId[,1 for read-only]".</summary>
    Private Sub Opencase_(state As Object)
        Dim f() As String = TryCast(state, String())
        If f Is Nothing OrElse f.Length = 0 OrElse f(0) = "" Then Exit Sub
        OpenCase(f(0), f.Length > 1 AndAlso f(1) = "1")
    End Sub

    ''' <summary>Opens a path of the file server's disk in the shell.</summary>
    Friend Sub NFS_OpenDisk(op As String, errMsg As String, remotePath As String)
        If Not String.IsNullOrEmpty(remotePath) Then Process.Start(remotePath)
    End Sub

    ''' <summary>The menus follow the picture just added.</summary>
    Private Sub PicFldMenuChange()
        If m_oActBook IsNot Nothing Then DealMenu(m_oActBook.BookType)
    End Sub
End Class

Partial Public Class PubFunc
    ''' <summary>A file's content in base64 (the core's).</summary>
    Public Shared Function File2Base64(path As String) As String
        Return Global.Pubfunc.File2Base64(path)
    End Function

    ''' <summary>Takes the characters ignoreChars lists ("CHAR(10)", "CHAR(32)" or the text, comma-separated) out of v,
    ''' as XlCaseBook.IgnoreChar does in a cell.</summary>
    Public Shared Sub IgnoreChar(ignoreChars As String, ByRef v As Object)
        If String.IsNullOrEmpty(ignoreChars) OrElse v Is Nothing Then Return
        For Each s As String In ignoreChars.Split(","c)
            If s = "" Then Continue For
            If s.ToUpper = "CHAR(10)" Then
                v = v.ToString.Replace(vbLf, "")
            ElseIf s.ToUpper = "CHAR(32)" Then
                v = v.ToString.Replace(" ", "")
            Else
                v = v.ToString.Replace(s, "")
            End If
        Next
    End Sub
End Class
