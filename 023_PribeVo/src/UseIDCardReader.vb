' Exposes one COM method that shows the reader form, collects the read fields in a hashtable and
' returns them as a single pipe-joined string. The class is compiled only when USE_COMIMPORT is
' not defined.
Option Compare Text
Imports System.Runtime.InteropServices
Imports System.Text.Encoding
Imports System.Windows.Forms
#If USE_COMIMPORT Then
#Else

<ComClass(UseIdCardReader.ClassId, UseIdCardReader.InterfaceId, UseIdCardReader.EventsId)> _
Public Class UseIdCardReader
    Public Const ClassId As String = "c39867b6-3992-4fba-b1ad-6d81e1113ada"
    Public Const InterfaceId As String = "9cec972c-563a-4bdb-9c80-32069045c436"
    Public Const EventsId As String = "c15fb296-a6e2-4d2e-80d7-709be2db2684"

    Public Function GetReaderForm() As String
        Dim dr As Boolean
        Dim d As New IdCardReaderForm
        Dim r As String
        Dim i As Integer
        Dim hs As New Hashtable
        r = ""
        ' Any result other than OK, or OK before a good read, returns an empty string.
        dr = d.showAndReturn(Environment.CurrentDirectory, hs)
        If dr AndAlso hs IsNot Nothing Then
            r = hs(0).ToString
            ' An empty first field ends the result there, without reading the other keys.
            If r <> "" Then
                ' Keys 0 to 10 give eleven fields, so the result reads like "f0|f1|…|f10".
                For i = 1 To 10
                    r = r & "|" & hs(i).ToString
                Next
            End If
        End If
        Return r
    End Function

End Class
#End If
