' Keeps the working directory in Settings.xml beside the application, under Settings/dm/props as
' prop elements with name and v attributes. GetWorkDir reloads the file on every call, and Load
' copies each prop value onto the property of the same name through CallByName. SetWorkDir calls
' Save, which rewrites the props element from m_arrPropNames, reading each property the same way.
' GetXmlFilePath creates the file with an empty Settings root when it is missing. Failures are
' recorded in m_err, and Load and Save return False.
Imports CLDBCommon

Public Class DmSetting
	Protected m_err As New CesError

	''' <summary>
	''' The path is fixed when the object is created.
	''' </summary>
	Dim kSettingsXmlFile As String = My.Application.Info.DirectoryPath & "\Settings.xml"

	Const kTagProps As String = "props"
	Const kTagProp As String = "prop"
	Const kAttName As String = "name"
	Const kAttV As String = "v"

	''' <summary>
	''' Save writes exactly these names, and each must be a readable and writable property of this
	''' class because Load and Save reach them by name through CallByName.
	''' </summary>
	Dim m_arrPropNames() As String = {"workDir"}

	Dim m_sWorkDir As String


	''' <summary>
	''' Becomes True after a successful Save and is never reset here.
	''' </summary>
	Public hadSetLocPath As Boolean = False


	Public ReadOnly Property err() As ICesError
		Get
			Return m_err
		End Get
	End Property

       Public ReadOnly Property errNumber() As Integer
           Get
               Return m_err.ErrNumber
           End Get
       End Property

       Public ReadOnly Property errDescription() As String
           Get
               Return m_err.ErrDescription
           End Get
       End Property

       Public ReadOnly Property source() As String
           Get
               Return m_err.Source
           End Get
       End Property


	Public Property workDir() As String
		Get
			Return m_sWorkDir
		End Get
		Set(ByVal Value As String)
			m_sWorkDir = Value
		End Set
	End Property


	Public Function GetWorkDir() As String
		m_err.Reset()
		' Load's result is ignored, so on failure the previous m_sWorkDir is returned (Nothing
		' before any load); check err afterwards.
		Load()
		Return m_sWorkDir
	End Function

	Public Function SetWorkDir(ByVal v As String) As Boolean
		m_err.reset()
		' Save persists every property in m_arrPropNames, not only workDir.
		m_sWorkDir = v
		Return Save()
	End Function


	Private Function GetXmlFilePath() As String
		Try
			' If creation fails, the error is recorded under 20601 but the path is still returned,
			' and the following XmlDocument.Load then fails and records its own error.
			If Not My.Computer.FileSystem.FileExists(kSettingsXmlFile) Then
				Dim oRoot As Xml.XmlElement
				Dim xmlDoc As Xml.XmlDocument = New Xml.XmlDocument
				oRoot = xmlDoc.CreateElement("Settings")
				' The new file holds only an empty Settings element, so Load finds no props and
				' Save builds them.
				My.Computer.FileSystem.WriteAllText(kSettingsXmlFile, oRoot.OuterXml, False)
			End If
		Catch ex As System.Runtime.InteropServices.COMException
			m_err.SetError(ex)
		Catch ex As Exception
			m_err.SetError(20601, ex.Message)
		End Try

		Return kSettingsXmlFile
	End Function

	Private Function GetRoot(ByVal xmlDoc As Xml.XmlDocument) As Xml.XmlElement
		Dim oRoot As Xml.XmlElement

		' Returns Nothing when either dm or props is missing under the Settings root.
		oRoot = DirectCast(xmlDoc.DocumentElement.SelectSingleNode("./dm/props"), Xml.XmlElement)
		Return oRoot
	End Function

	Private Function Load() As Boolean
		Dim oRoot As Xml.XmlElement
		Dim xmlDoc As Xml.XmlDocument
		Dim oPropsNode As Xml.XmlNodeList
		Dim oProp As Xml.XmlElement

		Try
			xmlDoc = New Xml.XmlDocument
			xmlDoc.Load(GetXmlFilePath)

			oRoot = GetRoot(xmlDoc)
			' A missing props element or one with no prop entries counts as success and leaves the
			' properties unchanged.
			If oRoot Is Nothing Then
				Return True
			End If

			' GetElementsByTagName searches every descendant, not only direct children.
			oPropsNode = oRoot.GetElementsByTagName(kTagProp)
			If oPropsNode.Count = 0 Then
				Return True
			End If

			For Each oProp In oPropsNode
				' A prop named workDir sets workDir to its v attribute, and a missing v gives an
				' empty string. A name that matches no property makes CallByName throw, which ends
				' Load with an error after the earlier props were applied.
				CallByName(Me, oProp.GetAttribute(kAttName), CallType.Let, oProp.GetAttribute(kAttV))
			Next

			Return True
		Catch ex As System.Runtime.InteropServices.COMException
			m_err.SetError(ex)
		Catch ex As Exception
			m_err.SetError(kCesErrDmSettingFnLoad, ex.Message)
		End Try
		Return False
	End Function

	Private Function Save() As Boolean
		Dim xmlDoc As Xml.XmlDocument
		Dim oProp As Xml.XmlElement
		Dim oRoot As Xml.XmlElement
		Dim p As Xml.XmlElement
		Dim i As Integer

		Try
			xmlDoc = New Xml.XmlDocument
			xmlDoc.Load(GetXmlFilePath)

			oRoot = GetRoot(xmlDoc)
			' Builds dm and props when they are absent, reusing an existing dm element.
			If oRoot Is Nothing Then
				p = DirectCast(xmlDoc.DocumentElement.SelectSingleNode("./dm"), Xml.XmlElement)
				If p Is Nothing Then
					p = xmlDoc.CreateElement("dm")
					xmlDoc.DocumentElement.AppendChild(p)
				End If
				oRoot = xmlDoc.CreateElement(kTagProps)
				p.AppendChild(oRoot)
			Else
				' RemoveAll drops the old prop children and the attributes of props before
				' rewriting.
				oRoot.RemoveAll()
			End If

			For i = 0 To m_arrPropNames.Length - 1
				oProp = xmlDoc.CreateElement(kTagProp)
				oRoot.AppendChild(oProp)

				oProp.SetAttribute(kAttName, m_arrPropNames(i))
				oProp.SetAttribute(kAttV, CStr(CallByName(Me, m_arrPropNames(i), CallType.Get)))
			Next

			xmlDoc.Save(kSettingsXmlFile)

			' Only reached when the file was written without an exception.
			Me.hadSetLocPath = True

			Return True
		Catch ex As System.Runtime.InteropServices.COMException
			m_err.SetError(ex)
		Catch ex As Exception
			m_err.SetError(kCesErrDmSettingFnSave, ex.Message)
		End Try
		Return False
	End Function

End Class
