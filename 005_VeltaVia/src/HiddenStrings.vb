' The product hides some of its strings (captions, keys, SQL pieces) behind decoders whose tables are not in the
' repository. These stand-ins only let the files that call them build: they decode nothing, and a call fails, naming
' the decoder it stands for.
Namespace Global.er1bJTx417qFmiRA5k
    Friend NotInheritable Class e0je9nixPIJOcbKlXA
        Friend Shared Function eZ4PBJm4t(id As Integer) As String
            Throw VeltaVia.HiddenString.Absent("er1bJTx417qFmiRA5k.e0je9nixPIJOcbKlXA.eZ4PBJm4t", id)
        End Function
    End Class
End Namespace

Friend NotInheritable Class EncodedStrings
    Friend Shared Function GetString(id As Integer) As String
        Throw HiddenString.Absent("EncodedStrings.GetString", id)
    End Function
End Class

Friend NotInheritable Class ESMappingType
    Friend Shared Function GetString(id As Integer) As String
        Throw HiddenString.Absent("ESMappingType.GetString", id)
    End Function
End Class

Friend NotInheritable Class CrypterDemo
    Friend Shared Function DataDecrypt(hidden As String) As String
        Throw HiddenString.Absent("CrypterDemo.DataDecrypt", hidden)
    End Function
End Class

Friend Module HiddenString
    ''' <summary>Uo_PageData's decoder.</summary>
    Friend Function LS(id As Integer) As String
        Throw Absent("LS", id)
    End Function

    ''' <summary>frmDgn_TRule_Table's decoder.</summary>
    Friend Function GetMyStr(id As Integer) As String
        Throw Absent("GetMyStr", id)
    End Function

    Friend Function Absent(decoder As String, id As Object) As Exception
        Return New NotSupportedException("hidden string " & CStr(id) & " (" & decoder & "): its table is not in the repository")
    End Function
End Module

Namespace Global.ChTW.My.appResources
    ''' <summary>A resource set of frmDgn_RuleQry that is not in the repository: its texts are looked up in this
    ''' library's own resources, and an absent one is empty.</summary>
    Friend NotInheritable Class appResources
        Friend Shared Function GetString(name As String) As String
            Return VeltaVia.ResourceControl.LoadResString(name)
        End Function
    End Class
End Namespace
