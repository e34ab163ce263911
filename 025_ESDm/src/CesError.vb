''' <summary>
''' The business objects' error (Bo.m_err, DBPub, NfsWrapper): the core's CESError, seen through ICesError, that
''' also takes the error of an accessor, wrapper or other object that reports errNumber and errDescription.
''' </summary>
Public Class CesError
    Inherits Global.CESError
    Implements ICesError

    Public ReadOnly Property Source() As String Implements ICesError.Source
        Get
            Return ErrSource
        End Get
    End Property

    ''' <summary>Takes o's error number and description, and source as where it was met.</summary>
    Public Overloads Sub SetError(ByVal o As Object, ByVal source As String)
        SetError(CInt(o.errNumber), CStr(o.errDescription), source)
    End Sub

    ''' <summary>True when o reports no error; else takes o's error and returns False.</summary>
    Public Function CheckExecIsOk(ByVal o As Object, Optional ByVal source As String = "") As Boolean
        If o.errNumber = 0 Then Return True
        SetError(o, source)
        Return False
    End Function

    ''' <summary>True when errNumber is 0; else takes the error and returns False.</summary>
    Public Function CheckExecIsOk(ByVal errNumber As Integer, ByVal errDescription As String, ByVal source As String) As Boolean
        If errNumber = 0 Then Return True
        SetError(errNumber, errDescription, source)
        Return False
    End Function

    Private ReadOnly Property ICesError_ErrNumber() As Integer Implements ICesError.ErrNumber
        Get
            Return ErrNumber
        End Get
    End Property

    Private ReadOnly Property ICesError_ErrDescription() As String Implements ICesError.ErrDescription
        Get
            Return ErrDescription
        End Get
    End Property

    Private ReadOnly Property ICesError_ErrType() As Integer Implements ICesError.ErrType
        Get
            Return ErrType
        End Get
    End Property

    Private ReadOnly Property ICesError_ErrLocation() As String Implements ICesError.ErrLocation
        Get
            Return ErrLocation
        End Get
    End Property

    Private ReadOnly Property ICesError_ErrMethodName() As String Implements ICesError.ErrMethodName
        Get
            Return ErrMethodName
        End Get
    End Property

    Private Function ICesError_ToString() As String Implements ICesError.ToString
        Return ToString()
    End Function

    Private Function ICesError_IsOk() As Boolean Implements ICesError.IsOk
        Return IsOk()
    End Function

    Private Function ICesError_HasError() As Boolean Implements ICesError.HasError
        Return HasError()
    End Function
End Class
