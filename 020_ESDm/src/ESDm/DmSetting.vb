' Reads and writes application settings in an XML file in the application directory, kept under
' the root's dm/props element as prop elements with name and v attributes. GetWorkDir loads the
' file and assigns each prop to the property of the same name through late-bound CallByName, then
' returns workDir. SetWorkDir stores the value and rewrites the props block from the names in
' m_predefinedNames. m_load makes sure a loadable file exists, falling back to a .dat file with
' the same base name and creating an empty Settings document when neither loads. Errors are
' recorded in m_err, not thrown.
Imports System.Xml
Imports CLDBCommon
Imports ESCore

Namespace ESDm

Public Class DmSetting
    Protected m_err As New CesError
    ''' <summary>
    ''' Becomes the .dat path once m_load fails to parse the .xml file, and later loads and saves
    ''' use that path.
    ''' </summary>
    Private m_sSettingFilenameFullPath As String = My.Application.Info.DirectoryPath & "\Settings.xml"
    Private Const TAG_PROPS As String = "props"
    Private Const TAG_PROP As String = "prop"
    Private Const ATTR_NAME As String = "name"
    Private Const ATTR_V As String = "v"
    ''' <summary>
    ''' Names written by SaveConfig; each must be a readable and writable property of this class,
    ''' since CallByName reads and sets it by name.
    ''' </summary>
    Private m_predefinedNames() As String = {"workDir"}
    Private m_workDir As String

    'Cách thiết lập flag có dữ liệu tham số từ ứng dụng
    '--------------------------------------------------------
    Public hadSetLocPath As Boolean

    'Thuộc tính luôn phải có!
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
            Return Me.m_workDir
        End Get
        Set(ByVal value As String)
            Me.m_workDir = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the in-memory workDir whatever LoadConfig's result was, so callers check err
    ''' afterwards to see whether loading failed.
    ''' </summary>
    Public Function GetWorkDir() As String
        m_err.Reset()

        Me.LoadConfig()

        Return Me.m_workDir
    End Function

    ''' <summary>
    ''' The value is set in memory before saving, so it is kept even when SaveConfig fails and
    ''' returns False.
    ''' </summary>
    Public Function SetWorkDir(ByVal v As String) As Boolean
        m_err.Reset()

        Me.m_workDir = v

        Return Me.SaveConfig()
    End Function

    ''' <summary>
    ''' Returns the path to load and makes sure a file exists there. Example: Settings.xml that
    ''' cannot be parsed switches the path to Settings.dat; if that is missing or also fails to
    ''' load, b is False and Settings.dat is written with an empty Settings element. With no
    ''' Settings.xml at all, it is created empty.
    ''' </summary>
    Private Function m_load() As String
        Dim oDoc As XmlDocument
        Dim oProps As Xml.XmlElement
        Try
            Dim b As Boolean = True

            If IO.File.Exists(Me.m_sSettingFilenameFullPath) Then
                Try
                    oDoc = New XmlDocument()
                    ' With XmlResolver set to Nothing, external resources such as DTDs are not
                    ' resolved while loading.
                    oDoc.XmlResolver = Nothing
                    oDoc.Load(Me.m_sSettingFilenameFullPath)
                Catch ex As Exception
                    Me.m_sSettingFilenameFullPath = IO.Path.GetDirectoryName(Me.m_sSettingFilenameFullPath) & "\" & IO.Path.GetFileNameWithoutExtension(Me.m_sSettingFilenameFullPath) & ".dat"
                    Try
                        oDoc = New XmlDocument()
                        oDoc.XmlResolver = Nothing
                        oDoc.Load(Me.m_sSettingFilenameFullPath)
                    Catch ex1 As Exception
                        b = False
                    End Try
                End Try
            End If

            If Not My.Computer.FileSystem.FileExists(m_sSettingFilenameFullPath) OrElse Not b Then
                oDoc = New XmlDocument()
                oProps = oDoc.CreateElement("Settings")
                ' Writes only the root element; the first later save adds the dm and props
                ' elements under it.
                My.Computer.FileSystem.WriteAllText(m_sSettingFilenameFullPath, oProps.OuterXml, False)
            End If
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(20601, ex.Message)
        End Try

        Return m_sSettingFilenameFullPath
    End Function
    Private Function m_getProps(ByVal oDoc As XmlDocument) As XmlElement
        ' Relative XPath from the root element; returns Nothing when dm or props is absent.
        Return oDoc.DocumentElement.SelectSingleNode("./dm/" & TAG_PROPS)
    End Function
    Private Function LoadConfig() As Boolean
        Dim oProps As XmlElement
        Dim oProp As XmlElement
        Dim oDoc As XmlDocument
        Dim oNodes As XmlNodeList

        Try
            oDoc = New XmlDocument()
            oDoc.XmlResolver = Nothing
            oDoc.Load(Me.m_load())
            oProps = Me.m_getProps(oDoc)
            If oProps Is Nothing Then
                Return True
            End If

            oNodes = oProps.GetElementsByTagName(TAG_PROP)
            If oNodes.Count = 0 Then
                Return True
            End If

            For Each oProp In oNodes
                ' Each prop's name selects a property and its v attribute is assigned as a string.
                ' A name with no such property throws, is recorded as error 20601 and stops the
                ' remaining props, while props already applied stay set.
                CallByName(Me, oProp.GetAttribute(ATTR_NAME), CallType.Let, oProp.GetAttribute(ATTR_V))
            Next

            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(20601, ex.Message)
        End Try

        Return False
    End Function

    Private Function SaveConfig() As Boolean
        Dim oProps As XmlElement
        Dim oProp As XmlElement
        Dim oDoc As XmlDocument
        Dim oEle As XmlElement

        Try
            oDoc = New XmlDocument()
            oDoc.XmlResolver = Nothing
            ' Loads from the current path without m_load, so the file has to exist already, as
            ' GetWorkDir ensures; a missing file throws and is recorded as error 20602.
            oDoc.Load(Me.m_sSettingFilenameFullPath)
            oProps = Me.m_getProps(oDoc)
            If oProps Is Nothing Then
                oEle = oDoc.DocumentElement.SelectSingleNode("./dm")
                If oEle Is Nothing Then
                    oEle = oDoc.CreateElement("dm")
                    oDoc.DocumentElement.AppendChild(oEle)
                End If
                oProps = oDoc.CreateElement(TAG_PROPS)
                oEle.AppendChild(oProps)
            Else
                ' Existing props are removed and rewritten from m_predefinedNames, so any prop not
                ' in that list is dropped on save.
                oProps.RemoveAll()
            End If

            For i = 0 To Me.m_predefinedNames.Length - 1
                oProp = oDoc.CreateElement(TAG_PROP)
                oProps.AppendChild(oProp)
                oProp.SetAttribute(ATTR_NAME, Me.m_predefinedNames(i))
                ' The value is read back through the property getter by name, so for workDir it is
                ' the current m_workDir.
                oProp.SetAttribute(ATTR_V, CallByName(Me, Me.m_predefinedNames(i), CallType.Get))
            Next

            oDoc.Save(Me.m_sSettingFilenameFullPath)

            'Biến trạng thái là có thiết lập
            '----------------------------------------
            Me.hadSetLocPath = True

            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            m_err.SetError(ex)
        Catch ex As Exception
            m_err.SetError(20602, ex.Message)
        End Try

        Return False
    End Function

End Class
End Namespace
