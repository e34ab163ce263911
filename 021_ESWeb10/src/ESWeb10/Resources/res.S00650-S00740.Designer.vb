Option Strict On
Option Explicit On


Namespace ESWeb10.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    Partial Public Class res
        
        Public Shared ReadOnly Property S00650() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(10314), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00651() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(10330), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00652() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(10346), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00653() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(10362), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00654() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(10378), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00655() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(10394), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00656() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(10410), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00657() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(10426), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00658() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(10442), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00659() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(10458), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00660() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(10474), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00661() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(10490), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00662() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(10506), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00663() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(10522), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00664() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(10538), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00665() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(10554), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00666() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(10570), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00667() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(10586), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00668() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(10602), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00669() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(10618), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00670() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(10634), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00671() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(10650), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00672() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(10666), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00673() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(10682), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00674() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(10698), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00675() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(10714), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00676() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(10730), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00677() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(10746), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00678() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(10762), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00679() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(10778), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00680() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(10794), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00681() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(10810), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00682() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(10826), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00683() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(10842), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00684() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(10858), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00685() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(10874), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00686() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(10890), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00687() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(10906), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00688() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(10922), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00689() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(10938), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00690() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(10954), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00691() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(10970), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00692() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(10986), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00693() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(11002), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00694() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(11018), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00695() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(11034), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00696() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(11050), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00697() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(11066), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00698() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(11082), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00699() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(11098), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00700() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(11114), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00701() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(11130), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00702() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(11146), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00703() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(11162), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00704() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(11178), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00705() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(11194), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00706() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(11210), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00707() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(11226), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00708() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(11242), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00709() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(11258), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00710() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(11274), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00711() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(11290), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00712() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(11306), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00713() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(11322), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00714() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(11338), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00715() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(11354), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00716() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(11370), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00717() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(11386), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00718() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(11402), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00719() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(11418), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00720() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(11434), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00721() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(11450), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00722() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(11466), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00723() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(11482), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00724() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(11498), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00725() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(11514), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00726() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(11530), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00727() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(11546), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00728() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(11562), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00729() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(11578), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00730() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(11594), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00731() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(11610), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00732() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(11626), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00733() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(11642), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00734() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(11658), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00735() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(11674), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00736() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(11690), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00737() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(11706), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00738() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(11722), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00739() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(11738), resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property S00740() As String
            Get
                Return ResourceManager.GetString(ProtectedStrings.StringDecoder.GetString(11754), resourceCulture)
            End Get
        End Property
    End Class
End Namespace
