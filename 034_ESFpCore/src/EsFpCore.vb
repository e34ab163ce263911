''' <summary>
''' Exposes two form-based gathering operations to COM callers: each shows a modal form, copies its
''' results out through ByRef arguments and returns a Boolean. Exceptions are caught and recorded as
''' -1 or -2 with their message, which callers read through errNumber and errDescription;
''' matchedIndex returns the last stored index.
''' </summary>
<ComClass("36319cb6-41ea-448d-b2cd-92a7133dd036", "14155c66-ba3b-4af2-9113-458f60befe0e", "ff5df008-979b-45c2-bdec-fe7c7227b7f7")>
Public Class EsFpCore

    ''' <summary>
    ''' These constants repeat the GUIDs in the ComClass attribute, so both must change together.
    ''' </summary>
    Public Const ClassId As String = "36319cb6-41ea-448d-b2cd-92a7133dd036"
    Public Const InterfaceId As String = "14155c66-ba3b-4af2-9113-458f60befe0e"
    Public Const EventsId As String = "ff5df008-979b-45c2-bdec-fe7c7227b7f7"
 
#Region "variables define"
    'error id sample 1XXXX Error from this DLL
    Private m_lErrNumber As Integer
    Private m_sErrDesc As String
    ''' <summary>
    ''' Held as a Long, but matchedIndex() narrows it with CInt.
    ''' </summary>
    Private m_lMatchedIndex As Long = 0
#End Region

#Region "Interface definition"

#Region "Property"

#End Region

#Region "Method"
    Public Function errNumber() As Integer
        Return m_lErrNumber
    End Function

    Public Function errDescription() As String
        Return m_sErrDesc
    End Function

    Public Function matchedIndex() As Integer
        Return CInt(m_lMatchedIndex)
    End Function
#End Region
#End Region

#Region "private methods"

#End Region

    Public Function GatherFpTemplate(ByVal title As String, ByVal message As String, ByRef data1 As String, ByRef data2 As String) As Boolean
        Try
            Dim form As New frmGatherFpTmpl
            form.Title = title
            form.Message = message
            form.ShowDialog()
            data1 = form.m_sMainFpTemplate
            data2 = form.m_sSndFpTemplate
            form.Dispose()
            If form.m_OK Then
                GatherFpTemplate = True
            Else
                GatherFpTemplate = False
            End If
        Catch ex As Exception
            ' After this, the function returns its default value, False.
            m_lErrNumber = -1
            m_sErrDesc = ex.Message
        End Try
    End Function

    Public Function GatherAndMatchFpFeatures(ByVal title As String, ByVal message As String, ByVal feaureArr As Object, ByRef matchedIndex As Integer, Optional hwnd As Integer = 0) As Boolean
        Dim retstat As Boolean = False
        Dim form As frmGatherFp = Nothing
        Try
            form = New frmGatherFp()

            ' A String is split on commas, so "a,b,c" gives three entries; any other value must be
            ' a String array, or the cast throws and is recorded as error -2, as is a Nothing
            ' argument at GetType.
            If feaureArr.GetType.ToString = title.GetType.ToString Then
                retstat = form.showAndReturn(title, message, (TryCast(feaureArr, String)).Split(","c), hwnd, matchedIndex)
            Else
                retstat = form.showAndReturn(title, message, DirectCast(feaureArr, String()), hwnd, matchedIndex)
            End If
            ' Stored so matchedIndex() later returns the same value as the ByRef argument.
            m_lMatchedIndex = matchedIndex
        Catch ex As Exception
            m_lErrNumber = -2
            m_sErrDesc = ex.Message
        Finally
            If form IsNot Nothing Then form.Dispose()
        End Try
        Return retstat
    End Function


End Class
