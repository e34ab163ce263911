' Defines string constants that give the key names for sheet-level and cell-level attributes, so
' code using these keys shares one spelling; the two classes hold nothing else apart from one
' shared array and declare no methods.
Imports ESCal3
Imports ESCore3

Namespace ESWeb10.ESWeb10
''' <summary>
''' Keys for sheet attributes, covering names and indexes, visibility and display flags, row and
''' column sizes and range bounds.
''' </summary>
Public Class sheet
    Public Const name As String = "name"
    Public Const no As String = "no"
    Public Const index As String = "index"
    Public Const isHide As String = "isHide"
    Public Const rows As String = "rows"
    Public Const cols As String = "cols"
    Public Const DisplayHeader As String = "DisplayHeader"
    Public Const DisplayGridline As String = "DisplayGridline"
    Public Const rowsLoaded As String = "rowsLoaded"
    Public Const RowHeight As String = "RowHeight"
    Public Const ColWidth As String = "ColWidth"

    ''' <summary>
    ''' These four values drop the Col or Row part of the constant name, so RngMergedColMinR1 yields
    ''' "RngMergedMinR1"; use the constant, not its name written out.
    ''' </summary>
    Public Const RngMergedColMinR1 As String = "RngMergedMinR1"
    Public Const RngMergedColMaxR2 As String = "RngMergedMaxR2"
    Public Const RngMergedRowMinC1 As String = "RngMergedMinC1"
    Public Const RngMergedRowMaxC2 As String = "RngMergedMaxC2"
    Public Const RngPramsR1 As String = "RngPramsR1"
    Public Const RngPramsC1 As String = "RngPramsC1"
    Public Const RngPramsR2 As String = "RngPramsR2"
    Public Const RngPramsC2 As String = "RngPramsC2"
End Class

''' <summary>
''' Keys for cell attributes; the short ones are used as they stand.
''' </summary>
Public Class cell
    Public Const width As String = "width"
    Public Const css As String = "css"
    Public Const v As String = "v"
    Public Const txt As String = "txt"
    Public Const rowSpan As String = "rowSpan"
    Public Const colSpan As String = "colSpan"
    Public Const s As String = "s"
    Public Const sOld As String = "sOld"
    Public Const sn As String = "sn"
    Public Const mia As String = "mia"
    Public Const fid As String = "fid"
    Public Const e As String = "e"
    Public Const bt As String = "bt"
    Public Const st As String = "st"

    Public Const link As String = "link"
    Public Const src As String = "src"
    Public Const auto As String = "auto"
    ''' <summary>
    ''' The merge keys are stored in short form: mergedR gives "mr" and mergedC gives "mc".
    ''' </summary>
    Public Const mergedR As String = "mr"
    Public Const mergedC As String = "mc"

    Public Const dvt As String = "dvt"
    Public Const dvsi As String = "dvsi"

    Public Const dvit As String = "dvit"

    Public Const dvim As String = "dvim"

    Public Const ime As String = "ime"
    Public Const barcodeMia As String = "barcodemia"

    Public Const fld2dBarCodeType As String = "fld2dBarCodeType"

    Public Const multi As String = "multi"
    ''' <summary>
    ''' Holds 18 cell keys, mixing literals with constants; width, fid, e, bt, st, link, src, auto
    ''' and multi are not in it, so any loop over this array skips them.
    ''' </summary>
    Public Shared moAtts As String() = {"css", "v", "txt", "s", _
                                        cell.sOld, "sn", "mia", cell.mergedR, cell.mergedC, "rowSpan", "colSpan", "dvt", _
                                        "dvsi", "dvit", "dvim", "ime", "fld2dBarCodeType", "barcodemia"}
End Class
End Namespace
