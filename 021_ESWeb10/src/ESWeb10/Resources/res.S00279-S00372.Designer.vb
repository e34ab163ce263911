Namespace ESWeb10.Resources
Partial Public Class res
	
    Public Shared ReadOnly Property S00279() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(4490), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00280() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(4506), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00281() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(4522), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00282() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(4538), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00283() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(4554), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00284() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(4570), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00285() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(4586), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00286() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(4602), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00287() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(4618), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00288() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(4634), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00289() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(4650), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00290() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(4666), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00291() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(4682), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00292() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(4698), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00293() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(4714), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00294() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(4730), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00295() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(4746), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00296() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(4762), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00297() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(4778), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00298() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(4794), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00299() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(4810), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00300() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(4826), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00301() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(4842), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00302() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(4858), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00303() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(4874), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00304() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(4890), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00305() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(4906), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00306() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(4922), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00307() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(4938), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00308() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(4954), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00309() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(4970), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00310() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(4986), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00311() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5002), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00312() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5018), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00313() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5034), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00314() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5050), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00315() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5066), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00316() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5082), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00317() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5098), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00318() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5114), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00319() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5130), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00320() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5146), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00321() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5162), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00322() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5178), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00323() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5194), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00324() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5210), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00325() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5226), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00326() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5242), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00327() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5258), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00328() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5274), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00329() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5290), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00330() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5306), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00331() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5322), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00332() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5338), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00333() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5354), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00334() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5370), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00335() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5386), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00336() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5402), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00337() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5418), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00338() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5434), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00339() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5450), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00340() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5466), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00341() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5482), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00342() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5498), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00343() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5514), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00344() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5530), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00345() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5546), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00346() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5562), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00347() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5578), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00348() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5594), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00349() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5610), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00350() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5626), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00351() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5642), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00352() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5658), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00353() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5674), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00354() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5690), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00355() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5706), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00356() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5722), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00357() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5738), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00358() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5754), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00359() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5770), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00360() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5786), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00361() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5802), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00362() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5818), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00363() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5834), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00364() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5850), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00368() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5866), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00369() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5882), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00370() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5898), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00371() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5914), resourceCulture)
		End Get
	End Property
	
    Public Shared ReadOnly Property S00372() As String
		Get
            Return ResourceManager.GetString(StringDecryption.EncryptedStrings.GetString(5930), resourceCulture)
		End Get
	End Property
	
End Class
End Namespace
