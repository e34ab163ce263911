' Supplies page base classes. ESBasePage picks the culture from the browser's first preferred
' language, loads the session connection, and can gzip the view state into its own hidden field.
' ESDmBasePage adds helpers that answer a request with JSON. ASP.NET runs InitializeCulture before
' Init, so Page_Init reads the final culture. When compression is on, the save and load overrides
' must use the same field name and the same serialize, gzip and Base64 steps in reverse order.
Imports System.Web.UI
Imports System.IO
Imports System.Text
Imports System.Resources
Imports ESBasic.Helpers.PubWeb
Imports ESBasic.Security
Imports System.Web
Imports ESCore
Imports System.Web.Script.Serialization

Namespace ESWeb10
    Public MustInherit Class ESBasePage
        Inherits System.Web.UI.Page
        ''' <summary>
        ''' Read once, when the type is first used, so a settings change needs an application
        ''' restart; both the save and load overrides test it.
        ''' </summary>
        Private Shared compressViewState As Boolean = CBool(WebPubFunc.GetSettings("CompressViewState", False))

        Public mRm As ResourceManager
        Public mName As String
        Public thisConn As connInfo
        Public m_sTitle As String

        Protected Sub New()
            mRm = Global.ESWeb10.Resources.res.ResourceManager
            mName = ""
        End Sub

        Protected Overrides Sub InitializeCulture()
            Try
                m_sTitle = Global.ESWeb10.Resources.res.S01092
                '本语句可防止其他语种的翻译者(如非中文)把 2015用批处理替换为 2019
                m_sTitle = m_sTitle.Replace("2015", "2019")

                Dim defCulture As String = CStr(WebPubFunc.GetSettings("DefaultCulture", "zh-cn"))
                ' Only the first preferred language counts. It is lower-cased with hyphens to
                ' match the pipe-separated Cultures setting, but the unlowered form is applied:
                ' "en_US" matches "zh-cn|en-us" and yields "en-US". No match keeps DefaultCulture.
                If Request.UserLanguages.Length > 0 Then
                    Dim lang As String = Request.UserLanguages(0).Replace("_", "-").ToLower
                    Dim cultures As String = WebPubFunc.GetSettings("Cultures", "zh-cn").ToString().ToLower()
                    If f_itemExists(lang, cultures, "|") Then
                        defCulture = Request.UserLanguages(0).Replace("_", "-")
                    End If
                End If
                Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture(defCulture)
            Catch
                ' Any failure above, such as a name CreateSpecificCulture rejects, falls back to
                ' the configured DefaultCulture alone.
                Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture(CStr(WebPubFunc.GetSettings("DefaultCulture", Nothing)))
            End Try
            ' The UI culture mirrors the data culture, so resources read through mRm and
            ' formatting use one language.
            Threading.Thread.CurrentThread.CurrentUICulture = Threading.Thread.CurrentThread.CurrentCulture
        End Sub

        Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
            mName = Threading.Thread.CurrentThread.CurrentUICulture.Name.ToLower()

            If Not Session("conn") Is Nothing Then
                ' thisConn stays Nothing when the session has no "conn" entry.
                thisConn = CType(Session("conn"), connInfo)
            End If
        End Sub

        Protected Function CompressByte(ByVal data As Byte()) As Byte()
            Dim ms As New IO.MemoryStream
            ' The gzip stream is closed before ToArray so its trailer is flushed into ms.
            Dim zipmk As IO.Stream = New ICSharpCode.SharpZipLib.GZip.GZipOutputStream(ms)
            zipmk.Write(data, 0, data.Length)
            zipmk.Close()
            Dim dataZip As Byte() = ms.ToArray
            ms.Close()
            Return dataZip
        End Function

        Protected Function DeCompressByte(ByVal data As Byte()) As Byte()
            Dim buffer As Byte() = New Byte(2048) {}
            Dim i As Integer
            Dim msin As New IO.MemoryStream(data)
            Dim sin As IO.Stream = New ICSharpCode.SharpZipLib.GZip.GZipInputStream(msin)
            Dim ms As New IO.MemoryStream
            ' Unpacked, the data may be no larger than a request that the site takes (httpRuntime's maxRequestLength, in KB).
            Dim maxLength As Long = CType(System.Web.Configuration.WebConfigurationManager.GetSection("system.web/httpRuntime"), System.Web.Configuration.HttpRuntimeSection).MaxRequestLength * 1024L
            While True
                i = sin.Read(buffer, 0, buffer.Length)
                If i <= 0 Then Exit While
                ms.Write(buffer, 0, i)
                ' The size is checked after each chunk is written, so the limit can be passed by
                ' at most one buffer of 2049 bytes. With maxRequestLength 4096 the limit is
                ' 4,194,304 bytes.
                If ms.Length > maxLength Then Throw New HttpException(400, "The view state is larger than a request may be.")
            End While
            sin.Close()
            Dim d As Byte() = ms.ToArray
            ms.Close()
            msin.Close()
            Return d
        End Function

        Protected Overrides Function LoadPageStateFromPersistenceMedium() As Object
            If Not compressViewState Then Return MyBase.LoadPageStateFromPersistenceMedium()

            Dim state As Object = Nothing
            ' Returns Nothing when the form has no _SmallViewState field, as on a first GET.
            If Request.Form("_SmallViewState") IsNot Nothing Then
                Dim strState As String = Request.Form("_SmallViewState")
                Dim b As Byte() = System.Convert.FromBase64String(strState)
                b = DeCompressByte(b)
                Dim datFormatter = New LosFormatter(True, "_SmallViewState")
                ' LosFormatter reads the Base64 text it produced, with the same MAC setting and
                ' key modifier, so the unzipped bytes are re-encoded first.
                state = datFormatter.Deserialize(System.Convert.ToBase64String(b))
            End If
            Return state
        End Function

        Protected Overrides Sub SavePageStateToPersistenceMedium(ByVal smallViewState As Object)
            If Not compressViewState Then
                MyBase.SavePageStateToPersistenceMedium(smallViewState)
                Return
            End If

            Dim datFormatter As LosFormatter = New LosFormatter(True, "_SmallViewState")
            Dim writer As StringWriter = New StringWriter()
            datFormatter.Serialize(writer, smallViewState)
            Dim strState As String = writer.ToString()
            ' LosFormatter output is Base64; it is decoded so gzip works on raw bytes, then
            ' re-encoded for the hidden field.
            Dim b As Byte() = System.Convert.FromBase64String(strState)
            b = CompressByte(b)
            ClientScript.RegisterHiddenField("_SmallViewState", Convert.ToBase64String(b))
            ' The field is registered through ScriptManager as well, so it is also sent during
            ' partial-page updates.
            ScriptManager.RegisterHiddenField(Me, "_SmallViewState", Convert.ToBase64String(b))
        End Sub

    End Class

    Public Class ESDmBasePage
        Inherits ESBasePage

        Protected Function ToJson(obj As Object) As String
            Dim jsSealizer As New System.Web.Script.Serialization.JavaScriptSerializer()
            Return jsSealizer.Serialize(obj)
        End Function

        ''' <summary>
        ''' Discards anything already buffered. Response.End stops the request, so the caller's code
        ''' after Json does not run.
        ''' </summary>
        Protected Sub Json(obj As Object)
            Response.Clear()
            Response.Write(ToJson(obj))
            Response.Flush()
            Response.End()
        End Sub

        Protected Sub JsonError(err As Integer, desc As String)
            ' For example, err 12 with desc "timeout" gives {"result":false,"message":"12,
            ' timeout"}.
            Dim errObj As Object = New With {.result = False, .message = err & ", " & desc}
            Json(errObj)
        End Sub

    End Class


End Namespace
