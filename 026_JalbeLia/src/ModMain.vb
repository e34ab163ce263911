''' <summary>
''' The add-in's process-wide state that its files read and no file declares: the host application the add-in was
''' connected to, and what ExcelAddin.setAppInfo learns of it.
''' </summary>
Module ModMain
    Friend m_oXl As Microsoft.Office.Interop.Excel.Application
    Friend g_bRibbonX As Boolean
    Friend g_bEqualOrGreaterExcel2007 As Boolean
    Friend g_bEqualOrGreaterExcel2010 As Boolean
    Friend g_bEqualOrGreaterExcel2013 As Boolean
    Friend g_bEqualOrGreaterExcel2016 As Boolean
    Friend g_bIsOffice365 As Boolean
    Friend g_bIsWps As Boolean
End Module
