''' <summary>
''' The add-in's process-wide state that its files read and no file declares (ExcelAddin.setAppInfo sets it from the
''' host's program): whether the host is WPS/ET.
''' </summary>
Module ModMain
    Friend g_bIsWps As Boolean
End Module
