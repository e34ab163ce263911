Imports System.Globalization
Imports System.Reflection
Imports System.Resources
Imports System.Threading

''' <summary>
''' The texts of this library by id ("R1057"), from its resources "&lt;assembly&gt;.Resources.res" (the assembly name
''' without _x64/_x86), as the C# libraries' ResourceExternal reads them; an id that is not there gives the default
''' text, else "Undefined Resource &lt;id&gt;".
''' </summary>
Friend Module ResourceExternal

    Public Const gcResStr_R1007 As String = "R1007"
    Public Const gcResStr_R1008 As String = "R1008"
    Public Const gcResStr_R1009 As String = "R1009"
    Public Const gcResStr_R1010 As String = "R1010"
    Public Const gcResStr_R1011 As String = "R1011"
    Public Const gcResStr_R1012 As String = "R1012"
    Public Const gcResStr_R1013 As String = "R1013"
    Public Const gcResStr_R1015 As String = "R1015"
    Public Const gcResStr_R1016 As String = "R1016"
    Public Const gcResStr_R1017 As String = "R1017"
    Public Const gcResStr_R1018 As String = "R1018"
    Public Const gcResStr_R1019 As String = "R1019"
    Public Const gcResStr_R1020 As String = "R1020"
    Public Const gcResStr_R1021 As String = "R1021"
    Public Const gcResStr_R1022 As String = "R1022"
    Public Const gcResStr_R1023 As String = "R1023"
    Public Const gcResStr_R1024 As String = "R1024"
    Public Const gcResStr_R1025 As String = "R1025"
    Public Const gcResStr_R1026 As String = "R1026"
    Public Const gcResStr_R1027 As String = "R1027"
    Public Const gcResStr_R1028 As String = "R1028"
    Public Const gcResStr_R1029 As String = "R1029"
    Public Const gcResStr_R1030 As String = "R1030"

    Private ReadOnly rm As New ResourceManager(Assembly.GetExecutingAssembly().GetName().Name.Replace("_x64", "").Replace("_x86", "") & ".Resources.res", Assembly.GetExecutingAssembly())
    Private ReadOnly msgDic As New Dictionary(Of String, String)

    Public Function LoadResString(ByVal msgId As String, Optional ByVal defaultText As String = "") As String
        If Not msgId.StartsWith("R") Then msgId = "R" & msgId
        Dim ci As CultureInfo = Thread.CurrentThread.CurrentUICulture
        Dim value As String = Nothing
        SyncLock msgDic
            If msgDic.TryGetValue(ci.Name & msgId, value) Then Return value
        End SyncLock
        Try
            value = rm.GetString(msgId, ci)
        Catch ex As MissingManifestResourceException
        End Try
        If value Is Nothing Then Return If(defaultText <> "", defaultText, "Undefined Resource " & msgId)
        SyncLock msgDic
            msgDic(ci.Name & msgId) = value
        End SyncLock
        Return value
    End Function

End Module
