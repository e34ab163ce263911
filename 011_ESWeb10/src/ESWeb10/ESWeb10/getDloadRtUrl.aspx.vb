' Copies a template file from the template repository into the chart folder under a unique name
' and returns its relative download URL as JSON. The template id comes from sTid and the name
' prefix from sTname. Repository errors are shown through errWindow.errDebug instead of a JSON
' reply.
Imports ESWeb10.ESWeb10.inc

Namespace ESWeb10.ESWeb10

    Public Class getDloadRtUrl
        Inherits ESBasePage

        Private thisBookData As BookData
        Private mhBookDatas As Hashtable


        Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

            Dim oJsRtn As New Hashtable()

            Dim sRtn As String = "{isOk:false,errNum:-2,errMsg:'error'}"

            ' The session error reply is written and Response.End stops the request here.
            If Session("conn") Is Nothing Then
                oJsRtn.Add("isOk", False)
                oJsRtn.Add("errNum", -2)
                oJsRtn.Add("errMsg", mRm.GetString("S00272"))

                sRtn = JsonTools.toJson(oJsRtn, False)

                Response.AppendHeader("xh-id", getXHID(Request.Headers))
                Response.Write(sRtn)
                Response.Flush()
                Response.End()
                Response.Close()

            End If

            ' A blank sTid returns without writing any reply.
            If Request("sTid").Trim() = "" Then
                Exit Sub
            End If

            Dim sPath As String = Server.MapPath("../chart")

            Dim sRtUrl As String = "../chart"

            Randomize()

            ' GetFileName keeps only the last path segment of sTname, and Timer (seconds since
            ' midnight) plus Rnd are appended after an underscore so that repeated downloads get
            ' different names.
            Dim sTmpFname As String = System.IO.Path.GetFileName(Request("sTname").Trim()) & "_" + CStr(Microsoft.VisualBasic.Timer) & CStr(Rnd())

            Dim sExp As String = String.Empty

            Dim pkDir As String = Server.MapPath("../chart") & "\"

            pkDir = pkDir & sTmpFname

            '建立模板仓库管理对象，并链接配置文件 
            Dim oDfRepo As New cTmpRepo

            oDfRepo.Connect(thisConn.m_stateForEsCore3, "", "")

            Dim oDfBase As cTmp = oDfRepo.GetOne(Request("sTid").Trim(), CESEnum_KeyName.KN_Id, False)

            ' The repository reports failure through ErrNumber; subtracting vbObjectError gives
            ' the component's own error code for errDebug.
            If oDfRepo.ErrNumber <> 0 Then
                Dim oP As System.Web.UI.Page = Me
                errWindow.errDebug(oP, CStr(oDfRepo.ErrNumber - vbObjectError), oDfRepo.ErrDescription, True)
                Exit Sub
            End If

            ' GetTmpFile writes the file at pkDir and supplies the extension in sExp, which is
            ' then added to both the file name and the URL.
            If Not oDfRepo.GetTmpFile(Request("sTid").Trim(), pkDir, sExp, oDfBase.FileFormat, True) Then
                Dim oP As System.Web.UI.Page = Me
                errWindow.errDebug(oP, CStr(oDfRepo.ErrNumber - vbObjectError), oDfRepo.ErrDescription, True)
                Exit Sub
            End If

            sTmpFname = sTmpFname & "." & sExp
            sRtUrl = sRtUrl & "/" & sTmpFname


            Dim sDloadUrl As String = sRtUrl

            oJsRtn.Add("isOk", True)
            oJsRtn.Add("sRturl", sDloadUrl)

            sRtn = JsonTools.toJson(oJsRtn, False)

            Response.AppendHeader("xh-id", getXHID(Request.Headers))
            Response.Write(sRtn)
            Response.Flush()
            Response.End()
            Response.Close()

        End Sub

    End Class

End Namespace
