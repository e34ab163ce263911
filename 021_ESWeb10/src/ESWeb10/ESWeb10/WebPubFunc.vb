' Shared helpers for an ASP.NET WebForms site. They read app settings, query strings and cookie
' subkeys with fallbacks, add stylesheet and script tags to a page head, and append a version
' query string to resource URLs. The mainfunc module merges JSON cell edits from the client into a
' row/section/column grid stored in session under a book key, and builds a lookup of families from
' layout XML. m_sVer is shared state for the whole application: SetSrcVer replaces it, and every
' later GetSrcVer call appends the new value. The resource manager is built lazily, and a settings
' singleton is also provided.
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Configuration

Namespace ESWeb10.ESWeb10
	Partial Public Class WebPubFunc

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
		''' <summary>
		''' Version tag appended to script and style URLs. It is Shared, so one value serves every
		''' request in the application domain until SetSrcVer changes it.
		''' </summary>
		Public Shared m_sVer As String = "20250213911"
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
		''' <summary>
		''' Returns the appSettings value when present. Otherwise it returns defaultV, or an empty
		''' string when no default is given, so a missing key with no default never yields Nothing.
		''' </summary>
		Public Shared Function GetSettings(name As String, Optional defaultV As Object = Nothing) As Object
			Dim v = ConfigurationManager.AppSettings(name)
			If v IsNot Nothing Then Return v
			Return IIf(defaultV Is Nothing, "", defaultV)
		End Function
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
		''' <summary>
		''' Reads only the query string, not form fields. An empty value counts as missing, so
		''' "?id=" returns defaultV, which can be Nothing.
		''' </summary>
		Public Shared Function GetRequest(request As HttpRequest, name As String, Optional defaultV As Object = Nothing) As Object
			Dim v As String = request.QueryString(name)
			If String.IsNullOrEmpty(v) Then Return defaultV
			Return v
		End Function
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
		''' <summary>
		''' Writes one subkey of a multi-value cookie. The write is skipped when the incoming
		''' request already carries the same value, so an unchanged cookie is not sent again.
		''' </summary>
		Public Shared Sub SaveCookie(request As HttpRequest, response As HttpResponse, name As String, key As String, val As String, Optional path As String = "")
			If request.Cookies(name) IsNot Nothing Then
				If Not String.IsNullOrEmpty(request.Cookies(name)(key)) Then
					If request.Cookies(name)(key).Equals(val) Then Return
				End If
			End If
			' Indexing Response.Cookies creates the cookie when it is absent. The expiry is reset
			' to one year from now on every actual write.
			response.Cookies(name)(key) = val
			If Not String.IsNullOrEmpty(path) Then response.Cookies(name).Path = path
			response.Cookies(name).Expires = System.DateTime.Now.AddYears(1)
		End Sub
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
		''' <summary>
		''' A subkey that is missing or empty both fall back to defaultV.
		''' </summary>
		Public Shared Function GetCookie(request As HttpRequest, name As String, key As String, Optional defaultV As String = "") As String
			Dim v = defaultV
			If request.Cookies(name) IsNot Nothing Then
				If Not String.IsNullOrEmpty(request.Cookies(name)(key)) Then
					v = request.Cookies(name)(key)
				End If
			End If
			Return v
		End Function
#End If

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
		''' <summary>
		''' Requires the page to have a server-side head, because page.Header is used directly.
		''' Unlike LinkJs, the href is not passed through ResolveClientUrl, so "~/" paths are
		''' emitted as they are.
		''' </summary>
		Public Shared Sub LinkStyle(page As Page, styleLink As String)
			Dim link As New System.Web.UI.HtmlControls.HtmlLink

			link.Attributes.Add("type", "text/css")
			link.Attributes.Add("rel", "stylesheet")

			link.Attributes.Add("href", styleLink)

			page.Header.Controls.Add(link)
		End Sub
#End If

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
		Public Shared Sub LinkJs(page As Page, jsUrl As String)
			Dim script = New System.Web.UI.HtmlControls.HtmlGenericControl

			script.TagName = "script" ' 添加一个顶级元素
			script.Attributes.Add("type", "text/javascript") ' 添加属性
			script.Attributes.Add("src", page.ResolveClientUrl(jsUrl)) ' 添加属性，支持 ~/

			page.Header.Controls.Add(script) ' 添加 js路径 的 script ， 也可作用于 head 下级
		End Sub
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
		''' <summary>
		''' For example, with m_sVer "abc" this returns "?v=abc". Callers append it to a URL that
		''' has no query string yet.
		''' </summary>
		Public Shared Function GetSrcVer() As String
			Return "?v=" + WebPubFunc.m_sVer
		End Function
