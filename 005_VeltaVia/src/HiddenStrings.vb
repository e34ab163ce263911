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

''' <summary>
''' The case book's hidden texts: XlCaseBook.PicturesAndLinks' ESSQL… and XlCaseBook.FillFld's K…/S… names stand for SQL, parameter names
''' and file-path marks whose table is not in the repository. Reading one as a string fails, naming it.
''' </summary>
Friend Module CaseBookHiddenText
    Friend ReadOnly K8PS2303F4F2437AB124FB721E35BD59C1A7BF5D9 As New HiddenText("K8PS2303F4F2437AB124FB721E35BD59C1A7BF5D9")
    Friend ReadOnly S871C1B3C3D383FE51A22FC21169EA4092F5CB7D As New HiddenText("S871C1B3C3D383FE51A22FC21169EA4092F5CB7D")
    Friend ReadOnly ESSQL60165 As New HiddenText("ESSQL60165")
    Friend ReadOnly ESSQL60167 As New HiddenText("ESSQL60167")
    Friend ReadOnly ESSQL60168 As New HiddenText("ESSQL60168")
    Friend ReadOnly ESSQL60169 As New HiddenText("ESSQL60169")
    Friend ReadOnly ESSQL60170 As New HiddenText("ESSQL60170")
    Friend ReadOnly ESSQL60171 As New HiddenText("ESSQL60171")
    Friend ReadOnly ESSQL60172 As New HiddenText("ESSQL60172")
    Friend ReadOnly ESSQL60173 As New HiddenText("ESSQL60173")
    Friend ReadOnly ESSQL60174 As New HiddenText("ESSQL60174")
    Friend ReadOnly ESSQL60175 As New HiddenText("ESSQL60175")
    Friend ReadOnly ESSQL60176 As New HiddenText("ESSQL60176")
    Friend ReadOnly ESSQL60178 As New HiddenText("ESSQL60178")
    Friend ReadOnly ESSQL60179 As New HiddenText("ESSQL60179")
    Friend ReadOnly ESSQL60180 As New HiddenText("ESSQL60180")
    Friend ReadOnly ESSQL60181 As New HiddenText("ESSQL60181")
    Friend ReadOnly ESSQL60182 As New HiddenText("ESSQL60182")
    Friend ReadOnly ESSQL60183 As New HiddenText("ESSQL60183")
    Friend ReadOnly ESSQL60197 As New HiddenText("ESSQL60197")
    Friend ReadOnly ESSQL60198 As New HiddenText("ESSQL60198")
    Friend ReadOnly ESSQL60199 As New HiddenText("ESSQL60199")
    Friend ReadOnly ESSQL60200 As New HiddenText("ESSQL60200")
    Friend ReadOnly ESSQL60205 As New HiddenText("ESSQL60205")
    Friend ReadOnly ESSQL60314 As New HiddenText("ESSQL60314")
    Friend ReadOnly ESSQL60315 As New HiddenText("ESSQL60315")
    Friend ReadOnly ESSQL60316 As New HiddenText("ESSQL60316")
    Friend ReadOnly ESSQL60317 As New HiddenText("ESSQL60317")
    Friend ReadOnly ESSQL60318 As New HiddenText("ESSQL60318")
    Friend ReadOnly ESSQL60319 As New HiddenText("ESSQL60319")
    Friend ReadOnly ESSQL60320 As New HiddenText("ESSQL60320")
    Friend ReadOnly ESSQL60321 As New HiddenText("ESSQL60321")
    Friend ReadOnly ESSQL60322 As New HiddenText("ESSQL60322")
    Friend ReadOnly ESSQL60323 As New HiddenText("ESSQL60323")
    Friend ReadOnly K09200A70142F45F0A7C3B7F91C5D7507 As New HiddenText("K09200A70142F45F0A7C3B7F91C5D7507")
    Friend ReadOnly K122F4CCDF5F441059DF9C7DF7A8B55FD As New HiddenText("K122F4CCDF5F441059DF9C7DF7A8B55FD")
    Friend ReadOnly K1319A1D44CE145D482BF56FE3F37BD65 As New HiddenText("K1319A1D44CE145D482BF56FE3F37BD65")
    Friend ReadOnly K1B02B5E7AE3C47ACA3ED5636F080933B As New HiddenText("K1B02B5E7AE3C47ACA3ED5636F080933B")
    Friend ReadOnly K1B031482F14E47AA9B32EC0110B0C39B As New HiddenText("K1B031482F14E47AA9B32EC0110B0C39B")
    Friend ReadOnly K1BB27AD41514479A840C731D19FDBF8B As New HiddenText("K1BB27AD41514479A840C731D19FDBF8B")
    Friend ReadOnly K29B9A68C2D774389B89931A5F618281E As New HiddenText("K29B9A68C2D774389B89931A5F618281E")
    Friend ReadOnly K2DFE5836105F4213A28CE12BBC6A18BF As New HiddenText("K2DFE5836105F4213A28CE12BBC6A18BF")
    Friend ReadOnly K314D7CF46117459A88CACABDC1CA78B6 As New HiddenText("K314D7CF46117459A88CACABDC1CA78B6")
    Friend ReadOnly K3410EF2DF5D942DDBB648C8746F260FC As New HiddenText("K3410EF2DF5D942DDBB648C8746F260FC")
    Friend ReadOnly K35068A721C5F4F6EB7C8AC8F0A751336 As New HiddenText("K35068A721C5F4F6EB7C8AC8F0A751336")
    Friend ReadOnly K364A93E45FB8481891217EC266AE0A4A As New HiddenText("K364A93E45FB8481891217EC266AE0A4A")
    Friend ReadOnly K48D275DA4B254913923C629B5A105F5D As New HiddenText("K48D275DA4B254913923C629B5A105F5D")
    Friend ReadOnly K492F2AC48F2D46C2801E827D4A3C6F3F As New HiddenText("K492F2AC48F2D46C2801E827D4A3C6F3F")
    Friend ReadOnly K515DA37ED20D4EC1A191963DFF4DA571 As New HiddenText("K515DA37ED20D4EC1A191963DFF4DA571")
    Friend ReadOnly K5B8D080DF4754A138719A329FF5C2A05 As New HiddenText("K5B8D080DF4754A138719A329FF5C2A05")
    Friend ReadOnly K63A7D8F7EEBC48B09CA2B890B562076B As New HiddenText("K63A7D8F7EEBC48B09CA2B890B562076B")
    Friend ReadOnly K753D5FBD57CB44D694244FDC0DB2261F As New HiddenText("K753D5FBD57CB44D694244FDC0DB2261F")
    Friend ReadOnly K7F2F99F85E0B4298983416A88378862A As New HiddenText("K7F2F99F85E0B4298983416A88378862A")
    Friend ReadOnly K8184172CF7B7477FAC784D7014819131 As New HiddenText("K8184172CF7B7477FAC784D7014819131")
    Friend ReadOnly K8481E1F9D26942A9BC31B23810339EC6 As New HiddenText("K8481E1F9D26942A9BC31B23810339EC6")
    Friend ReadOnly K90B081AD6B41434490CB9196BEDD1DAD As New HiddenText("K90B081AD6B41434490CB9196BEDD1DAD")
    Friend ReadOnly K9218E021670142F4B020A51B147FBBA8 As New HiddenText("K9218E021670142F4B020A51B147FBBA8")
    Friend ReadOnly K9279DE3ACBB341EC812BE7E823128B11 As New HiddenText("K9279DE3ACBB341EC812BE7E823128B11")
    Friend ReadOnly K9428BEBC206A4D2CA5E60233E5FADC8F As New HiddenText("K9428BEBC206A4D2CA5E60233E5FADC8F")
    Friend ReadOnly K9948D5590F3046A68E8BFC3DB350DCCE As New HiddenText("K9948D5590F3046A68E8BFC3DB350DCCE")
    Friend ReadOnly K9BB3953C84624058B3FFB51410A8FEF8 As New HiddenText("K9BB3953C84624058B3FFB51410A8FEF8")
    Friend ReadOnly KA0DF89F4BA63468E87BE509690B40F76 As New HiddenText("KA0DF89F4BA63468E87BE509690B40F76")
    Friend ReadOnly KA2DFE5DDAF5246228FC616E3EC6A2678 As New HiddenText("KA2DFE5DDAF5246228FC616E3EC6A2678")
    Friend ReadOnly KABFA592D32A04C798DAD825C5A859D2C As New HiddenText("KABFA592D32A04C798DAD825C5A859D2C")
    Friend ReadOnly KC488DA0EC80F4F0D9567696D8D1804BE As New HiddenText("KC488DA0EC80F4F0D9567696D8D1804BE")
    Friend ReadOnly KD859F4491FD74DBFA52AE65A6AF7D553 As New HiddenText("KD859F4491FD74DBFA52AE65A6AF7D553")
    Friend ReadOnly KDB44AC69181544F69369DCB64B3BC053 As New HiddenText("KDB44AC69181544F69369DCB64B3BC053")
    Friend ReadOnly KDEBFA39B13D4475BAB6028718BE208C5 As New HiddenText("KDEBFA39B13D4475BAB6028718BE208C5")
    Friend ReadOnly KF272734D65AE43308EBDFC32A12D60E9 As New HiddenText("KF272734D65AE43308EBDFC32A12D60E9")
End Module

Friend NotInheritable Class HiddenText
    Private ReadOnly m_sName As String
    Friend Sub New(name As String)
        m_sName = name
    End Sub
    Public Shared Widening Operator CType(t As HiddenText) As String
        Throw HiddenString.Absent("the case book's constant table", t.m_sName)
    End Operator
    Public Shared Operator &(t As HiddenText, s As Object) As String
        Return CStr(t) & s
    End Operator
    Public Shared Operator &(s As Object, t As HiddenText) As String
        Return s & CStr(t)
    End Operator
End Class
