Option Strict On
Option Explicit On

Imports System


Namespace ESWeb10.Resources
	
	Partial Public Class res
		
		Public Shared ReadOnly Property S02103() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(14682), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S02104() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(14698), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S24575() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(14714), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S24576() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(14730), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S24577() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(14746), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S24578() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(14762), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S24579() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(14778), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S24580() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(14794), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S24581() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(14810), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S24582() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(14826), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S24583() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(14842), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S24584() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(14858), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S24585() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(14874), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S24586() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(14890), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S24587() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(14906), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S24588() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(14922), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S28626() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(14938), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S52446() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(14954), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S54700() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(14970), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S54701() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(14986), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S54702() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15002), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S54703() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15018), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S54704() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15034), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S54705() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15050), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S54706() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15066), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S54707() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15082), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S54708() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15098), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S54709() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15114), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S54710() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15130), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S54711() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15146), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S54800() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15162), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S54801() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15178), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S54805() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15194), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S54806() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15210), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S54807() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15226), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S5700() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15242), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S5701() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15256), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S5702() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15270), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S5703() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15284), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S5704() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15298), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S5705() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15312), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S5706() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15326), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S5707() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15340), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S5708() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15354), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S5709() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15368), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S5710() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15382), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S5718() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15396), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S5719() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15410), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S5720() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15424), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S5721() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15438), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S5722() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15452), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S5723() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15466), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S5725() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15480), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S5726() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15494), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S5727() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15508), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S5728() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15522), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S5729() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15536), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S5730() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15550), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S5731() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15564), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S5732() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15578), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S5733() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15592), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S5734() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15606), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S5735() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15620), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S5736() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15634), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S5737() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15648), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S5738() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15662), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S5739() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15676), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S5740() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15690), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S5741() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15704), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S5742() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15718), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S5743() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15732), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S5744() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15746), resourceCulture)
			End Get
		End Property
		
		Public Shared ReadOnly Property S5745() As String
			Get
				Return ResourceManager.GetString(StringEncryption.StringDecryptor.Decrypt(15760), resourceCulture)
			End Get
		End Property
	End Class
End Namespace