#End If

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
		''' <summary>
		''' Empty input and an identical value are both ignored, so the shared field is written only
		''' when the version actually changes.
		''' </summary>
		Public Shared Sub SetSrcVer(v As String)
			If String.IsNullOrEmpty(v) Then Return
			If String.Compare(v, m_sVer) = 0 Then Return
			m_sVer = v
		End Sub
#End If
	End Class

End Namespace

Namespace ESWeb10.ESWeb10.inc
	Partial Public Module mainfunc
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
		''' <summary>
		''' Precondition: the collection holds at least one "xhid" value. Only the first value is
		''' returned when the key repeats.
		''' </summary>
		Public Function getXHID(coll As Specialized.NameValueCollection) As String
			Return coll.GetValues("xhid")(0).ToString
		End Function
#End If

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
		''' <summary>
		''' Page overload that supplies the page's session and its Server object, so encoded params
		''' can be URL-decoded.
		''' </summary>
		Public Function joinClnArrvToSession(params As String, ByRef page As Page, bookKey As String, Optional paramsIsEncoded As Boolean = False) As ArrayList
			Return joinClnArrvToSession(params, page.Session, bookKey, paramsIsEncoded, page.Server)
		End Function
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
		''' <summary>
		''' Session("data") holds a Hashtable that maps book keys to BookData. The cell edits are
		''' applied to that book's ArrV grid, and both objects are stored back into the session.
		''' </summary>
		Public Function joinClnArrvToSession(params As String, ByRef session As HttpSessionState, bookKey As String, Optional paramsIsEncoded As Boolean = False, Optional httpServerUtility As HttpServerUtility = Nothing) As ArrayList
			Dim arrClnArrV As ArrayList
			Dim dataBook As BookData

			Dim ht As Hashtable

			If session("data") IsNot Nothing Then
				ht = session("data")
			Else
				ht = New Hashtable
			End If

			' When session has no "data", ht is a new empty table, so this throws as well. A valid
			' bookKey is therefore a precondition.
			If Not ht.ContainsKey(bookKey) Then
				Throw New Exception(Resources.res.S00643)
			End If
			dataBook = ht(bookKey)

			' With no edits, the stored grid is returned unchanged and the session is not
			' rewritten.
			If params Is Nothing OrElse params.Length = 0 Then
				Return dataBook.ArrV
			Else
				arrClnArrV = joinClnArrV(dataBook.ArrV, params, paramsIsEncoded, httpServerUtility)
			End If

			ht(bookKey) = dataBook
			session("data") = ht
			Return arrClnArrV
		End Function
#End If
#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
		''' <summary>
		''' params is a JSON array of edits such as {"iRow":0,"iSec":1,"iCln":2,"v":"5"}. That edit
		''' sets arrV(0)(1)(2)("v") to "5". The cell Hashtables are changed in place, and the same
		''' arrV list is returned. The parsed edits are handed back through arrFill.
		''' </summary>
		Public Function joinClnArrV(ByRef arrV As ArrayList, params As String, Optional paramsIsEncoded As Boolean = False, Optional httpServerUtility As HttpServerUtility = Nothing, Optional ByRef arrFill As ArrayList = Nothing,
								  Optional getTxt As Boolean = False, Optional oBaseBook As BaseBook = Nothing) As ArrayList
			Dim iRow, iSec, iCln As Integer
			Dim fillEnumerator As IEnumerator
			Dim ht, hv As Hashtable
			If params Is Nothing OrElse params.Length = 0 Then Return arrV
			If paramsIsEncoded AndAlso Not httpServerUtility Is Nothing Then
				params = httpServerUtility.UrlDecode(params)
			End If
			' Decoding must happen before parsing, because URL-encoded JSON cannot be parsed.
			arrFill = JsonTools.JSONto(params)
			If arrFill.Count = 0 Then Return arrV
			fillEnumerator = arrFill.GetEnumerator
			Dim txt As String = ""
			While fillEnumerator.MoveNext
				hv = CType(fillEnumerator.Current, Hashtable)
				iRow = CInt(hv.Item("iRow"))
				iSec = hv.Item("iSec")
				iCln = hv.Item("iCln")
				Dim v As String = hv.Item("v")

				' Each index must fall inside the grid; every level is an ArrayList, and the
				' innermost item is the cell's Hashtable.
				ht = CType(CType(arrV(iRow), ArrayList)(iSec), ArrayList)(iCln)
				ht("v") = v
				' A supplied v0 takes priority. Display text is computed only when there is no v0
				' and getTxt is set, which then requires oBaseBook.
				If hv.ContainsKey("v0") Then
					ht("v0") = hv.Item("v0")
				ElseIf getTxt Then
					txt = ""
					oBaseBook.moFormat.getValByStyle(PubWeb.getProp(ht, "style", "").ToString, v, txt)
					ht("txt") = txt
				End If
				If hv.ContainsKey("cfmt:1") Then 'cfmt:1:格式相关属性
					If v <> "" AndAlso Not hv("str:1") Is Nothing AndAlso hv("str:1") <> "" Then
						PubWeb.appendProp(ht, "str:1", hv("str:1"))
					End If
				End If
				' A cell without nDeep converts to 0 under CInt, so in that case only a negative
				' incoming nDeep appends str:1.
				If hv.ContainsKey("nDeep") AndAlso CInt(hv("nDeep")) < CInt(ht("nDeep")) Then
					PubWeb.appendProp(ht, "str:1", hv("str:1"))
				End If
			End While
			Return arrV
		End Function
#End If

#If DUPLICATE_COPY Then ' the other half of the class holds the built copy
		''' <summary>
		''' Maps each "families" element anywhere under rcRoot, keyed by its layoutClass attribute,
		''' to the inner texts of its children in order. For a repeated layoutClass, the first
		''' element wins, and a missing attribute gives the key "". Every child node is expected to
		''' be an element.
		''' </summary>
		Public Function getOpsHash(rcRoot As Xml.XmlElement) As Hashtable
			Dim cpls As Xml.XmlNodeList
			Dim cpl As Xml.XmlElement
			Dim elm As Xml.XmlElement
			Dim ht As New Hashtable
			Dim fmly As String
			Dim arr As ArrayList
			Dim en1 As IEnumerator

			cpls = rcRoot.GetElementsByTagName("families")
			If cpls Is Nothing Then Return ht

			For Each cpl In cpls
				fmly = cpl.GetAttribute("layoutClass")
				If Not ht.ContainsKey(fmly) Then
					arr = New ArrayList
					en1 = cpl.ChildNodes.GetEnumerator
					While en1.MoveNext
						elm = en1.Current
						arr.Add(elm.InnerText)
					End While
					ht.Add(fmly, arr)
				End If
			Next

			Return ht
		End Function
#End If
	End Module
End Namespace

Namespace My.Resources
	<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),
	 Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
	 Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
	 Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
	Friend Module Resources

		Private resourceMan As Global.System.Resources.ResourceManager

		Private resourceCulture As Global.System.Globalization.CultureInfo

		<Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
		Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
			Get
				' The manager is created on first access and then reused.
				If Object.ReferenceEquals(resourceMan, Nothing) Then
					Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("RESOURCE_BASE_NAME", GetType(Resources).Assembly)
					resourceMan = temp
				End If
				Return resourceMan
			End Get
		End Property

		<Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
		Friend Property Culture() As Global.System.Globalization.CultureInfo
			Get
				Return resourceCulture
			End Get
			Set(ByVal value As Global.System.Globalization.CultureInfo)
				resourceCulture = value
			End Set
		End Property
	End Module
End Namespace

#If DUPLICATE_COPY Then ' My.Settings is built from 011's My folder
Namespace My
	<Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
	 Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "11.0.0.0"),
	 Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
	Partial Friend NotInheritable Class MySettings
		Inherits Global.System.Configuration.ApplicationSettingsBase

		''' <summary>
		''' Synchronized wrapper, so the single shared settings instance can be used from several
		''' threads.
		''' </summary>
		Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

#Region "My.Settings Auto-Save Functionality"
#If _MyType = "WindowsForms" Then
		Private Shared addedHandler As Boolean

		Private Shared addedHandlerLockObject As New Object

		<Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
		Private Shared Sub AutoSaveSettings(ByVal sender As Global.System.Object, ByVal e As Global.System.EventArgs)
			If My.Application.SaveMySettingsOnExit Then
				My.Settings.Save()
			End If
		End Sub
#End If
#End Region

		Public Shared ReadOnly Property [Default]() As MySettings
			Get

#If _MyType = "WindowsForms" Then
				' Double-checked lock: the shutdown save handler is attached at most once, even
				' under concurrent first access.
				If Not addedHandler Then
					SyncLock addedHandlerLockObject
						If Not addedHandler Then
							AddHandler My.Application.Shutdown, AddressOf AutoSaveSettings
							addedHandler = True
						End If
					End SyncLock
				End If
#End If
				Return defaultInstance
			End Get
		End Property
	End Class
End Namespace

Namespace My

	<Global.Microsoft.VisualBasic.HideModuleNameAttribute(),
	 Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
	 Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
	Friend Module MySettingsProperty

		<Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")> _
		Friend ReadOnly Property Settings() As Global.My.MySettings
			Get
				Return Global.My.MySettings.Default
			End Get
		End Property
	End Module
End Namespace
#End If

Namespace Internals
	Class StringListParser

		Function ParseList(source As Object, text As String) As Hashtable
			Dim ht As New Hashtable
			Dim arr() As String = text.Split(",")
			Dim s As String
			For Each s In arr
			Next
			Return ht
		End Function
	End Class
End Namespace
